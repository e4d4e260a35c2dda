' Represents a holiday with a name, a date, a bank flag and its feriado_linea entries, stored in
' the feriado table, and offers shared business-day arithmetic. isDiaHabil treats Saturdays,
' Sundays and any bank holiday in ClsEnumerados.Instancia.lst_Feriado as non-working days, and
' IncrementarDiasHabiles steps forward one day at a time through it. Reads select the CAMPOS
' column list and pass rows through CargarLista and CargarFila into objects. Insert, Update,
' InsertUpdate and Delete share one transaction pattern: they use the caller's transaction when
' one is given, and otherwise start their own and commit or roll it back. The line list is loaded
' lazily on first access through the session connection.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class feriado
    Private _id As Integer
    Private _nombre As String
    Private _fecha As DateTime
    Private _bancario As Boolean
    Private _EstadoFila As Char
    ''' <summary>
    ''' Filled lazily by the lstFeriadoLinea getter; Nothing means not loaded yet.
    ''' </summary>
    Private _lstFeriadoLinea As List(Of feriado_linea)

    ''' <summary>
    ''' Moves FechaInicio forward by Dias business days: weekend days and bank holidays met on the
    ''' way are not counted, so the result is the Dias-th business day after FechaInicio. With Dias
    ''' of 0 or less the result is FechaInicio.
    ''' </summary>
    Public Shared Function IncrementarDiasHabiles(ByVal FechaInicio As Date, ByVal Dias As Integer) As Date
        Dim diasWE As Integer = 0
        Dim dias2 As Integer = 0
        ' Example: FechaInicio is a Friday with Dias = 1; Saturday (dias2 = 1) and Sunday (dias2 =
        ' 2) are skipped, Monday (dias2 = 3) counts, so the result is FechaInicio + 3. FechaInicio
        ' itself is never tested.
        While diasWE < Dias
            dias2 += 1
            'if not fecha hábil then no incrementamos, o sea, pasan los días sin incrementar el contador
            If isDiaHabil(FechaInicio.AddDays(dias2)) Then diasWE += 1
        End While
        Return FechaInicio.AddDays(dias2)
    End Function

    Public Shared Function isDiaHabil(ByVal Fecha As Date) As Boolean
        ' Weekday uses Sunday as the first day by default, so 1 is Sunday and 7 is Saturday.
        If Weekday(Fecha) = 1 Or Weekday(Fecha) = 7 Then
            Return False
        Else
            If ClsEnumerados.Instancia.lst_Feriado.Count > 0 Then
                ' Only holidays flagged bancario count as non-working. The comparison is on full
                ' DateTime values, so a Fecha with a time part matches only a holiday stored with
                ' that same time.
                If ClsEnumerados.Instancia.lst_Feriado.Where(Function(f) f.bancario = True And f.fecha = Fecha).Count > 0 Then Return False
            End If
            Return True
        End If
    End Function

    Public Function esFeriado(ByVal fecha As Date) As Boolean

        ' Checks this holiday's own lines, not the shared list; reading lstFeriadoLinea may load
        ' them from the database first.
        Return lstFeriadoLinea.Find(Function(x) x.fecha = fecha) IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the first line whose date falls in anio. For anio of 0 or less, or when no line
    ''' matches, it returns a new empty feriado_linea, so the result is never Nothing.
    ''' </summary>
    Public Function getFeriadoLinea(anio As Integer) As feriado_linea
        Dim oRev As feriado_linea = New feriado_linea
        If anio > 0 Then

            oRev = lstFeriadoLinea.Find(Function(x) x.fecha.Year = anio)
        End If

        If oRev IsNot Nothing Then
            Return oRev
        Else
            Return New feriado_linea
        End If
    End Function



    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property
    Public Property fecha() As DateTime
        Get
            Return _fecha
        End Get
        Set(value As DateTime)
            _fecha = value
        End Set
    End Property
    Public Property bancario() As Boolean
        Get
            Return _bancario
        End Get
        Set(value As Boolean)
            _bancario = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get

        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property lstFeriadoLinea() As List(Of feriado_linea)
        Set(value As List(Of feriado_linea))

            _lstFeriadoLinea = value
        End Set
        Get
            ' The first Get creates the list; when id > 0 it replaces it with the rows from
            ' FillListByFeriado. Later Gets return the cached list, so an object read with id 0
            ' keeps an empty list even after Insert sets its id, until the setter assigns Nothing
            ' to force a reload.
            If _lstFeriadoLinea Is Nothing Then
                _lstFeriadoLinea = New List(Of feriado_linea)

                If id > 0 Then
                    _lstFeriadoLinea = feriado_linea.FillListByFeriado(id, ClsVariablesSesion.Instancia.getConn)
                End If

            End If
            Return _lstFeriadoLinea
        End Get
    End Property

    ''' <summary>
    ''' Every column carries the f alias, so queries that use it must alias feriado as f; CargarFila
    ''' reads the plain column names id, nombre, fecha and bancario.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.id,f.nombre,f.fecha,f.bancario"
        End Get
    End Property

    Public Sub New()
        id = 0
        nombre = ""
        ' The same date that CargarFila assigns when fecha is null.
        fecha = CDate("1900-01-01 00:00:00")
        bancario = False
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of feriado)
        Using oCmd As New MySqlCommand

            Dim Lista As New List(Of feriado)
            oCmd.CommandText = "SELECT " & CAMPOS & " FROM feriado f"
            oCmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(oCmd)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, Lista)

            FillList = Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the Lista passed in and does not clear it first, so rows add to anything already
    ''' there.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of feriado))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New feriado()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As feriado)

        If Fila("id") IsNot System.DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot System.DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("fecha") IsNot System.DBNull.Value Then
            ' The value goes through its text form, using the current culture for both ToString
            ' and Parse.
            O.fecha = DateTime.Parse(Fila("fecha").ToString())
        Else
            O.fecha = CDate("1900-01-01 00:00:00")
        End If
        If Fila("bancario") IsNot System.DBNull.Value Then
            O.bancario = Fila("bancario")
        Else
            O.bancario = False
        End If

    End Sub

    Public Sub FillByferiado(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using oCmd As New MySqlCommand

            oCmd.CommandText = "SELECT " & CAMPOS & " FROM feriado f WHERE id=?id"
            oCmd.Connection = _Conexion
            oCmd.Parameters.AddWithValue("id", Id)

            Dim da As New MySqlDataAdapter(oCmd)
            Dim dt As New DataTable
            da.Fill(dt)

            If dt.Rows.Count > 0 Then
                Dim Fila As DataRow
                Fila = dt.Rows(0)
                ' When no row matches Id, the instance keeps its current values.
                Call CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the line list, so the clone loads its own
    ''' lines from its id on first access.
    ''' </summary>
    Public Function Clone() As feriado
        Dim clon As New feriado
        clon.id = id
        clon.nombre = nombre
        clon.fecha = fecha
        clon.bancario = bancario

        clon.EstadoFila = EstadoFila

        Return clon
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Using oCmd As New MySqlCommand

            Dim Parameter As New MySqlParameter
            Dim tran As MySqlTransaction

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oCmd.Transaction = tran
            oCmd.Connection = _Conexion

            Try

                oCmd.CommandText = "INSERT INTO feriado (nombre,fecha,bancario) " & _
                            "VALUES (?nombre,?fecha,?bancario)"
                oCmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150).Value = nombre
                ' MySqlDbType.Date sends only the date part of fecha.
                oCmd.Parameters.Add("?fecha", MySqlDbType.Date, 0).Value = fecha
                oCmd.Parameters.Add("?bancario", MySqlDbType.Bit, 1).Value = bancario
                oCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Stores the generated key in the instance and also returns it.
            Me.id = CInt(oCmd.LastInsertedId)

            Return CInt(oCmd.LastInsertedId)
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Using oCmd As New MySqlCommand


            Dim Parameter As New MySqlParameter
            Dim tran As MySqlTransaction

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oCmd.Transaction = tran
            oCmd.Connection = _Conexion

            Try
                oCmd.CommandText = "UPDATE feriado SET " & _
                        "nombre=?nombre," & _
                        "fecha=?fecha," & _
                        "bancario=?bancario " & _
                    "WHERE id=?id"
                oCmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                oCmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150).Value = nombre
                oCmd.Parameters.Add("?fecha", MySqlDbType.Date, 0).Value = fecha
                oCmd.Parameters.Add("?bancario", MySqlDbType.Bit, 1).Value = bancario
                oCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception occurs, whether or not a row with id existed.
            Return True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Using oCmd As New MySqlCommand
            Dim Parameter As New MySqlParameter
            Dim tran As MySqlTransaction

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oCmd.Transaction = tran
            oCmd.Connection = _Conexion

            Try

                ' A single statement inserts the row, or updates the existing one when the
                ' supplied id collides with a key, through ON DUPLICATE KEY UPDATE.
                oCmd.CommandText = "INSERT INTO feriado (id,nombre,fecha,bancario) VALUES (?id,?nombre,?fecha,?bancario)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,fecha=?fecha,bancario=?bancario"
                Parameter = oCmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL instead of 0 in the id column.
                If id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = id
                End If
                Parameter = oCmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150)
                Parameter.Value = nombre
                Parameter = oCmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                Parameter.Value = fecha
                Parameter = oCmd.Parameters.Add("?bancario", MySqlDbType.Bit, 1)
                Parameter.Value = bancario
                oCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only by a positive LastInsertedId, so a value of 0 leaves the
            ' known id in place; the return value is the raw LastInsertedId and can be 0 while id
            ' holds the key.
            If oCmd.LastInsertedId > 0 Then
                Me.id = CInt(oCmd.LastInsertedId)
            End If

            Return CInt(oCmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id and returns True even when no row matched; the instance keeps its field
    ''' values, including id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Using oCmd As New MySqlCommand

            Dim Parameter As New MySqlParameter
            Dim tran As MySqlTransaction

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oCmd.Transaction = tran
            oCmd.Connection = _Conexion

            Try

                oCmd.CommandText = "DELETE FROM feriado WHERE id=?id"
                oCmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                oCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
