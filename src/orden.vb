' Derives display strings, material lists and cost totals for an order from its child collections:
' lines, extraordinaria rows, materials, stock products, works and fornituras. Rows with
' EstadoFila "D" are filtered out in many of these properties, but not all of them. The lines sent
' to a supplier come from v_lstOrdenLineaEnvios, and the latest-workshop material properties and
' their string forms build on it. Only vLstGruposModificados keeps a backing field; every other
' value is recomputed on each read, so repeated reads rescan the collections.
Imports System.ComponentModel
Imports modFunciones
Imports Newtonsoft.Json
Imports modFunciones.FuncUtiles

Partial Public Class orden
#Region "Variables y Properties: Generales"

    ''' <summary>
    ''' Materials from the newest sent line to the current workshop (v_Taller), taken through that
    ''' line's non-deleted extraordinaria rows that point at a material. Returns an empty list when
    ''' there is no workshop or no such line.
    ''' </summary>
    Public ReadOnly Property vUltLstMaterialesTaller As List(Of orden_material)
        Get
            Dim lst = New List(Of orden_material)
            If v_Taller IsNot Nothing Then
                ' v_lstOrdenLineaEnvios is sorted ascending by fechahora, so FindLast picks the
                ' most recent send to this workshop.
                Dim linea = v_lstOrdenLineaEnvios.FindLast(Function(x) x.proveedor_id = v_Taller.id And x.EstadoFila <> "D")
                If linea IsNot Nothing Then
                    For Each ext In linea.lst_orden_extraordinaria.FindAll(Function(x) x.EstadoFila <> "D" And x.orden_material_id > 0)
                        lst.Add(ext.Orden_material)
                    Next
                End If
            End If
            Return lst
        End Get
    End Property

    ''' <summary>
    ''' Unlike vUltLstMaterialesTaller, this searches lines of every state, so the newest line for
    ''' the workshop must itself be RECIBIDA. For example, with a send at 10:00 and a reception at
    ''' 12:00, the 12:00 line's materials are returned; a later send at 14:00 makes the newest line
    ''' ENVIADA and the list empty.
    ''' </summary>
    Public ReadOnly Property vUltLstMaterialesTallerRecepcion As List(Of orden_material)
        Get
            Dim lst = New List(Of orden_material)
            If v_Taller IsNot Nothing AndAlso v_Taller.id > 0 Then
                ' lst_OrdenLinea has no guaranteed order, so it is sorted here before FindLast
                ' takes the latest entry.
                Dim lineaEnvio = lst_OrdenLinea.OrderBy(Function(x) x.fechahora).ToList.FindLast(Function(x) x.proveedor_id = v_Taller.id And x.EstadoFila <> "D")
                If lineaEnvio IsNot Nothing AndAlso lineaEnvio.estado = "RECIBIDA" Then
                    For Each ext In lineaEnvio.lst_orden_extraordinaria.FindAll(Function(x) x.EstadoFila <> "D" And x.orden_material_id > 0)
                        lst.Add(ext.Orden_material)
                    Next
                End If
            End If

            Return lst
        End Get
    End Property

    ''' <summary>
    ''' Joins every material's quantity with " | ", with TALLER materials shown bare and all others
    ''' in parentheses. For example, TALLER 2 and CLIENTE 1 give "2 | (1)". Deleted materials are
    ''' not filtered here.
    ''' </summary>
    Public ReadOnly Property vCantMateriales As String
        Get
            Dim lst = ""
            For Each mat In lst_OrdenMaterial
                If lst.Length > 0 Then
                    lst += " | "
                End If
                If mat.pertenece = "TALLER" Then
                    lst &= mat.cantidad
                Else
                    lst = lst & "(" & mat.cantidad & ")"
                End If
            Next
            Return lst
        End Get
    End Property

    Public ReadOnly Property vCantMaterialesSinAsignar As String
        Get
            Dim lst = ""
            ' A material counts as unassigned only when no extraordinaria row on any line
            ' references its id. v_lstOrdenExtraordinaria also includes deleted rows, so a
            ' reference from a deleted row still counts as an assignment.
            For Each mat In lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D" And Not v_lstOrdenExtraordinaria.Exists(Function(y) y.orden_material_id = x.id))
                If lst.Length > 0 Then
                    lst += " | "
                End If
                If mat.pertenece = "TALLER" Then
                    lst &= mat.cantidad
                Else
                    lst = lst & "(" & mat.cantidad & ")"
                End If
            Next
            Return lst
        End Get
    End Property

    Public ReadOnly Property vMaterialesSinAsignar As String
        Get
            Dim lst = ""
            For Each mat In lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D" And Not v_lstOrdenExtraordinaria.Exists(Function(y) y.orden_material_id = x.id))

                If lst.Length > 0 Then
                    lst += " | "
                End If

                ' Each entry uses the material's own v_MaterialPerteneceCosto text instead of the
                ' quantity.
                lst += mat.v_MaterialPerteneceCosto

            Next
            Return lst
        End Get
    End Property

    Public ReadOnly Property vUltCantMaterialesTaller As String
        Get
            Dim lst = ""
            ' Same quantity format as vCantMateriales, applied only to the materials of the latest
            ' send to the workshop.
            For Each mat In vUltLstMaterialesTaller
                If lst.Length > 0 Then
                    lst += " | "
                End If
                If mat.pertenece = "TALLER" Then
                    lst &= mat.cantidad
                Else
                    lst = lst & "(" & mat.cantidad & ")"
                End If
            Next
            Return lst
        End Get
    End Property

    Public ReadOnly Property vUltCantMaterialesTallerRecepcion As String
        Get
            Dim lst = ""
            ' Same format, applied to the materials of the workshop's latest line when that line
            ' is a reception.
            For Each mat In vUltLstMaterialesTallerRecepcion
                If lst.Length > 0 Then
                    lst += " | "
                End If
                If mat.pertenece = "TALLER" Then
                    lst &= mat.cantidad
                Else
                    lst = lst & "(" & mat.cantidad & ")"
                End If
            Next
            Return lst
        End Get
    End Property

    Public ReadOnly Property vUltMaterialesTaller As String
        Get
            Dim lst = ""
            For Each mat In vUltLstMaterialesTaller
                If lst.Length > 0 Then
                    lst += " | "
                End If
                lst += mat.v_MaterialPerteneceCosto
            Next
            Return lst
        End Get
    End Property

    ''' <summary>
    ''' Gives the first non-deleted CLIENTE product, or a new unsaved placeholder with tipo CLIENTE,
    ''' so callers never receive Nothing. When no product exists, a fresh placeholder is created on
    ''' every read.
    ''' </summary>
    Public ReadOnly Property vProductoCliente As orden_producto_stk
        Get
            Dim lst = lst_OrdenProducto_stk.
                Find(Function(x) x.tipo = "CLIENTE" AndAlso x.EstadoFila <> "D")

            If lst Is Nothing Then
                lst = New orden_producto_stk
                lst.tipo = "CLIENTE"
            End If
            Return lst
        End Get
    End Property

    Public ReadOnly Property vProductoClienteStr As String
        Get
            Return vProductoCliente.descripcion
        End Get
    End Property

    Public ReadOnly Property vProductoClienteFullStr As String
        Get
            ' Each mention of vProductoCliente repeats the Find, and may build another
            ' placeholder.
            Return vProductoCliente.Producto.StringRubro + vbNewLine + vProductoCliente.descripcion + " | " + vProductoCliente.Producto.v_Marca
        End Get
    End Property

    Public ReadOnly Property vPropiedadesProductoStkCliente As List(Of propiedad_producto_stk)
        Get
            Return vProductoCliente.Producto_stk.v_lst_UltimasPropiedadesProducto_stk
        End Get
    End Property

    Private _vGruposModificados As List(Of String)
    ''' <summary>
    ''' The list is created lazily on first read. Setting Nothing is allowed, and the next read
    ''' replaces it with a new empty list.
    ''' </summary>
    Public Property vLstGruposModificados As List(Of String)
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

    Public ReadOnly Property vUltimoEnvio As Date
        Get
            If v_Taller IsNot Nothing AndAlso v_Taller.id > 0 Then
                ' Deleted lines are already excluded by v_lstOrdenLineaEnvios, and the ascending
                ' order makes FindLast the latest send.
                Dim linea = v_lstOrdenLineaEnvios.FindLast(Function(x) x.proveedor_id = v_Taller.id)
                If linea IsNot Nothing Then
                    Return linea.fechahora
                End If
            End If
            ' Nothing converts to Date.MinValue, which callers get when there is no workshop or no
            ' send.
            Return Nothing
        End Get
    End Property

#End Region

#Region "Variables y Properties: Orden"

    Public ReadOnly Property v_FechaOrden As String
        Get
            ' The time part is dropped, and the Date is converted implicitly to a String using the
            ' current culture.
            Return Me.fecha_hora.Date
        End Get
    End Property

    Public ReadOnly Property v_FechaCompromiso As String
        Get
            Return Me.fecha_compromiso.Date
        End Get
    End Property

    Public ReadOnly Property v_FechaTaller As String
        Get
            Return Me.fecha_trabajo.Date
        End Get
    End Property

    Public ReadOnly Property v_lstOrdenExtraordinaria As List(Of orden_extraordinaria)
        Get
            Dim lst = New List(Of orden_extraordinaria)
            ' Collects extraordinaria rows from every line, with no filter on the line's or the
            ' row's EstadoFila.
            For Each linea In Me.lst_OrdenLinea
                lst.AddRange(linea.lst_orden_extraordinaria)
            Next
            Return lst
        End Get
    End Property

    Public ReadOnly Property v_lstOrdenLineaEnvios As List(Of orden_linea)
        Get
            ' Keeps only non-deleted ENVIADA lines addressed to a supplier (proveedor_id > 0),
            ' ordered oldest to newest.
            Return Me.lst_OrdenLinea.
                Where(Function(ol) ol.EstadoFila <> "D" And ol.estado = "ENVIADA" And ol.proveedor_id > 0).
                OrderBy(Function(ol) ol.fechahora).ToList
        End Get
    End Property

    Public ReadOnly Property v_lstRecepciones As List(Of orden_linea)
        Get
            ' Same filter for RECIBIDA lines, but the result is not sorted.
            Return lst_OrdenLinea.Where(Function(ol) ol.EstadoFila <> "D" And ol.estado = "RECIBIDA" And ol.proveedor_id > 0).ToList
        End Get
    End Property

    Public ReadOnly Property v_trabajos As String
        Get
            Dim str = ""
            For Each ot In Me.lst_OrdenTrabajo
                ' Each work name is followed by a space, so the result ends with one. Deleted
                ' works are included.
                str += ot.Trabajo_precio.Trabajo.trabajo + " "
            Next
            Return str
        End Get
    End Property

    Public ReadOnly Property v_ClienteAyN As String
        Get
            Return Me.Cliente.vAyN
        End Get
    End Property

    Public ReadOnly Property v_ClienteDNI As String
        Get
            Return Me.Cliente.nro_documento
        End Get
    End Property

    Public ReadOnly Property vClienteTelefono As String
        Get
            Return Cliente.v_telefonosLinea
        End Get
    End Property

    Public ReadOnly Property vClienteSucursal As String
        Get
            Dim str As String = ""
            If Me.cliente_sucursal_id > 0 Then
                str = ClienteSucursal.v_NombreDireccion
            End If
            Return str
        End Get
    End Property

    Public ReadOnly Property vVehiculo As String
        Get
            Return Vehiculo.vChapaMarcaModelo
        End Get
    End Property

    Public ReadOnly Property vEquipo As String
        Get
            Return Equipo.vCodigoMarcaModelo
        End Get
    End Property

    Public ReadOnly Property v_TalleresRazonSocial As String
        Get
            Dim str As String = ""
            ' Suppliers are listed in send order, and a supplier sent to twice appears twice.
            For Each linea In v_lstOrdenLineaEnvios
                If str <> "" Then
                    str += "; "
                End If
                str += linea.Proveedor.razon_social

            Next
            Return str
        End Get
    End Property

    Public ReadOnly Property v_Envios As String
        Get
            Dim str As String = ""
            ' Unlike v_lstOrdenLineaEnvios, this keeps deleted lines and lines without a supplier.
            For Each linea In Me.lst_OrdenLinea.Where(Function(lin) lin.estado = "ENVIADA").ToList
                If str.Length > 0 Then str += ", "
                ' Supplier lines show fnombre and other lines show the branch's v_EmpresaSucursal.
                ' IIf evaluates both arguments, so both Proveedor and Sucursal are read for every
                ' line.
                str &= IIf(linea.proveedor_id > 0, linea.Proveedor.fnombre, linea.Sucursal.v_EmpresaSucursal)
            Next
            Return str
        End Get
    End Property

    ''' <summary>
    ''' Total cost is the sum of work subtotals, materials not owned by the client, FORNITURA stock
    ''' products at variable cost, and fornituras at their cost. Deleted rows are skipped, and the
    ''' sum is rounded to 2 decimals only at the end; for example, 100 + 20.555 gives 120.56.
    ''' </summary>
    Public ReadOnly Property v_costoTotal As Decimal
        Get
            v_costoTotal = 0
            For Each ot In Me.lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D")
                v_costoTotal += ot.vSubTotalCosto
            Next
            For Each mat In Me.lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D")
                If mat.pertenece <> "CLIENTE" Then
                    v_costoTotal += mat.v_costo
                End If
            Next
            For Each om In Me.lst_OrdenProducto_stk.FindAll(Function(x) x.EstadoFila <> "D" And x.tipo = "FORNITURA")
                v_costoTotal += om.Producto_stk.v_CostoVariable
            Next
            For Each of1 In Me.lst_OrdenFornitura.FindAll(Function(x) x.EstadoFila <> "D")
                v_costoTotal += of1.Fornitura.costo
            Next
            v_costoTotal = Math.Round(v_costoTotal, 2)
        End Get
    End Property

    ''' <summary>
    ''' Only works and TALLER materials are summed here, and the result is not rounded;
    ''' v_costoConTalleresJC rounds it before encoding.
    ''' </summary>
    Public ReadOnly Property v_costoConTalleres As Decimal
        Get
            v_costoConTalleres = 0
            For Each ot In Me.lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D")
                v_costoConTalleres += ot.vSubTotalCosto
            Next

            For Each mat In Me.lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D")
                If mat.pertenece = "TALLER" Then
                    v_costoConTalleres += mat.v_costo
                End If
            Next

        End Get
    End Property

    Public ReadOnly Property v_costoConTalleresJC As String
        Get
            Return codJulioCesar(Math.Round(v_costoConTalleres, 2))
        End Get
    End Property

    ''' <summary>
    ''' Only bonuses whose promotion tipo is NORMAL are added. Materials owned by the client are
    ''' excluded, and the total is not rounded.
    ''' </summary>
    Public ReadOnly Property v_totalBonificacionesCli As Decimal
        Get
            v_totalBonificacionesCli = 0

            For Each om In Me.lst_OrdenProducto_stk.FindAll(Function(x) x.EstadoFila <> "D" And x.PromocionLinea.Promocion.tipo = "NORMAL")
                v_totalBonificacionesCli += om.bonificacion
            Next
            For Each ot In Me.lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D" And x.PromocionLineaCliente.Promocion.tipo = "NORMAL")
                v_totalBonificacionesCli += ot.bonificacion_cliente
            Next
            For Each mat In Me.lst_OrdenMaterial.FindAll(Function(x) x.pertenece <> "CLIENTE" And x.EstadoFila <> "D" And x.PromocionLinea.Promocion.tipo = "NORMAL")
                v_totalBonificacionesCli += mat.bonificacion
            Next
            For Each of1 In Me.lst_OrdenFornitura.FindAll(Function(x) x.EstadoFila <> "D" And x.PromocionLinea.Promocion.tipo = "NORMAL")
                v_totalBonificacionesCli += of1.bonificacion
            Next
        End Get
    End Property

#End Region

End Class
