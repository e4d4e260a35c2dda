' Maps one purchase order row of the ordencompra table to an object and writes it back. The scalar
' properties mirror columns, and dbTABLAS does the column mapping, row loading, insert, update,
' delete and clone, keyed by the table name. Every query selects CAMPOS from the table under its
' prefijo alias and turns the rows into objects through CargarLista and CargarFila. Users,
' supplier and branch are resolved lazily from the in-memory lists of ClsEnumerados, while gasto,
' factura and the order lines are read from the database on first access through the session
' connection. Each related property caches its first result until it is set to Nothing.
Partial Public Class ordencompra

    ''' <summary>
    ''' Values stored in tipo_orden. vPrefijoTipo shows the two note types as NC and ND, and shows
    ''' any other value as OC.
    ''' </summary>
    Public Const TIPO_ORDEN_COMPRA As String = "COMPRA"
    Public Const TIPO_ORDEN_NC As String = "NC COMPRA"
    Public Const TIPO_ORDEN_ND As String = "ND COMPRA"

    ''' <summary>
    ''' Values stored in estado. vVencida never marks an order in ESTADO_FINALIZADO as overdue;
    ''' orders in the other states are still checked.
    ''' </summary>
    Public Const ESTADO_INICIADO As String = "INICIADO"
    Public Const ESTADO_APROBADO As String = "APROBADO"
    Public Const ESTADO_FINALIZADO As String = "FINALIZADO"
    Public Const ESTADO_CANCELADO As String = "CANCELADO"
    Public Const ESTADO_RECIBIDO As String = "RECIBIDO"

    ''' <summary>
    ''' Per-instance helper created in the constructor. Every getAdicional, setAdicional and
    ''' hasAdicional call on the order is forwarded to it.
    ''' </summary>
    Private _adicional As adicional

