' Extends the orden partial class with derived values computed from its child lists: price and
' cost totals over products, works, materials and fornituras, the user and communication taken
' from the earliest line, and the state and taller branch taken from the latest line. It also
' covers invoice numbers, payment checks, product text summaries and lists for the point of sale.
' Most getters recompute on each call from lst_OrdenLinea, lst_OrdenTrabajo, lst_FacturaLinea and
' similar lists, so results follow whatever those lists hold at that moment. Taller and deposit
' values are cached in private fields; v_Deposito resolves through v_DepositoId, which falls back
' to the latest line's last movement. vEstadoEnBase alone reads the database instead of the loaded
' lists.
Imports modFunciones

Partial Public Class orden
    ''' <summary>
    ''' Cached deposit id; 0 means not resolved yet, so the v_DepositoId getter fills it lazily and
    ''' the setter can override it.
    ''' </summary>
    Private _v_DepositoId As Integer
    ''' <summary>
    ''' Cached deposit; once filled, even with a blank deposito, it is not looked up again until
    ''' reassigned.
    ''' </summary>
    Private _v_Deposito As deposito

    ''' <summary>
    ''' Sums the four child lists into one total, skipping rows whose EstadoFila is "D". Products
    ''' and works must also have anulado equal to the 1900-01-01 value to count, while materials and
    ''' fornituras are filtered on EstadoFila alone. For example, a product subtotal of 100 plus a
    ''' work subtotal of 50 gives 150.
    ''' </summary>
    Public ReadOnly Property v_precioTotal As Decimal
        Get
            Dim total As Decimal = 0
            For Each opst As orden_producto_stk In lst_OrdenProducto_stk.FindAll(Function(x) x.EstadoFila <> "D" And x.anulado = CDate("1900-01-01 00:00:00"))
                total += opst.vSubTotal
            Next
            For Each ordenTrabajo As orden_trabajo In lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D" And x.anulado = CDate("1900-01-01 00:00:00"))
                total += ordenTrabajo.vSubTotalPrecio
            Next
            For Each ordenMaterial As orden_material In lst_OrdenMaterial.FindAll(Function(x) x.EstadoFila <> "D")
                total += ordenMaterial.vSubTotal
            Next
            For Each ordenFornitura As orden_fornitura In lst_OrdenFornitura.FindAll(Function(x) x.EstadoFila <> "D")
                total += ordenFornitura.vSubTotal
            Next
            Return total
        End Get
    End Property
    ''' <summary>
    ''' Unlike v_precioTotal, this sum does not check anulado, so works with any anulado date are
    ''' included.
    ''' </summary>
    Public ReadOnly Property vPrecioTotalTrabajos As Decimal
        Get
            Return lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(t) t.vSubTotalPrecio)
        End Get
    End Property
    Public ReadOnly Property vBonificacionTrabajos As Decimal
        Get
            ' Each work's bonificacion_cliente goes through its price's Moneda.Cotizar before
            ' summing, so every term is in the unit Cotizar returns.
            Return lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(t) t.Trabajo_precio.Moneda.Cotizar(t.bonificacion_cliente))
        End Get
    End Property
    Public ReadOnly Property v_Comunicacion As comunicacion ' Costo de tabla intermedia
        Get
            ' Uses the first element in list order, not sorted by fechahora; with no lines a new
            ' comunicacion is returned instead of Nothing.
            If lst_OrdenLinea.Count > 0 Then
                Return lst_OrdenLinea.First.Comunicacion_Linea.Comunicacion
            End If
            Return New comunicacion
        End Get
    End Property
    Public ReadOnly Property v_Usuario_id As Integer ' Costo de tabla intermedia
        Get
            ' Goes through v_Usuario, so it follows the same earliest-line rule.
            Return v_Usuario.id
        End Get
    End Property
    Public ReadOnly Property v_Usuario As usuario ' Costo de tabla intermedia
        Get
            If lst_OrdenLinea.Count > 0 Then  'Si la PRIMERA_LINEA (1) contiene usuario_id, se toma el usuario de allí, sino se toma el usuario de la tablas de comunicaciones (sin_orden en el proceso de prevista)
                ' Sorting by fechahora makes the earliest line decide regardless of list order,
                ' unlike v_Comunicacion, which takes the unsorted first element.
                Dim lin1 As orden_linea = lst_OrdenLinea.OrderBy(Function(x) x.fechahora).First
                If lin1.usuario_id > 0 Then
                    Return lin1.Usuario
                Else
                    Return lin1.Comunicacion_Linea.Usuario
                End If
            End If
            Return New usuario
        End Get
    End Property
    Public ReadOnly Property v_UsuarioRegistro As String ' Costo de tabla intermedia
        Get
            Return v_Usuario.ApeyNom
        End Get
    End Property
    Private Property _v_Taller As proveedor
    Public Property v_Taller As proveedor
        Get
            ' Lazily creates an empty proveedor so callers can read v_Taller.id without a null
            ' check; id 0 then means no taller, which the cost, invoice and payment getters test.
            If _v_Taller Is Nothing Then _v_Taller = New proveedor
            Return _v_Taller
        End Get
        Set(value As proveedor)
            _v_Taller = value
        End Set
    End Property
    Public ReadOnly Property v_costoTrabajosConTaller As Decimal 'TODOS los trabajos asignados a Taller (asignaciones en cada linea)
        Get
            ' With no taller (id 0) the result is 0 and CostoTrabajosTaller is not called.
            If v_Taller.id > 0 Then Return CostoTrabajosTaller(v_Taller.id) Else Return 0
        End Get
    End Property
    Public ReadOnly Property v_costoTrabajos As Decimal
        Get
            Return lst_OrdenTrabajo.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(x) x.vSubTotalCosto)
        End Get
    End Property
    Public ReadOnly Property v_costoTrabajosJC As String
        Get
            ' Rounds to two decimals first, so the encoded text depends only on the rounded
            ' amount.
            Return FuncUtiles.codJulioCesar(Math.Round(v_costoTrabajos, 2))
        End Get
    End Property
    Public ReadOnly Property v_SucursalTaller As String
        Get
            Dim suc As String = ""
            ' Reads the latest line: "T" when its estado contains RECIBIDA or ENVIADA and
            ' proveedor_id is above 0, "S" for the same states with proveedor_id 0, otherwise "".
            ' For example, "ENVIADA" with proveedor_id 7 gives "T".
            If vUltimaLinea.proveedor_id > 0 AndAlso (vUltimaLinea.estado.Contains("RECIBIDA") Or vUltimaLinea.estado.Contains("ENVIADA")) Then
                suc = "T"
            ElseIf vUltimaLinea.proveedor_id = 0 AndAlso (vUltimaLinea.estado.Contains("RECIBIDA") Or vUltimaLinea.estado.Contains("ENVIADA")) Then
                suc = "S"
            End If
            Return suc
        End Get
    End Property
    Public ReadOnly Property v_costoConTaller As Decimal
        Get
            ' Same guard as v_costoTrabajosConTaller: 0 without calling CostoTaller when no taller
            ' is set.
            If v_Taller.id > 0 Then Return CostoTaller(v_Taller.id) Else Return 0
        End Get
    End Property
    Public ReadOnly Property v_costoConTallerJC As String
        Get
            Return FuncUtiles.codJulioCesar(Math.Round(v_costoConTaller, 2))
        End Get
    End Property
    Public ReadOnly Property v_Pagada As Boolean 'PAGOS / ORDEN-COSTOS-TALLERES
        Get
            ' Exact decimal equality, so a difference of 0.01 gives False, and an order with no
            ' payment lines and a zero cost gives True.
            Return lst_OrdenPagoLinea.Sum(Function(x) x.importe) = v_costoConTalleres
        End Get
    End Property
    Public ReadOnly Property v_TieneFacturaTaller As Boolean 'FACTURAs / ORDEN-COSTOS-TALLERES
        Get
            ' With a taller, only COMPRA invoices whose entidad_id matches the taller's entity
            ' count; without one, any COMPRA invoice line makes this True.
            If v_Taller.id > 0 Then
                Return lst_FacturaLinea.Exists(Function(x) x.Factura.tipo_factura = "COMPRA" And x.Factura.entidad_id = v_Taller.entidad_id)
            Else
                Return lst_FacturaLinea.Exists(Function(x) x.Factura.tipo_factura = "COMPRA")
            End If
        End Get
    End Property
    Public ReadOnly Property v_NroFacturasTaller As String 'FACTURAs / ORDEN-COSTOS-TALLERES
        Get
            Dim str As String = ""
            ' Same filter as v_TieneFacturaTaller; each matching line adds its number plus a space
            ' and CRLF, so an invoice with several lines here appears once per line.
            For Each flx As factura_linea In lst_FacturaLinea.FindAll(Function(x) x.Factura.tipo_factura = "COMPRA" And (v_Taller.id = 0 OrElse x.Factura.entidad_id = v_Taller.entidad_id))
                str += flx.v_FacturaNro + " " + vbCrLf
            Next
            Return str
        End Get
    End Property
    Public ReadOnly Property v_NroFacturasCliente As String 'FACTURAs / ORDEN-COSTOS-TALLERES
        Get
            ' Keeps VENTA and note invoices with anulado 0, and only lines with servicio_id 0.
            Dim str As String = ""
            ' Agrupar por factura_id y seleccionar solo el primer elemento de cada grupo
            Dim fLineas = lst_FacturaLinea _
                .Where(Function(x) {"VENTA", "NOTA DE CREDITO", "NOTA DE DEBITO"}.Contains(x.Factura.tipo_factura) And x.Factura.anulado = 0 And x.servicio_id = 0) _
                .GroupBy(Function(x) x.factura_id, Function(factura_id, b) New With {factura_id, .Group = b}) _
                .Select(Function(b) b.Group.First) _
                .ToList
            For Each flx As factura_linea In fLineas
                str += flx.v_FacturaNro
                ' The client name is added only when the invoice entity differs from the order's
                ' Cliente.
                If flx.Factura.entidad_id <> Cliente.entidad_id Then
                    str += " " + flx.v_ClienteAyN
                End If
                str += " " + vbCrLf
            Next
            Return str
        End Get
    End Property
    Public ReadOnly Property vNroOrdenCliente As String
        Get
            ' Trim drops the trailing space when v_ClienteAyN is empty, so "123 " becomes "123".
            Return String.Format("{0} {1}", nro_orden, v_ClienteAyN).Trim
        End Get
    End Property
    Public ReadOnly Property v_PagadaATaller As Boolean  'SALE DE FACTURA
        Get
            Dim pagada As Boolean = False
            ' Matches invoice lines whose proveedor_id belongs to any proveedor of the taller's
            ' entity; each iteration overwrites pagada, so the last match decides, and no match
            ' gives False.
            For Each facl As factura_linea In lst_FacturaLinea.FindAll(Function(x) v_Taller.Entidad.lst_Proveedor.Exists(Function(p) p.id = x.Factura.proveedor_id))
                pagada = facl.Factura.lst_OrdenPagoLinea.Count > 0
            Next
            Return pagada
        End Get
    End Property
    Public ReadOnly Property v_MontoPagadoATaller As Decimal  'SALE DE FACTURA
        Get
            ' Sums only payment lines whose Orden_pago targets the taller's own proveedor id; 0
            ' when no taller.
            If v_Taller.id > 0 Then Return lst_OrdenPagoLinea.ToList.Where(Function(opl) opl.Orden_pago.proveedor_id = v_Taller.id).Sum(Function(x) x.importe) Else Return 0
        End Get
    End Property
    Public ReadOnly Property v_Estado As String
        Get
            ' Latest line by fechahora; with no lines this reads the estado of a new orden_linea.
            Return vUltimaLinea.estado
        End Get
    End Property
    Public ReadOnly Property v_Productos As String
        Get
            Dim a As String = ""
            ' Sorted by tipo descending; PRODUCTO_PRESTAMO rows are skipped, PRODUCTO_STK rows get
            ' their brand in parentheses, and each entry ends with ", ".
            For Each opst As orden_producto_stk In lst_OrdenProducto_stk.OrderByDescending(Function(x) x.tipo)
                If opst.tipo <> "PRODUCTO_PRESTAMO" Then a &= opst.v_ProdCodDescripcion & IIf(opst.tipo = "PRODUCTO_STK", " (" + opst.v_ProdMarca + ")", "") & ", "
            Next
            ' Drops the final ", "; a single item "A, " becomes "A".
            If a.Length > 2 Then
                a = a.Remove(a.Length - 2)
            End If
            Return a
        End Get
    End Property
    Public ReadOnly Property v_Productos(ByVal tipo As String, Optional conCodigo As Boolean = False, Optional conDescripcion As Boolean = True) As String
        Get
            Dim str As String = ""
            ' Exact tipo match; unlike the list getters below, "D" rows are not excluded.
            Dim lst As List(Of orden_producto_stk) = lst_OrdenProducto_stk.FindAll(Function(x) x.tipo = tipo)
            For Each item As orden_producto_stk In lst
                If conCodigo Then str &= item.v_ProdCodBar & " "
                If conDescripcion Then str &= item.v_ProdDescripcion
                ' Adds a separator unless IndexOf finds the item last, so with code and
                ' description two items give "c1 d1, c2 d2".
                If lst.IndexOf(item) <> lst.Count - 1 Then str &= ", "
            Next
            Return str
        End Get
    End Property
    Public Property v_DepositoId As Integer
        Get
            ' Resolves only while the cache is 0 and lines exist, using the last movement of the
            ' latest line; if that is also 0 the lookup repeats on the next call.
            If _v_DepositoId = 0 AndAlso lst_OrdenLinea.Count > 0 Then _v_DepositoId = vUltimaLinea.vUltimoMovimiento.deposito_id
            Return _v_DepositoId
        End Get
        Set(value As Integer)
            _v_DepositoId = value
        End Set
    End Property
    Public Property v_Deposito As deposito
        Get
            If _v_Deposito Is Nothing Then
                _v_Deposito = New deposito
                ' Looks up the shared ClsEnumerados list; if the id is not found the blank
                ' deposito stays cached, so later changes to v_DepositoId are not reflected until
                ' v_Deposito is reassigned.
                Dim dep As deposito = ClsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = v_DepositoId)
                If dep IsNot Nothing Then _v_Deposito = dep
            End If
            Return _v_Deposito
        End Get
        Set(value As deposito)
            _v_Deposito = value
        End Set
    End Property
    Public ReadOnly Property v_DepositoNroNombre As String
        Get
            If v_Deposito IsNot Nothing Then
                Return v_Deposito.v_NroNombre
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_lstProductos ' <----- INDISPENSABLE PARA EL PUNTO DE VENTA
        Get
            ' Both projections use the same member names in the same order so they share one
            ' anonymous type for Union; products are tagged "P" with producto_stk_id as id,
            ' fornituras "F" with their own id, an empty code and Fornitura.precio as price.
            Dim lstPst = lst_OrdenProducto_stk.Where(Function(p) p.EstadoFila <> "D").Select(Function(p) New With {.id = p.producto_stk_id, p.v_ProdCodBar, p.v_ProdDescripcion, p.precio_pactado, .tipo = "P"})
            Dim lstFor = lst_OrdenFornitura.Where(Function(f) f.EstadoFila <> "D").Select(Function(f) New With {f.id, .v_ProdCodBar = "", .v_ProdDescripcion = f.Fornitura.descripcion, .precio_pactado = f.Fornitura.precio, .tipo = "F"})
            Return lstPst.Union(lstFor).ToList
        End Get
    End Property
    Public ReadOnly Property v_lstFornituras
        Get
            ' Limited to FORNITURA-type products; each row carries both source slots, with a new
            ' empty object in the one that does not apply, so callers can tell the origin by tipo
            ' or by the filled slot.
            Dim lstPst = lst_OrdenProducto_stk.Where(Function(p) p.EstadoFila <> "D" And p.tipo = "FORNITURA").Select(Function(p) New With {.id = p.producto_stk_id, p.v_ProdCodBar, p.v_ProdDescripcion, p.precio_pactado, .tipo = "P", p.promocion_linea_id, p.PromocionLinea, p.bonificacion, p.vSubTotal, p.vPromocionImp, .orden_producto_stk = p, .orden_fornitura = New orden_fornitura})
            Dim lstFor = lst_OrdenFornitura.Where(Function(f) f.EstadoFila <> "D").Select(Function(f) New With {f.id, .v_ProdCodBar = "", .v_ProdDescripcion = f.Fornitura.descripcion, .precio_pactado = f.Fornitura.precio, .tipo = "F", f.promocion_linea_id, f.PromocionLinea, f.bonificacion, f.vSubTotal, f.vPromocionImp, .orden_producto_stk = New orden_producto_stk, .orden_fornitura = f})
            Return lstPst.Union(lstFor).ToList
        End Get
    End Property
    Public ReadOnly Property vObservaciones As String
        Get
            ' Joins both notes with " | " only when both are non-empty after trimming: "a" and "b"
            ' give "a | b", "a" and "" give "a".
            Dim obs As String = observaciones.Trim
            If observaciones.Trim.Length > 0 And observacion_proveedor.Trim.Length > 0 Then obs &= " | "
            obs &= observacion_proveedor.Trim
            Return obs
        End Get
    End Property
    Public ReadOnly Property vUltimaLinea As orden_linea
        Get
            ' Ascending sort then Last picks the latest fechahora; OrderBy is stable, so ties
            ' resolve to the later position in the list.
            If lst_OrdenLinea.Count > 0 Then Return lst_OrdenLinea.OrderBy(Function(x) x.fechahora).Last Else Return New orden_linea
        End Get
    End Property
    ''' <summary>
    ''' Reads the latest estado from the database, ordering by fechahora then id descending so ties
    ''' go to the highest id; id 0 returns "" without querying, and no row or NULL also gives "".
    ''' </summary>
    Public Function vEstadoEnBase() As String
        If id = 0 Then
            Return ""
        Else
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand
                cmd.Connection = ClsVariablesSesion.Instancia.getConn
                cmd.CommandText = "SELECT ol.estado FROM orden_linea ol
 WHERE ol.orden_id=?orden_id
 ORDER BY ol.fechahora DESC, ol.id DESC LIMIT 1"
                With cmd
                    .Parameters.AddWithValue("?orden_id", id)
                    Dim obj As Object = .ExecuteScalar
                    If obj Is Nothing OrElse IsDBNull(obj) Then Return ""
                    Return CStr(obj)
                End With
            End Using
        End If
    End Function
End Class
