''' <summary>
''' Holds one holiday row from the MySQL feriado table (id, nombre, fecha, bancario) together with
''' its feriado_linea lines, and provides business-day arithmetic. The shared isDiaHabil treats
''' Saturdays, Sundays and the bank holidays in the shared ClsEnumerados.Instancia.lst_Feriado list
''' as non-working days, and IncrementarDiasHabiles steps forward through it one day at a time.
''' Reads build a DataTable with the CAMPOS column list and pass each row through CargarFila, so
''' every load path maps columns the same way. Writes open the connection if it is closed, use the
''' caller's transaction or start and finish their own, and rethrow failures as a plain Exception.
''' </summary>
Public Class feriado
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property

    Private _fecha As DateTime
    Public Property fecha() As DateTime
        Get
            Return _fecha
        End Get
        Set(ByVal Value As DateTime)
            _fecha = Value
        End Set
    End Property

    Private _bancario As Boolean
    Public Property bancario() As Boolean
        Get
            Return _bancario
        End Get
        Set(ByVal Value As Boolean)
            _bancario = Value
        End Set
    End Property

    ''' <summary>
    ''' Moves FechaInicio forward by Dias business days: weekend days and bank holidays met on the
    ''' way are not counted, so the result is the Dias-th business day after FechaInicio. With Dias
    ''' of 0 or less the result is FechaInicio.
    ''' </summary>
    Public Shared Function IncrementarDiasHabiles(FechaInicio As Date, Dias As Integer) As DateTime
        Dim i As Integer = 0
        Dim Habiles As Integer = 0
        ' Example: for a FechaInicio on a Friday with Dias = 1, Saturday (i=1) and Sunday (i=2)
        ' are tested and not counted. Monday (i=3) counts if it is not a bank holiday, so the
        ' result is FechaInicio plus 3 days. The time of day in FechaInicio carries into every
        ' tested date and into the result.
        Do While Habiles < Dias
            i += 1
            If isDiaHabil(FechaInicio.AddDays(i)) Then
                Habiles += 1
            End If
        Loop
        Return FechaInicio.AddDays(i)
    End Function

    Public Shared Function isDiaHabil(Fecha As Date) As Boolean
        ' Weekday uses its default Sunday-first numbering, which is the numbering vbSunday and
        ' vbSaturday belong to.
        If Weekday(Fecha) = vbSunday Or Weekday(Fecha) = vbSaturday Then
            Return False
        Else
            ' Only holidays flagged bancario block a day; other holidays still count as business
            ' days. The match is exact DateTime equality, so a Fecha with a time of day matches
            ' only a holiday stored with that same time. An empty list makes every weekday a
            ' business day.
            If ClsEnumerados.Instancia.lst_Feriado.Count > 0 Then
                Dim count = ClsEnumerados.Instancia.lst_Feriado.Where(Function(f) f.bancario = True And f.fecha = Fecha).Count
                If count > 0 Then Return False
            End If
            Return True
        End If
    End Function

    Public Function esFeriado(fecha As DateTime) As Boolean
        ' Reading lstFeriadoLinea may query the database on first use (see its getter). The match
        ' is exact DateTime equality, so the time of day must agree.
        Dim flinea = lstFeriadoLinea.Find(Function(x) x.fecha = fecha)
        Return (flinea IsNot Nothing)
    End Function


    ''' <summary>
    ''' Never returns Nothing. With anio of 0 or less, the initial empty line is returned without
    ''' searching. When no line falls in that year, a new empty one is returned. When several lines
    ''' share the year, Find returns the first in list order.
    ''' </summary>
    Public Function getFeriadoLinea(anio As Integer) As feriado_linea
        Dim fl As New feriado_linea
        If anio > 0 Then fl = lstFeriadoLinea.Find(Function(x) x.fecha.Year = anio)
        If fl IsNot Nothing Then Return fl
        Return New feriado_linea
    End Function

    ''' <summary>
    ''' Row-state marker that Clone copies and that none of the database methods read or write.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Private _lstFeriadoLinea As List(Of feriado_linea)
    Public Property lstFeriadoLinea() As List(Of feriado_linea)
        Get
            ' Loads on the first read only. An instance with id 0 gets an empty list without a
            ' query; any other id loads its lines over the session connection. The list is then
            ' cached, so a later change of id does not reload it (for example after Insert or
            ' FillByferiado). Assigning Nothing forces a reload on the next read.
            If _lstFeriadoLinea Is Nothing Then
                _lstFeriadoLinea = New List(Of feriado_linea)
                If Me.id > 0 Then
                    _lstFeriadoLinea = feriado_linea.FillListByFeriado(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstFeriadoLinea
        End Get
        Set(ByVal Value As List(Of feriado_linea))
            _lstFeriadoLinea = Value
        End Set
    End Property

    ''' <summary>
    ''' Columns carry the alias f, so every query that uses this list must name the feriado table as
    ''' f. CargarFila reads these names from each row, so a column added here also needs a mapping
    ''' there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.id,f.nombre,f.fecha,f.bancario"
        End Get
    End Property

    Public Sub New()
        Me.id = 0
        Me.nombre = ""
        ' The string is converted to a Date on assignment; CargarFila applies the same 1900-01-01
        ' value when fecha is NULL.
        Me.fecha = "1900-01-01 00:00:00"
        Me.bancario = False
    End Sub

    ''' <summary>
    ''' Obtiene todos los registros de feriado
    ''' </summary>
    ''' <returns>Retorna una lista de la clase</returns>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of feriado)
        Using Cmd As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of feriado)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM feriado f"
                .Connection = _Conexion
                Dim Da As MySql.Data.MySqlClient.MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new feriado per row without clearing Lista first, so a list that already holds
    ''' items keeps them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of feriado))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New feriado
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Both branches assign every property. So when FillByferiado reloads an object through Me,
    ''' NULL columns reset it to the constructor defaults instead of keeping old values.
    ''' lstFeriadoLinea and EstadoFila are not touched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As feriado)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("fecha") IsNot DBNull.Value Then
            ' The value goes through its string form and Date.Parse, which reads it using the
            ' current culture's date settings.
            O.fecha = Date.Parse(Fila("fecha").ToString())
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If
        If Fila("bancario") IsNot DBNull.Value Then
            O.bancario = Fila("bancario")
        Else
            O.bancario = False
        End If

    End Sub

    ''' <summary>
    '''  Obtiene un objeto de la clase feriado usando como filtro la llave primaria 
    ''' </summary>
    ''' <param name="id">Propiedad del objeto</param>
    Public Sub FillByferiado(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        ' When no row matches, the instance is left unchanged. A match overwrites the four mapped
        ' fields through CargarFila, while an already loaded lstFeriadoLinea stays as it was.
        Using Cmd As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM feriado f WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As MySql.Data.MySqlClient.MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' lstFeriadoLinea is not copied, so the clone's getter loads the lines again from the
    ''' database, by id, on its first read.
    ''' </summary>
    Public Function Clone() As feriado
        Dim c As New feriado
        With c
            .id = Me.id
            .nombre = Me.nombre
            .fecha = Me.fecha
            .bancario = Me.bancario
            .EstadoFila = Me.EstadoFila
        End With
        Return c
    End Function

    ''' <summary>
    ''' Insertar un nuevo registro en feriado
    ''' </summary>
    ''' <returns>Retorna el valor de la llave primaria del nuevo registro</returns>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' The connection is opened if it is closed and left open afterwards, here and in the
            ' other write methods.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _myTrans As MySql.Data.MySqlClient.MySqlTransaction
            ' A transaction passed by the caller is used but never committed or rolled back here,
            ' so several writes can commit together. Without one, the method finishes its own.
            If (_tran Is Nothing) Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Cmd.Transaction = _myTrans
            Cmd.Connection = _Conexion
            Dim Param As New MySql.Data.MySqlClient.MySqlParameter
            Try
                Cmd.CommandText = "INSERT INTO feriado (nombre,fecha,bancario) VALUES (?nombre,?fecha,?bancario)"

                Param = Cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 150)
                Param.Value = Me.nombre

                Param = Cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Param.Value = Me.fecha

                Param = Cmd.Parameters.Add("?bancario", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                Param.Value = Me.bancario
                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then _myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                ' Only the message is kept; the original exception type and inner details are
                ' dropped.
                Throw New Exception(ex.Message)
            End Try
            ' Setting Me.id from the generated key lets Update or Delete follow on this instance
            ' without reloading it.
            Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Actualizar registro en feriado
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _myTrans As MySql.Data.MySqlClient.MySqlTransaction
            If (_tran Is Nothing) Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Cmd.Transaction = _myTrans
            Cmd.Connection = _Conexion
            Dim Param As New MySql.Data.MySqlClient.MySqlParameter
            Try
                ' The row is matched by id. When no row has that id, nothing changes and True is
                ' still returned; a failure throws instead of returning False.
                Cmd.CommandText = "UPDATE feriado SET " &
                    "nombre=?nombre," &
                    "fecha=?fecha," &
                    "bancario=?bancario" &
                    " WHERE " &
                    "id=?id"

                Param = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Param.Value = Me.id

                Param = Cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 150)
                Param.Value = Me.nombre

                Param = Cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Param.Value = Me.fecha

                Param = Cmd.Parameters.Add("?bancario", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                Param.Value = Me.bancario

                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then _myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserta o actualiza un registro en feriado
    ''' </summary>
    ''' <returns>Retorna el valor de la llave primaria del nuevo registro</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _myTrans As MySql.Data.MySqlClient.MySqlTransaction
            If (_tran Is Nothing) Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Cmd.Transaction = _myTrans
            Cmd.Connection = _Conexion
            Dim Param As New MySql.Data.MySqlClient.MySqlParameter
            Try
                ' An id of 0 is sent as NULL, so the key column assigns a new id and a row is
                ' inserted. A nonzero id inserts with that key or, if the key already exists,
                ' updates the other three columns in place.
                Cmd.CommandText = "INSERT INTO feriado (id,nombre,fecha,bancario) VALUES (?id,?nombre,?fecha,?bancario)" & vbCrLf &
                 " ON DUPLICATE KEY UPDATE nombre=?nombre,fecha=?fecha,bancario=?bancario"

                Param = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.id
                End If

                Param = Cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 150)
                Param.Value = Me.nombre

                Param = Cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Param.Value = Me.fecha

                Param = Cmd.Parameters.Add("?bancario", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                Param.Value = Me.bancario
                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then _myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Me.id is overwritten only when the driver reports a positive generated id, so an id
            ' the instance already holds is kept when none is reported. The value returned is that
            ' reported id, converted to Integer.
            If Cmd.LastInsertedId > 0 Then Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Eliminar un registro en feriado usando como filtro la llave primaria
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _myTrans As MySql.Data.MySqlClient.MySqlTransaction
            If (_tran Is Nothing) Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Cmd.Transaction = _myTrans
            Cmd.Connection = _Conexion
            Dim Param As New MySql.Data.MySqlClient.MySqlParameter
            Try
                ' Deletes only the feriado row with this id; this command does not remove the
                ' feriado_linea lines itself. True is returned even when no row matched.
                Cmd.CommandText = "DELETE FROM feriado WHERE id=?id"

                Param = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Param.Value = Me.id

                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then _myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


End Class
