' Maps rows of the cuenta_digital table to objects and back. The Fill methods run a SELECT over
' the shared CAMPOS column list, load the result into a DataTable and pass each row through
' CargarLista and CargarFila, which turn DBNull into default values (0, empty string, 1900-01-01).
' Insert, Update and InsertUpdate turn those same defaults back into NULL parameters, so reading
' and writing must agree on them. Each write method opens the connection if it is closed, then
' either joins a transaction the caller passes in or runs its own, which it commits or rolls back.
' The related cuenta and entidad records load lazily through the session connection the first time
' they are read.
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports modFunciones

Public Class cuenta_digital
    Public Property id As Integer = 0
    ''' <summary>
    ''' The date 1900-01-01 means "no date": CargarFila sets it when the column is NULL, and every
    ''' write method sends NULL when it sees this value.
    ''' </summary>
    Public Property fecha_alta As Date = CDate("1900-01-01 00:00:00")
    Public Property usuario As String = ""
    Public Property numero_cuenta As String = ""
    Public Property cuenta_id As Integer = 0
    Public Property entidad_id As Integer = 0
    Public Property url As String = ""

    ''' <summary>
    ''' No database column backs this value and no query method here sets it; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Cuenta As cuenta
    Public Property Cuenta As cuenta
        Get
            ' The first Get creates an empty cuenta and caches it, so later changes to cuenta_id
            ' do not reload it unless Nothing is assigned through the setter first.
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta()
                ' A record is fetched only for a positive cuenta_id; with 0 the caller gets a
                ' blank cuenta rather than Nothing.
                If _cuenta_id > 0 Then _Cuenta.FillBycuenta(_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property

    Private _Entidad As entidad
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad()
                ' Same lazy rule as Cuenta: load once by entidad_id when it is positive, otherwise
                ' return a blank entidad, and keep the cached object afterwards.
                If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _lstPagoDigital As List(Of pago_digital)
    Public Property lstPagoDigital As List(Of pago_digital)
        Get
            ' No method in this class loads this list from the database; it starts empty and holds
            ' whatever callers add.
            If _lstPagoDigital Is Nothing Then _lstPagoDigital = New List(Of pago_digital)
            Return _lstPagoDigital
        End Get
        Set(value As List(Of pago_digital))
            _lstPagoDigital = value
        End Set
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Every column carries the alias c, so each SELECT built from this must name the table
            ' as "cuenta_digital c". The DataRow columns still come back unprefixed, as CargarFila
            ' reads them.
            Return "c.id,c.fecha_alta,c.usuario,c.numero_cuenta,c.cuenta_id,c.entidad_id,c.url"
        End Get
    End Property

    ''' <summary>
    ''' Only the scalar fields and EstadoFila are copied. The cached Cuenta, Entidad and
    ''' lstPagoDigital are not, so the copy loads its own related objects from the copied ids when
    ''' they are first read.
    ''' </summary>
    Public Function Clone() As cuenta_digital
        Dim copia As New cuenta_digital()
        copia.id = id
        copia.fecha_alta = fecha_alta
        copia.usuario = usuario
        copia.numero_cuenta = numero_cuenta
        copia.cuenta_id = cuenta_id
        copia.entidad_id = entidad_id
        copia.url = url
        copia.EstadoFila = EstadoFila

        Return copia
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cuenta_digital)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of cuenta_digital)
            ' There is no WHERE or ORDER BY, so every row comes back in the order the server
            ' returns them.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM cuenta_digital c"
            Comm.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cuenta_digital)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of cuenta_digital)
            ' The line break only keeps the SQL readable; the WHERE clause is appended on the next
            ' line.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM cuenta_digital c" & vbCrLf
            Comm.CommandText &= "WHERE cuenta_id = ?cuenta_id"
            Comm.Parameters.AddWithValue("?cuenta_id", cuenta_id)
            Comm.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cuenta_digital)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of cuenta_digital)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM cuenta_digital c" & vbCrLf
            Comm.CommandText &= "WHERE entidad_id = ?entidad_id"
            Comm.Parameters.AddWithValue("?entidad_id", entidad_id)
            Comm.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty table leaves Lista unchanged. Otherwise one new object is appended per row, in
    ''' table order, after anything Lista already holds.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cuenta_digital))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New cuenta_digital()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull before conversion, and the fallback equals the property's
    ''' initial value. A NULL usuario becomes "", and a later Update writes NULL back for it.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cuenta_digital)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("fecha_alta") IsNot DBNull.Value Then
            ' The date goes through its text form and DateTime.Parse instead of a direct cast.
            O.fecha_alta = DateTime.Parse(Fila("fecha_alta").ToString)
        Else
            O.fecha_alta = CDate("1900-01-01 00:00:00")
        End If
        If Fila("usuario") IsNot DBNull.Value Then
            O.usuario = CStr(Fila("usuario"))
        Else
            O.usuario = ""
        End If
        If Fila("numero_cuenta") IsNot DBNull.Value Then
            O.numero_cuenta = CStr(Fila("numero_cuenta"))
        Else
            O.numero_cuenta = ""
        End If
        If Fila("cuenta_id") IsNot DBNull.Value Then
            O.cuenta_id = CInt(Fila("cuenta_id"))
        Else
            O.cuenta_id = 0
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila("entidad_id"))
        Else
            O.entidad_id = 0
        End If
        If Fila("url") IsNot DBNull.Value Then
            O.url = CStr(Fila("url"))
        Else
            O.url = ""
        End If
    End Sub

    ''' <summary>
    ''' The row is loaded into this instance. When no row matches, every field keeps its current
    ''' value, so callers detect a miss by checking id themselves.
    ''' </summary>
    Public Sub FillBycuenta_digital(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM cuenta_digital c WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Adapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' id is not sent; the server generates it. The method stores the new key in id and also
    ''' returns it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Retorno As Integer
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            ' The connection is opened here if needed and is not closed afterwards, so the caller
            ' still owns it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Ownership of the transaction: with no _tran, this method begins, commits and rolls
            ' back its own. With a _tran, commit and rollback are left entirely to the caller.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO cuenta_digital (fecha_alta,usuario,numero_cuenta,cuenta_id,entidad_id,url) " &
                        "VALUES (?fecha_alta,?usuario,?numero_cuenta,?cuenta_id,?entidad_id,?url)"
                Parameter = Comm.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                ' The "no date" default goes out as NULL, matching what CargarFila produces for a
                ' NULL date.
                If fecha_alta = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = fecha_alta
                End If
                Parameter = Comm.Parameters.Add("?usuario", MySqlDbType.VarChar, 30)
                ' An empty string goes out as NULL. Reading that row again gives "" back, so the
                ' value round-trips.
                If usuario = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = usuario
                End If
                Parameter = Comm.Parameters.Add("?numero_cuenta", MySqlDbType.VarChar, 30)
                If numero_cuenta = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = numero_cuenta
                End If
                ' Unlike the text fields, the two foreign keys are always sent as given, so 0 is
                ' written as 0, not as NULL.
                Parameter = Comm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                Parameter.Value = cuenta_id
                Parameter = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Parameter.Value = entidad_id
                Parameter = Comm.Parameters.Add("?url", MySqlDbType.VarChar, 250)
                If url = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = url
                End If
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                ' The rollback runs only for a transaction this call began; a caller's transaction
                ' is left for the caller to resolve.
                If _tran Is Nothing Then Tran.Rollback()
                ' Callers receive a plain Exception carrying only the message text of the original
                ' error.
                Throw New Exception(ex.Message)
            End Try
            ' The command still holds the auto-increment value from its INSERT after the commit.
            ' For example, if the server assigns 42, both id and the return value become 42.
            Me.id = CInt(Comm.LastInsertedId)
            Retorno = CInt(Comm.LastInsertedId)
        End Using
        Return Retorno
    End Function

    ''' <summary>
    ''' The row is matched by id. True is returned whenever no exception occurs, even when no row
    ''' has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE cuenta_digital SET fecha_alta=?fecha_alta,usuario=?usuario,numero_cuenta=?numero_cuenta,cuenta_id=?cuenta_id,entidad_id=?entidad_id," &
                        "url=?url" &
                        " WHERE id=?id"
                ' Parameters are matched to placeholders by name, so adding ?id first does not
                ' conflict with its position at the end of the SQL.
                Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parameter.Value = id
                Parameter = Comm.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                If fecha_alta = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = fecha_alta
                End If
                Parameter = Comm.Parameters.Add("?usuario", MySqlDbType.VarChar, 30)
                If usuario = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = usuario
                End If
                Parameter = Comm.Parameters.Add("?numero_cuenta", MySqlDbType.VarChar, 30)
                If numero_cuenta = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = numero_cuenta
                End If
                Parameter = Comm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                Parameter.Value = cuenta_id
                Parameter = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Parameter.Value = entidad_id
                Parameter = Comm.Parameters.Add("?url", MySqlDbType.VarChar, 250)
                If url = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = url
                End If
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return True
    End Function

    ''' <summary>
    ''' This is an upsert on the primary key. An id of 0 is sent as NULL so the server assigns a new
    ''' key; a nonzero id inserts that row or, if it exists, overwrites its other columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Retorno As Integer
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                ' The UPDATE part reuses the same named placeholders, so each value is bound once
                ' and serves both branches.
                Comm.CommandText = "INSERT INTO cuenta_digital (id,fecha_alta,usuario,numero_cuenta,cuenta_id,entidad_id,url) VALUES (?id,?fecha_alta,?usuario,?numero_cuenta,?cuenta_id,?entidad_id,?url)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE fecha_alta=?fecha_alta,usuario=?usuario,numero_cuenta=?numero_cuenta,cuenta_id=?cuenta_id,entidad_id=?entidad_id,url=?url"
                Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' Sending NULL instead of 0 for the key lets the auto-increment produce a new id.
                If id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = id
                End If
                Parameter = Comm.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                If fecha_alta = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = fecha_alta
                End If
                Parameter = Comm.Parameters.Add("?usuario", MySqlDbType.VarChar, 30)
                If usuario = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = usuario
                End If
                Parameter = Comm.Parameters.Add("?numero_cuenta", MySqlDbType.VarChar, 30)
                If numero_cuenta = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = numero_cuenta
                End If
                Parameter = Comm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                Parameter.Value = cuenta_id
                Parameter = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Parameter.Value = entidad_id
                Parameter = Comm.Parameters.Add("?url", MySqlDbType.VarChar, 250)
                If url = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = url
                End If
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the server reports a positive value. For example, with
            ' id 0 and a server-assigned 57, id becomes 57 and 57 is returned. When the reported
            ' value is 0, id keeps its old value, but 0 is still returned.
            If Comm.LastInsertedId > 0 Then
                Me.id = CInt(Comm.LastInsertedId)
            End If
            Retorno = CInt(Comm.LastInsertedId)
        End Using
        Return Retorno
    End Function

    ''' <summary>
    ''' The row is deleted by id. True is returned whenever no exception occurs, whether or not a
    ''' row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM cuenta_digital WHERE id=?id"
                ' The key is bound as an unsigned integer, the same way Update binds it.
                Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return True
    End Function

    Public ReadOnly Property v_cuenta As String
        Get
            ' Reading this can query the database, because Cuenta loads itself on first access.
            Return Cuenta.descripcion
        End Get
    End Property
    Public ReadOnly Property v_entidad As String
        Get
            ' The same applies here: the first read triggers the lazy load of Entidad through the
            ' session connection.
            Return Entidad.vAyN
        End Get
    End Property
    Public ReadOnly Property v_Descripcion As String
        Get
            Dim dato As String = usuario
            ' The account number is appended in parentheses only when it has visible text. For
            ' example, usuario "abc" with numero_cuenta "123" gives "abc (123)", while a blank or
            ' whitespace-only number gives just "abc".
            If Not String.IsNullOrWhiteSpace(numero_cuenta) Then dato &= " (" & numero_cuenta & ")"
            Return dato
        End Get
    End Property


End Class
