''' <summary>
''' Represents one row of the grupo_dep_deposito table, which ties a grupo_dep to either a deposit
''' or a rubro and carries an order, an active flag and a reference time. Shared Fill* methods build
''' a SELECT from the table name, alias and column list supplied by dbTABLAS. They fill a DataTable
''' and turn each row into an object through CargarLista, then CargarFila, then dbTABLAS.CargarFila.
''' Insert, Update, InsertUpdate, Delete and Clone likewise hand the instance and the table name to
''' dbTABLAS. Related objects load lazily, either from the cached lists on ClsEnumerados.Instancia
''' or, for control records, through the session connection; the v* properties build display text
''' and stock figures from them.
''' </summary>
Public Class grupo_dep_deposito

    Private _id As Integer
    Private _grupo_dep_id As Integer
    Private _deposito_id As Integer
    Private _rubro_id As Integer
    Private _activo As Boolean
    Private _orden As Integer
    Private _tiempo_referencia As TimeSpan
    Private _EstadoFila As Char

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property grupo_dep_id() As Integer
        Get
            Return _grupo_dep_id
        End Get
        Set(ByVal value As Integer)
            _grupo_dep_id = value
        End Set
    End Property
    Public Property deposito_id() As Integer
        Get
            Return _deposito_id
        End Get
        Set(ByVal value As Integer)
            _deposito_id = value
        End Set
    End Property
    Public Property rubro_id() As Integer
        Get
            Return _rubro_id
        End Get
        Set(ByVal value As Integer)
            _rubro_id = value
        End Set
    End Property
    Public Property activo() As Boolean
        Get
            Return _activo
        End Get
        Set(ByVal value As Boolean)
            _activo = value
        End Set
    End Property
    Public Property orden() As Integer
        Get
            Return _orden
        End Get
        Set(ByVal value As Integer)
            _orden = value
        End Set
    End Property
    Public Property tiempo_referencia() As TimeSpan
        Get
            Return _tiempo_referencia
        End Get
        Set(ByVal value As TimeSpan)
            _tiempo_referencia = value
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

    Private _Grupo_dep As grupo_dep
    Public Property Grupo_dep() As grupo_dep
        Get
            ' The first read caches the result, so changing grupo_dep_id later does not refresh it
            ' unless the setter is given Nothing. When grupo_dep_id is 0, or when no cached group
            ' matches, an empty grupo_dep is returned instead of Nothing.
            If _Grupo_dep Is Nothing Then
                _Grupo_dep = New grupo_dep
                If _grupo_dep_id > 0 Then
                    Dim _tmp = From g In ClsEnumerados.Instancia.lst_GruposDepSucursal Where g.id = _grupo_dep_id
                    If _tmp.Any() Then
                        _Grupo_dep = _tmp.First
                    End If
                End If
            End If
            Return _Grupo_dep
        End Get
        Set(ByVal value As grupo_dep)
            _Grupo_dep = value
        End Set
    End Property

    Private _Deposito As deposito
    Public Property Deposito() As deposito
        Get
            ' Works like Grupo_dep, but against the cached deposit list. The v_deposito_*
            ' properties below treat Deposito.id > 0 as a real match and anything else as the
            ' empty placeholder.
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                If _deposito_id > 0 Then
                    Dim _tmp = From d In ClsEnumerados.Instancia.lst_Deposito Where d.id = _deposito_id
                    If _tmp.Any() Then
                        _Deposito = _tmp.First
                    End If
                End If
            End If
            Return _Deposito
        End Get
        Set(ByVal value As deposito)
            _Deposito = value
        End Set
    End Property

    Private _Rubro As rubro
    Public Property Rubro() As rubro
        Get
            If _Rubro Is Nothing Then
                _Rubro = New rubro
                If rubro_id > 0 Then
                    ' List.Find returns Nothing when no rubro has this id, so the check below
                    ' keeps the empty rubro in that case.
                    Dim _tmp = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = rubro_id)
                    If Not _tmp Is Nothing Then
                        _Rubro = _tmp
                    End If
                End If
            End If
            Return _Rubro
        End Get
        Set(ByVal value As rubro)
            _Rubro = value
        End Set
    End Property

    Private _lst_ControlDeposito As List(Of control_deposito)
    Public Property lst_ControlDeposito() As List(Of control_deposito)
        Get
            ' The lookup needs both ids to be positive. With grupo_dep_id = 2 and deposito_id = 0
            ' the list stays empty and is cached as empty. Assigning Nothing through the setter
            ' forces a reload on the next read.
            If _lst_ControlDeposito Is Nothing Then
                _lst_ControlDeposito = New List(Of control_deposito)
                If grupo_dep_id > 0 And deposito_id > 0 Then
                    _lst_ControlDeposito = control_deposito.FillListByGrupo_dep_deposito(ClsVariablesSesion.Instancia.getConn, grupo_dep_id, deposito_id)
                End If
            End If
            Return _lst_ControlDeposito
        End Get
        Set(ByVal value As List(Of control_deposito))
            _lst_ControlDeposito = value
        End Set
    End Property

    ''' <summary>
    ''' Every dbTABLAS helper uses this name as its key to find the prefix, the columns and the
    ''' field list for this entity.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "grupo_dep_deposito"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Nullable(Of Boolean) = Nothing,
                                                   Optional esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Rows loaded by CargarLista pass through this constructor first, so whatever defaults
        ' dbTABLAS.Nuevo sets are overwritten by CargarFila only for the columns it maps.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of grupo_dep_deposito)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)
            ' There is no WHERE clause, so every row of the table is loaded. The DataAdapter opens
            ' the connection itself if it is closed and closes it again afterwards.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
            Comm.Connection = _Conexion

            Dim Adp As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            Adp.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

    Public Shared Function FillListByDeposito(deposito_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of grupo_dep_deposito)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)
            ' The vbCrLf keeps the FROM clause and the WHERE clause apart. The deposit id is bound
            ' as a parameter rather than joined into the SQL text.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            Comm.CommandText &= "WHERE deposito_id = ?deposito_id"
            Comm _
                .Parameters _
                .AddWithValue("?deposito_id", deposito_id)
            Comm.Connection = _Conexion

            Dim Adp As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            Adp.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

    Public Shared Function FillListByGrupo_dep(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                               grupo_dep_id As Integer) As List(Of grupo_dep_deposito)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            Comm.CommandText &= "WHERE grupo_dep_id = ?grupo_dep_id"
            Comm.Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
            Comm.Connection = _Conexion

            Dim Adp As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            Adp.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of grupo_dep_deposito))
        ' When the table has no rows the list is left as the caller passed it, so the Fill*
        ' methods return an empty list rather than Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New grupo_dep_deposito
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' All mapping from column to property happens in dbTABLAS.CargarFila, keyed by the table name.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As grupo_dep_deposito)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBygrupo_dep_deposito(ByVal id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", id)

            Dim Adp As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            Adp.Fill(dt)

            ' Only the first returned row is loaded into this instance. If no row has the id,
            ' every property keeps its current value, so callers cannot tell a miss from a hit by
            ' the return value.
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Public Function Clone() As grupo_dep_deposito
        Dim _New As New grupo_dep_deposito
        ' The copy is made by dbTABLAS according to the table's columns. Lazily loaded members
        ' such as Deposito are not touched here.
        dbTABLAS.Clone(Me, tabla, _New)
        Return _New
    End Function

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        ' Returns id as it stands after dbTABLAS.Insert, so the caller sees any value that call
        ' assigns to it.
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                 Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' As with Insert, the returned value is whatever id holds once dbTABLAS.InsertUpdate has
        ' finished.
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Public ReadOnly Property vDescripcion As String
        Get
            ' A deposit takes precedence over a rubro. With deposito_id = 5 and rubro_id = 3 the
            ' result is the deposit name. When neither id is positive the result is an empty
            ' string.
            If deposito_id > 0 Then
                Return v_deposito_nombre
            ElseIf rubro_id > 0 Then
                Return vRubro
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vRubro As String
        Get
            ' Because Rubro returns a rubro object, these two arguments, " " and ": ", are passed
            ' to that object's default property.
            Return Rubro(" ", ": ")
        End Get
    End Property

    Public ReadOnly Property v_deposito_nombre As String
        Get
            If Deposito.id > 0 Then
                Return Deposito.nombre
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_deposito_descripcion As String
        Get
            If Deposito.id > 0 Then
                Return Deposito.descripcion
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_sector_nombre As String
        Get
            If Deposito.id > 0 Then
                ' Sector is read straight from the matched deposit, with no check of its own.
                Return Deposito.Sector.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vStockActual As Integer
        Get
            ' For a group whose pertenece is "SERVICIO", stock is the number of orders currently
            ' in the deposit, and a new query runs on every read. Any other group reads the stock
            ' of the deposit, or of the rubro when there is no deposit, with the deposit taking
            ' precedence in the same way as in vDescripcion.
            If Grupo_dep.pertenece = "SERVICIO" Then
                If deposito_id > 0 Then
                    ' The count comes from the session connection, not from a connection supplied
                    ' by the caller.
                    Return modEntities.orden.FillListOrdenesEnDeposito(ClsVariablesSesion.Instancia.getConn, deposito_id).Count
                Else
                    Return 0
                End If
            Else
                If deposito_id > 0 Then
                    Return Deposito.vStockActual
                ElseIf rubro_id > 0 Then
                    Return Rubro.vStockActual
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    Public Shared Function FillListUnidadesDelGrupo(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                                    grupo_dep_id As Integer) As List(Of grupo_dep_deposito)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)

            ' Finds products whose most recent movement puts them in a deposit that belongs to the
            ' given group, counting only movements whose state has efecto INGRESO. The join yields
            ' one row per matching product, so one deposit can show up in several entries.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps" & vbCrLf
            ' The correlated subquery picks each product's newest movement by fechahora, so older
            ' movements never qualify even if they were INGRESO into the group.
            Comm.CommandText &= "JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
            Comm.CommandText &= "JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf
            Comm.CommandText &= "JOIN grupo_dep_deposito g ON g.deposito_id = m.deposito_id" & vbCrLf
            Comm.CommandText &= "WHERE g.grupo_dep_id = ?grupo_dep_id AND me.efecto = 'INGRESO'"
            Comm.Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
            Comm.Connection = _Conexion

            Dim Adp As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            Adp.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

End Class
