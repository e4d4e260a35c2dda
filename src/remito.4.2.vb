' Loads remito records and attaches their related data in memory, runs two read queries that
' return remitos or line view models, and exposes the remito's columns as properties, some of them
' lazily loaded navigation objects. CargarRelaciones first gathers distinct ids from the remitos
' and their lines and fetches each related table once per id list on the session connection. It
' then walks every remito and line, wiring the fetched objects onto them. The queries build SQL
' around the CAMPOS column list and fill a DataTable through MySqlDataAdapter before mapping rows.
' Navigation getters query only while their backing field is still Nothing, so objects already
' assigned by CargarRelaciones come back without a query.
Imports MySql.Data.MySqlClient
Imports System.Math
Imports modFunciones

Partial Public Class remito

    ''' <summary>
    ''' Batch loader with two phases: it bulk-fetches every related table by id list, then links the
    ''' results in memory. This keeps the query count per table constant instead of one per remito.
    ''' The remitos in lstRemitos are changed in place and the same list is returned. Because lstRl
    ''' is ByRef, when the caller passes Nothing the lines loaded here are written back to the
    ''' caller's variable.
    ''' </summary>
    Public Shared Function CargarRelaciones(ByRef lstRemitos As List(Of remito), Optional ByRef lstRl As List(Of remito_linea) = Nothing, Optional proveedorCatalogo As proveedor = Nothing) As List(Of remito)
        Dim lstComunicacionLinea As New List(Of comunicacion_linea)
        Dim lstComunicacion As New List(Of comunicacion)

        Dim lstEntidades As New List(Of entidad)

        Dim lstProductoStk As New List(Of producto_stk)
        Dim lstProducto As New List(Of producto)
        Dim lstPrCalcu As List(Of producto_calculo)
        Dim lstMovi As New List(Of movimiento)

        Dim lstProveedores As New List(Of proveedor)


        ' ********************************************************************
        Dim listaRemFactLinIDs As List(Of Integer)
        Dim lstFactRemFact As New List(Of factura_linea_remito_linea)
        Dim listaFacLinIDs As List(Of Integer)
        Dim listaFacLin As List(Of factura_linea)
        Dim listaFacIDs As List(Of Integer)
        Dim listaFac As List(Of factura)
        ' **********************************************************************

        If lstRl Is Nothing Then
            ' Lines are fetched for the distinct remito ids only when the caller did not supply
            ' them, so a caller can reuse lines it already holds.
            lstRl = remito_linea.FillListByRemitoIds(lstRemitos.Select(Function(r) r.id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
        End If
        '**********************************************************************
        listaFacLinIDs = lstRl.Select(Function(x) x.factura_linea_id
                                   ).Distinct.ToList
        ' Invoice lines come first because the invoice ids at 38 are read from them; both lists
        ' are used later when linking each remito line to its Factura_Linea.
        listaFacLin = factura_linea.FillListByFacturaLineaIDS(listaFacLinIDs, ClsVariablesSesion.Instancia.getConn)
        listaFacIDs = listaFacLin.Select(Function(x) x.factura_id
                                   ).Distinct.ToList
        listaFac = factura.FillListByIds(listaFacIDs, ClsVariablesSesion.Instancia.getConn)
        '*******************************************************************
        lstComunicacionLinea = comunicacion_linea.FillListByIds(lstRemitos.Where(Function(r) r.comunicacion_linea_id > 0).Select(Function(r) r.comunicacion_linea_id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)

        lstComunicacion = comunicacion.FillListByIds(lstComunicacionLinea.Select(Function(x) x.comunicacion_id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)

        ' Origin, destination and transport all point into the same entidad table, so their ids
        ' are merged into one list and fetched together.
        Dim listaEntidadesIDs As List(Of Integer) = lstRemitos.Select(Function(x) x.entidad_origen_id).Distinct.ToList
        listaEntidadesIDs.AddRange(lstRemitos.Select(Function(x) x.entidad_destino_id).Distinct.ToList)
        listaEntidadesIDs.AddRange(lstRemitos.Select(Function(x) x.transporte_id).Distinct.ToList)
        ' Zero and negative ids are dropped and duplicates across the three sources are removed.
        ' For example, origen 5, destino 0 and transporte 5 give [5, 0, 5], which becomes [5], so
        ' one query returns the single entity used twice.
        listaEntidadesIDs = listaEntidadesIDs.FindAll(Function(x) x > 0).Distinct.ToList
        lstEntidades = entidad.FillListByEntidadIds(listaEntidadesIDs, ClsVariablesSesion.Instancia.getConn)

        Dim listaProductoStkIDs As List(Of Integer) = lstRl.Where(Function(rl) rl.producto_stk_id > 0).Select(Function(rl) rl.producto_stk_id).Distinct.ToList()
        lstProductoStk = producto_stk.FillListByIds(listaProductoStkIDs, ClsVariablesSesion.Instancia.getConn)

        Dim listaProductoIDs As List(Of Integer) = lstRl.Where(Function(rl) rl.producto_id > 0).Select(Function(rl) rl.producto_id).Distinct.ToList()
        ' Products reached only through a stock record are added to the directly referenced ones,
        ' so the lookup at 134 can find the stock's product in lstProducto.
        listaProductoIDs.AddRange(lstProductoStk.Select(Function(x) x.producto_id).Distinct.ToList)
        listaProductoIDs = listaProductoIDs.Distinct.ToList()
        lstProducto = producto.FillListByIds(listaProductoIDs, ClsVariablesSesion.Instancia.getConn, Nothing)

        'para cada producto_id consulto en producto totales la estructura de costo más nueva 
        'de esta manera antes de hallar los precios en revisión ya tengo el costo actualizado
        lstPrCalcu = producto_calculo.FillListByProductoIds(listaProductoIDs, ClsVariablesSesion.Instancia.getConn, 0, 0, Nothing, Date.MinValue, Nothing)

        ' These provider ids come from the cost calculations, not from the products; they feed the
        ' loop at 73.
        Dim listaProvIds As List(Of Integer) = lstPrCalcu.Select(Function(x) x.proveedor_id).Distinct.ToList()
        lstProveedores = proveedor.FillListByIDS(listaProvIds, ClsVariablesSesion.Instancia.getConn)

        'Traigo los proveedores de los productos, de ahi sqcare el simbolo
        Dim listaProvProdIds As List(Of Integer) = lstProducto.Select(Function(x) x.ProveedorCatalogo.id).Distinct.ToList
        Dim lstProveedoresProds As List(Of proveedor) = proveedor.FillListByIDS(listaProvProdIds, ClsVariablesSesion.Instancia.getConn)
        Dim lstCostMat As New List(Of costo_material)

        'paseme al producto el proveedor relacionado a cada calc_producto_total
        For Each x In lstPrCalcu
            ' Every calculation gets a Proveedor object, an empty one when its proveedor_id is
            ' zero, so readers of x.Proveedor do not meet Nothing for those rows.
            If x.proveedor_id > 0 Then x.Proveedor = lstProveedores.Find(Function(prov) prov.id = x.proveedor_id) Else x.Proveedor = New proveedor
        Next

        'Seteo el proveedorCatalogo_id al mismo que el proveedorCatalogo que pase como parametro
        If proveedorCatalogo IsNot Nothing Then
            ' When a catalogue provider with a positive id is passed, it replaces
            ' ProveedorCatalogo on every loaded product. This runs after the ids at 68 were taken,
            ' so that list still reflects each product's own provider.
            If proveedorCatalogo.id > 0 Then
                For Each uProducto In lstProducto
                    uProducto.ProveedorCatalogo = proveedorCatalogo
                Next
            End If
        End If

        'cargo los proveedores del remito (factura(a)->proveedor_id)
        Dim listaProveedorAdicIds As List(Of Integer) = (From n In lstRemitos
            Select n.getAdicional(vNombreAdicProveedorId) _
            ).Select(Function(provId) If(IsNumeric(provId), CInt(provId), 0)).ToList

        ' lstProveedores is reused here and now holds the providers named in each remito's
        ' adicional. The calculation loop at 73 must stay before this line because it needs the
        ' earlier contents.
        lstProveedores = proveedor.FillListByIDS(listaProveedorAdicIds, ClsVariablesSesion.Instancia.getConn)


        ' Saco los detalles del remito (factura_linea_remito_linea)
        lstFactRemFact = factura_linea_remito_linea.FillListByRemitoLineaIds(lstRl.Select(Function(rl) rl.id).Distinct.ToList)

        ' Each navigation property is first set to an empty object, so ids of zero or less yield
        ' an empty instance instead of letting the lazy getters query. If a Find returns Nothing,
        ' the setter stores Nothing, and a later getter access falls back to its single-row load.
        For Each [rem] In lstRemitos

            [rem].Comunicacion_linea = New comunicacion_linea
            If [rem].comunicacion_linea_id > 0 Then
                [rem].Comunicacion_linea = lstComunicacionLinea.Find(Function(u) u.id = [rem].comunicacion_linea_id)
                [rem].Comunicacion_linea.Comunicacion = lstComunicacion.Find(Function(u) u.id = [rem].Comunicacion_linea.comunicacion_id)
            End If
            [rem].EntidadOrigen = New entidad
            If [rem].entidad_origen_id > 0 Then
                [rem].EntidadOrigen = lstEntidades.Find(Function(e) e.id = [rem].entidad_origen_id)
            End If
            [rem].EntidadDestino = New entidad
            If [rem].entidad_destino_id > 0 Then
                [rem].EntidadDestino = lstEntidades.Find(Function(e) e.id = [rem].entidad_destino_id)
            End If
            [rem].Transporte = New entidad
            If [rem].transporte_id > 0 Then
                [rem].Transporte = lstEntidades.Find(Function(t) t.id = [rem].transporte_id)
            End If

            ' Lines are attached by remito_id; any line in lstRl whose remito is not in lstRemitos
            ' is left unattached.
            [rem].lst_RemitoLinea = lstRl.FindAll(Function(rl) rl.remito_id = [rem].id)

            'Factura(a)/Cliente_ST
            Dim adic_cliente_ST As String = [rem].getAdicional(vNombreAdicProveedorId)
            ' The adicional is a string, so the > 0 test here and the id comparison at 122 depend
            ' on VB converting the numeric text implicitly. Text that is not numeric gets an empty
            ' proveedor.
            If IsNumeric(adic_cliente_ST) AndAlso adic_cliente_ST > 0 Then
                [rem]._vProveedorAdicional = lstProveedores.Find(Function(c) c.id = adic_cliente_ST)
            Else
                [rem]._vProveedorAdicional = New proveedor
            End If

            For Each rlin In [rem].lst_RemitoLinea
                ' Back-reference so code that holds a line can reach its parent remito without a
                ' query.
                rlin.Remito = [rem]

                rlin.Producto_Stk = New producto_stk
                If rlin.producto_stk_id > 0 Then
                    rlin.Producto_Stk = lstProductoStk.Find(Function(ps) ps.id = rlin.producto_stk_id)
                    rlin.Producto_Stk.lst_Movimiento = lstMovi.FindAll(Function(m) m.producto_stk_id = rlin.Producto_Stk.id)
                    rlin.Producto_Stk.Producto = lstProducto.Find(Function(p) p.id = rlin.Producto_Stk.producto_id)
                    ' The stock record and its product share the same calculation list instance,
                    ' so a change made through one is visible through the other.
                    rlin.Producto_Stk.Producto.lstProductoCalculo = lstPrCalcu.FindAll(Function(uPc) uPc.producto_id = rlin.Producto_Stk.producto_id)
                    rlin.Producto_Stk.lstProductoCalculo = rlin.Producto_Stk.Producto.lstProductoCalculo
                    rlin.Producto_Stk.lst_CostoMaterial = lstCostMat.FindAll(Function(cm) cm.producto_stk_id = rlin.Producto_Stk.id)
                End If

                rlin.Producto = New producto
                If rlin.producto_id > 0 Then
                    rlin.Producto = lstProducto.Find(Function(p) p.id = rlin.producto_id)
                    rlin.Producto.lstProductoCalculo = lstPrCalcu.FindAll(Function(uPc) uPc.producto_id = rlin.producto_id)
                End If

                ' FindAll already returns an empty list when nothing matches; the explicit branch
                ' only skips the search when there are no links at all.
                If lstFactRemFact.Count > 0 Then
                    rlin.lst_factura_Linea_Remito_Linea = lstFactRemFact.FindAll(Function(u) u.remito_linea_id = rlin.id)
                Else
                    rlin.lst_factura_Linea_Remito_Linea = New List(Of factura_linea_remito_linea)
                End If

                '29092
                If rlin.factura_linea_id > 0 Then
                    ' The invoice line and its invoice are taken from the lists preloaded at 37
                    ' and 40. The else branch gives an empty pair so callers can read
                    ' Factura_Linea.Factura without a null check.
                    rlin.Factura_Linea = listaFacLin.Find(Function(x) x.id = rlin.factura_linea_id)
                    rlin.Factura_Linea.Factura = listaFac.Find(Function(y) y.id = rlin.Factura_Linea.factura_id)
                Else
                    rlin.Factura_Linea = New factura_linea
                    rlin.Factura_Linea.Factura = New factura
                End If

            Next
        Next

        Return lstRemitos
    End Function

    '11082020
    Public Shared Function getRemitoLineaMovimientoProductoIngreso(remitoId As Integer) As List(Of remitoLineaViewModel)
        ' Returns one view model per incoming movement of the remito. Rows are restricted by
        ' joining movimiento_estado on efecto 'INGRESO', so a remito with no incoming movements
        ' yields an empty list. The stock id and the product's code and description are added to
        ' the CAMPOS columns, with cod_bar aliased as codigo.
        Using cmd As New MySqlCommand
            Dim lst As New List(Of remitoLineaViewModel)
            With cmd
                .Parameters.AddWithValue("?remitoId", remitoId)
                .CommandText = "
SELECT " & CAMPOS & ",p.cod_bar AS codigo,p.descripcion,ps.id AS producto_stk_id
                        FROM remito r 
                        JOIN movimiento m ON m.remito_id = r.id
                        JOIN movimiento_estado me ON me.id=m.movimiento_estado_id AND me.efecto = 'INGRESO'
                        JOIN producto_stk ps ON m.producto_stk_id = ps.id
                        JOIN producto p ON p.id=ps.producto_id
                        WHERE r.id= ?remitoId
"
                ' The shared session connection is used here. MySqlDataAdapter.Fill opens it if
                ' closed and returns it to that state; Using disposes only the command.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                lst = remitoLineaViewModel.CargarListaremitoLineaViewModel(Dt)
            End With
            Return lst
        End Using
    End Function

    '29092
    Public Shared Function FillListByVNLFactOrRemLineaIds(factOrRemLineaIds As List(Of Integer), buscarPorFactLin As Boolean, ByRef _conexion As MySqlConnection) As List(Of remito)
        ' Returns remitos with pertenece 'VNL' that have a line matching the given ids. The flag
        ' chooses whether the ids are matched against factura_linea_id or remito_linea_id. An
        ' empty id list runs no query and returns an empty list. The join yields one row per
        ' matching line, so a remito with several matches appears once per match.
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of remito)

            If factOrRemLineaIds.Count > 0 Then
                With cmd
                    Dim cadenaIDs As String
                    ' cadenaIDs starts as Nothing, which VB concatenation treats as empty text.
                    ' For ids {4, 9} the loop builds "4,9," and the Remove at 203 drops the
                    ' trailing comma, leaving "4,9". The Count check at 197 keeps this from
                    ' running on an empty list.
                    For Each uId As Integer In factOrRemLineaIds
                        cadenaIDs += uId & ","
                    Next
                    cadenaIDs = cadenaIDs.Remove(cadenaIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM remito r 
 JOIN remito_linea rl ON rl.remito_id = r.id" & vbCrLf
                    If buscarPorFactLin Then
                        .CommandText &= " WHERE rl.factura_linea_id IN (" & cadenaIDs & ")" & vbCrLf
                    Else
                        'buscar por remito_linea_id
                        .CommandText &= " WHERE rl.remito_linea_id IN (" & cadenaIDs & ")" & vbCrLf
                    End If
                    ' Appended after either WHERE branch, so the pertenece filter always applies;
                    ' the vbCrLf on each earlier fragment keeps the clauses separated.
                    .CommandText &= " AND r.pertenece = 'VNL'"
                    .Connection = _conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable

                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If

            Return Lista

        End Using
    End Function

    ''' <summary>
    ''' Converts each DataTable row into a view model through CargarFilaViewModel, appending in row
    ''' order to the list the caller provides. An empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarListaViewModel(ByRef Dt As DataTable, ByRef Lista As List(Of remitoLineaViewModel))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New remitoLineaViewModel
                CargarFilaViewModel(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFilaViewModel(ByRef Fila As DataRow, ByRef O As remitoLineaViewModel)
        ' The base remito columns are mapped generically through dbTABLAS.CargarFila; the three
        ' extra join columns are read by hand below. A DBNull becomes "" for text and 0 for the
        ' stock id.
        dbTABLAS.CargarFila(O, tabla, Fila)
        If Not Fila("cod_bar") Is DBNull.Value Then
            O.cod_bar = CStr(Fila("cod_bar"))
        Else
            O.cod_bar = ""
        End If
        If Not Fila("descripcion") Is DBNull.Value Then
            O.descripcion = CStr(Fila("descripcion"))
        Else
            O.descripcion = ""
        End If
        If Not Fila("producto_stk_id") Is DBNull.Value Then
            O.producto_stk_id = CInt(Fila("producto_stk_id"))
        Else
            O.producto_stk_id = 0
        End If
    End Sub

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property num_remito As String
        Get
            Return _num_remito
        End Get
        Set(value As String)
            _num_remito = value
        End Set
    End Property

    Public Property fechahora As DateTime
        Get
            Return _fechahora
        End Get
        Set(value As DateTime)
            _fechahora = value
        End Set
    End Property

    Public Property pertenece As String
        Get
            Return _pertenece
        End Get
        Set(value As String)
            _pertenece = value
        End Set
    End Property

    Public Property entregado As DateTime
        Get
            Return _entregado
        End Get
        Set(value As DateTime)
            _entregado = value
        End Set
    End Property

    Public Property anulado As Boolean
        Get
            Return _anulado
        End Get
        Set(value As Boolean)
            _anulado = value
        End Set
    End Property

    Public Property comunicacion_linea_id As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(value As Integer)
            _comunicacion_linea_id = value
        End Set
    End Property

    Public Property sucursal_origen_id As Integer
        Get
            Return _sucursal_origen_id
        End Get
        Set(value As Integer)
            _sucursal_origen_id = value
        End Set
    End Property

    Public Property sucursal_destino_id As Integer
        Get
            Return _sucursal_destino_id
        End Get
        Set(value As Integer)
            _sucursal_destino_id = value
        End Set
    End Property

    Public Property entidad_origen_id As Integer
        Get
            Return _entidad_origen_id
        End Get
        Set(value As Integer)
            _entidad_origen_id = value
        End Set
    End Property

    Public Property entidad_destino_id As Integer
        Get
            Return _entidad_destino_id
        End Get
        Set(value As Integer)
            _entidad_destino_id = value
        End Set
    End Property

    Public Property transporte_id As Integer
        Get
            Return _transporte_id
        End Get
        Set(value As Integer)
            _transporte_id = value
        End Set
    End Property

    Public Property cliente_sucursal_id As Integer
        Get
            Return _cliente_sucursal_id
        End Get
        Set(value As Integer)
            _cliente_sucursal_id = value
        End Set
    End Property

    Public Property usuario_id As Integer
        Get
            Return _usuario_id
        End Get
        Set(value As Integer)
            _usuario_id = value
        End Set
    End Property

    Public Property pto_vta_id As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(value As Integer)
            _pto_vta_id = value
        End Set
    End Property

    Public Property observaciones As String
        Get
            Return _observaciones
        End Get
        Set(value As String)
            _observaciones = value
        End Set
    End Property

    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(value As String)
            _adicionales = value
        End Set
    End Property

    Public Property excluir_control_factura As Boolean
        Get
            Return _excluir_control_factura
        End Get
        Set(value As Boolean)
            _excluir_control_factura = value
        End Set
    End Property

    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(value As String)
            _tipo = value
        End Set
    End Property

    Public Property nro_acta As String
        Get
            Return _nro_acta
        End Get
        Set(value As String)
            _nro_acta = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Public Property Comunicacion_linea As comunicacion_linea
        Get
            ' The loaded object is cached in the field, so changing comunicacion_linea_id
            ' afterwards does not refresh it unless the field is reset to Nothing through the
            ' setter. With an id of zero or less, an empty object is cached and no query runs.
            If _Comunicacion_linea Is Nothing Then
                _Comunicacion_linea = New comunicacion_linea
                If _comunicacion_linea_id > 0 Then
                    _Comunicacion_linea.FillBycomunicacion_linea(_comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Comunicacion_linea
        End Get
        Set(value As comunicacion_linea)
            _Comunicacion_linea = value
        End Set
    End Property

    Public Property EntidadOrigen As entidad
        Get
            ' Same lazy pattern as Comunicacion_linea: build an empty entidad, fill it only for a
            ' positive id, then cache it.
            If _EntidadOrigen Is Nothing Then
                _EntidadOrigen = New entidad
                If _entidad_origen_id > 0 Then
                    _EntidadOrigen.FillByEntidad(_entidad_origen_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _EntidadOrigen
        End Get
        Set(value As entidad)
            _EntidadOrigen = value
        End Set
    End Property

    Public Property EntidadDestino As entidad
        Get
            ' Same lazy pattern, keyed on entidad_destino_id; CargarRelaciones normally assigns
            ' this through the setter, so no query runs here.
            If _EntidadDestino Is Nothing Then
                _EntidadDestino = New entidad
                If _entidad_destino_id > 0 Then
                    _EntidadDestino.FillByEntidad(_entidad_destino_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _EntidadDestino
        End Get
        Set(value As entidad)
            _EntidadDestino = value
        End Set
    End Property

    Public Property ClienteSucursal As cliente_sucursal
        Get
            ' Unlike the entities above, ClienteSucursal is not assigned by CargarRelaciones, so
            ' the first read always goes through this getter and issues one query when
            ' cliente_sucursal_id is positive.
            If _ClienteSucursal Is Nothing Then
                _ClienteSucursal = New cliente_sucursal
                If _cliente_sucursal_id > 0 Then
                    _ClienteSucursal.FillBycliente_sucursal(_cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ClienteSucursal
        End Get
        Set(value As cliente_sucursal)
            _ClienteSucursal = value
        End Set
    End Property

End Class
