' Represents one purchase order row of the MySQL table "ordencompra" and loads, saves and lists
' such orders through the shared dbTABLAS helpers, which are driven by the table name. Related
' users, supplier and branch are resolved lazily from the in-memory lists in ClsEnumerados.
' Expense, invoice and order lines are loaded lazily from the database over the session
' connection. Read-only "v" properties derive display text, totals, expiry and delivery state from
' those lines and their linked receipt and invoice lines. PrecargarComprobantes fills all of these
' links for a whole list in a few batched queries, so a grid does not trigger one query per order
' per property.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class ordencompra
    ''' <summary>
    ''' Database key of the order; zero means not yet stored, and the lazy loaders below skip their
    ''' queries in that case.
    ''' </summary>
    Private _id As Integer
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property


    Private _fecha As Date
    Public Property fecha As Date
        Get
            Return _fecha
        End Get
        Set(ByVal Value As Date)
            _fecha = Value
        End Set
    End Property

    Private _nro_orden As String
    Public Property nro_orden As String
        Get
            Return _nro_orden
        End Get
        Set(ByVal Value As String)
            _nro_orden = Value
        End Set
    End Property

    Private _tipo_orden As String
    Public Property tipo_orden As String
        Get
            Return _tipo_orden
        End Get
        Set(ByVal Value As String)
            _tipo_orden = Value
        End Set
    End Property

    ''' <summary>
    ''' Promised delivery date, kept as a plain value; nothing in this class reads it.
    ''' </summary>
    Private _fecha_entrega As Date
    Public Property fecha_entrega As Date
        Get
            Return _fecha_entrega
        End Get
        Set(ByVal Value As Date)
            _fecha_entrega = Value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(ByVal Value As String)
            _tipo = Value
        End Set
    End Property

    Private _observaciones As String
    Public Property observaciones As String
        Get
            Return _observaciones
        End Get
        Set(ByVal Value As String)
            _observaciones = Value
        End Set
    End Property

    ''' <summary>
    ''' Authorization timestamp; vVencida prefers it over fecha as the start of the expiry count
    ''' when it is not the default Date.
    ''' </summary>
    Private _fechahora_auth As Date
    Public Property fechahora_auth As Date
        Get
            Return _fechahora_auth
        End Get
        Set(ByVal Value As Date)
            _fechahora_auth = Value
        End Set
    End Property

    Private _estado As String
    Public Property estado As String
        Get
            Return _estado
        End Get
        Set(ByVal Value As String)
            _estado = Value
        End Set
    End Property

    ''' <summary>
    ''' Reception timestamp, shown by vRecibeFechaAyN only when usuario_recibe_id is non-zero.
    ''' </summary>
    Private _fechahora_recepcion As Date
    Public Property fechahora_recepcion As Date
        Get
            Return _fechahora_recepcion
        End Get
        Set(ByVal Value As Date)
            _fechahora_recepcion = Value
        End Set
    End Property

    ''' <summary>
    ''' Raw storage column for the named extra values that the _adicional helper reads and writes
    ''' through the Adicionales region.
    ''' </summary>
    Private _adicionales As String
    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(ByVal Value As String)
            _adicionales = Value
        End Set
    End Property

    Private _proveedor_id As Integer
    Public Property proveedor_id As Integer
        Get
            Return _proveedor_id
        End Get
        Set(ByVal Value As Integer)
            _proveedor_id = Value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal Value As Integer)
            _sucursal_id = Value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Authorizing user id; zero or null means the order is not authorized, which v_autorizado and
    ''' FillListOrdenesCompraDetalle rely on.
    ''' </summary>
    Private _usuario_auth_id As Integer
    Public Property usuario_auth_id As Integer
        Get
            Return _usuario_auth_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_auth_id = Value
        End Set
    End Property

    Private _gasto_id As Integer
    Public Property gasto_id As Integer
        Get
            Return _gasto_id
        End Get
        Set(ByVal Value As Integer)
            _gasto_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Single-invoice link kept for older orders; newer invoice links live on the order lines, and
    ''' vNroFacturas falls back to this one only when the lines carry no invoice.
    ''' </summary>
    Private _factura_id As Integer
    Public Property factura_id As Integer
        Get
            Return _factura_id
        End Get
        Set(ByVal Value As Integer)
            _factura_id = Value
        End Set
    End Property

    Private _usuario_solicita_id As Integer
    Public Property usuario_solicita_id As Integer
        Get
            Return _usuario_solicita_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_solicita_id = Value
        End Set
    End Property

    Private _usuario_compra_id As Integer
    Public Property usuario_compra_id As Integer
        Get
            Return _usuario_compra_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_compra_id = Value
        End Set
    End Property

    Private _usuario_recibe_id As Integer
    Public Property usuario_recibe_id As Integer
        Get
            Return _usuario_recibe_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_recibe_id = Value
        End Set
    End Property