#Region "Propiedades"
    ''' <summary>
    ''' Backing caches for the lazily resolved related objects. Nothing means not resolved yet, so
    ''' assigning Nothing to a property (as Refresh does) forces a new lookup on the next read.
    ''' </summary>
    Private _Usuario As usuario
    Private _Proveedor As proveedor
    Private _Sucursal As sucursal
    Private _UsuarioAuth As usuario
    Private _Gasto As gasto
    Private _Factura As factura
    Private _UsuarioSolicita As usuario
    Private _UsuarioCompra As usuario
    Private _UsuarioRecibe As usuario
    Private _lst_OrdencompraLinea As List(Of ordencompra_linea)

    Public Property id As Integer
    Public Property fecha As Date
    Public Property nro_orden As String
    Public Property tipo_orden As String
    Public Property fecha_entrega As Date
    Public Property tipo As String
    Public Property observaciones As String
    Public Property fechahora_auth As Date
    Public Property estado As String
    Public Property fechahora_recepcion As Date
    Public Property adicionales As String
    Public Property proveedor_id As Integer
    Public Property sucursal_id As Integer
    Public Property usuario_id As Integer
    Public Property usuario_auth_id As Integer
    Public Property gasto_id As Integer
    Public Property factura_id As Integer
    Public Property usuario_solicita_id As Integer
    Public Property usuario_compra_id As Integer
    Public Property usuario_recibe_id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Resolves the user from the cached user list, not from the database. If usuario_id is 0 or
    ''' not found, a blank usuario is returned instead of Nothing. That blank object is cached, so
    ''' changing usuario_id later has no effect until the property is set to Nothing again.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    Dim encontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If encontrado IsNot Nothing Then
                        _Usuario = encontrado
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same lookup as Usuario but over the cached supplier list. A found supplier is the
    ''' instance held in that list, not a copy.
    ''' </summary>
    Public Property Proveedor As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If _proveedor_id > 0 Then
                    Dim encontrado As proveedor = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = _proveedor_id)
                    If encontrado IsNot Nothing Then
                        _Proveedor = encontrado
                    End If
                End If
            End If
            Return _Proveedor
        End Get
        Set(value As proveedor)
            _Proveedor = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern over the branch list. Because a found branch is the shared list instance,
    ''' writing through nomb_sucursal changes it for every order that points at that branch.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim encontrado As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If encontrado IsNot Nothing Then
                        _Sucursal = encontrado
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves usuario_auth_id the same way. v_autorizado does not use this property; it only
    ''' tests the id.
    ''' </summary>
    Public Property UsuarioAuth As usuario
        Get
            If _UsuarioAuth Is Nothing Then
                _UsuarioAuth = New usuario
                If _usuario_auth_id > 0 Then
                    Dim encontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_auth_id)
                    If encontrado IsNot Nothing Then
                        _UsuarioAuth = encontrado
                    End If
                End If
            End If
            Return _UsuarioAuth
        End Get
        Set(value As usuario)
            _UsuarioAuth = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the user lookups, this queries the database on first read, using the session
    ''' connection. A gasto_id of 0 caches an empty gasto without running any query.
    ''' </summary>
    Public Property Gasto As gasto
        Get
            If _Gasto Is Nothing Then
                _Gasto = New gasto
                If _gasto_id > 0 Then
                    _Gasto.FillBygasto(_gasto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Gasto
        End Get
        Set(value As gasto)
            _Gasto = value
        End Set
    End Property

    ''' <summary>
    ''' Serves orders that carry a single invoice in factura_id, which vNroFacturas falls back to.
    ''' PrecargarComprobantes can fill this cache in advance so that showing many orders does not
    ''' run one invoice query per order.
    ''' </summary>
    <Obsolete("09-06-2022 Norvazo #13655 ahora la OC puede tener más de una factura asociada. La relación se genera con las líneas. Lo dejo para los casos viejos")>
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If factura_id > 0 Then
                    _Factura.FillByfactura(factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    ''' <summary>
    ''' Both the getter and the setter go through Factura. Even a read can trigger the invoice
    ''' query, and a write edits the cached factura object.
    ''' </summary>
    <Obsolete("06-06-2022 Norvazo #13655 ahora la OC puede tener más de una factura asociada. Usar ""vNroFacturas"" de las líneas.")>
    Public Property nro_comprobante As String
        Get
            Return Factura.nro_factura
        End Get
        Set(value As String)
            Factura.nro_factura = value
        End Set
    End Property

    ''' <summary>
    ''' Writes into the resolved sucursal object. When the branch came from the shared list, every
    ''' other holder of that branch sees the new name too.
    ''' </summary>
    Public Property nomb_sucursal As String
        Get
            Return Sucursal.nombre
        End Get
        Set(value As String)
            Sucursal.nombre = value
        End Set
    End Property

    ''' <summary>
    ''' UsuarioSolicita, UsuarioCompra and UsuarioRecibe repeat the Usuario lookup, each with its
    ''' own id and its own cache.
    ''' </summary>
    Public Property UsuarioSolicita As usuario
        Get
            If _UsuarioSolicita Is Nothing Then
                _UsuarioSolicita = New usuario
                If usuario_solicita_id > 0 Then
                    Dim encontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_solicita_id)
                    If encontrado IsNot Nothing Then
                        _UsuarioSolicita = encontrado
                    End If
                End If
            End If
            Return _UsuarioSolicita
        End Get
        Set(value As usuario)
            _UsuarioSolicita = value
        End Set
    End Property

    Public Property UsuarioCompra As usuario
        Get
            If _UsuarioCompra Is Nothing Then
                _UsuarioCompra = New usuario
                If usuario_compra_id > 0 Then
                    Dim encontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_compra_id)
                    If encontrado IsNot Nothing Then
                        _UsuarioCompra = encontrado
                    End If
                End If
            End If
            Return _UsuarioCompra
        End Get
        Set(value As usuario)
            _UsuarioCompra = value
        End Set
    End Property

    Public Property UsuarioRecibe As usuario
        Get
            If _UsuarioRecibe Is Nothing Then
                _UsuarioRecibe = New usuario
                If usuario_recibe_id > 0 Then
                    Dim encontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_recibe_id)
                    If encontrado IsNot Nothing Then
                        _UsuarioRecibe = encontrado
                    End If
                End If
            End If
            Return _UsuarioRecibe
        End Get
        Set(value As usuario)
            _UsuarioRecibe = value
        End Set
    End Property

    ''' <summary>
    ''' An unsaved order (id 0) gets an empty list that callers can add lines to. A saved order
    ''' loads its lines once and keeps them. PrecargarComprobantes replaces this list for many
    ''' orders in one pass, already linked to their comprobantes.
    ''' </summary>
    Public Property lst_OrdencompraLinea As List(Of ordencompra_linea)
        Get
            If _lst_OrdencompraLinea Is Nothing Then
                _lst_OrdencompraLinea = New List(Of ordencompra_linea)
                If _id > 0 Then
                    Me._lst_OrdencompraLinea = ordencompra_linea.FillListByOrdencompra(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdencompraLinea
        End Get
        Set(value As List(Of ordencompra_linea))
            _lst_OrdencompraLinea = value
        End Set
    End Property
#End Region

#Region "Tabla"
    ''' <summary>
    ''' Table name passed to every dbTABLAS helper. prefijo, the column lists and CAMPOS are all
    ''' looked up by this name.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "ordencompra"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo As String
        Get
            ' Used as the table alias in every FROM clause built from tabla, so CAMPOS and the
            ' WHERE clauses refer to the same alias.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Every instance goes through this constructor, including those built by CargarLista and
    ''' Clone, so the adicional helper exists before any row is loaded into the object.
    ''' </summary>
    Public Sub New()
        Me._adicional = New adicional(Me)
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The copy is built with New, so it gets its own adicional helper. The column values are then
    ''' copied by dbTABLAS.
    ''' </summary>
    Public Function Clone() As ordencompra
        Dim CloneT As ordencompra = New ordencompra
        dbTABLAS.Clone(Me, tabla, CloneT)
        Return CloneT
    End Function

    ''' <summary>
    ''' Returns every row of the table with no filter. Related objects and lines are not loaded
    ''' until they are first read.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Equality filter on the authorizing user, with the value bound as a parameter. Rows holding
    ''' NULL never match an equality test, whatever value is passed.
    ''' </summary>
    Public Shared Function FillListByUsuarioAuth(usuario_auth_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & ControlChars.NewLine
                .CommandText &= "WHERE usuario_auth_id = ?usuario_auth_id"
                .Parameters.AddWithValue("?usuario_auth_id", usuario_auth_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Two-argument overload: matches across all branches, with no date range.
    ''' </summary>
    Public Shared Function FillListByProveedor(proveedor_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & ControlChars.NewLine
                .CommandText &= "WHERE proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Orders of one branch, with no extra conditions.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & ControlChars.NewLine
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Orders registered by one user, matched on usuario_id.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & ControlChars.NewLine
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Appends to the caller's list instead of replacing it. An empty DataTable leaves the list as
    ''' it was. Each row yields a new, independent ordencompra.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ordencompra))
        If Dt.Rows.Count > 0 Then
            For Each dr As DataRow In Dt.Rows
                Dim O As New ordencompra
                CargarFila(dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' One copy routine shared by the list loaders and the single-row loaders, so each of them maps
    ''' columns in the same way.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ordencompra)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Fills this instance in place. When no row matches, the object keeps its previous values, so
    ''' a caller must check id to tell a miss from a hit.
    ''' </summary>
    Public Sub FillByordencompra(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & ControlChars.NewLine
                .CommandText &= " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DT As New DataTable
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                DA.Fill(DT)
                If DT.Rows.Count > 0 Then
                    CargarFila(DT.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' If several orders share the gasto, only the first returned row is loaded. The query has no
    ''' ORDER BY, so which row comes first is not fixed.
    ''' </summary>
    Public Sub FillByGasto(gasto_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            With _Command
                .CommandText = "Select " & CAMPOS & " FROM " & tabla & " " & prefijo & ControlChars.NewLine
                .CommandText &= " WHERE gasto_id=?gasto_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?gasto_id", gasto_id)
                Dim DT As New DataTable
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                DA.Fill(DT)
                If DT.Rows.Count > 0 Then
                    CargarFila(DT.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Same first-row rule as FillByGasto, applied to the single invoice column.
    ''' </summary>
    Public Sub FillByFactura(factura_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            With _Command
                .CommandText = "Select " & CAMPOS & " FROM " & tabla & " " & prefijo & ControlChars.NewLine
                .CommandText &= " WHERE factura_id=?factura_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?factura_id", factura_id)
                Dim DT As New DataTable
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                DA.Fill(DT)
                If DT.Rows.Count > 0 Then
                    CargarFila(DT.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Stores the key returned by dbTABLAS in id, so later Update calls and the lazy line loading
    ''' target the new row. Passing a transaction keeps the insert inside the caller's unit of work.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    ''' <summary>
    ''' Returns the result of dbTABLAS as is. The caller's transaction, when given, is passed
    ''' through to it.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id is replaced only when dbTABLAS returns a positive number. For an order with id 57 and a
    ''' result of 0, the method returns 57.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim n As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If n > 0 Then
            Me.id = n
        End If
        Return Me.id
    End Function

    ''' <summary>
    ''' Removes the row through dbTABLAS inside the optional transaction. The in-memory object and
    ''' its caches are not changed.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' These wrappers forward to the per-instance adicional helper. The setAdicional overloads take
    ''' text, a number, or an array of either.
    ''' </summary>
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(nombreAdicional As String, valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(nombreAdicional As String, valores As Decimal())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

End Class
