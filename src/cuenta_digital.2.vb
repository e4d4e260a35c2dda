' Maps rows of the cuenta_digital table to objects and writes them back through MySQL commands.
' The shared Fill methods run a SELECT over the CAMPOS column list, fill a DataTable and pass it
' to CargarLista, which builds one object per row through CargarFila. FillBycuenta_digital reuses
' CargarFila to load the current instance in place. Insert, Update, InsertUpdate and Delete each
' open the connection if it is closed, run inside either the caller's transaction or one of their
' own, and turn the in-memory placeholders (the 1900-01-01 date and empty strings) into database
' NULLs. CargarFila turns those NULLs back into the same placeholders, and the related cuenta and
' entidad objects are loaded lazily through the session connection.
Imports MySql.Data.MySqlClient
Imports modEntidades
Imports modFunciones

Public Class cuenta_digital
#Region "Atributos"
    Private _id As Integer
    Private _fecha_alta As DateTime
    Private _usuario As String
    Private _numero_cuenta As String
    Private _cuenta_id As Integer
    Private _entidad_id As Integer
    Private _url As String
    ''' <summary>
    ''' Row-state marker that Clone copies; the loading and saving methods here neither set nor read
    ''' it, and the constructor leaves it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' _Cuenta and _Entidad cache the related objects once their getters have built them; Nothing
    ''' means they have not been loaded yet.
    ''' </summary>
    Private _Cuenta As cuenta
    Private _Entidad As entidad
    Private _lstPagoDigital As List(Of pago_digital)
#End Region
#Region "Propiedades"
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property fecha_alta As DateTime
        Get
            Return _fecha_alta
        End Get
        Set(ByVal value As DateTime)
            _fecha_alta = value
        End Set
    End Property
    Public Property usuario As String
        Get
            Return _usuario
        End Get
        Set(ByVal value As String)
            _usuario = value
        End Set
    End Property
    Public Property numero_cuenta As String
        Get
            Return _numero_cuenta
        End Get
        Set(ByVal value As String)
            _numero_cuenta = value
        End Set
    End Property
    Public Property cuenta_id As Integer
        Get
            Return _cuenta_id
        End Get
        Set(ByVal value As Integer)
            _cuenta_id = value
        End Set
    End Property
    Public Property entidad_id As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property
    Public Property url As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Loads only on the first read. If cuenta_id is 0 or less, the result is an empty cuenta and
    ''' no database call is made. Because the object is cached, changing cuenta_id afterwards does
    ''' not reload it; assign Nothing first to force a new load for the new id.
    ''' </summary>
    Public Property Cuenta As cuenta
        Get
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If Me._cuenta_id > 0 Then Me._Cuenta.FillBycuenta(Me._cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cuenta
        End Get
        Set(ByVal value As cuenta)
            _Cuenta = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy, cached load as Cuenta, keyed on entidad_id and using the session connection; an
    ''' id of 0 or less gives an empty entidad.
    ''' </summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If Me._entidad_id > 0 Then Me._Entidad.FillByEntidad(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property
    ''' <summary>
    ''' Created empty on demand so callers can add to it without a null check; nothing in this class
    ''' fills or saves it.
    ''' </summary>
    Public Property lstPagoDigital As List(Of pago_digital)
        Get
            If _lstPagoDigital Is Nothing Then _lstPagoDigital = New List(Of pago_digital)
            Return _lstPagoDigital
        End Get
        Set(ByVal value As List(Of pago_digital))
            _lstPagoDigital = value
        End Set
    End Property
    ''' <summary>
    ''' Columns are qualified with the alias c, so every SELECT that uses this list must name the
    ''' table as cuenta_digital c. CargarFila reads exactly these column names from each row.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fecha_alta,c.usuario,c.numero_cuenta,c.cuenta_id,c.entidad_id,c.url"
        End Get
    End Property
#End Region
#Region "Constructores"
    ''' <summary>
    ''' Sets the placeholders that mean no value. The 1900-01-01 date and empty strings are sent as
    ''' NULL by the write methods, and an id of 0 marks an object not yet stored, which InsertUpdate
    ''' turns into a plain insert.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.fecha_alta = "1900-01-01 00:00:00"
        Me.usuario = ""
        Me.numero_cuenta = ""
        Me.cuenta_id = 0
        Me.entidad_id = 0
        Me.url = ""
    End Sub
    ''' <summary>
    ''' Copies the stored columns and EstadoFila but not the cached Cuenta, Entidad or payment list.
    ''' The copy therefore loads its own related objects on first access.
    ''' </summary>
    Public Function Clone() As cuenta_digital
        Dim res As New cuenta_digital
        With res
            .id = Me.id
            .fecha_alta = Me.fecha_alta
            .usuario = Me.usuario
            .numero_cuenta = Me.numero_cuenta
            .cuenta_id = Me.cuenta_id
            .entidad_id = Me.entidad_id
            .url = Me.url
            .EstadoFila = Me.EstadoFila
        End With
        Return res
    End Function
#End Region
#Region "Metodos Generador"

    ''' <summary>
    ''' Returns every row of the table; an empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cuenta_digital)
        Using Comm As New MySqlCommand
            Dim _Lista As New List(Of cuenta_digital)
            With Comm
                .CommandText = "SELECT " & cuenta_digital.CAMPOS & " FROM cuenta_digital c"
                .Connection = _Conexion
                Dim dap As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                cuenta_digital.CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' The filter value is bound as a parameter instead of being concatenated into the SQL, and
    ''' vbCrLf separates the FROM clause from the WHERE clause. Returns an empty list when no row
    ''' matches.
    ''' </summary>
    Public Shared Function FillListByCuenta(cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cuenta_digital)
        Using Comm As New MySqlCommand
            Dim _Lista As New List(Of cuenta_digital)
            With Comm
                .CommandText = "SELECT " & cuenta_digital.CAMPOS & " FROM cuenta_digital c" & vbCrLf
                .CommandText &= "WHERE cuenta_id = ?cuenta_id"
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
                Dim dap As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                cuenta_digital.CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Same pattern as FillListByCuenta, filtering on entidad_id instead.
    ''' </summary>
    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cuenta_digital)
        Using Comm As New MySqlCommand
            Dim _Lista As New List(Of cuenta_digital)
            With Comm
                .CommandText = "SELECT " & cuenta_digital.CAMPOS & " FROM cuenta_digital c" & vbCrLf
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim dap As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                cuenta_digital.CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it, so rows accumulate if the same
    ''' list is passed in twice.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cuenta_digital))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New cuenta_digital
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull and mapped to the same placeholder the constructor uses. A
    ''' stored NULL therefore reads back as 0, an empty string or 1900-01-01, and a later Insert or
    ''' Update writes it back as NULL. For example, a row with usuario NULL and numero_cuenta 4501
    ''' gives usuario "" and numero_cuenta "4501".
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cuenta_digital)
        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("fecha_alta") Is DBNull.Value Then
            ' The date is converted to text and read back with DateTime.Parse, so the conversion
            ' depends on the current culture's date format.
            O.fecha_alta = DateTime.Parse(Fila("fecha_alta").ToString)
        Else
            O.fecha_alta = "1900-01-01 00:00:00"
        End If
        If Not Fila("usuario") Is DBNull.Value Then
            O.usuario = Fila("usuario")
        Else
            O.usuario = ""
        End If
        If Not Fila("numero_cuenta") Is DBNull.Value Then
            O.numero_cuenta = Fila("numero_cuenta")
        Else
            O.numero_cuenta = ""
        End If
        If Not Fila("cuenta_id") Is DBNull.Value Then
            O.cuenta_id = Fila("cuenta_id")
        Else
            O.cuenta_id = 0
        End If
        If Not Fila("entidad_id") Is DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
        If Not Fila("url") Is DBNull.Value Then
            O.url = Fila("url")
        Else
            O.url = ""
        End If
    End Sub
    ''' <summary>
    ''' Loads this instance in place. When no row has the given id, the fields keep whatever values
    ''' they held before the call.
    ''' </summary>
    Public Sub FillBycuenta_digital(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & cuenta_digital.CAMPOS & " FROM cuenta_digital c " & _
                "WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim dap As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                ' Only the first row is used; id is the key, so at most one row is expected.
                If Dt.Rows.Count > 0 Then
                    cuenta_digital.CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' When _tran is Nothing, the method starts its own transaction, commits it on success and
    ''' rolls it back on error. When a transaction is passed in, the command only runs inside it and
    ''' the caller decides whether to commit or roll back. The connection is opened if closed but is
    ''' not closed here. The generated key is stored in id and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim ParamBD As MySqlParameter = New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cm As MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            cm.Transaction = tran
            cm.Connection = _Conexion
            Try
                cm.CommandText = "INSERT INTO cuenta_digital (fecha_alta,usuario,numero_cuenta,cuenta_id,entidad_id,url) VALUES (?fecha_alta,?usuario,?numero_cuenta,?cuenta_id,?entidad_id,?url)"
                ' Each optional value is sent as NULL while it still holds its placeholder. A
                ' freshly constructed object therefore inserts NULL for fecha_alta, usuario,
                ' numero_cuenta and url.
                ParamBD = cm.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                If Me.fecha_alta = "1900-01-01 00:00:00" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.fecha_alta
                End If
                ParamBD = cm.Parameters.Add("?usuario", MySqlDbType.VarChar, 30)
                If Me.usuario = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.usuario
                End If
                ParamBD = cm.Parameters.Add("?numero_cuenta", MySqlDbType.VarChar, 30)
                If Me.numero_cuenta = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.numero_cuenta
                End If
                ' The two foreign ids are always sent as numbers, so 0 is stored as 0, not NULL.
                ParamBD = cm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.cuenta_id
                ParamBD = cm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.entidad_id
                ParamBD = cm.Parameters.Add("?url", MySqlDbType.VarChar, 250)
                If Me.url = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.url
                End If

                cm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after the command succeeds, because every failure rethrows above.
            Me.id = cm.LastInsertedId
            Return cm.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id, using the same placeholder-to-NULL
    ''' rules and transaction handling as Insert. Returns True whenever no exception occurs,
    ''' including when no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim ParamBD As MySqlParameter = New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cm As MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            cm.Transaction = tran
            cm.Connection = _Conexion
            Try
                cm.CommandText = "UPDATE cuenta_digital SET fecha_alta=?fecha_alta,usuario=?usuario,numero_cuenta=?numero_cuenta,cuenta_id=?cuenta_id,entidad_id=?entidad_id,url=?url WHERE id=?id"
                ParamBD = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.id

                ParamBD = cm.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                If Me.fecha_alta = "1900-01-01 00:00:00" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.fecha_alta
                End If
                ParamBD = cm.Parameters.Add("?usuario", MySqlDbType.VarChar, 30)
                If Me.usuario = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.usuario
                End If
                ParamBD = cm.Parameters.Add("?numero_cuenta", MySqlDbType.VarChar, 30)
                If Me.numero_cuenta = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.numero_cuenta
                End If
                ParamBD = cm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.cuenta_id
                ParamBD = cm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.entidad_id
                ParamBD = cm.Parameters.Add("?url", MySqlDbType.VarChar, 250)
                If Me.url = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.url
                End If

                cm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts with an explicit key and, when that key already exists, overwrites the other columns
    ''' instead. Transaction handling matches Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim ParamBD As MySqlParameter = New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cm As MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            cm.Transaction = tran
            cm.Connection = _Conexion
            Try
                cm.CommandText = "INSERT INTO cuenta_digital (id,fecha_alta,usuario,numero_cuenta,cuenta_id,entidad_id,url) VALUES (?id,?fecha_alta,?usuario,?numero_cuenta,?cuenta_id,?entidad_id,?url)" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE fecha_alta=?fecha_alta,usuario=?usuario,numero_cuenta=?numero_cuenta,cuenta_id=?cuenta_id,entidad_id=?entidad_id,url=?url"
                ParamBD = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL so the database assigns a new key and the statement
                ' acts as a plain insert. For example, a new object with id 0 gets a fresh key,
                ' while an object loaded with id 7 updates row 7.
                If Me.id = 0 Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.id
                End If

                ParamBD = cm.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                If Me.fecha_alta = "1900-01-01 00:00:00" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.fecha_alta
                End If
                ParamBD = cm.Parameters.Add("?usuario", MySqlDbType.VarChar, 30)
                If Me.usuario = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.usuario
                End If
                ParamBD = cm.Parameters.Add("?numero_cuenta", MySqlDbType.VarChar, 30)
                If Me.numero_cuenta = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.numero_cuenta
                End If
                ParamBD = cm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.cuenta_id
                ParamBD = cm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.entidad_id
                ParamBD = cm.Parameters.Add("?url", MySqlDbType.VarChar, 250)
                If Me.url = "" Then
                    ParamBD.Value = DBNull.Value
                Else
                    ParamBD.Value = Me.url
                End If

                cm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is copied only when the driver reports a value above zero; otherwise the existing
            ' id is kept.
            If cm.LastInsertedId > 0 Then Me.id = cm.LastInsertedId
            Return cm.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching id, with the same transaction handling as Insert. The object keeps
    ''' all its values, id included, and the method returns True even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim ParamBD As MySqlParameter = New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cm As MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            cm.Transaction = tran
            cm.Connection = _Conexion
            Try
                cm.CommandText = "DELETE FROM cuenta_digital WHERE id=?id"
                ParamBD = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ParamBD.Value = Me.id
                cm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region
#Region "Propiedades de la vista"

    ''' <summary>
    ''' Reading this triggers the lazy load of Cuenta, which queries the database on first access
    ''' when cuenta_id is above 0.
    ''' </summary>
    Public ReadOnly Property v_cuenta As String
        Get
            Return Me.Cuenta.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Likewise triggers the lazy load of Entidad on first access.
    ''' </summary>
    Public ReadOnly Property v_entidad As String
        Get
            Return Me.Entidad.vAyN
        End Get
    End Property

    ''' <summary>
    ''' Builds a label from usuario and adds numero_cuenta in brackets only when it has non-blank
    ''' text. For example, usuario "caja" with numero_cuenta "4501" gives "caja (4501)", while a
    ''' blank or whitespace-only numero_cuenta gives just "caja".
    ''' </summary>
    Public ReadOnly Property v_Descripcion() As String
        Get
            Dim cadena As String
            cadena = Me.usuario
            If Not String.IsNullOrWhiteSpace(Me.numero_cuenta) Then cadena += " (" + Me.numero_cuenta + ")"
            Return cadena
        End Get
    End Property
#End Region

End Class