#Enable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Enable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    ''' <summary>
    ''' Row-state marker held in memory; nothing in this class reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property


    Private _Usuario As usuario
    ''' <summary>
    ''' Resolves once and then caches. With a positive usuario_id it returns the matching shared
    ''' instance from ClsEnumerados.lst_Usuario; otherwise it returns a new empty usuario. Changing
    ''' usuario_id later does not re-resolve until this property is set to Nothing, as Refresh does.
    ''' </summary>
    Public Property Usuario As usuario
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If Not o Is Nothing Then
                        _Usuario = o
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal Value As usuario)
            _Usuario = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _Proveedor As proveedor
    ''' <summary>
    ''' Same lazy pattern as Usuario, but over lst_Proveedor keyed by proveedor_id. If the id is 0
    ''' or not found, an empty proveedor is cached, so callers such as vProveedorAyN never see
    ''' Nothing.
    ''' </summary>
    Public Property Proveedor As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If _proveedor_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = _proveedor_id)
                    If Not o Is Nothing Then
                        _Proveedor = o
                    End If
                End If
            End If
            Return _Proveedor
        End Get
        Set(ByVal Value As proveedor)
            _Proveedor = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _Sucursal As sucursal
    ''' <summary>
    ''' Lazy lookup in lst_Sucursal keyed by sucursal_id. The found object is the shared list
    ''' instance, so writing through nomb_sucursal changes the name seen by every holder of that
    ''' branch.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If Not o Is Nothing Then
                        _Sucursal = o
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal Value As sucursal)
            _Sucursal = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _UsuarioAuth As usuario
    ''' <summary>
    ''' Lazy lookup of the authorizing user in lst_Usuario by usuario_auth_id, using the same
    ''' caching and empty-object fallback as Usuario.
    ''' </summary>
    Public Property UsuarioAuth As usuario
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _UsuarioAuth Is Nothing Then
                _UsuarioAuth = New usuario
                If _usuario_auth_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_auth_id)
                    If Not o Is Nothing Then
                        _UsuarioAuth = o
                    End If
                End If
            End If
            Return _UsuarioAuth
        End Get
        Set(ByVal Value As usuario)
            _UsuarioAuth = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _Gasto As gasto
    ''' <summary>
    ''' Unlike the user lookups, this queries the database over the session connection with
    ''' FillBygasto when gasto_id is positive. The result is cached even if no row matched.
    ''' </summary>
    Public Property Gasto As gasto
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _Gasto Is Nothing Then
                _Gasto = New gasto
                If _gasto_id > 0 Then
                    _Gasto.FillBygasto(_gasto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Gasto
        End Get
        Set(ByVal Value As gasto)
            _Gasto = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    ''' <summary>
    ''' Obsoleto. Se mantiene por compatibilidad con los casos viejos donde solo había una Fact por OC.
    ''' </summary>
    Private _Factura As factura
    ''' <summary>
    ''' Lazy legacy invoice, loaded from the database by factura_id on first read.
    ''' PrecargarComprobantes may assign it in advance from its batch so no query is made here.
    ''' </summary>
    <Obsolete("09-06-2022 Norvazo #13655 ahora la OC puede tener más de una factura asociada. La relación se genera con las líneas. Lo dejo para los casos viejos")>
    Public Property Factura As factura
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If factura_id > 0 Then
                    _Factura.FillByfactura(factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(ByVal Value As factura)
            _Factura = Value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to the legacy invoice's number. Reading it can trigger the Factura database
    ''' load, and setting it writes into that cached invoice object.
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
    ''' Pass-through to the branch name. The setter writes into the shared Sucursal instance, which
    ''' is why Refresh skips it.
    ''' </summary>
    Public Property nomb_sucursal As String
        Get
            Return Sucursal.nombre
        End Get
        Set(value As String)
            Sucursal.nombre = value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _UsuarioSolicita As usuario
    ''' <summary>
    ''' Lazy lookup of the requesting user by usuario_solicita_id in lst_Usuario; falls back to an
    ''' empty usuario.
    ''' </summary>
    Public Property UsuarioSolicita As usuario
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _UsuarioSolicita Is Nothing Then
                _UsuarioSolicita = New usuario
                If usuario_solicita_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_solicita_id)
                    If Not o Is Nothing Then
                        _UsuarioSolicita = o
                    End If
                End If
            End If
            Return _UsuarioSolicita
        End Get
        Set(ByVal Value As usuario)
            _UsuarioSolicita = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _UsuarioCompra As usuario
    ''' <summary>
    ''' Lazy lookup of the buying user by usuario_compra_id in lst_Usuario; falls back to an empty
    ''' usuario.
    ''' </summary>
    Public Property UsuarioCompra As usuario
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _UsuarioCompra Is Nothing Then
                _UsuarioCompra = New usuario
                If usuario_compra_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_compra_id)
                    If Not o Is Nothing Then
                        _UsuarioCompra = o
                    End If
                End If
            End If
            Return _UsuarioCompra
        End Get
        Set(ByVal Value As usuario)
            _UsuarioCompra = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _UsuarioRecibe As usuario
    ''' <summary>
    ''' Lazy lookup of the receiving user by usuario_recibe_id in lst_Usuario; falls back to an
    ''' empty usuario.
    ''' </summary>
    Public Property UsuarioRecibe As usuario
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _UsuarioRecibe Is Nothing Then
                _UsuarioRecibe = New usuario
                If usuario_recibe_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_recibe_id)
                    If Not o Is Nothing Then
                        _UsuarioRecibe = o
                    End If
                End If
            End If
            Return _UsuarioRecibe
        End Get
        Set(ByVal Value As usuario)
            _UsuarioRecibe = Value
        End Set
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    Private _lst_OrdencompraLinea As List(Of ordencompra_linea)
    ''' <summary>
    ''' Order lines, loaded on first read through ordencompra_linea.FillListByOrdencompra when the
    ''' order has an id. An unsaved order gets an empty list that stays cached, so lines added to it
    ''' are kept. Totals and delivery state all read from this list.
    ''' </summary>
    Public Property lst_OrdencompraLinea As List(Of ordencompra_linea)
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If _lst_OrdencompraLinea Is Nothing Then
                _lst_OrdencompraLinea = New List(Of ordencompra_linea)
                If _id > 0 Then
                    _lst_OrdencompraLinea = ordencompra_linea.FillListByOrdencompra(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdencompraLinea
        End Get
        Set(ByVal value As List(Of ordencompra_linea))
            _lst_OrdencompraLinea = value
        End Set
    End Property


    ''' <summary>
    ''' Table name handed to every dbTABLAS call; the column list, prefix and field text are all
    ''' looked up by it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "ordencompra"
        End Get
    End Property

    ''' <summary>
    ''' Appended right after the table name in the FROM clauses below, so it acts as the table alias
    ''' for the CAMPOS column list.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Filters the table's column names by primary-key and auto-increment flags. Nothing leaves a
    ''' flag unfiltered.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Lets dbTABLAS set up the new instance from the table's column metadata.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Builds a fresh order and has dbTABLAS copy this instance's column values into it by table
    ''' name.
    ''' </summary>
    Public Function Clone() As ordencompra
        Dim _o As New ordencompra
        dbTABLAS.Clone(Me, tabla, _o)
        Return _o
    End Function

    ''' <summary>
    ''' Reads every order with no filter, one object per row.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' The remaining FillListBy overloads share this shape: one parameterized equality filter on a
    ''' foreign-key column, then CargarLista. A value matching no row yields an empty list.
    ''' </summary>
    Public Shared Function FillListByUsuarioAuth(ByVal usuario_auth_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                                & "WHERE usuario_auth_id = ?usuario_auth_id"
                .Parameters.AddWithValue("?usuario_auth_id", usuario_auth_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    Public Shared Function FillListByProveedor(ByVal proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                                & "WHERE proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                                & "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                                & "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new ordencompra per row in the order the DataTable returns them. An empty table
    ''' leaves the list untouched; the list is added to, not replaced.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ordencompra))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New ordencompra()
                CargarFila(Fila, o)
                Lista.Add(o)
            Next Fila
        End If
    End Sub

    ''' <summary>
    ''' Column-to-property mapping is done entirely by dbTABLAS using the table name.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ordencompra)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads this instance in place. When no row matches, the current values are left as they were
    ''' and no error is raised.
    ''' </summary>
    Public Sub FillByordencompra(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                            & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Tabla As New DataTable
                _Da.Fill(_Tabla)
                If _Tabla.Rows.Count > 0 Then
                    CargarFila(_Tabla.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Loads the first order whose gasto_id matches. If several orders share the expense, only the
    ''' first row returned is used.
    ''' </summary>
    Public Sub FillByGasto(ByVal gasto_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            With _Cmd
                .CommandText = "Select " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                            & " WHERE gasto_id=?gasto_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?gasto_id", gasto_id)
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Tabla As New DataTable
                _Da.Fill(_Tabla)
                If _Tabla.Rows.Count > 0 Then
                    CargarFila(_Tabla.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Loads the first order whose legacy factura_id matches. Orders linked to the invoice only
    ''' through their lines are not found here.
    ''' </summary>
    Public Sub FillByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            With _Cmd
                .CommandText = "Select " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                            & " WHERE factura_id=?factura_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?factura_id", factura_id)
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Tabla As New DataTable
                _Da.Fill(_Tabla)
                If _Tabla.Rows.Count > 0 Then
                    CargarFila(_Tabla.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Stores the id returned by dbTABLAS on this instance, so the lazy line loader and later
    ''' updates use the new key.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Keeps the current id when dbTABLAS returns zero or less, so an update path that reports no
    ''' new key does not wipe the existing one.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim newId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If newId > 0 Then Me.id = newId
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Field initializers run before the constructor body, so the helper is bound to this instance
    ''' before dbTABLAS.Nuevo executes.
    ''' </summary>
    Private _adicional As New adicional(Me)
#Region "Adicionales"
    ''' <summary>
    ''' Thin wrappers over the adicional helper; vVencida uses hasAdicional to check the
    ''' "rehabilitada" flag.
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
    Public Sub setAdicional(nombreAdicional As String, valores() As Decimal)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
#End Region

    ''' <summary>
    ''' Example: tipo_orden "NC COMPRA" with nro_orden "0001-00000010" gives "NC 0001-00000010".
    ''' </summary>
    Public ReadOnly Property vPrefNro As String
        Get
            Return vPrefijoTipo & " " & nro_orden
        End Get
    End Property

    Public Const TIPO_ORDEN_COMPRA As String = "COMPRA"
    Public Const TIPO_ORDEN_NC As String = "NC COMPRA"
    Public Const TIPO_ORDEN_ND As String = "ND COMPRA"

    ''' <summary>
    ''' Any tipo_orden other than the two credit or debit types, including Nothing, maps to "OC".
    ''' </summary>
    Public ReadOnly Property vPrefijoTipo As String
        Get
            Select Case tipo_orden
                Case TIPO_ORDEN_NC : Return "NC"
                Case TIPO_ORDEN_ND : Return "ND"
                Case Else : Return "OC"
            End Select
        End Get
    End Property
    Public ReadOnly Property vProveedorAyN As String
        Get
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            Return Proveedor.v_ProveedorAyN
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
        End Get
    End Property
    ''' <summary>
    ''' Sums each line's v_totallinea; reading it loads the lines if needed, and an order without
    ''' lines totals 0.
    ''' </summary>
    Public ReadOnly Property v_total As Decimal
        Get
            Return (From ocl In lst_OrdencompraLinea Select ocl.v_totallinea).Sum
        End Get
    End Property
    Public ReadOnly Property v_nombreUs As String
        Get
            Return Usuario.vAyN
        End Get
    End Property
    Public ReadOnly Property v_sucursal As String
        Get
            Return Sucursal.nombre
        End Get
    End Property
    ''' <summary>
    ''' Only the zero check matters: any positive authorizing user id reads as authorized.
    ''' </summary>
    Public ReadOnly Property v_autorizado As String
        Get
            If usuario_auth_id = 0 Then
                Return "NO"
            End If
            Return "SI"
        End Get
    End Property
    Public ReadOnly Property vSolicitaAyN As String
        Get
            Return UsuarioSolicita.vAyN
        End Get
    End Property
    Public ReadOnly Property vCompraAyN As String
        Get
            Return UsuarioCompra.vAyN
        End Get
    End Property
    ''' <summary>
    ''' Returns blank when there is no receiver. Otherwise it joins the reception time, in the
    ''' current culture's general short date and time format, with the receiver's name.
    ''' </summary>
    Public ReadOnly Property vRecibeFechaAyN As String
        Get
            If usuario_recibe_id = 0 Then Return ""
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            Return fechahora_recepcion.ToString("g") & " " & UsuarioRecibe.vAyN
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
        End Get
    End Property

    ''' <summary>
    ''' State values compared against estado; vVencida uses only FINALIZADO to exempt an order from
    ''' expiry.
    ''' </summary>
    Public Const ESTADO_INICIADO As String = "INICIADO"
    Public Const ESTADO_APROBADO As String = "APROBADO"
    Public Const ESTADO_FINALIZADO As String = "FINALIZADO"
    Public Const ESTADO_CANCELADO As String = "CANCELADO"
    Public Const ESTADO_RECIBIDO As String = "RECIBIDO"

    ''' <summary>
    ''' A non-finalized order is overdue when more whole days than vDiasVencimiento have passed
    ''' since its start date and it is not flagged "rehabilitada" = "1". The start date is the
    ''' authorization day, or the order date when fechahora_auth holds the default Date. Example
    ''' with 30 days: 31 days elapsed is overdue, 30 is not. A limit of 0 or less disables expiry.
    ''' </summary>
    Public ReadOnly Property vVencida As Boolean
        Get
            If Me.estado <> ESTADO_FINALIZADO Then
                Dim dias As Integer = vDiasVencimiento
                If dias > 0 Then
                    Dim fecha As Date = Me.fecha
                    If Me.fechahora_auth <> Nothing Then fecha = Me.fechahora_auth
                    Return DateDiff(DateInterval.Day, fecha.Date, ClsMain.FechaHoy) > dias AndAlso Not hasAdicional("rehabilitada", "1")
                End If
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Reads the expiry setting through modFunciones.parametro each time. A non-numeric value
    ''' yields 0, which turns expiry off in vVencida.
    ''' </summary>
    Public Shared ReadOnly Property vDiasVencimiento As Integer
        Get
            Dim dias As String = modFunciones.parametro.GetValor(
            "DIAS VENCIMIENTO ORDEN COMPRA",
             "30",
             "Cantidad de días a partir de la cual se considera vencida una Orden de Compra.",
             modEntities.ClsEnumerados.Acceso.ALTO,
             "SISTEMA")
            If IsNumeric(dias) Then
                Return CInt(dias)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Walks every line's receipt links, skips links without a receipt line and annulled receipts,
    ''' and groups by receipt number so each number appears once. Example: two lines on receipt 45
    ''' and one on 46 give "Rem.: 45 / 46".
    ''' </summary>
    Public ReadOnly Property vNroRemitos As String
        Get
            If lst_OrdencompraLinea Is Nothing Then Return ""
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            Dim _lst = (From ocl In lst_OrdencompraLinea
                        From oclcl In ocl.lst_ordencompra_linea_comprobante_linea
                        Where oclcl.remito_linea_id > 0 AndAlso Not oclcl.Remito_linea.Remito.anulado
                        Group By nro = oclcl.Remito_linea.Remito.num_remito Into b = Group
                        Select nro).ToList
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            If _lst.Count = 0 Then Return ""
            Return "Rem.: " & String.Join(" / ", _lst)
        End Get
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    ''' <summary>
    ''' Collects distinct numbers of non-annulled invoices reached through the line links. Only when
    ''' none exist does it fall back to the legacy single invoice on factura_id, so older orders
    ''' still show their invoice.
    ''' </summary>
    Public ReadOnly Property vNroFacturas As String
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If lst_OrdencompraLinea Is Nothing Then Return ""
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            Dim _lst = (From ocl In lst_OrdencompraLinea
                        From oclcl In ocl.lst_ordencompra_linea_comprobante_linea
                        Where oclcl.factura_linea_id > 0 AndAlso oclcl.Factura_linea.Factura.anulado = 0
                        Group By nro = oclcl.Factura_linea.Factura.nro_factura Into b = Group
                        Select nro).ToList
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            If _lst.Count > 0 Then Return "Fact.: " & String.Join(" / ", _lst)
            If factura_id > 0 AndAlso Factura IsNot Nothing Then Return "Fact.: " & Factura.nro_factura
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Keeps only lines with a product; lines without producto_id are left out of every quantity
    ''' and delivery figure below.
    ''' </summary>
    Public ReadOnly Property vLineasDeProducto As List(Of ordencompra_linea)
        Get
            If lst_OrdencompraLinea Is Nothing Then Return New List(Of ordencompra_linea)
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            Return lst_OrdencompraLinea.FindAll(Function(x) x.producto_id > 0)
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
        End Get
    End Property

    ''' <summary>
    ''' Sum of ordered quantities over product lines only.
    ''' </summary>
    Public ReadOnly Property vCantidadPedidaProductos As Decimal
        Get
            Return vLineasDeProducto.Sum(Function(x) x.cantidad)
        End Get
    End Property

    ''' <summary>
    ''' Each line's pending quantity is floored at zero before summing, so an over-delivered line
    ''' cannot offset another. Example: pending -2 and 3 give 3, not 1.
    ''' </summary>
    Public ReadOnly Property vCantidadPendienteRemito As Decimal
        Get
            Return vLineasDeProducto.Sum(Function(x) Math.Max(0, x.v_CantidadPendienteRemitoLinea))
        End Get
    End Property


    Public Const ENTREGA_COMPLETA As String = "COMPLETA"
    Public Const ENTREGA_PARCIAL As String = "PARCIAL"
    Public Const ENTREGA_PENDIENTE As String = "SIN ENTREGAR"

    ''' <summary>
    ''' Derived, not counted from receipts. Example: ordered 15 with 9 pending gives 6 delivered.
    ''' </summary>
    Public ReadOnly Property vCantidadRemitida As Decimal
        Get
            Return vCantidadPedidaProductos - vCantidadPendienteRemito
        End Get
    End Property

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    ''' <summary>
    ''' Counts product lines that still have a positive pending quantity.
    ''' </summary>
    Public ReadOnly Property vRenglonesPendientes As Integer
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
            Return vLineasDeProducto.FindAll(Function(x) x.v_CantidadPendienteRemitoLinea > 0).Count
#Disable Warning BC42016 ' Se obtuvo una conversión implícita de "Long" a "Microsoft.VisualBasic.Collection".
        End Get
    End Property
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso

#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
    ''' <summary>
    ''' Checks run in this order: no product lines gives blank; nothing pending gives COMPLETA; some
    ''' delivered gives PARCIAL; otherwise SIN ENTREGAR. Example: ordered 15, pending 9, delivered 6
    ''' gives PARCIAL.
    ''' </summary>
    Public ReadOnly Property vEstadoEntrega As String
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso
        Get
            If vLineasDeProducto.Count = 0 Then
                Return ""
            ElseIf vCantidadPendienteRemito <= 0 Then
                Return ENTREGA_COMPLETA
            ElseIf vCantidadRemitida > 0 Then
                Return ENTREGA_PARCIAL
            End If
            Return ENTREGA_PENDIENTE
        End Get
    End Property

    ''' <summary>
    ''' Loads lines, their receipt and invoice links, receipt lines, receipts, invoice lines and
    ''' invoices for all given orders in one query per level. It then wires them together in memory
    ''' so the lazy getters and the v properties run without further queries. A null or empty list
    ''' returns at once.
    ''' </summary>
    Public Shared Sub PrecargarComprobantes(lstOrdenCompra As List(Of ordencompra))
        If lstOrdenCompra Is Nothing OrElse lstOrdenCompra.Count = 0 Then Exit Sub

        Dim _Conn As MySqlConnection =
            ClsVariablesSesion.Instancia.getConn

        ' Distinct ids keep the IN list short when the same order appears twice in the input.
        Dim lst_oclOC As List(Of ordencompra_linea) = ordencompra_linea.FillListByOrdenCompraIds(
            (From o As ordencompra In lstOrdenCompra Select o.id).Distinct.ToList,
            _Conn)

        Dim lst_oclclOCL As New List(Of ordencompra_linea_comprobante_linea)
        ' Link rows are only queried when the link table is registered in lstTables; otherwise
        ' every line gets an empty link list below.
        If ClsEnumerados.Instancia.lstTables.Find(Function(x) x.name = "ordencompra_linea_comprobante_linea") IsNot Nothing Then
            lst_oclclOCL = ordencompra_linea_comprobante_linea.FillListByOrdencompraLineaIds(
                (From oocl As ordencompra_linea In lst_oclOC Select oocl.id).Distinct.ToList,
                _Conn
                )
        End If

        Dim lst_Remito_lineaREL = lst_oclclOCL.Where(Function(v) v.remito_linea_id > 0)
        Dim lst_Remito_lineaGroup = (From v In lst_Remito_lineaREL Select v.remito_linea_id).Distinct
        Dim _lst_Remito_linea = remito_linea.FillListByIds(lst_Remito_lineaGroup.ToList, _Conn)
        Dim _lst_Remito = remito.FillListByIds(
            (From v In _lst_Remito_linea Select v.remito_id).Distinct.ToList,
            _Conn)

        Dim lst_Factura_lineaREL = lst_oclclOCL.Where(Function(v) v.factura_linea_id > 0)
        Dim lst_Factura_lineaGroup = (From v In lst_Factura_lineaREL Select v.factura_linea_id).Distinct
        Dim _lst_Factura_linea = factura_linea.FillListByFacturaLineaIDS(lst_Factura_lineaGroup.ToList, _Conn)
        Dim lst_FacturaID = (From v In _lst_Factura_linea Select v.factura_id).ToList
        ' Legacy factura_id values are added to the invoice-line ids before de-duplication, so the
        ' old and new invoice links are fetched in the same query.
        lst_FacturaID.AddRange((From v In lstOrdenCompra Where v.factura_id > 0 Select v.factura_id))
        Dim _lst_Factura = factura.FillListByIds(
            lst_FacturaID.Distinct.ToList,
            _Conn)

        'Armar y asignar
        Dim d_remito As New Dictionary(Of Integer, remito)
        ' Key-to-object maps. Later rows with the same id overwrite earlier ones instead of
        ' throwing.
        For Each v In _lst_Remito
            d_remito(v.id) = v
        Next
        Dim d_factura As New Dictionary(Of Integer, factura)
        For Each v In _lst_Factura
            d_factura(v.id) = v
        Next
        Dim d_remito_linea As New Dictionary(Of Integer, remito_linea)
        For Each v In _lst_Remito_linea
            ' A receipt line whose receipt was not loaded gets an empty remito, so vNroRemitos can
            ' read Remito.anulado without a null check.
            v.Remito = If(d_remito.ContainsKey(v.remito_id), d_remito.Item(v.remito_id), New remito)
            d_remito_linea(v.id) = v
        Next
        Dim d_factura_linea As New Dictionary(Of Integer, factura_linea)
        For Each v In _lst_Factura_linea
            ' Same empty-object fallback for invoice lines whose invoice was not loaded.
            v.Factura = If(d_factura.ContainsKey(v.factura_id), d_factura.Item(v.factura_id), New factura)
            d_factura_linea(v.id) = v
        Next
        Dim d_ordencompra_linea_comprobante_linea As New Dictionary(Of Integer, List(Of ordencompra_linea_comprobante_linea))
        ' Attaches each link to its receipt or invoice line and groups the links by order line id
        ' for the next pass.
        For Each v In lst_oclclOCL
            If v.remito_linea_id > 0 Then
                v.Remito_linea = If(d_remito_linea.ContainsKey(v.remito_linea_id), d_remito_linea.Item(v.remito_linea_id), New remito_linea)
            End If
            If v.factura_linea_id > 0 Then
                v.Factura_linea = If(d_factura_linea.ContainsKey(v.factura_linea_id), d_factura_linea.Item(v.factura_linea_id), New factura_linea)
            End If
            If Not d_ordencompra_linea_comprobante_linea.ContainsKey(v.ordencompra_linea_id) Then
                d_ordencompra_linea_comprobante_linea.Add(v.ordencompra_linea_id, New List(Of ordencompra_linea_comprobante_linea))
            End If
            d_ordencompra_linea_comprobante_linea.Item(v.ordencompra_linea_id).Add(v)
        Next
        Dim d_ordencompra_linea As New Dictionary(Of Integer, List(Of ordencompra_linea))
        ' Every loaded line gets a link list, empty if it has none, so its own lazy loader is not
        ' triggered later.
        For Each v In lst_oclOC
            v.lst_ordencompra_linea_comprobante_linea = If(d_ordencompra_linea_comprobante_linea.ContainsKey(v.id),
                d_ordencompra_linea_comprobante_linea.Item(v.id),
                New List(Of ordencompra_linea_comprobante_linea))
            If Not d_ordencompra_linea.ContainsKey(v.ordencompra_id) Then
                d_ordencompra_linea.Add(v.ordencompra_id, New List(Of ordencompra_linea))
            End If
            d_ordencompra_linea.Item(v.ordencompra_id).Add(v)
        Next
        ' Assigning the line list marks it as loaded for each order. An order without lines gets
        ' an empty list instead of a later query. The legacy invoice is set only when it was
        ' found; otherwise the Factura getter would still query on first read.
        For Each v In lstOrdenCompra
            v.lst_OrdencompraLinea = If(d_ordencompra_linea.ContainsKey(v.id),
                d_ordencompra_linea.Item(v.id),
                New List(Of ordencompra_linea))
            If v.factura_id > 0 AndAlso d_factura.ContainsKey(v.factura_id) Then
                v.Factura = d_factura.Item(v.factura_id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The id is saved first because the loop below resets id to 0 along with the other values.
    ''' </summary>
    Public Sub Refresh()
        Dim _oldId As Integer = id
        ' Iterar sobre todas las propiedades de la instancia
        For Each prop As Reflection.PropertyInfo In Me.GetType().GetProperties()
            ' Verificar si la propiedad es escribible y tiene un método set público
            If prop.CanWrite AndAlso prop.GetSetMethod().IsPublic AndAlso prop.Name <> "nomb_sucursal" AndAlso prop.Name <> "nro_comprobante" Then
                ' Establecer el valor de la propiedad a Nothing
                prop.SetValue(Me, Nothing)
            End If
        Next
        ' Reloads the scalar columns from the database; related objects reload lazily on next
        ' access.
        FillByordencompra(_oldId, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Lists orders for a branch, or for all branches when sucursal_id is 0, optionally limited to
    ''' an inclusive day range on fecha. Both dates must be given for the range to apply. Orders of
    ''' suppliers in categories restricted for the current user's roles are hidden.
    ''' </summary>
    Public Shared Function FillListOrdenesCompraxSucursal(ByRef _Conexion As MySqlConnection,
                                                          ByVal sucursal_id As Integer,
                                                          Optional desde As Date = Nothing,
                                                          Optional hasta As Date = Nothing,
                                                          Optional ByVal comprobante As String = Nothing) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra o " & vbCrLf

                'Norvazo - 01-09-2022 - #13655 - Si el usuario tiene restricciones por categoría, no le muestra las OC de esos proveedores 
                If ClsVariablesSesion.Instancia.Usuario.StringIdsRoles.Trim.Length > 0 Then ' Norvazo 29-03-2023 #14164 Asi filtro es más adecuado, porque si es SOLO ADMIN no hay restricciones por categoría
                    ' When the user has roles, orders are excluded if their supplier's category is
                    ' restricted for any of those roles. Suppliers with no category stay visible
                    ' because the NOT EXISTS finds no restricted category. The role ids are placed
                    ' straight into the SQL text.
                    .CommandText &= " " & vbCrLf &
                                    "                               JOIN proveedor p ON p.id = o.proveedor_id " & vbCrLf &
                                    " WHERE NOT EXISTS (SELECT 1 FROM proveedor_proveedor_categoria ppc JOIN rol_restriccion_linea rrl ON rrl.proveedor_categoria_id=ppc.proveedor_categoria_id JOIN rol_restriccion rr ON rr.id=rrl.rol_restriccion_id WHERE ppc.proveedor_id=p.id AND rr.rol_id IN (" &
                        ClsVariablesSesion.Instancia.Usuario.StringIdsRoles & ")) " & vbCrLf
                Else
                    ' Gives the optional filters below a WHERE clause to attach their leading AND
                    ' to when no role filter was added.
                    .CommandText &= " WHERE 1=1"
                End If


                If sucursal_id > 0 Then
                    .CommandText &= " AND o.sucursal_id = ?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                End If

                ' DATE() drops the time part, so orders from any hour of the hasta day are
                ' included.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= " AND DATE(o.fecha) BETWEEN ?desde AND ?hasta "
                    .Parameters.AddWithValue("?desde", desde)
                    .Parameters.AddWithValue("?hasta", hasta)
                End If

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' Returns only orders of the branch that have not been authorized, that is, whose
    ''' usuario_auth_id is NULL.
    ''' </summary>
    Public Shared Function FillListOrdenesCompraDetalle(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra o" & vbCrLf _
                                & "WHERE sucursal_id = ?sucursal_id AND ISNULL(usuario_auth_id) "
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' The branch filter uses the session's current branch, not a parameter. Results are limited to
    ''' one supplier and an inclusive day range.
    ''' </summary>
    Public Shared Function FillListByProveedor(ByRef _Conexion As MySqlConnection,
                                               proveedor_id As Integer,
                                               desde As Date, hasta As Date) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra o" & vbCrLf _
                                & "WHERE sucursal_id = ?sucursal_id"
                .CommandText &= " AND DATE(fecha) BETWEEN ?desde AND ?hasta " _
                            & " AND proveedor_id=?proveedor_id"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' Next order number for a branch. It takes the part of nro_orden after the first hyphen as an
    ''' unsigned number, adds 1 to the highest, and returns 1 when the branch has no orders.
    ''' Example: "0003-00000125" as the highest gives 126. A number without a hyphen is converted
    ''' whole.
    ''' </summary>
    Public Function ReturnLastNro(sucursal_id As Integer) As Integer
        Dim _PComprobante As New MySqlParameter
        Using Cmd As New MySqlCommand

            With Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)), UNSIGNED INTEGER)) +1, 1) AS nuevo " & vbCrLf _
                            & " FROM ordencompra " & vbCrLf _
                            & " WHERE sucursal_id = ?sucursal_id "
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' Duplicate-number check against the session's branch rather than this order's sucursal_id.
    ''' Any matching row, including this order itself once saved, returns True.
    ''' </summary>
    Public Function Exists() As Boolean
        Using Cmd As New MySqlCommand

            With Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT COUNT(*) FROM ordencompra o " & vbCrLf _
                & " WHERE o.sucursal_id =?sucursal_id AND o.nro_orden=?nro_orden"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?nro_orden", nro_orden)
                If .ExecuteScalar > 0 Then Return True
            End With
            Return False
        End Using
    End Function

    ''' <summary>
    ''' The inner join keeps only orders whose legacy factura_id matches an existing invoice. Each
    ''' filter is applied only when supplied: sucursal_id 0 means every branch, and the date range
    ''' needs both ends.
    ''' </summary>
    Public Shared Function FillListWithFactura(ByRef _Conexion As MySqlConnection,
                                               Optional sucursal_id As Integer = 0,
                                               Optional desde As Date = Nothing,
                                               Optional hasta As Date = Nothing) As List(Of ordencompra)
        Using Cmd As New MySqlCommand
            Dim oLista As New List(Of ordencompra)
            With Cmd
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)

                .CommandText = "SELECT " & CAMPOS & vbCrLf & "FROM ordencompra o INNER JOIN factura f ON f.id = o.factura_id " & vbCrLf
                ' Branches cover branch plus dates, branch only, and dates only, so each
                ' combination gets a single well-formed WHERE clause; with neither, no WHERE is
                ' added.
                If sucursal_id <> 0 AndAlso (desde <> Nothing And hasta <> Nothing) Then
                    .CommandText &= "WHERE o.sucursal_id = ?sucursal_id AND (DATE(o.fecha) BETWEEN ?desde AND ?hasta) "
                ElseIf sucursal_id <> 0 Then
                    .CommandText &= "WHERE o.sucursal_id = ?sucursal_id "
                ElseIf desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= "WHERE DATE(o.fecha) BETWEEN ?desde AND ?hasta "

                End If

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

End Class
