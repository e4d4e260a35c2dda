''' <summary>
''' Represents a bank branch stored in the banco_sucursal table, layered on an inherited entidad
''' record whose id is the same as banco_sucursal_id. The shared Fill methods run a SELECT that
''' joins banco_sucursal to entidad on that id and load the result into a DataTable. Each row then
''' goes through CargarLista and CargarFila, which copy both the branch columns and the entidad
''' columns onto objects. Insert, Update, InsertUpdate and Delete take a MySQL connection and an
''' optional outer transaction; when no transaction is passed, they open, commit or roll back their
''' own. Banco, Entidad and lst_BancoSucursalCuenta load on first read and stay cached until they
''' are set again or cleared by Refresh.
''' </summary>
Public Class banco_sucursal
    Inherits entidad

    Private _banco_sucursal_id As Integer
    Private _numero As Integer
    Private _banco_id As Integer
    ''' <summary>
    ''' Clone copies EstadoFila, but no query in this class reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char


    Public Property banco_sucursal_id As Integer
        Get
            Return Me._banco_sucursal_id
        End Get
        Set(ByVal Value As Integer)
            Me._banco_sucursal_id = Value
        End Set
    End Property
    Public Property numero As Integer
        Get
            Return Me._numero
        End Get
        Set(ByVal Value As Integer)
            Me._numero = Value
        End Set
    End Property
    Public Property banco_id As Integer
        Get
            Return Me._banco_id
        End Get
        Set(ByVal Value As Integer)
            Me._banco_id = Value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property

    Private _Banco As banco
    ''' <summary>
    ''' On first read this builds an empty banco, then swaps in the entry from
    ''' ClsEnumerados.Instancia.lst_Banco whose id equals banco_id. A banco_id of 0, or an id
    ''' missing from that list, leaves a blank banco rather than Nothing. The result is cached, so
    ''' changing banco_id later has no effect until the property is set to Nothing.
    ''' </summary>
    Public Property Banco As banco
        Get
            If _Banco Is Nothing Then
                _Banco = New banco
                If banco_id > 0 Then
                    Dim b As banco = ClsEnumerados.Instancia.lst_Banco.Find(Function(x) x.id = banco_id)
                    If b IsNot Nothing Then _Banco = b
                End If
            End If
            Return _Banco
        End Get
        Set(value As banco)
            _Banco = value
        End Set
    End Property

    Private _Entidad As entidad
    ''' <summary>
    ''' On first read this loads the entidad keyed by banco_sucursal_id through the session
    ''' connection, not any connection passed to this object, and then caches it.
    ''' </summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                _Entidad.FillByEntidad(banco_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property


    Private _lst_BancoSucursalCuenta As List(Of banco_sucursal_cuenta)

    ''' <summary>
    ''' On first read this loads the branch's accounts via
    ''' banco_sucursal_cuenta.FillListByBanco_sucursal and caches the list. Accounts added in the
    ''' database afterwards are not seen until the property is reset to Nothing, which Refresh does.
    ''' </summary>
    Property lst_BancoSucursalCuenta As List(Of banco_sucursal_cuenta)
        Get
            If _lst_BancoSucursalCuenta Is Nothing Then
                _lst_BancoSucursalCuenta = banco_sucursal_cuenta.FillListByBanco_sucursal(banco_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_BancoSucursalCuenta
        End Get
        Set(value As List(Of banco_sucursal_cuenta))
            _lst_BancoSucursalCuenta = value
        End Set
    End Property

    ''' <summary>
    ''' A banco_sucursal_id of 0 is what InsertUpdate treats as having no key yet, so a new object
    ''' starts in that state.
    ''' </summary>
    Sub New()
        Me.banco_sucursal_id = 0
        Me.numero = 0
        Me.banco_id = 0
    End Sub


    ''' <summary>
    ''' Appends to the caller's list rather than replacing it; an empty table leaves the list as it
    ''' was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_sucursal))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New banco_sucursal
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes only the three branch columns, using the key already held in banco_sucursal_id; no
    ''' entidad columns are written here. The Fill methods use an inner JOIN, so they return this
    ''' branch only when an entidad row with the same id exists.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Comando As New MySql.Data.MySqlClient.MySqlCommand, _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim insertTran As MySql.Data.MySqlClient.MySqlTransaction

        Try
            ' The connection is opened if needed but never closed here, so the caller remains
            ' responsible for it.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' The method owns the transaction only when none is passed in; with an outer
            ' transaction, committing or rolling back is left to the caller.
            If _tran Is Nothing Then
                insertTran = _Conexion.BeginTransaction()
            Else
                insertTran = _tran
            End If

            _Comando.Transaction = insertTran
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "INSERT INTO banco_sucursal (banco_sucursal_id,numero,banco_id) VALUES (?banco_sucursal_id,?numero,?banco_id)"
                _Comando.Parameters.Add("?banco_sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.banco_sucursal_id
                _Comando.Parameters.Add("?numero", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.numero
                _Comando.Parameters.Add("?banco_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.banco_id

                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    insertTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    insertTran.Rollback()
                End If
                ' Rethrowing as a plain Exception keeps only the message, so callers lose the
                ' original exception type and stack trace.
                Throw New Exception(ex.Message)
            End Try
            ' The return value comes from the lazy Entidad property, which on first access runs a
            ' separate query on the session connection keyed by banco_sucursal_id.
            Return Me.Entidad.id
        Finally
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Matches the row by banco_sucursal_id and returns True whenever no exception occurs, because
    ''' the affected-row count is never checked; an id with no matching row still yields True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Comando As New MySql.Data.MySqlClient.MySqlCommand, _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim insertTran As MySql.Data.MySqlClient.MySqlTransaction

        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                insertTran = _Conexion.BeginTransaction()
            Else
                insertTran = _tran
            End If

            _Comando.Transaction = insertTran
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "UPDATE banco_sucursal SET numero=?numero,banco_id=?banco_id WHERE banco_sucursal_id=?banco_sucursal_id"
                _Comando.Parameters.Add("?banco_sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.banco_sucursal_id
                _Comando.Parameters.Add("?numero", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.numero
                _Comando.Parameters.Add("?banco_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.banco_id

                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then insertTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then insertTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This is an upsert that also writes the inherited nombre into banco_sucursal. When the key
    ''' already exists, ON DUPLICATE KEY UPDATE overwrites numero, nombre and banco_id on that row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Comando As New MySql.Data.MySqlClient.MySqlCommand, _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim insertTran As MySql.Data.MySqlClient.MySqlTransaction

        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                insertTran = _Conexion.BeginTransaction()
            Else
                insertTran = _tran
            End If

            _Comando.Transaction = insertTran
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "INSERT INTO banco_sucursal (banco_sucursal_id,numero,nombre,banco_id) VALUES (?banco_sucursal_id,?numero,?nombre,?banco_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE numero=?numero,nombre=?nombre,banco_id=?banco_id"
                _Parameter = _Comando.Parameters.Add("?banco_sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                ' A zero id is sent as NULL instead of 0, so the INSERT carries no explicit key.
                ' Any other value inserts with that key, or updates the existing row that has it.
                If Me.banco_sucursal_id = 0 Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.banco_sucursal_id
                _Parameter = _Comando.Parameters.Add("?numero", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Parameter.Value = Me.numero
                _Parameter = _Comando.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                _Parameter.Value = Me.nombre
                _Parameter = _Comando.Parameters.Add("?banco_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Parameter.Value = Me.banco_id

                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then insertTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then insertTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The object's id changes only when LastInsertedId is positive; otherwise it keeps its
            ' current id. Either way, LastInsertedId is what the method returns, so the caller can
            ' get 0 back while the object still holds a non-zero id.
            If _Comando.LastInsertedId > 0 Then Me.banco_sucursal_id = CInt(_Comando.LastInsertedId)
            Return CInt(_Comando.LastInsertedId)
        Finally
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes only the banco_sucursal row; the matching entidad row is not touched. Like Update,
    ''' it returns True without checking how many rows were deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Comando As New MySql.Data.MySqlClient.MySqlCommand, _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim insertTran As MySql.Data.MySqlClient.MySqlTransaction

        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                insertTran = _Conexion.BeginTransaction()
            Else
                insertTran = _tran
            End If

            _Comando.Transaction = insertTran
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "DELETE FROM banco_sucursal WHERE banco_sucursal_id=?banco_sucursal_id"
                _Comando.Parameters.Add("?banco_sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.banco_sucursal_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then insertTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then insertTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Both conditions are evaluated, and the text appears when either holds. For example, numero
    ''' 12 with vAyN "Centro" gives "12 Centro", numero 0 with vAyN "Centro" gives "0 Centro", and
    ''' numero 0 with an empty vAyN gives an empty string.
    ''' </summary>
    Public ReadOnly Property v_Nro_AyN As String
        Get
            If numero > 0 Or vAyN <> "" Then Return numero.ToString & " " & vAyN
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Reading this triggers the lazy Banco lookup. When no bank matches, it returns the nombre of
    ''' the blank banco built there.
    ''' </summary>
    Public ReadOnly Property vBanco As String
        Get
            Return Banco.nombre
        End Get
    End Property

    ''' <summary>
    ''' Every query in this class aliases banco_sucursal as b and joins entidad as e. CargarFila
    ''' reads the columns of both tables by name from the result, so each name in this list must
    ''' appear in it.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return " b.banco_sucursal_id, b.numero, b.banco_id, " & entidad.CAMPOS
        End Get
    End Property

    ''' <summary>
    ''' The id is saved first because the reflection loop also clears banco_sucursal_id. Setting a
    ''' value-type property to Nothing through reflection stores its default, so Integers become 0.
    ''' The loop clears every property with a public setter, including inherited ones and the cached
    ''' Banco, Entidad and account list, so those reload on their next read. If the reload finds no
    ''' row, the object stays cleared with banco_sucursal_id 0.
    ''' </summary>
    Public Sub Refresh()
        Dim idBuscado As Integer = Me.banco_sucursal_id
        Dim propiedades() As System.Reflection.PropertyInfo
        Dim propiedad As System.Reflection.PropertyInfo
        propiedades = Me.GetType.GetProperties()
        For Each propiedad In propiedades
            If propiedad.CanWrite = True Then
                If propiedad.GetSetMethod.IsPublic Then
                    propiedad.SetValue(Me, Nothing, Nothing)
                End If
            End If
        Next
        FillBybanco_sucursal(idBuscado, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Returns every branch that has a matching entidad row; because of the inner JOIN, branches
    ''' without one are left out.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of banco_sucursal)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of banco_sucursal)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b JOIN entidad e ON e.id=b.banco_sucursal_id "
            _Comando.Connection = _Conexion

            Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)

            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same query as FillList, narrowed to branches with the given banco_id. An id with no branches
    ''' returns an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByBanco(banco_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of banco_sucursal)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of banco_sucursal)

            _Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b JOIN entidad e ON e.id=b.banco_sucursal_id " & vbCrLf
            _Comando.CommandText &= "WHERE banco_id = ?banco_id"
            _Comando.Parameters.AddWithValue("?banco_id", banco_id)

            _Comando.Connection = _Conexion

            Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)

            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Fills this instance from the first matching row. When nothing matches, CargarFila is not
    ''' called and every field keeps its previous value.
    ''' </summary>
    Public Sub FillBybanco_sucursal(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand

            _Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b JOIN entidad e ON e.id=b.banco_sucursal_id WHERE b.banco_sucursal_id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)

            Dim adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            adaptador.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    Public Shared Function FillListByFilter(ByRef _conexion As MySql.Data.MySqlClient.MySqlConnection, Optional nombre As String = "") As List(Of banco_sucursal)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of banco_sucursal)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b" & vbCrLf &
                    " JOIN entidad e ON e.id=b.banco_sucursal_id"
                ' The always-true WHERE 1=1 lets the optional filter below be appended with AND,
                ' without tracking whether a WHERE clause already exists.
                .CommandText &= " WHERE 1=1"
                ' The text is wrapped in % for a substring match against nombre or apellido; an
                ' empty nombre adds no condition, so every branch is returned.
                If nombre <> "" Then
                    .CommandText &= " AND e.nombre LIKE ?nombre OR e.apellido LIKE ?nombre"
                    .Parameters.AddWithValue("?nombre", "%" & nombre & "%")
                End If
                .Connection = _conexion

                Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Copies the branch fields, EstadoFila and the listed entidad fields, but not the cached
    ''' Banco, Entidad or account list; the copy loads its own on first read.
    ''' </summary>
    Public Function Clone() As banco_sucursal
        Dim obj As New banco_sucursal
        obj.banco_sucursal_id = Me.banco_sucursal_id
        obj.numero = Me.numero
        obj.banco_id = Me.banco_id

        obj.EstadoFila = Me.EstadoFila

        obj.id = Me.id
        obj.cuil = Me.cuil
        obj.apellido = Me.apellido
        obj.nombre = Me.nombre
        obj.estado_civil = Me.estado_civil
        obj.sexo = Me.sexo
        obj.domicilio = Me.domicilio
        obj.fecha_nacimiento = Me.fecha_nacimiento
        obj.tipo_documento = Me.tipo_documento
        obj.nro_documento = Me.nro_documento
        obj.mail = Me.mail

        obj.observacion = Me.observacion
        obj.iva = Me.iva
        obj.foto = Me.foto
        obj.localidad_id = Me.localidad_id
        obj.baja = Me.baja

        Return obj
    End Function

    ''' <summary>
    ''' A NULL branch column becomes 0, because assigning Nothing to an Integer gives 0. A NULL
    ''' entidad column is skipped instead, so that field keeps whatever value O already held.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_sucursal)
        If Fila("banco_sucursal_id") IsNot DBNull.Value Then O.banco_sucursal_id = CInt(Fila("banco_sucursal_id")) Else O.banco_sucursal_id = Nothing
        If Fila("numero") IsNot DBNull.Value Then O.numero = CInt(Fila("numero")) Else O.numero = Nothing
        If Fila("banco_id") IsNot DBNull.Value Then O.banco_id = CInt(Fila("banco_id")) Else O.banco_id = Nothing

        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id"))
        If Fila("cuil") IsNot DBNull.Value Then O.cuil = CStr(Fila("cuil"))
        If Fila("apellido") IsNot DBNull.Value Then O.apellido = CStr(Fila("apellido"))
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = CStr(Fila("nombre"))
        If Fila("estado_civil") IsNot DBNull.Value Then O.estado_civil = CStr(Fila("estado_civil"))
        If Fila("sexo") IsNot DBNull.Value Then O.sexo = CStr(Fila("sexo"))
        If Fila("domicilio") IsNot DBNull.Value Then O.domicilio = CStr(Fila("domicilio"))
        ' The date is converted to text and parsed back with Date.Parse, which uses the current
        ' culture for both steps.
        If Fila("fecha_nacimiento") IsNot DBNull.Value Then O.fecha_nacimiento = Date.Parse(Fila("fecha_nacimiento").ToString)
        If Fila("tipo_documento") IsNot DBNull.Value Then O.tipo_documento = CStr(Fila("tipo_documento"))
        ' CUInt throws if the stored document number is negative or too large for an unsigned
        ' Integer.
        If Fila("nro_documento") IsNot DBNull.Value Then O.nro_documento = CUInt(Fila("nro_documento"))
        If Fila("mail") IsNot DBNull.Value Then O.mail = CStr(Fila("mail"))

        If Fila("observacion") IsNot DBNull.Value Then O.observacion = CStr(Fila("observacion"))
        If Fila("iva") IsNot DBNull.Value Then O.iva = CStr(Fila("iva"))
        ' DirectCast succeeds only when the column value is already a Byte array; any other type
        ' throws.
        If Fila("foto") IsNot DBNull.Value Then O.foto = DirectCast(Fila("foto"), Byte())
        If Fila("localidad_id") IsNot DBNull.Value Then O.localidad_id = CInt(Fila("localidad_id"))
        If Fila("baja") IsNot DBNull.Value Then O.baja = CBool(Fila("baja"))
    End Sub

End Class
