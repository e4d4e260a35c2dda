' Maps rows of the banco_conciliacion table, keyed by libro_diario_id, to objects and writes them
' back through the MySQL client. The Fill functions run a SELECT over the shared CAMPOS column
' list and pass the resulting DataTable through CargarLista and CargarFila, which turn NULL
' columns into fixed defaults. Insert, Update, InsertUpdate and Delete turn those same defaults
' back into NULL parameters. Each write either joins a caller-supplied transaction or opens,
' commits and rolls back its own. The related usuario and libro_diario objects are loaded lazily
' through the session connection, and v_ajuste uses the linked libro_diario to total its account's
' movements.
Imports MySql.Data.MySqlClient
Imports modRecursos

Public Class banco_conciliacion
    Private _libro_diario_id As Integer
    Private _banco_conciliado As Date
    Private _observaciones As String
    Private _usuario_id As Integer
    ''' <summary>
    ''' No query in this class reads or writes this value; it travels only in memory and is copied
    ''' by Clone.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property libro_diario_id() As Integer
        Get
            Return _libro_diario_id
        End Get
        Set(ByVal value As Integer)
            _libro_diario_id = value
        End Set
    End Property
    Public Property banco_conciliado() As Date
        Get
            Return _banco_conciliado
        End Get
        Set(ByVal value As Date)
            _banco_conciliado = value
        End Set
    End Property
    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal value As String)
            _observaciones = value
        End Set
    End Property
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Cache for the lazily loaded user. Once filled, it is not refreshed when usuario_id changes
    ''' later.
    ''' </summary>
    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            ' On first access an empty usuario is created, and it is filled from the session
            ' connection only when the id is positive. With id 0 the caller gets a blank object
            ' rather than Nothing.
            If _Usuario Is Nothing Then
                _Usuario = New usuario()
                If (_usuario_id > 0) Then
                    _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Libro_diario As libro_diario
    Public Property Libro_diario() As libro_diario
        Get
            ' Same lazy pattern as Usuario. A libro_diario_id of 0 yields an empty, unsaved
            ' libro_diario that stays cached.
            If _Libro_diario Is Nothing Then
                _Libro_diario = New libro_diario()
                If (_libro_diario_id > 0) Then
                    _Libro_diario.FillBylibro_diario(_libro_diario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Libro_diario
        End Get
        Set(value As libro_diario)
            _Libro_diario = value
        End Set
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Every query that uses this list must alias the table as b. The four names must stay
            ' in step with the columns that CargarFila reads by name.
            Return "b.libro_diario_id,b.banco_conciliado,b.observaciones,b.usuario_id"
        End Get
    End Property

    Public Sub New()
        libro_diario_id = 0
        ' 1900-01-01 00:00:00 serves as the "no date" sentinel. The write methods send it as NULL,
        ' and CargarFila maps a NULL back to it. EstadoFila keeps the default Char value.
        banco_conciliado = "1900-01-01 00:00:00"
        observaciones = ""
        usuario_id = 0
    End Sub
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of banco_conciliacion)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_conciliacion b"
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of banco_conciliacion)
            ' vbCrLf separates the FROM clause from the appended WHERE, so the two fragments do
            ' not run together.
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_conciliacion b" & vbCrLf
            Comando.CommandText += "WHERE usuario_id = ?usuario_id"
            Comando.Parameters.AddWithValue("?usuario_id", usuario_id)
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function
    Public Shared Function FillListByLibro_diario(ByVal libro_diario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of banco_conciliacion)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_conciliacion b" & vbCrLf
            Comando.CommandText += "WHERE libro_diario_id = ?libro_diario_id"
            Comando.Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_conciliacion))
        ' Rows are appended to the caller's list in DataTable order. An empty table leaves the
        ' list untouched.
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows()
                Dim O As New banco_conciliacion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull and replaced by the same default the constructor uses (0,
    ''' the 1900 sentinel, or ""), so loaded objects look like fresh ones where data is missing.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_conciliacion)
        If (Fila("libro_diario_id") IsNot DBNull.Value) Then
            O.libro_diario_id = CInt(Fila("libro_diario_id"))
        Else
            O.libro_diario_id = 0
        End If
        If (Fila("banco_conciliado") IsNot DBNull.Value) Then
            ' The date goes through its text form and Date.Parse, so it relies on the current
            ' culture reading back the format it produced.
            O.banco_conciliado = Date.Parse(Fila("banco_conciliado").ToString())
        Else
            O.banco_conciliado = "1900-01-01 00:00:00"
        End If
        If (Fila("observaciones") IsNot DBNull.Value) Then
            O.observaciones = CType(Fila("observaciones"), String)
        Else
            O.observaciones = ""
        End If
        If (Fila("usuario_id") IsNot DBNull.Value) Then
            O.usuario_id = CInt(Fila("usuario_id"))
        Else
            O.usuario_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Only the first matching row is copied into this instance. If nothing matches, the current
    ''' field values stay as they were.
    ''' </summary>
    Public Sub FillBybanco_conciliacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_conciliacion b WHERE libro_diario_id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If (Dt.Rows.Count > 0) Then
                Dim Fila As DataRow = Dt.Rows(0)
                Me.CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Only the scalar fields are copied. The cached Usuario and Libro_diario are not, so the copy
    ''' loads its own on first access.
    ''' </summary>
    Public Function Clone() As banco_conciliacion
        Dim o As New banco_conciliacion
        o.libro_diario_id = Me.libro_diario_id
        o.banco_conciliado = Me.banco_conciliado
        o.observaciones = Me.observaciones
        o.usuario_id = Me.usuario_id
        o.EstadoFila = Me.EstadoFila
        Return o
    End Function
    ''' <summary>
    ''' libro_diario_id is sent exactly as set, not generated, so the caller must assign it before
    ''' inserting. The connection is opened if needed and is left open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using ComandoInsert As New MySqlCommand
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            ' When no transaction is passed in, this method owns one and commits or rolls it back
            ' itself. With a caller's transaction it does neither, and the caller decides the
            ' outcome.
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            ComandoInsert.Transaction = tran
            ComandoInsert.Connection = _Conexion
            Try
                ComandoInsert.CommandText = "INSERT INTO banco_conciliacion (libro_diario_id,banco_conciliado,observaciones,usuario_id) VALUES (?libro_diario_id,?banco_conciliado,?observaciones,?usuario_id)"
                Parametro = ComandoInsert.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                Parametro.Value = libro_diario_id
                Parametro = ComandoInsert.Parameters.Add("?banco_conciliado", MySqlDbType.Datetime, 0)
                ' The sentinel date, an empty observaciones and a usuario_id of 0 are written as
                ' NULL. This mirrors how CargarFila reads them, so a save followed by a load
                ' returns the same values.
                If (banco_conciliado = "1900-01-01 00:00:00") Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = banco_conciliado
                End If
                Parametro = ComandoInsert.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If (observaciones = "") Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = observaciones
                End If
                Parametro = ComandoInsert.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If (usuario_id = 0) Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = usuario_id
                End If
                ComandoInsert.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                ' The rollback runs before the rethrow. Callers receive a plain Exception carrying
                ' only the original message, not the driver's exception type.
                Throw New Exception(ex.Message)
            End Try
            ' The key is not generated by the server: only a positive id replaces it.
            If ComandoInsert.LastInsertedId > 0 Then libro_diario_id = ComandoInsert.LastInsertedId
            ' The return value is LastInsertedId as reported by the command, whether or not it
            ' replaced libro_diario_id.
            Return ComandoInsert.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' The row is matched on libro_diario_id, and the other three columns are overwritten. The same
    ''' NULL mapping as in Insert applies to them.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comando As New MySqlCommand
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comando.Transaction = tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "UPDATE banco_conciliacion SET banco_conciliado=?banco_conciliado,observaciones=?observaciones,usuario_id=?usuario_id WHERE libro_diario_id=?libro_diario_id"
                Parametro = Comando.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                Parametro.Value = libro_diario_id

                Parametro = Comando.Parameters.Add("?banco_conciliado", MySqlDbType.Datetime, 0)
                If (banco_conciliado = "1900-01-01 00:00:00") Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = banco_conciliado
                End If

                Parametro = Comando.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If (observaciones = "") Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = observaciones
                End If

                Parametro = Comando.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If (usuario_id = 0) Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = usuario_id
                End If

                Comando.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurs; the affected-row count from
            ' ExecuteNonQuery is not checked. So an id with no matching row still yields True.
            Return True
        End Using
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using ComandoInsert As New MySqlCommand
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            ComandoInsert.Transaction = tran
            ComandoInsert.Connection = _Conexion
            Try
                ComandoInsert.CommandText = "INSERT INTO banco_conciliacion (libro_diario_id,banco_conciliado,observaciones,usuario_id) VALUES (?libro_diario_id,?banco_conciliado,?observaciones,?usuario_id)" & vbCrLf
                ' When a row with this libro_diario_id already exists, the duplicate-key branch
                ' overwrites its three data columns instead of failing. One call therefore covers
                ' both the first save and later edits.
                ComandoInsert.CommandText += " ON DUPLICATE KEY UPDATE banco_conciliado=?banco_conciliado,observaciones=?observaciones,usuario_id=?usuario_id"
                Parametro = ComandoInsert.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                Parametro.Value = libro_diario_id

                Parametro = ComandoInsert.Parameters.Add("?banco_conciliado", MySqlDbType.Datetime, 0)
                If (banco_conciliado = "1900-01-01 00:00:00") Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = banco_conciliado
                End If

                Parametro = ComandoInsert.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If (observaciones = "") Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = observaciones
                End If

                Parametro = ComandoInsert.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If (usuario_id = 0) Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = usuario_id
                End If

                ComandoInsert.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' libro_diario_id is replaced only when the reported id is positive. Otherwise the
            ' value set by the caller stays.
            If (ComandoInsert.LastInsertedId > 0) Then
                libro_diario_id = ComandoInsert.LastInsertedId
            End If
            Return ComandoInsert.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' The delete uses only libro_diario_id. It follows the same transaction ownership as the other
    ''' writes and returns True even when no row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comando As New MySqlCommand
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comando.Transaction = tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "DELETE FROM banco_conciliacion WHERE libro_diario_id=?libro_diario_id"
                Comando.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
                Comando.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Reading this property triggers the lazy load of Libro_diario. It then walks every proceso in
    ''' that entry's Proceso.lstProceso.
    ''' </summary>
    Public ReadOnly Property v_ajuste() As Decimal
        Get
            Dim monto As Decimal = 0
            For Each proc As proceso In Libro_diario.Proceso.lstProceso
                ' Within each proceso, only journal lines on the same cuenta_id as the linked
                ' entry count, each adding debe minus haber. Example: lines with debe 100 / haber
                ' 0 and debe 0 / haber 30 on that account add 70, and lines on other accounts add
                ' nothing.
                monto += proc.lst_libro_diario.FindAll(Function(x)
                                                           Return x.cuenta_id = Libro_diario.cuenta_id
                                                       End Function).Sum(Function(x)
                                                                             Return x.debe - x.haber
                                                                         End Function)
            Next
            Return monto
        End Get
    End Property

    ''' <summary>
    ''' The result lists conciliations whose journal entry belongs to the given account, falls
    ''' within the date range and belongs to one of the session company's branches.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional cuenta_id As Integer = 0) As List(Of banco_conciliacion)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of banco_conciliacion)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_conciliacion b" & vbCrLf
            Comando.CommandText += " JOIN libro_diario l ON l.id=b.libro_diario_id" & vbCrLf
            Comando.CommandText += " JOIN cuenta c on l.cuenta_id=c.id" & vbCrLf
            ' The account filter is always applied, so the default cuenta_id of 0 is compared
            ' as-is.
            Comando.CommandText += " WHERE l.cuenta_id = ?cuenta_id"
            Comando.Parameters.AddWithValue("?cuenta_id", cuenta_id)
            ' BETWEEN is inclusive at both ends, and DATE() drops the time of vencimiento.
            ' Example: desde 2/1 and hasta 2/28 at 15:00 become the whole days 2/1 to 2/28,
            ' because desde.Date and hasta.Date drop the time as well.
            Comando.CommandText += " AND DATE(l.vencimiento) BETWEEN ?desde AND ?hasta "
            ' The branch ids come from the session company as text and are spliced directly into
            ' the IN list rather than bound as a parameter.
            Comando.CommandText += " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
            Comando.Parameters.AddWithValue("?desde", desde.Date)
            Comando.Parameters.AddWithValue("?hasta", hasta.Date)

            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    Public Shared Function FillListByLibroDiarioIds(LibroDiarioIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of banco_conciliacion)
            ' An empty id list returns an empty result without querying, which also avoids sending
            ' an invalid "IN ()".
            If (LibroDiarioIds.Count > 0) Then
                Dim Cadena As String = ""
                For Each id As Integer In LibroDiarioIds
                    Cadena &= id & ","
                Next
                ' The trailing comma is cut off. Example: ids {4, 9} build "4,9," and become
                ' "4,9". Repeated ids still return each matching row only once.
                Cadena = Cadena.Remove(Cadena.Length - 1)
                Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_conciliacion b " & vbCrLf
                Comando.CommandText += " WHERE libro_diario_id IN (" & Cadena & ")"
                Comando.Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End If
            Return lst
        End Using
    End Function

End Class
