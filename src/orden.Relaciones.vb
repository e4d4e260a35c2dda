' Derives an order's current equipment state either from its budgets or from its equipment's state
' history, taking the entry with the latest fechahora, and returns a new empty equipo_estado when
' there is nothing to pick. Related orders are gathered by a depth-first walk over the
' stock-product lines whose related-order additional value is numeric, and a path list stops
' cycles. The loaders fetch product lines, materials, works and their dependent records for a
' whole list of orders in batched calls, then attach them to each order in memory.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports modEntities.Enumeraciones

Partial Public Class orden

    Public ReadOnly Property vEquipoEstadoEnPresupuesto As equipo_estado
        Get
            If equipo_id > 0 AndAlso vLstPresupuestos.Count > 0 Then
                ' OrderBy is a stable sort, so when several budgets share the latest fechahora,
                ' Last returns the one listed last in vLstPresupuestos.
                Return vLstPresupuestos.OrderBy(Function(x) x.EquipoEstadoPresupuesto.Equipo_estado.fechahora).Last.EquipoEstadoPresupuesto.Equipo_estado
            Else
                ' Callers get an empty object rather than Nothing when equipo_id is zero or
                ' negative or when there are no budgets.
                Return New equipo_estado
            End If
        End Get
    End Property

    Public ReadOnly Property vEquipoEstado As equipo_estado
        Get
            If equipo_id > 0 Then
                If Equipo.lstEquipoEstado.Count > 0 Then
                    Return Equipo.lstEquipoEstado.OrderBy(Function(x) x.fechahora).Last
                End If
            End If
            Return New equipo_estado
        End Get
    End Property

    Public ReadOnly Property vEstadoEquipoAire As String
        Get
            Dim Estado As String = Nothing
            If equipo_id > 0 Then
                If Equipo.lstEquipoEstado.Count > 0 Then
                    ' Estado stays Nothing when there is no equipment or no state history;
                    ' otherwise it takes the air-equipment state of the newest entry.
                    Estado = Equipo.lstEquipoEstado.OrderBy(Function(x) x.fechahora).Last.vEquipoAireEstado.estadoEquipo
                End If
            End If
            Return Estado
        End Get
    End Property

    Public ReadOnly Property vEquipoEstadoOrden As equipo_estado
        Get
            If equipo_id > 0 Then
                If Equipo.lstEquipoEstado.OrderBy(Function(x) x.fechahora).Count > 0 Then
                    Return Equipo.lstEquipoEstado.OrderBy(Function(x) x.fechahora).Last
                End If
            End If
            Return New equipo_estado
        End Get
    End Property

    Public ReadOnly Property vLstSugerenciasActivas As List(Of orden_caracteristica)
        Get
            ' FindAll builds a new list, so adding to or removing from the result leaves
            ' lst_OrdenCaracteristica unchanged.
            Return lst_OrdenCaracteristica.FindAll(Function(x) x.Caracteristica.tipo = "SUGERENCIA ORDEN" AndAlso Not x.vFinalizada)
        End Get
    End Property

    Public Shared Function lstOrdenesRelacionadas(Ord As orden) As List(Of orden)
        lstOrdenesRelacionadas = New List(Of orden)
        ' When no line qualifies, the function returns the empty list created above.
        If Ord.lst_OrdenProducto_stk.FindAll(Function(x) IsNumeric(x.getAdicional(orden_producto_stk.vNombreAdicOrdenRelacionada))).Any Then

            For Each Opro In Ord.lst_OrdenProducto_stk.FindAll(Function(x) IsNumeric(x.getAdicional(orden_producto_stk.vNombreAdicOrdenRelacionada)))

                lstOrdenesRelacionadas.Add(Opro.OrdenRelacionada)
                ' The path starts with Ord.id, so the walk never returns to the starting order.
                ' For example, if A links to B and B links to A and C, this yields B, then C, and
                ' A is skipped.
                lstOrdenesRelacionadas.AddRange(lstOrdenesRelacionadasRuta(Opro.OrdenRelacionada, New List(Of Object) From {Ord.id}))
            Next
        End If
    End Function

    ''' <summary>
    ''' Related orders of Ord, skipping any order already on the current path.
    ''' </summary>
    Private Shared Function lstOrdenesRelacionadasRuta(Ord As orden, Ruta As List(Of Object)) As List(Of orden)
        Dim Resultado As New List(Of orden)
        ' The path works as a stack: this push and the removal at the end mark Ord as an ancestor
        ' only while its own branch is being walked.
        Ruta.Add(Ord.id)
        For Each Opro In Ord.lst_OrdenProducto_stk.FindAll(Function(x) IsNumeric(x.getAdicional(orden_producto_stk.vNombreAdicOrdenRelacionada)))
            If Not Ruta.Contains(Opro.OrdenRelacionada.id) Then
                Resultado.Add(Opro.OrdenRelacionada)
                Resultado.AddRange(lstOrdenesRelacionadasRuta(Opro.OrdenRelacionada, Ruta))
            End If
        Next
        ' Popping Ord restores the caller's path, so a sibling branch may still reach Ord again.
        Ruta.RemoveAt(Ruta.Count - 1)
        Return Resultado
    End Function


    Public Shared Sub CargarRelacionesBasicas(ByRef lst_Orden As List(Of orden))
        If lst_Orden.Count > 0 Then
            ' Distinct keeps each order id to one entry in the batched queries that follow.
            Dim lstIdsOrdenes = lst_Orden.Select(Function(x) x.id).Distinct.ToList
            Dim VarSesion = ClsVariablesSesion.Instancia
            Dim lst_OrdProd_stk = orden_producto_stk.FillListByOrdenIds(lstIdsOrdenes, VarSesion.getConn)
            ' The calls are chained: stock-product ids come from the loaded lines, and product ids
            ' come from the loaded stock products, so the order of these calls matters.
            Dim lst_ProdStk = producto_stk.FillListByIds(lst_OrdProd_stk.Select(Function(x) x.producto_stk_id).Distinct.ToList(), VarSesion.getConn)
            Dim lst_Prod = producto.FillListByIds(lst_ProdStk.Select(Function(x) x.producto_id).Distinct.ToList(), VarSesion.getConn)
            Dim lst_OrdMat = orden_material.FillListByOrdenIds(lstIdsOrdenes, VarSesion.getConn)
            Dim lst_OrdTrab = orden_trabajo.FillListByOrdenIds(lstIdsOrdenes, VarSesion.getConn)
            Dim lst_TrabajoPrecio = trabajo_precio.FillListByIds(lst_OrdTrab.Select(Function(x) x.trabajo_precio_id).Distinct.ToList(), VarSesion.getConn)
            ' The price relations are loaded once for the whole batch before they are attached to
            ' each work line below.
            trabajo_precio.CargarRelaciones(lst_TrabajoPrecio)

            For Each Ord In lst_Orden
                Dim lst_OrdProd_stkloc = lst_OrdProd_stk.FindAll(Function(x) x.orden_id = Ord.id)
                Dim lst_OrdMatloc = lst_OrdMat.FindAll(Function(x) x.orden_id = Ord.id)
                Dim lst_OrdTrabloc = lst_OrdTrab.FindAll(Function(x) x.orden_id = Ord.id)
                If Not lst_OrdProd_stkloc Is Nothing Then Ord.lst_OrdenProducto_stk = lst_OrdProd_stkloc Else Ord.lst_OrdenProducto_stk = New List(Of orden_producto_stk)
                If Not lst_OrdMatloc Is Nothing Then Ord.lst_OrdenMaterial = lst_OrdMatloc Else Ord.lst_OrdenMaterial = New List(Of orden_material)
                If Not lst_OrdTrabloc Is Nothing Then Ord.lst_OrdenTrabajo = lst_OrdTrabloc Else Ord.lst_OrdenTrabajo = New List(Of orden_trabajo)
                For Each Ordtrb In Ord.lst_OrdenTrabajo
                    ' Find returns Nothing when no loaded price matches trabajo_precio_id.
                    Ordtrb.Trabajo_precio = lst_TrabajoPrecio.Find(Function(x) x.id = Ordtrb.trabajo_precio_id)
                Next
                For Each ordPStk In Ord.lst_OrdenProducto_stk
                    ordPStk.Producto_stk = lst_ProdStk.Find(Function(x) x.id = ordPStk.producto_stk_id)
                    ' This step assumes that a stock product was found for the line on the
                    ' previous step.
                    ordPStk.Producto_stk.Producto = lst_Prod.Find(Function(x) x.id = ordPStk.Producto_stk.producto_id)
                Next
            Next
            VarSesion = Nothing


        End If


    End Sub

    ''' <summary>
    ''' Carga las relaciones de la lista de órdenes
    ''' </summary>
    ''' <param name="lst_Orden"></param>
    ''' <param name="Proveedor">proveedor abierto de trabajoprecio al que se llegará </param>
    Public Shared Sub CargarRelaciones(ByRef lst_Orden As List(Of orden), Optional Proveedor As proveedor = Nothing, Optional ByRef lstOrdLin As List(Of orden_linea) = Nothing)
        ' All eight flags are True, so every optional relation group is loaded.
        CargarRelacionesAlgunas(lst_Orden, Proveedor, lstOrdLin, True, True, True, True, True, True, True, True)
    End Sub

End Class
