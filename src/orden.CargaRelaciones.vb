' Extends orden with a bulk loader for related records and three queries on order numbers within a
' branch (sucursal). CargarRelacionesAlgunas has two phases. First it collects distinct ids and
' fetches each related table once, gated by its flags. Then it links the results to the orders and
' order lines in memory with List.Find and FindAll, so the number of queries depends on the flags
' rather than on how many orders are passed. The numbering methods run MySQL queries on the
' session connection from ClsVariablesSesion.
Imports MySql.Data.MySqlClient
Imports modEntities.orden_linea
Partial Public Class orden

    ''' <summary>
    ''' Fills navigation properties of every order in lst_Orden in place. lstOrdLin is ByRef: if the
    ''' caller passes Nothing, the list fetched here is written back to the caller's variable. A
    ''' list the caller supplies is linked to orders by orden_id instead, and lines whose order is
    ''' not in lst_Orden end up with Orden = Nothing.
    ''' </summary>
    Public Shared Sub CargarRelacionesAlgunas(ByRef lst_Orden As List(Of orden), Optional Proveedor As proveedor = Nothing,
                                    Optional ByRef lstOrdLin As List(Of orden_linea) = Nothing,
                                    Optional cargarClienteVeh As Boolean = False,
                                    Optional cargarProductos As Boolean = False,
                                    Optional cargarPropiedadesProd As Boolean = False,
                                    Optional cargarTrabajos As Boolean = False,
                                    Optional cargarMateriales As Boolean = False,
                                    Optional cargarComunicaciones As Boolean = False,
                                    Optional cargarCaracteristicas As Boolean = False,
                                    Optional cargarFacturas As Boolean = False)
        ' With an empty order list nothing is fetched or assigned, and a Nothing lstOrdLin stays
        ' Nothing.
        If lst_Orden.Count > 0 Then
            If Proveedor Is Nothing Then
                ' A blank proveedor keeps the later Proveedor.id check from dereferencing Nothing,
                ' so v_Taller is set only when a real provider with a positive id is passed.
                Proveedor = New proveedor
            End If
            ' Distinct keeps repeated orders from producing duplicate ids in the lookup lists
            ' passed to the FillList methods.
            Dim lstOrd_Id = lst_Orden.Select(Function(x) x.id).Distinct.ToList()
            If lstOrdLin Is Nothing Then
                lstOrdLin = orden_linea.FillListByOrdenIds(lstOrd_Id, ClsVariablesSesion.Instancia.getConn)
            End If

            Dim lstOrdL_Id = lstOrdLin.Select(Function(x) x.id).Distinct.ToList()
            ' Extraordinary entries and movements are fetched for every order line whatever the
            ' flags are, because the first linking loop always assigns them.
            Dim lstOrdEx = orden_extraordinaria.FillListByOrdenLineaIds(lstOrdL_Id, ClsVariablesSesion.Instancia.getConn)
            Dim lstMov = movimiento.FillListByOrdenLineaIds(lstOrdLin.Select(Function(x) x.id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
            Dim lstCliente As List(Of cliente)
            Dim lstTelefono As List(Of telefono)
            Dim lstVehiculo As List(Of vehiculo)
            ' These lists stay Nothing when the flag is off; every later use sits behind the same
            ' flag, so the flags must not be changed between the fetch and linking phases.
            If cargarClienteVeh Then
                lstCliente = cliente.FillListByClienteIds(lst_Orden.Select(Function(x) x.cliente_id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
                lstTelefono = telefono.FillListByEntidadIds(lstCliente.Select(Function(x) x.entidad_id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
                lstVehiculo = vehiculo.FillListByIds(lst_Orden.Select(Function(x) x.vehiculo_id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
            End If
            Dim lstCL As List(Of comunicacion_linea)
            Dim lstComLinea As List(Of comunicacion_linea)
            Dim lstCom As List(Of comunicacion)
            Dim lstTar As List(Of tarea)
            ' The chain runs as follows: communication lines referenced by order lines, then their
            ' parent communications, then all lines of those communications (siblings included),
            ' then the tasks of the referenced lines.
            If cargarComunicaciones Then
                lstCL = comunicacion_linea.FillListByIds(lstOrdLin.Select(Function(x) x.comunicacion_linea_id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
                lstCom = comunicacion.FillListByIds(lstCL.Select(Function(x) x.comunicacion_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lstComLinea = comunicacion_linea.FillListByComunicacionIds(lstCom.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lstTar = tarea.FillListByComunicacionLineaIds(lstCL.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            End If
            Dim lstOrdProd As List(Of orden_producto_stk)
            Dim lstProducto_stk As List(Of producto_stk)
            Dim lstProducto As List(Of producto)
            Dim lstPropProd As List(Of propiedad_producto)
            Dim lstPropProdStk As List(Of propiedad_producto_stk)
            Dim lstMovProd As List(Of movimiento)
            Dim lstOrdLinProd As List(Of orden_linea)
            Dim fornituras As List(Of orden_fornitura)
            Dim lstOrdMat As List(Of orden_material)
            Dim lstOrdTr As List(Of orden_trabajo)
            Dim lstTrabPrecio As List(Of trabajo_precio)
            Dim lstFacturaLinea As List(Of factura_linea)
            Dim lstOrdCarac As List(Of orden_caracteristica)


            If cargarProductos Then
                lstOrdProd = orden_producto_stk.FillListByOrdenIds(lstOrd_Id, ClsVariablesSesion.Instancia.getConn)
                ' The child relations are loaded before the stock items are fetched from the
                ' producto_stk_id values.
                orden_producto_stk.CargarRelaciones(lstOrdProd)
                lstProducto_stk = producto_stk.FillListByIds(lstOrdProd.Select(Function(x) x.producto_stk_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                lstProducto = producto.FillListByIds(lstProducto_stk.Select(Function(x) x.producto_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                If cargarPropiedadesProd Then
                    lstPropProd = propiedad_producto.FillListByProductoIds(lstProducto.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                    ' Stock-level properties are keyed by producto_stk id, while product-level
                    ' properties are keyed by producto id.
                    lstPropProdStk = propiedad_producto_stk.FillListByProdStkIds(lstProducto_stk.Select(Function(x) x.id).Distinct.ToList)
                End If
                Dim lstProdStk_Id = lstProducto_stk.Select(Function(x) x.id).Distinct.ToList()
                ' All movements of each stock item are loaded, not just those of the orders being
                ' processed.
                lstMovProd = movimiento.FillListByProductoStkIds(lstProdStk_Id, ClsVariablesSesion.Instancia.getConn)
                ' Only movements with a positive orden_linea_id point to an order line, so ids of
                ' 0 or less are dropped before the fetch; the lines returned may belong to orders
                ' outside lst_Orden.
                lstOrdLinProd = orden_linea.FillListByIds(lstMovProd.FindAll(Function(x) x.orden_linea_id > 0).Select(Function(x) x.orden_linea_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                ' Fornituras are loaded under cargarProductos rather than under a flag of their
                ' own.
                fornituras = orden_fornitura.FillListByOrdenIds(lstOrd_Id, ClsVariablesSesion.Instancia.getConn)
            End If

            If cargarMateriales Then
                lstOrdMat = orden_material.FillListByOrdenIds(lstOrd_Id, ClsVariablesSesion.Instancia.getConn)
            End If


            If cargarTrabajos Then
                lstOrdTr = orden_trabajo.FillListByOrdenIds(lstOrd_Id, ClsVariablesSesion.Instancia.getConn)
                orden_trabajo.CargarRelaciones(lstOrdTr)
                lstTrabPrecio = trabajo_precio.FillListByIds(lstOrdTr.Select(Function(x) x.trabajo_precio_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
                trabajo_precio.CargarRelaciones(lstTrabPrecio)
            End If

            If cargarFacturas Then
                lstFacturaLinea = factura_linea.FillListByOrdenIds(lstOrd_Id, ClsVariablesSesion.Instancia.getConn)
                factura_linea.CargarRelaciones(lstFacturaLinea)
            End If

            If cargarCaracteristicas Then
                lstOrdCarac = orden_caracteristica.FillListByOrdenIds(lstOrd_Id, ClsVariablesSesion.Instancia.getConn)
            End If

            ' First linking pass: each order line gets its parent order, extraordinary entries,
            ' movements and, optionally, its communication.
            For Each item In lstOrdLin
                item.Orden = lst_Orden.Find(Function(x) x.id = item.orden_id)
                Dim lstOE = lstOrdEx.FindAll(Function(x) x.orden_linea_id = item.id)
                ' List.FindAll returns an empty list rather than Nothing when nothing matches, so
                ' every line ends up with a non-null list here and in the similar branches below.
                If lstOE IsNot Nothing AndAlso lstOE.Count > 0 Then
                    item.lst_orden_extraordinaria = lstOE
                Else
                    item.lst_orden_extraordinaria = New List(Of orden_extraordinaria)
                End If
                Dim lstMovE = lstMov.FindAll(Function(x) x.orden_linea_id = item.id)
                If lstMovE IsNot Nothing Then
                    item.lstMovimiento = lstMovE
                Else
                    item.lstMovimiento = New List(Of movimiento)
                End If
                ' A back-reference lets code holding a movement reach its order line.
                For Each itemMov In item.lstMovimiento
                    itemMov.Orden_linea = item
                Next
                If cargarComunicaciones Then
                    ' The line is taken from lstComLinea, the sibling list, so the same instance
                    ' also appears in Comunicacion.lst_ComunicacionLinea. A referenced line whose
                    ' parent communication was not returned is not in that list and falls to the
                    ' placeholder branch.
                    Dim objComLin = lstComLinea.Find(Function(x) x.id = item.comunicacion_linea_id)
                    If objComLin IsNot Nothing Then
                        item.Comunicacion_Linea = objComLin
                        Dim objCom = lstCom.Find(Function(x) x.id = objComLin.comunicacion_id)
                        If objCom IsNot Nothing Then
                            item.Comunicacion_Linea.Comunicacion = objCom
                        Else
                            item.Comunicacion_Linea.Comunicacion = New comunicacion
                        End If
                        ' With a placeholder communication, the filter compares against that blank
                        ' object's id.
                        item.Comunicacion_Linea.Comunicacion.lst_ComunicacionLinea = lstComLinea.FindAll(Function(x) x.comunicacion_id = item.Comunicacion_Linea.Comunicacion.id)
                        Dim lstTarL = lstTar.FindAll(Function(x) x.comunicacion_linea_id = objComLin.id)
                        If lstTarL IsNot Nothing Then
                            objComLin.lst_Tarea = lstTarL
                        Else
                            objComLin.lst_Tarea = New List(Of tarea)
                        End If
                    Else
                        ' Placeholders let callers navigate Comunicacion_Linea.Comunicacion
                        ' without null checks when the referenced line is missing.
                        item.Comunicacion_Linea = New comunicacion_linea
                        item.Comunicacion_Linea.Comunicacion = New comunicacion
                    End If

                End If
            Next
            ' Second linking pass: each order gets its lines and whichever optional collections
            ' were fetched.
            For Each itemOrden In lst_Orden
                ' If Proveedor.id is not positive, v_Taller keeps whatever value it already had.
                If Proveedor.id > 0 Then
                    itemOrden.v_Taller = Proveedor
                End If
                Dim lstOrdL = lstOrdLin.FindAll(Function(x) x.orden_id = itemOrden.id)
                If lstOrdL IsNot Nothing Then
                    itemOrden.lst_OrdenLinea = lstOrdL
                Else
                    itemOrden.lst_OrdenLinea = New List(Of orden_linea)
                End If
                If cargarClienteVeh Then
                    Dim objCliente = lstCliente.Find(Function(x) x.id = itemOrden.cliente_id)
                    ' Telephones are matched through the client's entidad_id, not its id; an
                    ' unmatched client gets an empty list.
                    Dim lstT = If(objCliente IsNot Nothing, lstTelefono.FindAll(Function(x) x.entidad_id = objCliente.entidad_id), New List(Of telefono))
                    If objCliente IsNot Nothing Then
                        itemOrden.Cliente = objCliente
                    Else
                        itemOrden.Cliente = New cliente
                    End If
                    If lstT IsNot Nothing Then
                        itemOrden.Cliente.lstTelefono = lstT
                    Else
                        itemOrden.Cliente.lstTelefono = New List(Of telefono)
                    End If
                    ' Unlike Cliente, Vehiculo gets no placeholder: it is Nothing when no vehicle
                    ' matches, and it is left untouched when the vehicle list is empty.
                    If lstVehiculo IsNot Nothing AndAlso lstVehiculo.Count > 0 Then itemOrden.Vehiculo = lstVehiculo.Find(Function(x) x.id = itemOrden.vehiculo_id)
                End If

                If cargarProductos Then
                    Dim lstOrdProd_E = lstOrdProd.FindAll(Function(x) x.orden_id = itemOrden.id)
                    Dim lstForn = fornituras.FindAll(Function(x) x.orden_id = itemOrden.id)
                    If lstOrdProd_E IsNot Nothing Then
                        itemOrden.lst_OrdenProducto_stk = lstOrdProd_E
                    Else
                        itemOrden.lst_OrdenProducto_stk = New List(Of orden_producto_stk)
                    End If
                    If lstForn IsNot Nothing Then
                        itemOrden.lst_OrdenFornitura = lstForn
                    Else
                        itemOrden.lst_OrdenFornitura = New List(Of orden_fornitura)
                    End If
                    ' Each order-product row is resolved to its stock item and then to the
                    ' product; a missing level gets a blank object, and the deeper data is
                    ' skipped.
                    For Each itemOpSTK In itemOrden.lst_OrdenProducto_stk
                        Dim objProd_stk = lstProducto_stk.Find(Function(x) x.id = itemOpSTK.producto_stk_id)
                        If objProd_stk IsNot Nothing Then
                            itemOpSTK.Producto_stk = objProd_stk
                            Dim objProd = lstProducto.Find(Function(x) x.id = objProd_stk.producto_id)
                            If objProd IsNot Nothing Then
                                itemOpSTK.Producto_stk.Producto = objProd
                                If cargarPropiedadesProd Then
                                    itemOpSTK.Producto_stk.lst_PropiedadProducto_stk = lstPropProdStk.FindAll(Function(x) x.producto_stk_id = itemOpSTK.Producto_stk.id)
                                    ' Stock item and product share one property list object,
                                    ' assigned on the next line, so changing it through one path
                                    ' is visible through the other.
                                    itemOpSTK.Producto_stk.lst_PropiedadProducto = lstPropProd.FindAll(Function(x) x.producto_id = itemOpSTK.Producto_stk.Producto.id)
                                    itemOpSTK.Producto_stk.Producto.lst_PropiedadProducto = itemOpSTK.Producto_stk.lst_PropiedadProducto
                                End If

                                ' Matching on producto_stk_id attaches every loaded movement of
                                ' that stock item, including movements from other orders.
                                itemOpSTK.Producto_stk.lst_Movimiento = lstMovProd.FindAll(Function(x) x.producto_stk_id = itemOpSTK.producto_stk_id)
                                For Each itemMp In itemOpSTK.Producto_stk.lst_Movimiento
                                    ' The blank line is the default for movements with no order
                                    ' line. For a positive id, Find returns Nothing if that line
                                    ' was not returned by the fetch.
                                    itemMp.Orden_linea = New orden_linea
                                    If itemMp.orden_linea_id > 0 Then
                                        itemMp.Orden_linea = lstOrdLinProd.Find(Function(x) x.id = itemMp.orden_linea_id)
                                    End If
                                Next
                            Else
                                ' With no product found, the stock item gets neither properties
                                ' nor movements.
                                itemOpSTK.Producto_stk.Producto = New producto
                            End If
                        Else
                            itemOpSTK.Producto_stk = New producto_stk
                        End If
                    Next
                End If

                If cargarMateriales Then
                    Dim lstOrdMatE = lstOrdMat.FindAll(Function(x) x.orden_id = itemOrden.id)
                    If lstOrdMatE IsNot Nothing Then
                        itemOrden.lst_OrdenMaterial = lstOrdMatE
                    Else
                        itemOrden.lst_OrdenMaterial = New List(Of orden_material)
                    End If
                End If

                If cargarTrabajos Then
                    Dim lstOrdTrE = lstOrdTr.FindAll(Function(x) x.orden_id = itemOrden.id)
                    If lstOrdTrE IsNot Nothing Then
                        itemOrden.lst_OrdenTrabajo = lstOrdTrE
                    Else
                        itemOrden.lst_OrdenTrabajo = New List(Of orden_trabajo)
                    End If
                    For Each itemOrdTr In itemOrden.lst_OrdenTrabajo
                        ' Trabajo_precio is Nothing when the price id is not among the fetched
                        ' rows.
                        itemOrdTr.Trabajo_precio = lstTrabPrecio.Find(Function(x) x.id = itemOrdTr.trabajo_precio_id)
                    Next
                End If

                If cargarFacturas Then
                    Dim lstOrdfac = lstFacturaLinea.FindAll(Function(x) x.orden_id = itemOrden.id)
                    If lstOrdfac IsNot Nothing Then
                        itemOrden.lst_FacturaLinea = lstOrdfac
                    Else
                        itemOrden.lst_FacturaLinea = New List(Of factura_linea)
                    End If
                End If

                If cargarCaracteristicas Then
                    Dim lstOrdC = lstOrdCarac.FindAll(Function(x) x.orden_id = itemOrden.id)
                    If lstOrdC IsNot Nothing Then
                        itemOrden.lst_OrdenCaracteristica = lstOrdC
                    Else
                        itemOrden.lst_OrdenCaracteristica = New List(Of orden_caracteristica)
                    End If
                End If

            Next
        End If
    End Sub


    ''' <summary>
    ''' Counts matches in the session's current branch, not the object's own sucursal_id, and does
    ''' not exclude the object's own row, so an already-saved order always matches itself.
    ''' </summary>
    <Obsolete("Usar NroRepetido que verifica por el id actual.")>
    Public Function isExists() As Boolean
        Using comm As New MySqlCommand()
            With comm
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT COUNT(*) FROM orden o JOIN sucursal s on o.sucursal_id = s.id
 WHERE s.id =?sucursal_id AND nro_orden=?nro_orden"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?nro_orden", nro_orden)
                ' The count comes back as an Object and is compared numerically; any count above
                ' zero means the number is taken.
                If .ExecuteScalar > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        End Using
    End Function
    ''' <summary>
    ''' Returns True when another order in the object's own branch has the same nro_orden. Excluding
    ''' the current id lets a saved order keep its number; for an order with id 0, every row with
    ''' that number counts.
    ''' </summary>
    Public Function NroRepetido() As Boolean
        Using comm As New MySqlCommand()
            With comm
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' The full CAMPOS column list is selected, but only the row count of the filled
                ' DataTable is used.
                .CommandText = "SELECT " & CAMPOS & "
 FROM orden o WHERE sucursal_id=?sucursal_id AND nro_orden=?nro_orden AND id<>?id"

                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Parameters.AddWithValue("?nro_orden", nro_orden)
                .Parameters.AddWithValue("?id", id)
                Dim adapter As New MySqlDataAdapter(comm)
                Dim table As New DataTable()
                adapter.Fill(table)
                If table.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        End Using
    End Function

    ''' <summary>
    ''' Computes the next numeric order number for a branch, using the session branch unless a
    ''' nonzero sucursalID is given.
    ''' </summary>
    Public Function ReturnLastNro(Optional sucursalID As Integer = 0) As Integer
        Using comm As New MySqlCommand()
            With comm
                Dim sucId As Integer = ClsVariablesSesion.Instancia.Sucursal.id
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' The text after the first hyphen is taken as the number. For example, with
                ' "A-15", LOCATE gives 2 and LENGTH gives 4, so RIGHT(...,2) returns "15",
                ' converted to 15; a maximum of 15 yields 16. Without a hyphen, LOCATE is 0 and
                ' the whole value is converted. With no orders, MAX is NULL and IFNULL returns 1.
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)),UNSIGNED INTEGER))+1,1) AS nuevo
 FROM orden o JOIN sucursal s on o.sucursal_id = s.id
 WHERE s.id =?sucursal_id"

                ' The parameter is bound after this override, so the query always uses the branch
                ' chosen here.
                If sucursalID <> 0 Then
                    sucId = sucursalID
                End If

                .Parameters.AddWithValue("?sucursal_id", sucId)

                ' ExecuteScalar returns the single "nuevo" value, converted with CInt.
                Return CInt(.ExecuteScalar)
            End With
        End Using
    End Function
End Class
