' Loads an order list's related records in a fixed series of batched, id-filtered queries and
' links the results to the orders in memory. Only the relations whose flags are set are queried.
' The method also has two checks for whether an order number is already used within a branch.
' Every query runs on the session connection from ClsVariablesSesion. The loader first collects
' all rows and then runs two passes: one over order lines and one over orders.
Imports MySql.Data.MySqlClient

Partial Public Class orden

    ''' <summary>
    ''' Each relation is read with one query over a distinct id list, not one query per order. Rows
    ''' are then matched with List.Find or FindAll, which are linear scans, so the cost grows with
    ''' orders times rows. A caller can pass lstOrdLin to reuse order lines it already has. Because
    ''' the parameter is ByRef, the lines loaded here are handed back through it.
    ''' </summary>
    Public Shared Sub CargarRelacionesAlgunas(ByRef lst_Orden As List(Of orden), Optional Proveedor As proveedor = Nothing, Optional ByRef lstOrdLin As List(Of orden_linea) = Nothing, Optional cargarClienteVeh As Boolean = False, Optional cargarProductos As Boolean = False, Optional cargarPropiedadesProd As Boolean = False, Optional cargarTrabajos As Boolean = False, Optional cargarMateriales As Boolean = False, Optional cargarComunicaciones As Boolean = False, Optional cargarCaracteristicas As Boolean = False, Optional cargarFacturas As Boolean = False)
        ' For an empty order list the method does nothing, and lstOrdLin is not filled.
        If lst_Orden.Count > 0 Then
            If Proveedor Is Nothing Then Proveedor = New proveedor
            'Cargar todas las lineas de estas ordenes, pues se supone que son pocas ordenes
            Dim lstOrdId = lst_Orden.Select(Function(x) x.id).Distinct.ToList
            ' A list passed in by the caller is used unchanged and is not checked against
            ' lst_Orden. Lines belonging to orders outside lst_Orden end up with a Nothing Orden
            ' at the first loop.
            If lstOrdLin Is Nothing Then lstOrdLin = orden_linea.FillListByOrdenIds(lstOrdId, ClsVariablesSesion.Instancia.getConn)
            Dim lstOrdLinId As List(Of Integer) = lstOrdLin.Select(Function(x) x.id).Distinct.ToList
            ' Extraordinary orders and line movements are loaded whatever the flags say, because
            ' the first loop always attaches them.
            Dim lstOrdExt = orden_extraordinaria.FillListByOrdenLineaIds(lstOrdLinId, ClsVariablesSesion.Instancia.getConn)
            Dim lstMovsOrd = movimiento.FillListByOrdenLineaIds(lstOrdLin.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)

            ' These lists, like the other flag-dependent ones below, are only read inside blocks
            ' guarded by the same flag. Without that flag they stay unassigned.
            Dim lst_cliente As List(Of cliente)
            Dim lst_telefono As List(Of telefono)
            Dim lst_vehiculo As List(Of vehiculo)
            If cargarClienteVeh Then
                lst_cliente = cliente.FillListByClienteIds(lst_Orden.Select(Function(x) x.cliente_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                ' Phone numbers belong to the client's entidad, not to the client id. This is why
                ' they are fetched by entidad_id.
                lst_telefono = telefono.FillListByEntidadIds(lst_cliente.Select(Function(x) x.entidad_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lst_vehiculo = vehiculo.FillListByIds(lst_Orden.Select(Function(x) x.vehiculo_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            End If

            Dim lstComunicacionLinea As List(Of comunicacion_linea)
            Dim lstComunicacion As List(Of comunicacion)
            Dim lstTarea As List(Of tarea)
            If cargarComunicaciones Then
                ' The loading runs in three steps. First come the communication lines the order
                ' lines point to, then their communications. Then comes every line of those
                ' communications, so each communication can carry its sibling lines. Tasks are
                ' fetched only for the lines that are referenced.
                Dim lstComLinOrden = comunicacion_linea.FillListByIds(lstOrdLin.Select(Function(x) x.comunicacion_linea_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lstComunicacion = comunicacion.FillListByIds(lstComLinOrden.Select(Function(x) x.comunicacion_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lstComunicacionLinea = comunicacion_linea.FillListByComunicacionIds(lstComunicacion.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lstTarea = tarea.FillListByComunicacionLineaIds(lstComLinOrden.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            End If

            Dim lst_pordStk As List(Of orden_producto_stk)
            Dim lst_prodstk As List(Of producto_stk)
            Dim lst_prod As List(Of producto)
            Dim lst_propprod As List(Of propiedad_producto)
            Dim lst_propstk As List(Of propiedad_producto_stk)
            Dim lst_movProdStk As List(Of movimiento)
            Dim lst_ordlin As List(Of orden_linea)
            Dim lst_orden_fornitura As List(Of orden_fornitura)
            If cargarProductos Then
                lst_pordStk = orden_producto_stk.FillListByOrdenIds(lstOrdId, ClsVariablesSesion.Instancia.getConn)
                ' Runs before producto_stk is loaded, letting orden_producto_stk fill its own
                ' relations on the same objects.
                orden_producto_stk.CargarRelaciones(lst_pordStk)
                lst_prodstk = producto_stk.FillListByIds(lst_pordStk.Select(Function(x) x.producto_stk_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lst_prod = producto.FillListByIds(lst_prodstk.Select(Function(x) x.producto_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn, Nothing)
                If cargarPropiedadesProd Then
                    lst_propprod = propiedad_producto.FillListByProductoIds(lst_prod.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                    lst_propstk = propiedad_producto_stk.FillListByProdStkIds(lst_prodstk.Select(Function(x) x.id).Distinct.ToList())
                End If
                ' Loads every movement of the stock items, including movements from other orders.
                ' It then loads the order lines those movements point to, keeping only ids above
                ' zero. These lines are separate from lstOrdLin.
                lst_movProdStk = movimiento.FillListByProductoStkIds(lst_prodstk.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lst_ordlin = orden_linea.FillListByIds(lst_movProdStk.FindAll(Function(x) x.orden_linea_id > 0).Select(Function(x) x.orden_linea_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                ' Supply rows are loaded under the products flag and are attached in that same
                ' branch of the second loop.
                lst_orden_fornitura = orden_fornitura.FillListByOrdenIds(lstOrdId, ClsVariablesSesion.Instancia.getConn)
            End If

            Dim lst_ordenMat As List(Of orden_material)
            If cargarMateriales Then
                lst_ordenMat = orden_material.FillListByOrdenIds(lstOrdId, ClsVariablesSesion.Instancia.getConn)
            End If

            Dim lst_ordenTra As List(Of orden_trabajo)
            Dim lst_trbPrecio As List(Of trabajo_precio)
            If cargarTrabajos Then
                lst_ordenTra = orden_trabajo.FillListByOrdenIds(lstOrdId, ClsVariablesSesion.Instancia.getConn)
                ' orden_trabajo and trabajo_precio each get their own relations filled before the
                ' prices are matched to jobs below.
                orden_trabajo.CargarRelaciones(lst_ordenTra)
                lst_trbPrecio = trabajo_precio.FillListByIds(lst_ordenTra.Select(Function(x) x.trabajo_precio_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn, Nothing, 0)
                trabajo_precio.CargarRelaciones(lst_trbPrecio, Nothing)
            End If

            Dim lstFactLinea As List(Of factura_linea)
            If cargarFacturas Then
                lstFactLinea = factura_linea.FillListByOrdenIds(lstOrdId, ClsVariablesSesion.Instancia.getConn)
                factura_linea.CargarRelaciones(lstFactLinea)
            End If

            Dim lstCaracteristicas As List(Of orden_caracteristica)
            If cargarCaracteristicas Then
                lstCaracteristicas = orden_caracteristica.FillListByOrdenIds(lstOrdId, ClsVariablesSesion.Instancia.getConn)
            End If

            ' The first pass links each order line to its order, extraordinary orders, movements
            ' and, when asked, its communication. It leaves each line with non-null lists.
            For Each ordLin In lstOrdLin
                ordLin.Orden = lst_Orden.Find(Function(x) x.id = ordLin.orden_id)
                Dim lst_oex = lstOrdExt.FindAll(Function(x) x.orden_linea_id = ordLin.id)
                ' An empty match also gets a new list, so callers can iterate without null checks.
                If lst_oex IsNot Nothing AndAlso lst_oex.Count > 0 Then
                    ordLin.lst_orden_extraordinaria = lst_oex
                Else
                    ordLin.lst_orden_extraordinaria = New List(Of orden_extraordinaria)
                End If
                Dim lstMovs As List(Of movimiento) = lstMovsOrd.FindAll(Function(x) x.orden_linea_id = ordLin.id)
                If lstMovs IsNot Nothing Then
                    ordLin.lstMovimiento = lstMovs
                Else
                    ordLin.lstMovimiento = New List(Of movimiento)
                End If
                ' Gives each movement a back-reference, so code holding a movement can reach its
                ' line and, through it, its order.
                For Each mov In ordLin.lstMovimiento
                    mov.Orden_linea = ordLin
                Next

                If cargarComunicaciones Then
                    ' The search covers the full set of communication lines. It still finds the
                    ' referenced line because that line's communication was loaded at step 29.
                    Dim com_lin = lstComunicacionLinea.Find(Function(x) x.id = ordLin.comunicacion_linea_id)
                    If com_lin IsNot Nothing Then
                        ordLin.Comunicacion_Linea = com_lin
                        Dim com = lstComunicacion.Find(Function(x) x.id = com_lin.comunicacion_id)
                        If com IsNot Nothing Then
                            ordLin.Comunicacion_Linea.Comunicacion = com
                        Else
                            ordLin.Comunicacion_Linea.Comunicacion = New comunicacion
                        End If
                        ' Each order line of the same communication gets its own FindAll result,
                        ' holding every line of that communication.
                        ordLin.Comunicacion_Linea.Comunicacion.lst_ComunicacionLinea = lstComunicacionLinea.FindAll(Function(x) x.comunicacion_id = com_lin.comunicacion_id)
                        Dim lst_tareaAux = lstTarea.FindAll(Function(x) x.comunicacion_linea_id = com_lin.id)
                        If lst_tareaAux IsNot Nothing Then
                            ' com_lin is the same object as ordLin.Comunicacion_Linea, so the
                            ' tasks are reachable from the order line.
                            com_lin.lst_Tarea = lst_tareaAux
                        Else
                            com_lin.lst_Tarea = New List(Of tarea)
                        End If
                    Else
                        ' When no communication line matches, empty placeholders are set so that
                        ' ordLin.Comunicacion_Linea.Comunicacion can be dereferenced safely.
                        ordLin.Comunicacion_Linea = New comunicacion_linea
                        ordLin.Comunicacion_Linea.Comunicacion = New comunicacion
                    End If
                End If

            Next

            ' The second pass fills each order's collections from the batches, filtering by
            ' orden_id.
            For Each orden In lst_Orden
                ' Only a supplier with a positive id is set as the workshop. The same instance is
                ' then shared by every order in the list.
                If Proveedor.id > 0 Then orden.v_Taller = Proveedor

                ' lstOrdLin can contain lines of other orders, so this filter decides which lines
                ' each order owns.
                Dim filtordlin = lstOrdLin.FindAll(Function(x) x.orden_id = orden.id)
                If filtordlin IsNot Nothing Then
                    orden.lst_OrdenLinea = filtordlin
                Else
                    orden.lst_OrdenLinea = New List(Of orden_linea)
                End If

                If cargarClienteVeh Then
                    Dim _cliente = lst_cliente.Find(Function(x) x.id = orden.cliente_id)
                    Dim _listTel = If(_cliente IsNot Nothing, lst_telefono.FindAll(Function(x) x.entidad_id = _cliente.entidad_id), Nothing)
                    If _cliente IsNot Nothing Then
                        orden.Cliente = _cliente
                    Else
                        orden.Cliente = New cliente
                    End If

                    If _listTel IsNot Nothing Then
                        orden.Cliente.lstTelefono = _listTel
                    Else
                        orden.Cliente.lstTelefono = New List(Of telefono)
                    End If

                    ' Vehiculo is left untouched when no vehicles were loaded. When loaded but not
                    ' matched, Find sets it to Nothing.
                    If lst_vehiculo IsNot Nothing AndAlso lst_vehiculo.Count > 0 Then orden.Vehiculo = lst_vehiculo.Find(Function(x) x.id = orden.vehiculo_id)
                End If

                If cargarProductos Then
                    Dim lst_filtOP = lst_pordStk.FindAll(Function(x) x.orden_id = orden.id)
                    Dim listFornituras = lst_orden_fornitura.FindAll(Function(x) x.orden_id = orden.id)

                    If lst_filtOP IsNot Nothing Then
                        orden.lst_OrdenProducto_stk = lst_filtOP
                    Else
                        orden.lst_OrdenProducto_stk = New List(Of orden_producto_stk)
                    End If

                    If listFornituras IsNot Nothing Then
                        orden.lst_OrdenFornitura = listFornituras
                    Else
                        orden.lst_OrdenFornitura = New List(Of orden_fornitura)
                    End If

                    ' For each product row, the stock item, product, properties and movements are
                    ' attached. A missing stock item or product is replaced by an empty object
                    ' rather than left Nothing.
                    For Each org In orden.lst_OrdenProducto_stk
                        Dim prod_stk = lst_prodstk.Find(Function(x) x.id = org.producto_stk_id)
                        If prod_stk IsNot Nothing Then
                            org.Producto_stk = prod_stk
                            Dim prod = lst_prod.Find(Function(x) x.id = org.Producto_stk.producto_id)

                            If prod IsNot Nothing Then
                                org.Producto_stk.Producto = prod
                                If cargarPropiedadesProd Then
                                    org.Producto_stk.lst_PropiedadProducto_stk = lst_propstk.FindAll(Function(x) x.producto_stk_id = org.Producto_stk.id)
                                    org.Producto_stk.lst_PropiedadProducto = lst_propprod.FindAll(Function(x) x.producto_id = org.Producto_stk.producto_id)
                                    'Asignar
                                    org.Producto_stk.Producto.lst_PropiedadProducto = org.Producto_stk.lst_PropiedadProducto
                                End If
                                ' All movements of the stock item are attached, matched by the
                                ' row's stock id. These include movements recorded against other
                                ' orders.
                                org.Producto_stk.lst_Movimiento = lst_movProdStk.FindAll(Function(x) x.producto_stk_id = org.producto_stk_id)
                                For Each _movimiento In org.Producto_stk.lst_Movimiento
                                    ' Each movement starts with an empty line. When it has a
                                    ' positive orden_linea_id, that line is replaced by the
                                    ' matching row from lst_ordlin loaded at step 52.
                                    _movimiento.Orden_linea = New orden_linea 'Inicializar la linea del movimiento
                                    If _movimiento.orden_linea_id > 0 Then _movimiento.Orden_linea = lst_ordlin.Find(Function(x) x.id = _movimiento.orden_linea_id)
                                Next
                            Else
                                org.Producto_stk.Producto = New producto
                            End If

                        Else
                            org.Producto_stk = New producto_stk
                        End If
                    Next
                End If

                If cargarMateriales Then
                    Dim lst_filtMat = lst_ordenMat.FindAll(Function(x) x.orden_id = orden.id)
                    If lst_filtMat IsNot Nothing Then
                        orden.lst_OrdenMaterial = lst_filtMat
                    Else
                        orden.lst_OrdenMaterial = New List(Of orden_material)
                    End If
                End If

                If cargarTrabajos Then
                    Dim lst_filttra = lst_ordenTra.FindAll(Function(x) x.orden_id = orden.id)
                    If lst_filttra IsNot Nothing Then
                        orden.lst_OrdenTrabajo = lst_filttra
                    Else
                        orden.lst_OrdenTrabajo = New List(Of orden_trabajo)
                    End If

                    For Each ord In orden.lst_OrdenTrabajo
                        ' A job whose price id is not in lst_trbPrecio gets Trabajo_precio =
                        ' Nothing, since no placeholder is used here.
                        ord.Trabajo_precio = lst_trbPrecio.Find(Function(x) x.id = ord.trabajo_precio_id)
                    Next
                End If

                If cargarFacturas Then
                    ' Invoice lines are matched on their own orden_id column, not through the
                    ' order lines.
                    Dim lstFactLinOrden = lstFactLinea.FindAll(Function(x) x.orden_id = orden.id)
                    If lstFactLinOrden IsNot Nothing Then
                        orden.lst_FacturaLinea = lstFactLinOrden
                    Else
                        orden.lst_FacturaLinea = New List(Of factura_linea)
                    End If
                End If

                If cargarCaracteristicas Then
                    Dim lstCarOrd = lstCaracteristicas.FindAll(Function(x) x.orden_id = orden.id)
                    If lstCarOrd IsNot Nothing Then
                        orden.lst_OrdenCaracteristica = lstCarOrd
                    Else
                        orden.lst_OrdenCaracteristica = New List(Of orden_caracteristica)
                    End If
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Counts orders in the session's branch that carry this nro_orden, without excluding the
    ''' current order's own id. For an order already saved, its own row makes the result True. The
    ''' branch comes from the session, not from this object's sucursal_id.
    ''' </summary>
    <Obsolete("Usar NroRepetido que verifica por el id actual.")> _
    Public Function isExists() As Boolean
        Using cmd As New MySqlCommand
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            cmd.CommandText = "SELECT COUNT(*) FROM orden o JOIN sucursal s on o.sucursal_id = s.id" & vbCrLf _
                & " WHERE s.id =?sucursal_id AND nro_orden=?nro_orden"

            With cmd.Parameters
                .AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .AddWithValue("?nro_orden", nro_orden)
            End With

            ' ExecuteScalar returns an Object holding the COUNT(*). It is compared with zero under
            ' late binding.
            Return cmd.ExecuteScalar > 0
        End Using
    End Function

    ''' <summary>
    ''' Returns True when another order in this object's own sucursal_id has the same nro_orden.
    ''' Excluding the current id lets an existing order pass. For example, order id 15 with number
    ''' 100 in branch 2 returns False when only it holds number 100. It returns True if order 9 in
    ''' branch 2 also has number 100.
    ''' </summary>
    Public Function NroRepetido() As Boolean

        Using comm As New MySqlCommand
            comm.Connection = ClsVariablesSesion.Instancia.getConn
            ' The CAMPOS columns are read into a DataTable, and only the row count is used for the
            ' result.
            comm.CommandText = "SELECT " & CAMPOS & vbCrLf _
                & " FROM orden o WHERE sucursal_id=?sucursal_id AND nro_orden=?nro_orden AND id<>?id"
            With comm.Parameters
                .AddWithValue("?sucursal_id", sucursal_id)
                .AddWithValue("?nro_orden", nro_orden)
                .AddWithValue("?id", id)
            End With

            Dim da As New MySqlDataAdapter(comm)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt.Rows.Count > 0
        End Using

    End Function


End Class
