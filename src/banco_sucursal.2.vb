' Maps a bank branch record, stored in table banco_sucursal and keyed by the same id as its row in
' entidad, to an object that inherits the person/entity fields. Shared Fill methods run SELECTs
' joining both tables and pass each row through CargarLista and CargarFila to build objects.
' Instance methods write the branch row, either in the caller's transaction or in one they open
' and close themselves. The related bank, entity and account list load lazily from session-wide
' singletons on first access and stay cached until they are set back to Nothing, which is what
' Refresh does.
Imports MySql.Data.MySqlClient

Public Class banco_sucursal
    Inherits entidad
#Region "Propiedades"
    Public Property banco_sucursal_id As Integer
    Public Property numero As Integer = 0
    Public Property banco_id As Integer = 0

#Region "Campos extra"
    ''' <summary>
    ''' Row-state marker. Clone copies it, but CargarFila never sets it, so loaded objects keep the
    ''' default Char.
    ''' </summary>
    Dim _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Dim _Banco As banco

    ''' <summary>
    ''' Lazily resolves the bank from the in-memory list in ClsEnumerados rather than the database.
    ''' If banco_id is 0 or no bank matches, a blank banco is cached instead, so callers such as
    ''' vBanco never get Nothing. The cached value is not refreshed when banco_id changes later.
    ''' </summary>
    Public Property Banco() As banco
        Get
            If _Banco Is Nothing Then
                _Banco = New banco
                If banco_id > 0 Then
                    Dim ins As banco = ClsEnumerados.Instancia.lst_Banco.Find(Function(x) x.id = banco_id)
                    If ins IsNot Nothing Then
                        _Banco = ins
                    End If
                End If

            End If
            Return _Banco
        End Get
        Set(ByVal value As banco)

            _Banco = value
        End Set
    End Property

    Dim _Entidad As entidad
    ''' <summary>
    ''' Loads the entity row whose id equals banco_sucursal_id, matching the join e.id =
    ''' b.banco_sucursal_id used by the queries. It uses the session connection and is cached after
    ''' the first read.
    ''' </summary>
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                _Entidad.FillByEntidad(banco_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Dim _lst_BancoSucursalCuenta As List(Of banco_sucursal_cuenta)
    ''' <summary>
    ''' Accounts of this branch, fetched once through banco_sucursal_cuenta.FillListByBanco_sucursal
    ''' with the current banco_sucursal_id. Assigning Nothing forces a reload on next access.
    ''' </summary>
    Public Property lst_BancoSucursalCuenta() As List(Of banco_sucursal_cuenta)
        Get
            If _lst_BancoSucursalCuenta Is Nothing Then
                _lst_BancoSucursalCuenta = New List(Of banco_sucursal_cuenta)
                _lst_BancoSucursalCuenta = banco_sucursal_cuenta.FillListByBanco_sucursal(banco_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_BancoSucursalCuenta
        End Get
        Set(ByVal value As List(Of banco_sucursal_cuenta))

            _lst_BancoSucursalCuenta = value
        End Set
    End Property

#End Region

    Public Sub New()
        banco_sucursal_id = 0
        numero = 0
        banco_id = 0
    End Sub

    ''' <summary>
    ''' Appends one new banco_sucursal per row to the caller's list. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_sucursal))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim P As New banco_sucursal
                CargarFila(Fila, P)
                Lista.Add(P)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Inserts only the branch columns, so the matching entidad row must already exist for the Fill
    ''' queries to find this branch. The returned value is Entidad.id, which reads the entity
    ''' through the lazy Entidad property using banco_sucursal_id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySqlParameter
        Dim IdTransaccion As MySqlTransaction
        Using _Comando As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' When the caller passes a transaction, it owns commit and rollback. Otherwise this
            ' method opens its own transaction and commits or rolls it back here. The same pattern
            ' repeats in Update, InsertUpdate and Delete.
            If _tran Is Nothing Then
                IdTransaccion = _Conexion.BeginTransaction
            Else
                IdTransaccion = _tran
            End If
            _Comando.Transaction = IdTransaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO banco_sucursal (banco_sucursal_id,numero,banco_id)" &
                            " VALUES (?banco_sucursal_id,?numero,?banco_id)"

                _Parametro = _Comando.Parameters.Add("?banco_sucursal_id", MySqlDbType.UInt24, 5) : _Parametro.Value = banco_sucursal_id
                _Parametro = _Comando.Parameters.Add("?numero", MySqlDbType.UInt32, 10) : _Parametro.Value = numero
                _Parametro = _Comando.Parameters.Add("?banco_id", MySqlDbType.UInt32, 10) : _Parametro.Value = banco_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then IdTransaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then IdTransaccion.Rollback()
                ' Rethrown as a plain Exception carrying only the original message.
                Throw New Exception(ex.Message)
            End Try
            Return Entidad.id
        End Using
    End Function

    ''' <summary>
    ''' Rewrites numero and banco_id for the row matching banco_sucursal_id. It returns True
    ''' whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySqlParameter
        Dim IdTransaccion As MySqlTransaction
        Using _Comando As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                IdTransaccion = _Conexion.BeginTransaction
            Else
                IdTransaccion = _tran
            End If
            _Comando.Transaction = IdTransaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE banco_sucursal SET numero=?numero,banco_id=?banco_id" &
                    " WHERE banco_sucursal_id=?banco_sucursal_id"

                _Parametro = _Comando.Parameters.Add("?banco_sucursal_id", MySqlDbType.UInt24, 5) : _Parametro.Value = banco_sucursal_id
                _Parametro = _Comando.Parameters.Add("?numero", MySqlDbType.UInt32, 10) : _Parametro.Value = numero
                _Parametro = _Comando.Parameters.Add("?banco_id", MySqlDbType.UInt32, 10) : _Parametro.Value = banco_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then IdTransaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then IdTransaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert keyed on banco_sucursal_id. An id of 0 is sent as NULL so the database assigns a new
    ''' key. Otherwise an existing row with that key is updated in place.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySqlParameter
        Dim IdTransaccion As MySqlTransaction
        Using _Comando As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                IdTransaccion = _Conexion.BeginTransaction
            Else
                IdTransaccion = _tran
            End If
            _Comando.Transaction = IdTransaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO banco_sucursal (banco_sucursal_id,numero,nombre,banco_id)" &
                    " VALUES (?banco_sucursal_id,?numero,?nombre,?banco_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE numero=?numero,nombre=?nombre,banco_id=?banco_id"
                _Parametro = _Comando.Parameters.Add("?banco_sucursal_id", MySqlDbType.UInt24, 5) : If banco_sucursal_id = 0 Then _Parametro.Value = DBNull.Value Else _Parametro.Value = banco_sucursal_id
                _Parametro = _Comando.Parameters.Add("?numero", MySqlDbType.UInt32, 10) : _Parametro.Value = numero
                _Parametro = _Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 80) : _Parametro.Value = nombre
                _Parametro = _Comando.Parameters.Add("?banco_id", MySqlDbType.UInt32, 10) : _Parametro.Value = banco_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then IdTransaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then IdTransaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The new key is copied back only when positive. If no new key is reported,
            ' banco_sucursal_id keeps its prior value, and the method returns that unreported
            ' value as is.
            If _Comando.LastInsertedId > 0 Then
                banco_sucursal_id = _Comando.LastInsertedId
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes only the banco_sucursal row for this id. The entidad row is not touched here.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySqlParameter
        Dim IdTransaccion As MySqlTransaction
        Using _Comando As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                IdTransaccion = _Conexion.BeginTransaction
            Else
                IdTransaccion = _tran
            End If
            _Comando.Transaction = IdTransaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM banco_sucursal WHERE banco_sucursal_id=?banco_sucursal_id"
                _Parametro = _Comando.Parameters.Add("?banco_sucursal_id", MySqlDbType.UInt24, 5) : _Parametro.Value = banco_sucursal_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then IdTransaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then IdTransaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Combines branch number and name. For example, numero 12 with vAyN "Perez Juan" gives "12
    ''' Perez Juan". Because the test uses Or, numero 0 with a non-empty name still yields a leading
    ''' "0 ". Only when both are empty is "" returned.
    ''' </summary>
    Public ReadOnly Property v_Nro_AyN() As String
        Get
            If numero > 0 Or vAyN <> "" Then
                Return numero.ToString & " " & vAyN
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads through the lazy Banco property, so it returns the blank bank's nombre when no bank is
    ''' resolved.
    ''' </summary>
    Public ReadOnly Property vBanco() As String
        Get
            Return Banco.nombre
        End Get
    End Property
#End Region

#Region "Metodos Generador"
    ''' <summary>
    ''' Column list shared by every SELECT here, prefixed with the branch alias b and followed by
    ''' the inherited entity columns. The queries must alias the tables as b and e to match.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return " b.banco_sucursal_id, b.numero, b.banco_id, " & entidad.CAMPOS
        End Get
    End Property
    ''' <summary>
    ''' Clears every public writable property, including inherited ones and the lazy caches, then
    ''' reloads from the database. The id is captured first because banco_sucursal_id is itself one
    ''' of the cleared properties. If no row is found, the object stays in its cleared state.
    ''' </summary>
    Public Sub Refresh()
        Dim _id As Integer = banco_sucursal_id
        Dim type = Me.GetType
        Dim propiedades() As Reflection.PropertyInfo = type.GetProperties()
        For Each _Propiedad As Reflection.PropertyInfo In propiedades
            If _Propiedad.CanWrite Then
                If _Propiedad.GetSetMethod().IsPublic Then
                    _Propiedad.SetValue(Me, Nothing, Nothing)
                End If
            End If
        Next
        FillBybanco_sucursal(_id, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Returns all branches that have a matching entidad row. The inner join drops branches without
    ''' one.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_sucursal)
        Using Comando As New MySqlCommand
            Dim _Lista As New List(Of banco_sucursal)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b JOIN entidad e ON e.id=b.banco_sucursal_id "
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters by bank id through a bound parameter. An unknown id gives an empty list.
    ''' </summary>
    Public Shared Function FillListByBanco(banco_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_sucursal)
        Using Comando As New MySqlCommand
            Dim _Lista As New List(Of banco_sucursal)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b JOIN entidad e ON e.id=b.banco_sucursal_id " & vbCrLf
                .CommandText += "WHERE banco_id = ?banco_id"
                .Parameters.AddWithValue("?banco_id", banco_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function


    ''' <summary>
    ''' Fills this instance in place from the first matching row. When nothing matches, the current
    ''' values are left as they were.
    ''' </summary>
    Public Overloads Sub FillBybanco_sucursal(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b JOIN entidad e ON e.id=b.banco_sucursal_id WHERE b.banco_sucursal_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' With an empty nombre, the WHERE 1=1 base returns every branch. Otherwise, the same %term%
    ''' pattern is bound once and used against both nombre and apellido.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _conexion As MySqlConnection, Optional nombre As String = "") As List(Of banco_sucursal)
        Using Comando As New MySqlCommand
            Dim _Lista As New List(Of banco_sucursal)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM banco_sucursal b" & vbCrLf & " JOIN entidad e ON e.id=b.banco_sucursal_id"
                .CommandText += " WHERE 1=1"
                If nombre <> "" Then
                    .CommandText += " AND e.nombre LIKE ?nombre OR e.apellido LIKE ?nombre"
                    .Parameters.AddWithValue("?nombre", "%" + nombre + "%")
                End If
                .Connection = _conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)

            End With
            Return _Lista
        End Using
    End Function


    ''' <summary>
    ''' Copies scalar fields only. The cached Banco, Entidad and account list are not copied, so the
    ''' clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As banco_sucursal
        Dim nuevo As New banco_sucursal
        With nuevo
            .banco_sucursal_id = banco_sucursal_id
            .numero = numero
            .banco_id = banco_id
            .EstadoFila = EstadoFila
            .id = id
            .cuil = cuil
            .apellido = apellido
            .nombre = nombre
            .estado_civil = estado_civil
            .sexo = sexo
            .domicilio = domicilio
            .fecha_nacimiento = fecha_nacimiento
            .tipo_documento = tipo_documento
            .nro_documento = nro_documento
            .mail = mail
            .observacion = observacion
            .iva = iva
            .foto = foto
            .localidad_id = localidad_id
            .baja = baja
        End With
        Return nuevo
    End Function

    ''' <summary>
    ''' Branch columns fall back to 0 on NULL. Entity columns are assigned only when non-NULL, so a
    ''' reused object keeps its previous entity values for NULL columns.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_sucursal)

        If Fila("banco_sucursal_id") IsNot DBNull.Value Then O.banco_sucursal_id = Fila("banco_sucursal_id") Else O.banco_sucursal_id = 0
        If Fila("numero") IsNot DBNull.Value Then O.numero = Fila("numero") Else O.numero = 0
        If Fila("banco_id") IsNot DBNull.Value Then O.banco_id = Fila("banco_id") Else O.banco_id = 0

        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id")
        If Fila("cuil") IsNot DBNull.Value Then O.cuil = Fila("cuil")
        If Fila("apellido") IsNot DBNull.Value Then O.apellido = Fila("apellido")
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = Fila("nombre")
        If Fila("estado_civil") IsNot DBNull.Value Then O.estado_civil = Fila("estado_civil")
        If Fila("sexo") IsNot DBNull.Value Then O.sexo = Fila("sexo")
        If Fila("domicilio") IsNot DBNull.Value Then O.domicilio = Fila("domicilio")
        ' The date is converted through its string form and parsed with the current culture.
        If Fila("fecha_nacimiento") IsNot DBNull.Value Then O.fecha_nacimiento = Date.Parse(Fila("fecha_nacimiento").ToString)
        If Fila("tipo_documento") IsNot DBNull.Value Then O.tipo_documento = Fila("tipo_documento")
        If Fila("nro_documento") IsNot DBNull.Value Then O.nro_documento = Fila("nro_documento")
        If Fila("mail") IsNot DBNull.Value Then O.mail = Fila("mail")
        If Fila("observacion") IsNot DBNull.Value Then O.observacion = Fila("observacion")
        If Fila("iva") IsNot DBNull.Value Then O.iva = Fila("iva")
        ' The photo column is cast directly to a byte array, so it must come back as binary data.
        If Fila("foto") IsNot DBNull.Value Then O.foto = CType(Fila("foto"), Byte())
        If Fila("localidad_id") IsNot DBNull.Value Then O.localidad_id = Fila("localidad_id")
        If Fila("baja") IsNot DBNull.Value Then O.baja = Fila("baja")

    End Sub


#End Region

End Class
