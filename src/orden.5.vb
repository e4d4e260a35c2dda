' Partial members of the order class that derive read-only views from the order's line, material,
' work, product and fornitura lists, plus the related client, vehicle and equipment. One group
' finds the latest shipment or reception line for the current workshop (v_Taller) and collects the
' materials attached to it. Another group turns material lists into " | "-joined strings, where
' TALLER quantities appear bare and all others appear in parentheses. The rest produce display
' strings and cost, bonus and price totals. Each getter recomputes from the lists on every access,
' and most of them skip rows whose EstadoFila is "D"; only vLstGruposModificados keeps a backing
' field.
Imports System.Data.SqlClient
Imports moduloSolicitud
Imports modFunciones.FuncConsulta
Imports modFunciones.FuncTexto
Imports modFunciones
Imports modRecursos
Imports System.ComponentModel
Imports System.Windows.Forms

Partial Public Class orden

    ''' <summary>
    ''' Materials linked to the latest shipment line for the current workshop. v_lstOrdenLineaEnvios
    ''' is sorted by fechahora, so FindLast returns the most recent one. Only extraordinary entries
    ''' that are not deleted and have orden_material_id &gt; 0 are taken. The list is empty when
    ''' there is no workshop or no shipment to it.
    ''' </summary>
    ReadOnly Property vUltLstMaterialesTaller As List(Of orden_material)
        Get
            Dim result As New List(Of orden_material)
            If v_Taller IsNot Nothing Then
                Dim oUltLinea As orden_linea = Me.v_lstOrdenLineaEnvios.FindLast(Function(x) x.proveedor_id = v_Taller.id And x.EstadoFila <> "D")
                If oUltLinea IsNot Nothing Then
                    For Each ox In oUltLinea.lst_orden_extraordinaria.FindAll(Function(x) x.EstadoFila <> "D" And x.orden_material_id > 0)
                        result.Add(ox.Orden_material)
                    Next
                End If
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Materials of the workshop's latest line, returned only when that line is a reception. The
    ''' latest non-deleted line for the workshop is taken whatever its estado. If it is not RECIBIDA
    ''' the result is empty, even when an earlier reception exists. For example, receive, then
    ''' resend: the later ENVIADA line wins and nothing is returned.
    ''' </summary>
    ReadOnly Property vUltLstMaterialesTallerRecepcion As List(Of orden_material)
        Get
            Dim result As New List(Of orden_material)
            If v_Taller IsNot Nothing AndAlso v_Taller.id > 0 Then '14/08/2025, tuve que cargar el total de lineas para que si estas esta primero ordenadas por agenda, tome como la ultima recepcion la primera de esa lista. antes lo manejaba en v_lstRecepciones(), despues de tres dias comealmente no podia recordar que no funcionaba bien esto y tuve que arreglar de nuevo esta logica, pasando la responsabilidad de invertir el listado a las consutlas. 
                ' Sorting here by fechahora makes FindLast independent of the order in which
                ' lst_OrdenLinea was loaded.
                Dim oUltimoRecepcion As orden_linea = lst_OrdenLinea.OrderBy(Function(x) x.fechahora).ToList.FindLast(Function(x) x.proveedor_id = v_Taller.id And x.EstadoFila <> "D")
                If oUltimoRecepcion IsNot Nothing AndAlso oUltimoRecepcion.estado = "RECIBIDA" Then
                    For Each ox In oUltimoRecepcion.lst_orden_extraordinaria.FindAll(Function(x) x.EstadoFila <> "D" And x.orden_material_id > 0)
                        result.Add(ox.Orden_material)
                    Next
                End If
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Joins the quantity of every material, deleted rows included. For example, 2 TALLER and 3
    ''' CLIENTE give "2 | (3)"; an empty material list gives "".
    ''' </summary>
    ReadOnly Property vCantMateriales As String
        Get
            Dim res As String = ""
            For Each om In lst_OrdenMaterial
                If res.Length > 0 Then res &= " | "
                If om.pertenece = "TALLER" Then
                    res &= om.cantidad
                Else
                    res &= "(" & om.cantidad & ")"
                End If
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Keeps non-deleted materials that no extraordinary entry of any line points to.
    ''' v_lstOrdenExtraordinaria is unfiltered, so a reference from a deleted entry or line still
    ''' counts as assigned.
    ''' </summary>
    ReadOnly Property vCantMaterialesSinAsignar As String
        Get
            Dim res As String = ""
            For Each om In lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D" And Not Me.v_lstOrdenExtraordinaria.Exists(Function(m) m.orden_material_id = x.id))
                If res.Length > 0 Then res &= " | "
                If om.pertenece = "TALLER" Then
                    res &= om.cantidad
                Else
                    res &= "(" & om.cantidad & ")"
                End If
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Same filter as vCantMaterialesSinAsignar, but each material is written as its
    ''' v_MaterialPerteneceCosto text instead of its quantity.
    ''' </summary>
    ReadOnly Property vMaterialesSinAsignar As String
        Get
            Dim res As String = ""
            For Each om In lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D" And Not Me.v_lstOrdenExtraordinaria.Exists(Function(m) m.orden_material_id = x.id))
                If res.Length > 0 Then res &= " | "
                res &= om.v_MaterialPerteneceCosto
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Same quantity format as vCantMateriales, applied to the materials of the latest shipment to
    ''' the workshop.
    ''' </summary>
    ReadOnly Property vUltCantMaterialesTaller As String
        Get
            Dim res As String = ""
            For Each om In Me.vUltLstMaterialesTaller
                If res.Length > 0 Then res &= " | "
                If om.pertenece = "TALLER" Then
                    res &= om.cantidad
                Else
                    res &= "(" & om.cantidad & ")"
                End If
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Same quantity format, applied to the latest-reception materials, so it is "" unless the
    ''' workshop's latest line is RECIBIDA.
    ''' </summary>
    ReadOnly Property vUltCantMaterialesTallerRecepcion As String
        Get
            Dim res As String = ""
            For Each om In Me.vUltLstMaterialesTallerRecepcion
                If res.Length > 0 Then res &= " | "
                If om.pertenece = "TALLER" Then
                    res &= om.cantidad
                Else
                    res &= "(" & om.cantidad & ")"
                End If
            Next
            Return res
        End Get
    End Property
    ReadOnly Property vUltMaterialesTaller As String
        Get
            Dim res As String = ""
            For Each om In Me.vUltLstMaterialesTaller
                If res.Length > 0 Then res &= " | "
                res &= om.v_MaterialPerteneceCosto
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Returns the first non-deleted product of tipo CLIENTE. Otherwise it returns a fresh object
    ''' with only tipo set, so callers never get Nothing. That fallback is not added to
    ''' lst_OrdenProducto_stk and is rebuilt on every access, so changes made to it are not kept.
    ''' </summary>
    ReadOnly Property vProductoCliente As orden_producto_stk
        Get
            Dim ProductoCliente As orden_producto_stk = lst_OrdenProducto_stk.Find(Function(x) x.tipo = "CLIENTE" AndAlso x.EstadoFila <> "D")
            If ProductoCliente Is Nothing Then
                ProductoCliente = New orden_producto_stk
                ProductoCliente.tipo = "CLIENTE"
            End If
            Return ProductoCliente
        End Get
    End Property
    ReadOnly Property vProductoClienteStr As String
        Get
            Return vProductoCliente.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Reads vProductoCliente three times; each read repeats the Find, or builds a new fallback
    ''' when there is none.
    ''' </summary>
    ReadOnly Property vProductoClienteFullStr As String
        Get
            Return vProductoCliente.Producto.StringRubro & vbNewLine & vProductoCliente.descripcion & " | " & vProductoCliente.Producto.v_Marca
        End Get
    End Property
    ReadOnly Property vPropiedadesProductoStkCliente As List(Of propiedad_producto_stk)
        Get
            Return vProductoCliente.Producto_stk.v_lst_UltimasPropiedadesProducto_stk
        End Get
    End Property
    ''' <summary>
    ''' Created on first read, so the getter never returns Nothing, even after Nothing was assigned.
    ''' </summary>
    Property vLstGruposModificados As List(Of String)
        Get
            If _vGruposModificados Is Nothing Then
                _vGruposModificados = New List(Of String)
            End If
            Return _vGruposModificados
        End Get
        Set(value As List(Of String))
            _vGruposModificados = value
        End Set
    End Property
    ''' <summary>
    ''' Date of the latest shipment to the workshop. With no workshop or no shipment it returns
    ''' Nothing, which for DateTime is DateTime.MinValue, so callers must compare against that
    ''' rather than test for null.
    ''' </summary>
    ReadOnly Property vUltimoEnvio() As DateTime
        Get
            If Me.v_Taller IsNot Nothing AndAlso Me.v_Taller.id > 0 Then
                Dim UltimoEnvio As orden_linea = Me.v_lstOrdenLineaEnvios.FindLast(Function(x) x.proveedor_id = Me.v_Taller.id)
                If UltimoEnvio IsNot Nothing Then
                    Return UltimoEnvio.fechahora
                End If
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' .Date keeps the date at midnight and is converted to String on return, so the text follows
    ''' the current culture's date format.
    ''' </summary>
    ReadOnly Property v_FechaOrden As String
        Get
            Return fecha_hora.Date
        End Get
    End Property
    ReadOnly Property v_FechaCompromiso As String
        Get
            Return fecha_compromiso.Date
        End Get
    End Property
    ReadOnly Property v_FechaTaller As String
        Get
            Return fecha_trabajo.Date
        End Get
    End Property

    ''' <summary>
    ''' Flattens the extraordinary entries of every line without filtering deleted lines or entries;
    ''' each caller applies its own EstadoFila checks.
    ''' </summary>
    ReadOnly Property v_lstOrdenExtraordinaria As List(Of orden_extraordinaria)
        Get
            Dim lst As New List(Of orden_extraordinaria)
            For Each oLlin As orden_linea In Me.lst_OrdenLinea
                lst.AddRange(oLlin.lst_orden_extraordinaria)
            Next
            Return lst
        End Get
    End Property
    ''' <summary>
    ''' Shipments are non-deleted ENVIADA lines with a supplier, sorted by fechahora ascending.
    ''' Callers rely on that order when they use FindLast.
    ''' </summary>
    ReadOnly Property v_lstOrdenLineaEnvios As List(Of orden_linea)
        Get
            Return Me.lst_OrdenLinea.Where(Function(ol) ol.EstadoFila <> "D" And ol.estado = "ENVIADA" And ol.proveedor_id > 0).OrderBy(Function(ol) ol.fechahora).ToList
        End Get
    End Property
    ''' <summary>
    ''' Unlike the shipments list this one is not sorted, so it keeps the order of lst_OrdenLinea.
    ''' </summary>
    ReadOnly Property v_lstRecepciones As List(Of orden_linea)
        Get
            Return Me.lst_OrdenLinea.Where(Function(ol) ol.EstadoFila <> "D" And ol.estado = "RECIBIDA" And ol.proveedor_id > 0).ToList
        End Get
    End Property
    ''' <summary>
    ''' Each work name is followed by a space, so the result ends with a trailing space; deleted
    ''' rows are included.
    ''' </summary>
    ReadOnly Property v_trabajos As String
        Get
            Dim res As String = ""
            For Each o In lst_OrdenTrabajo
                res &= o.Trabajo_precio.Trabajo.trabajo & " "
            Next
            Return res
        End Get
    End Property
    ReadOnly Property v_ClienteAyN As String
        Get
            Return Me.Cliente.vAyN
        End Get
    End Property
    ReadOnly Property v_ClienteDNI As String
        Get
            Return Me.Cliente.nro_documento
        End Get
    End Property
    ReadOnly Property vClienteTelefono As String
        Get
            Return Me.Cliente.v_telefonosLinea
        End Get
    End Property
    ''' <summary>
    ''' Empty when the order has no branch (cliente_sucursal_id of 0 or less), so ClienteSucursal is
    ''' not read in that case.
    ''' </summary>
    ReadOnly Property vClienteSucursal As String
        Get
            Dim result As String = ""
            If Me.cliente_sucursal_id > 0 Then
                result = Me.ClienteSucursal.v_NombreDireccion
            End If
            Return result
        End Get
    End Property
    ReadOnly Property vVehiculo As String
        Get
            Return Me.Vehiculo.vChapaMarcaModelo
        End Get
    End Property
    ReadOnly Property vEquipo As String
        Get
            Return Me.Equipo.vCodigoMarcaModelo
        End Get
    End Property
    ''' <summary>
    ''' One business name per shipment, in date order, so a workshop sent to twice appears twice.
    ''' </summary>
    ReadOnly Property v_TalleresRazonSocial As String
        Get
            Dim res As String = ""
            For Each ol In Me.v_lstOrdenLineaEnvios
                If res <> "" Then res &= "; "
                res &= ol.Proveedor.razon_social
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Takes every ENVIADA line, deleted ones and lines without a supplier included. IIf evaluates
    ''' both branches, so both lin.Proveedor and lin.Sucursal are read for each line before one is
    ''' chosen.
    ''' </summary>
    ReadOnly Property v_Envios As String
        Get
            Dim result As String = ""
            For Each lin In Me.lst_OrdenLinea.Where(Function(l) l.estado = "ENVIADA").ToList
                If result.Length > 0 Then result &= ", "
                result = result & IIf(lin.proveedor_id > 0, lin.Proveedor.fnombre, lin.Sucursal.v_EmpresaSucursal)
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Adds work cost subtotals, costs of materials not owned by the client, the variable cost of
    ''' FORNITURA stock products and the cost of each fornitura. The sum is rounded to two decimals
    ''' only at the end. For example, 100.004 + 50 gives 150.00.
    ''' </summary>
    ReadOnly Property v_costoTotal As Decimal
        Get
            Dim res As Decimal = 0
            For Each ot In Me.lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D")
                res += ot.vSubTotalCosto
            Next
            For Each om In Me.lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D")
                If om.pertenece <> "CLIENTE" Then 'los materiales que tuvieron que ser conseguidos costaron algo extra
                    res += om.v_costo
                End If
            Next
            For Each op In Me.lst_OrdenProducto_stk.FindAll(Function(x) x.EstadoFila <> "D" And x.tipo = "FORNITURA") '* 10/11/2023 se suma tambien todo el costo de la fornitura
                res += op.Producto_stk.v_CostoVariable
            Next
            For Each ofor In Me.lst_OrdenFornitura.FindAll(Function(x) x.EstadoFila <> "D")
                res += ofor.Fornitura.costo
            Next
            res = Math.Round(res, 2)
            Return res

        End Get
    End Property
    ''' <summary>
    ''' Counts only TALLER materials, whereas v_costoTotal counts every non-CLIENTE material.
    ''' Products and fornituras are left out and the sum is not rounded.
    ''' </summary>
    ReadOnly Property v_costoConTalleres As Decimal
        Get
            Dim res As Decimal = 0
            For Each ot In Me.lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D") 'sumo el costo de los trabajos
                res += ot.vSubTotalCosto
            Next
            For Each om In Me.lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D") 'recorro los materiales para encontrar los que fueron conseguidos por los talleres
                If om.pertenece = "TALLER" Then res += om.v_costo
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Rounds to two decimals before passing the value to FuncUtiles.codJulioCesar and returns that
    ''' call's string.
    ''' </summary>
    ReadOnly Property v_costoConTalleresJC As String
        Get
            Return FuncUtiles.codJulioCesar(Math.Round(Me.v_costoConTalleres, 2))
        End Get
    End Property
    ''' <summary>
    ''' Adds bonuses only for rows whose promotion tipo is NORMAL. Each filter reads the row's
    ''' promotion line and its Promocion for every non-deleted row. Client-owned materials are
    ''' skipped.
    ''' </summary>
    ReadOnly Property v_totalBonificacionesCli As Decimal
        Get
            Dim total As Decimal = 0
            For Each opc In Me.lst_OrdenProducto_stk.FindAll(Function(x) x.EstadoFila <> "D" And x.PromocionLinea.Promocion.tipo = "NORMAL")
                total += opc.bonificacion
            Next
            For Each otc In Me.lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D" And x.PromocionLineaCliente.Promocion.tipo = "NORMAL")
                total += otc.bonificacion_cliente
            Next
            For Each om In Me.lst_OrdenMaterial.FindAll(Function(x) x.pertenece <> "CLIENTE" And x.EstadoFila <> "D" And x.PromocionLinea.Promocion.tipo = "NORMAL")
                total += om.bonificacion
            Next
            For Each ofor In Me.lst_OrdenFornitura.FindAll(Function(x) x.EstadoFila <> "D" And x.PromocionLinea.Promocion.tipo = "NORMAL")
                total += ofor.bonificacion
            Next
            Return total
        End Get
    End Property
    ''' <summary>
    ''' Products and works count only when anulado equals the "1900-01-01 00:00:00" literal, while
    ''' materials and fornituras only need to be non-deleted. The total is not rounded.
    ''' </summary>
    ReadOnly Property v_precioTotal As Decimal
        Get
            Dim total As Decimal = 0
            For Each op In Me.lst_OrdenProducto_stk.FindAll(Function(x) x.EstadoFila <> "D" And x.anulado = "1900-01-01 00:00:00")
                total += op.vSubTotal
            Next
            For Each ot In Me.lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D" And x.anulado = "1900-01-01 00:00:00")
                total += ot.vSubTotalPrecio
            Next
            For Each om In Me.lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D")
                total += om.vSubTotal
            Next
            For Each ofor In Me.lst_OrdenFornitura.FindAll(Function(x) x.EstadoFila <> "D")
                total += ofor.vSubTotal
            Next
            Return total
        End Get
    End Property


End Class
