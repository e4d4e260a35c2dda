' Represents one payment order and works out its totals, settlement state and display texts from
' its lines, payments and withholdings. Related rows load lazily on first read through the session
' connection and stay cached in backing fields until something assigns them or Refresh clears
' them. Amounts flow from lst_OrdenPagoLinea into ImporteXMonedas, which groups them by currency
' and feeds total_orden; total_orden then feeds v_totalNeto, liquidada and vDescripcionLarga.
' Shared Fill methods build MySQL queries, and CargarLista and CargarFila pass each returned row
' to dbTABLAS, which also performs insert, update, delete and clone. Numbering and duplicate
' checks query either by company or by point of sale.
Imports modFunciones.FuncUtiles
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Data.SqlTypes

''' <summary>
''' Lazy getters always use ClsVariablesSesion.Instancia.getConn, while the Fill methods use the
''' connection the caller passes, so related data can come from a different connection than the
''' order itself.
''' </summary>
Public Class orden_pago
#Region "Adicionales"

    ''' <summary>
    ''' Receives this order at construction, and every get, set and has call on extra values below
    ''' goes through it, so all overloads share one store.
    ''' </summary>
    Dim _adicional As New adicional(Me)
    ''' <summary>
    ''' Returns whatever text the adicional helper holds under the given name; callers such as
    ''' vAdicCuentaProveedorId and v_Observaciones parse or show that text themselves.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        getAdicional = _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    ''' <summary>
    ''' The Decimal and array overloads pass the typed value straight to the helper, which decides
    ''' how it is stored as text.
    ''' </summary>
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As Decimal())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    ''' <summary>
    ''' Tests whether the named extra value contains the given single value, as decided by the
    ''' adicional helper.
    ''' </summary>
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' This key is used by vAdicCuentaProveedorId and also sent as a query parameter to
    ''' sfGetAdicional in FillListByFilter and FillListSinLiquidar, so renaming it changes both the
    ''' in-memory reading and the SQL filters.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicCuentaProveedorId As String
        Get
            Return "cuenta_proveedor_id"
        End Get
    End Property
    ''' <summary>
    ''' Gives the supplier account id stored in the extra values, or 0 when the stored text is
    ''' missing or not numeric.
    ''' </summary>
    Public ReadOnly Property vAdicCuentaProveedorId As Integer
        Get
            Dim str As String = getAdicional(vNombreAdicCuentaProveedorId)
            If (IsNumeric(str)) Then
                ' The numeric text is converted implicitly to Integer: "15" gives 15, while "abc"
                ' or an empty value takes the else branch and gives 0.
                Return str
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

#Region "FUNCIONES PARA ADAPTAR DATOS AL GRID DE LA COBRANZA"
    ''' <summary>
    ''' Merges payments and withholdings into one sequence of grid rows. objeto keeps the source
    ''' instance so a chosen row can be mapped back to its pago_prov or orden_pago_retencion. With
    ''' no return type declared, callers receive Object.
    ''' </summary>
    Public Shared Function getPagosRetenciones(lstPP As List(Of pago_prov), lstOPR As List(Of orden_pago_retencion))
        ' Both projections must share the same member names, types and order so the anonymous
        ' types unify and Union can combine them; a withholding maps importe_retenido to importe
        ' and builds its detail from its comprobante text.
        Dim lst = (From p As pago_prov In lstPP
                   Select objeto = CObj(p), p.v_Detalle, p.importe, p.v_AsignadoR, p.v_DisponibleR, p.v_AsignadoC, p.v_DisponibleC).ToList _
                .Union( _
                    From r As orden_pago_retencion In lstOPR
                    Select objeto = CObj(r), v_Detalle = "Retención " & r.v_RetencionComprobante, importe = r.importe_retenido, r.v_AsignadoR, r.v_DisponibleR, r.v_AsignadoC, r.v_DisponibleC
            ).ToList()
        Return lst
    End Function
    ''' <summary>
    ''' Instance version of the grid source, built from this order's own lazy lists instead of lists
    ''' passed in.
    ''' </summary>
    Public Function getPagosRetenciones()
        '05-01-2020 se agregó la fecha para completar las columnas del grid
        Dim lst = (From p As pago_prov In lst_PagoProv
                   Select objeto = CObj(p), p.v_Detalle, p.importe, fecha = Format(p.fecha, "dd/MM/yyyy"), p.v_AsignadoR, p.v_DisponibleR, p.v_AsignadoC, p.v_DisponibleC, p.v_detalle_Minimo).ToList _
                .Union( _
                    From r As orden_pago_retencion In lst_OrdenPagoRetencion
                    Select objeto = CObj(r), v_Detalle = "Retención " & r.v_RetencionComprobante, importe = r.importe_retenido, fecha = Format(r.fecha, "dd/MM/yyyy"), r.v_AsignadoR, r.v_DisponibleR, r.v_AsignadoC, r.v_DisponibleC, v_detalle_Minimo = "Retención " & r.v_RetencionComprobante
            ).ToList()
        Return lst
    End Function
#End Region

#Region "NUMERO COMPLETO TOSTRING"
    ''' <summary>
    ''' Builds the printable number: with a point of sale, its vNro followed by "-", then nro_orden
    ''' passed through CerosAIzq with width 8 and fill "0"; with pto_vta_id 0, only the padded
    ''' number.
    ''' </summary>
    Public ReadOnly Property vNroOrden As String
        Get
            Dim strNro As String = ""
            If pto_vta_id > 0 Then
                strNro = PtoVta.vNro & "-"
            End If
            strNro += CerosAIzq(nro_orden, 8, "0", True)
            Return strNro
        End Get
    End Property
#End Region

#Region "import Billete"

    Private _v_lst_Billete As List(Of billete)
    ''' <summary>
    ''' Loaded once by proceso_id on first read; assigning Nothing makes the next read query again.
    ''' </summary>
    Public Property v_lst_Billete As List(Of billete)
        Get
            If _v_lst_Billete Is Nothing Then
                _v_lst_Billete = billete.FillListByProceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _v_lst_Billete
        End Get
        Set(value As List(Of billete))
            _v_lst_Billete = value
        End Set
    End Property
#End Region

#Region "CAMPOS COMPLEMENTARIOS V-"
    ''' <summary>
    ''' Empty when proveedor_id is 0, so no supplier lookup happens for an order without a supplier.
    ''' </summary>
    Public ReadOnly Property ProvRazonSocial As String
        Get
            If proveedor_id > 0 Then
                Return Proveedor.razon_social
            Else
                Return ""
            End If
        End Get
    End Property
#End Region


#Region "DESCRIPCIONES ADICIONALES CAMPOS FUNCIONES"
    'Las descripciones del item no necesitan ser necesariamente un campo de la tabla, a veces es una construcción de
    'valores de varios campos.
    Public ReadOnly Property vDescripcionLarga As String
        Get
            If id > 0 Then
                ' Example: order 125 gives "(125) " plus the supplier name, then "(" and
                ' fechahora, then ") (" and total_orden and ")". Reading total_orden here loads
                ' the lines and their documents.
                Return "(" & nro_orden & ") " & ProvRazonSocial & "(" & fechahora & ") (" & total_orden & ")"
            Else
                Return ""
            End If
        End Get
    End Property
#End Region

#Region "TOTALES DE ORDEN PAGARA DE 4 ITEMS"
    ''' <summary>
    ''' Sums each currency group from ImporteXMonedas after converting it with that moneda's
    ''' Cotizar. When the result is exactly 0, such as an order with no lines, it falls back to
    ''' v_totalPagado, the converted sum of payments.
    ''' </summary>
    Public ReadOnly Property total_orden As Decimal
        Get
            total_orden = 0
            For Each _imporRet In ImporteXMonedas
                ' Withholdings enter ImporteXMonedas as negative amounts, so this total is already
                ' net of them.
                total_orden += _imporRet.moneda.Cotizar(_imporRet.importe)
            Next
            If total_orden = 0 Then total_orden = v_totalPagado
        End Get
    End Property

    ''' <summary>
    ''' Adds the raw importe of every line with no currency conversion and no withholding deduction,
    ''' falling back to v_totalPagado when the sum is 0.
    ''' </summary>
    Public ReadOnly Property v_total_orden As Decimal
        Get
            v_total_orden = 0
            For Each _imporRet In lst_OrdenPagoLinea
                v_total_orden += _imporRet.importe
            Next
            If v_total_orden = 0 Then v_total_orden = v_totalPagado
        End Get
    End Property
#End Region

#Region "METODO PAGADO TODO EL TOTAL DE LA ORDEN"
    ''' <summary>
    ''' True when the payment importes plus the withheld amounts match v_total_orden after rounding
    ''' both to one decimal.
    ''' </summary>
    Public ReadOnly Property v_Liquidada As Boolean
        Get
            Dim total As Decimal = 0
            For Each _pago In lst_PagoProv
                total += _pago.importe
            Next

            For Each _ret In lst_OrdenPagoRetencion
                total += _ret.importe_retenido
            Next

            ' Example: payments 60.00 plus a withholding 40.04 give 100.04, and a line total of
            ' 100.00 gives 100.0 on both sides, so the order counts as settled; a sum of 100.26
            ' rounds to 100.3 and returns False.
            If Math.Round(total, 1) <> Math.Round(v_total_orden, 1) Then
                Return False
            End If
            Return True
        End Get
    End Property
#End Region


    Public ReadOnly Property vTienePagosCargados As Boolean
        Get
            ' Or evaluates both sides, so both lazy lists are loaded even when the first one
            ' already has items.
            Return lst_PagoProv.Any() Or lst_OrdenPagoRetencion.Any()
        End Get
    End Property


    ''' <summary>
    ''' An order may be voided only when none of its payments use one of the listed payment kinds;
    ''' an order with no payments returns True.
    ''' </summary>
    Public ReadOnly Property vPermitoAnularOP As Boolean
        Get
            For Each pp In lst_PagoProv
                If {"CHEQUE PROPIO", "E-CHEQ CHEQUE PROPIO", "CHEQUE TERCERO", "E-CHEQ CHEQUE TERCERO", "RETENCION"}.Contains(pp.Forma_pago.tipo) Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Private Property _np_PagoCuentaTranferenciaCruzada As pago_cuenta
    ''' <summary>
    ''' Loaded on first read through pago_cuenta.FillByOrgenPago with this order's id, so the id
    ''' must be set before the first read.
    ''' </summary>
    Public Property np_PagoCuentaTranferenciaCruzada As pago_cuenta
        Get
            If _np_PagoCuentaTranferenciaCruzada Is Nothing Then
                _np_PagoCuentaTranferenciaCruzada = New pago_cuenta()
                _np_PagoCuentaTranferenciaCruzada.FillByOrgenPago(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _np_PagoCuentaTranferenciaCruzada
        End Get
        Set(value As pago_cuenta)
            _np_PagoCuentaTranferenciaCruzada = value
        End Set
    End Property


    ''' <summary>
    ''' anulado holds the id of the process that voided the order, as ProcesoAnulado and
    ''' FillByProcesoAnulado show, so any positive value means voided.
    ''' </summary>
    Public ReadOnly Property v_EstaAnulada As Boolean
        Get
            If anulado > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#Region "Liquidacion"

    ''' <summary>
    ''' Unlike v_Liquidada, this check counts only payments converted with ImportePeso, compares at
    ''' two decimals and fails only when the payments fall short, so overpaying still counts as
    ''' settled. When total_orden falls back to v_totalPagado, both sides are equal and the result
    ''' is True.
    ''' </summary>
    Public ReadOnly Property liquidada As Boolean
        Get
            Dim Total As Decimal = 0
            For Each _Pago In lst_PagoProv
                Total += _Pago.ImportePeso
            Next
            If Math.Round(Total, 2) < Math.Round(total_orden, 2) Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sums ImportePeso over the payments; total_orden and v_total_orden use this value as their
    ''' fallback.
    ''' </summary>
    Public ReadOnly Property v_totalPagado As Decimal
        Get
            v_totalPagado = 0
            For Each _Pago In lst_PagoProv
                v_totalPagado += _Pago.ImportePeso
            Next
        End Get
    End Property

#End Region

#Region "v_totalNeto sin Imps. Interno y Ganancias para cálculo de IIBB (es un campo del resumen)"

    Private _v_totalNeto As Decimal?
    ''' <summary>
    ''' Computed once and cached in the nullable field. It is total_orden minus the VAT and
    ''' luxury-tax amounts of the invoices and expenses behind the lines.
    ''' </summary>
    Public ReadOnly Property v_totalNeto As Decimal
        Get
            If _v_totalNeto Is Nothing Then
                Dim orden_total_Iva As Decimal = 0
                Dim orden_total_suntuario As Decimal = 0
                For Each _OPL In lst_OrdenPagoLinea
                    ' A line is read as an invoice, an expense or a work order in that order of
                    ' precedence, so a line with both factura_id and gasto_id counts only as an
                    ' invoice.
                    If _OPL.factura_id > 0 Then
                        orden_total_Iva += _OPL.Factura.v_TotalIva
                        orden_total_suntuario += _OPL.Factura.v_TotalSuntuario

                    ElseIf _OPL.gasto_id > 0 Then
                        ' For expenses, the tax amounts come from expense lines whose impuesto
                        ' group is "IVA" or "SUNTUARIO", summed by ImportePeso.
                        orden_total_Iva = orden_total_Iva + _OPL.Gasto.lst_GastoLinea.FindAll(Function(x) x.impuesto_id > 0 And x.Impuesto.grupo = "IVA").Sum(Function(y) y.ImportePeso)
                        orden_total_suntuario = orden_total_suntuario + _OPL.Gasto.lst_GastoLinea.FindAll(Function(x) x.impuesto_id > 0 And x.Impuesto.grupo = "SUNTUARIO").Sum(Function(y) y.ImportePeso)

                    ElseIf _OPL.orden_id > 0 Then
                    End If
                Next
                ' Work-order lines and plain lines add nothing to either tax sum, so their full
                ' amount stays in the net figure.
                _v_totalNeto = total_orden - orden_total_Iva - orden_total_suntuario
            End If
            Return _v_totalNeto
        End Get
    End Property
#End Region

#Region "IMPORTE ADICIONALES COMENTARIO"


    Private _ImporteXMonedas As List(Of importeXmoneda)
    ''' <summary>
    ''' Built once and cached: first one flat list of currency and amount pairs from every source
    ''' document, then grouped by currency id with the amounts summed. ReadOnly, so Refresh does not
    ''' clear it.
    ''' </summary>
    Public ReadOnly Property ImporteXMonedas As List(Of importeXmoneda)
        Get
            If _ImporteXMonedas Is Nothing Then
                Dim lst As New List(Of importeXmoneda)

                ' Withholdings are booked in the moneda with id 1 taken from the shared
                ' enumerations, while plain lines use a fresh moneda(1); both share id 1, so the
                ' grouping below merges them.
                Dim pesos As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = 1)

                For Each _OPL In lst_OrdenPagoLinea
                    If _OPL.factura_id > 0 Then
                        ' For an invoice, each line adds its v_SubtotalReal in its own currency,
                        ' plus every extra price entry of that line in that entry's currency.
                        For Each _FacturaIm In _OPL.Factura.lst_FacturaLinea
                            Dim ixm As New importeXmoneda
                            ixm.moneda = _FacturaIm.Moneda
                            ixm.importe = _FacturaIm.v_SubtotalReal
                            lst.Add(ixm)
                            For Each _FacturaImAdic In _FacturaIm.lst_Factura_Linea_Precio
                                ixm = New importeXmoneda
                                ixm.moneda = _FacturaImAdic.Moneda
                                ixm.importe = _FacturaImAdic.importe
                                lst.Add(ixm)
                            Next
                        Next
                    ElseIf _OPL.gasto_id > 0 Then
                        For Each _gastoLinea In _OPL.Gasto.lst_GastoLinea
                            Dim ixm As New importeXmoneda
                            ixm.moneda = _gastoLinea.Moneda
                            ixm.importe = _gastoLinea.importe
                            lst.Add(ixm)
                        Next
                    ElseIf _OPL.orden_id > 0 Then
                        For Each _orden_trabajo In _OPL.Orden.lst_OrdenTrabajo
                            Dim ixm As New importeXmoneda
                            ixm.moneda = _orden_trabajo.Trabajo_precio.Moneda
                            ixm.importe = _orden_trabajo.costo_pactado
                            lst.Add(ixm)
                        Next
                        ' Only materials whose pertenece is "TALLER" are included for a work
                        ' order.
                        For Each _orden_material In _OPL.Orden.lst_OrdenMaterial.Where(Function(ordenMat) ordenMat.pertenece = "TALLER").ToList()
                            Dim ixm As New importeXmoneda
                            ixm.moneda = _orden_material.Material.Moneda
                            ixm.importe = _orden_material.cantidad
                            lst.Add(ixm)
                        Next
                    Else
                        ' Lines with no invoice, expense or order fall back to their own importe,
                        ' treated as currency id 1.
                        Dim ixm As New importeXmoneda
                        ixm.moneda = New moneda(1)
                        ixm.importe = _OPL.importe
                        lst.Add(ixm)
                    End If
                Next

                For Each _ret In lst_OrdenPagoRetencion
                    Dim ixm As New importeXmoneda
                    ixm.moneda = pesos
                    ' Stored as a negative amount so the grouped sum is net of withholdings: an
                    ' invoice line of 100 and a withholding of 10, both in currency 1, group to
                    ' 90.
                    ixm.importe = _ret.importe_retenido * -1
                    lst.Add(ixm)
                Next
                _ImporteXMonedas = New List(Of importeXmoneda)
                ' Groups by moneda.id rather than by object, so different moneda instances with
                ' the same id merge; the first instance of each group becomes the group's moneda.
                For Each _ImF In (From ixm As importeXmoneda In lst
                                  Group ixm By ixm.moneda.id Into g = Group
                                  Select g.First.moneda, importe = g.Sum(Function(p) p.importe), g.First.SimbNom).ToList()
                    Dim ImpPag As New importeXmoneda
                    ImpPag.moneda = _ImF.moneda
                    ImpPag.importe = _ImF.importe
                    _ImporteXMonedas.Add(ImpPag)
                Next
            End If
            Return _ImporteXMonedas
        End Get
    End Property
#End Region

#Region "CAMPOS COMPLEMENTARIOS"

    Public ReadOnly Property v_Observaciones As String
        Get
            v_Observaciones = getAdicional("observaciones")
        End Get
    End Property

    Public ReadOnly Property vUsuarioNombre As String
        Get
            ' Prefers the user of the creating process and falls back to the communication line;
            ' AndAlso keeps Proceso from loading when proceso_id is 0.
            If proceso_id > 0 AndAlso Proceso.usuario_id > 0 Then
                Return Proceso.Usuario.usuario
            ElseIf comunicacion_linea_id > 0 Then
                Return Comunicacion_linea.Usuario.usuario
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vSucursalNombre As String
        Get
            ' Same precedence as vUsuarioNombre: the process branch first, then the communication
            ' line, otherwise empty text.
            If proceso_id > 0 AndAlso Proceso.sucursal_id > 0 Then
                Return Proceso.Sucursal.nombre
            ElseIf comunicacion_linea_id > 0 Then
                Return Comunicacion_linea.Sucursal.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    'Atributo nuevo para orden de pago creado por el proceso realizado entre pago cuentas.. se guarda la pagocuenta que conteine
    'el concepto de transferecnais para que se pueda cambiar los conceptos por ejemplo de transferencia por venta desde X cuenta, y viceversa
    Private Property _npPagoCuentaId As Integer
    Public Property npPagoCuentaId As Integer
        Get
            Return _npPagoCuentaId
        End Get
        Set(value As Integer)
            _npPagoCuentaId = value
        End Set
    End Property


#End Region

#Region "pago_prov_proceso"
    Private _lst_PagoProvProceso As List(Of pago_prov_proceso)
    ''' <summary>
    ''' Collects process links for both payment sources: first those tied to this order's pago_prov
    ''' ids, then those tied to its withholdings. The two lists are appended without removing
    ''' duplicates.
    ''' </summary>
    Public Property lst_PagoProvProceso As List(Of pago_prov_proceso)
        Get
            If _lst_PagoProvProceso Is Nothing Then
                _lst_PagoProvProceso = New List(Of pago_prov_proceso)
                'primero cargo los pago_prov
                _lst_PagoProvProceso.AddRange(pago_prov_proceso.FillListByPagoProvIds((From x In lst_PagoProv Select x.id).ToList(), ClsVariablesSesion.Instancia.getConn))
                'luego cargo los pago_prov_proceso asociados a las retenciones pagadas con esta op
                _lst_PagoProvProceso.AddRange(pago_prov_proceso.FillListByRetencionIds(
                                              (From x In lst_OrdenPagoRetencion Select x.orden_pago_id).ToList(),
                                              (From x In lst_OrdenPagoRetencion Select x.retencion_id).ToList(), ClsVariablesSesion.Instancia.getConn))
            End If
            Return _lst_PagoProvProceso
        End Get
        Set(value As List(Of pago_prov_proceso))
            _lst_PagoProvProceso = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Reloads the order from the database while dropping every cached relation.
    ''' </summary>
    Public Sub Refresh()
        ' The id is saved first because the loop below also resets id, which is a public writable
        ' property.
        Dim IdTemp As Integer = id
        For Each pinfo As System.Reflection.PropertyInfo In Me.GetType().GetProperties
            ' Only properties with a public setter are reset. Caches behind read-only properties,
            ' such as ImporteXMonedas and v_totalNeto, and the private properties are kept as they
            ' were.
            If Not pinfo.CanWrite OrElse Not pinfo.GetSetMethod.IsPublic Then Continue For
            ' Setting Nothing on a value-type property stores its default, for example 0 for id or
            ' the minimum Date for fechahora; reference-type caches become Nothing so their
            ' getters load again.
            pinfo.SetValue(Me, Nothing, Nothing)
        Next
        FillByorden_pago(IdTemp, ClsVariablesSesion.Instancia.getConn)
    End Sub


    ' ***************************************
    ' Relaciones con otras Tablas (1 a N)
    ' ***************************************
#Region "relaciones 1 - n V"
    ''' <summary>
    ''' Returns the supplier's orders in the given company that have no row in pago_prov at all;
    ''' withholdings are not checked.
    ''' </summary>
    Public Shared Function FillListByProvNoPay(ProveedorID As Integer, EmpresaID As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
WHERE empresa_id=?empresa_id AND proveedor_id = ?proveedor_id AND id NOT IN (SELECT orden_pago_id FROM pago_prov)"
                .Connection = _Conexion
                .Parameters.AddWithValue("?proveedor_id", ProveedorID)
                .Parameters.AddWithValue("?empresa_id", EmpresaID)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    Public Sub FillBycomunicacion_linea(ComunicacionLineaId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' Reads only the listed columns rather than CAMPOS, so only those fields are in
                ' the row handed to dbTABLAS.CargarFila.
                .CommandText = "SELECT id,fechahora,nro_orden,anulado,proveedor_id,comunicacion_linea_id," &
                                "proceso_id,empresa_id FROM orden_pago"

                .CommandText &= " WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", ComunicacionLineaId)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' Only the first matching row is loaded; when none matches, this object keeps its
                ' current values.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#End Region
    '<summary>
    'Vuelve el siguiente número para asignar a la próxima orden de pago.
    '</summary>
    <System.Obsolete("Ahora la numeración depende del punto de venta. Se debería utilizar ReturnLastNro(pto_vta_id)")>
    Public Function ReturnLastNro() As Integer
        Using cmd As New MySqlCommand()
            With cmd
                cmd.Connection = ClsVariablesSesion.Instancia.getConn
                ' Takes the text after the first "-" in each number, or the whole text when there
                ' is none, because LOCATE then returns 0. It converts that text to an unsigned
                ' integer and returns the maximum plus 1, or 1 when no order exists. Example:
                ' "125" gives 126.
                cmd.CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)),UNSIGNED INTEGER))+1,1) AS nuevo
 FROM orden_pago 
 WHERE empresa_id =?empresa_id"
                ' This overload scopes the numbering to the company of the session's branch rather
                ' than to a point of sale.
                .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Sucursal.empresa_id)
                Return .ExecuteScalar()
            End With
        End Using
    End Function
    ''' <summary>
    ''' Same numbering rule, scoped to one point of sale; vNroOrden prints this number after that
    ''' point of sale's vNro.
    ''' </summary>
    Public Shared Function ReturnLastNro(pto_vta_id As Integer) As Integer
        Using cmd As New MySqlCommand()
            With cmd
                cmd.Connection = ClsVariablesSesion.Instancia.getConn
                cmd.CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)),UNSIGNED INTEGER))+1,1) AS nuevo
 FROM orden_pago 
 WHERE pto_vta_id=?pto_vta_id"
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                Return .ExecuteScalar()
            End With
        End Using
    End Function

    '<summary>
    'Revisa si el numero de orden ingresado ya esta usado
    'RecALCULADO el 26/01/2014
    '</summary>
    <System.Obsolete("La orden de pago debe llevar Punto de Venta. Usar nroRepetidoPtoVta")>
    Public ReadOnly Property nroRepetido As Boolean
        Get
            ' Counts orders with the same nro_orden in the session's company; any count above 0
            ' reports a duplicate.
            Using cmd As New MySqlCommand()
                With cmd
                    'Consultamos si hay orden de pago con ese numero
                    cmd.CommandText = "SELECT COUNT(*) FROM orden_pago "
                    cmd.CommandText &= " WHERE nro_orden = ?nro_orden "
                    cmd.CommandText &= " AND empresa_id =?empresa_id"
                    .Parameters.AddWithValue("?nro_orden", nro_orden)
                    .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Sucursal.empresa_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    If .ExecuteScalar > 0 Then
                        Return True
                    End If

                End With
            End Using
            Return False
        End Get
    End Property


    Public ReadOnly Property nroRepetidoPtoVta As Boolean
        Get
            ' Same check scoped to this order's pto_vta_id, matching the numbering of
            ' ReturnLastNro(pto_vta_id).
            Using cmd As New MySqlCommand()
                With cmd
                    'Consultamos si hay orden de pago con ese numero
                    cmd.CommandText = "SELECT COUNT(*) FROM orden_pago "
                    cmd.CommandText &= " WHERE nro_orden = ?nro_orden "
                    cmd.CommandText &= " AND pto_vta_id=?pto_vta_id"
                    .Parameters.AddWithValue("?nro_orden", nro_orden)
                    .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    If .ExecuteScalar > 0 Then
                        Return True
                    End If

                End With
            End Using
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Builds one query from the optional filters, each adding its own condition only when it has a
    ''' value, always limited to the session's company and sorted newest first. The text refers to
    ''' the table as o next to prefijo, so it relies on prefijo being that alias.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional ByVal nro As String = "", Optional ByVal usuario_id As Integer = 0, Optional ByVal proveedor_id As Integer = 0, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional ByVal cuenta_id As Integer = 0, Optional lstPtoVtaIds As List(Of Integer) = Nothing, Optional ByVal lstRetencionIds As List(Of Integer) = Nothing) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 LEFT JOIN proceso p ON o.proceso_id = p.id " & vbCrLf
                'Esto me obliga a que se usen joins en la nueva solución del detalle
                If lstRetencionIds IsNot Nothing AndAlso lstRetencionIds.Count > 0 Then
                    ' This inner join is added only when filtering by withholdings. An order with
                    ' several matching withholdings appears once, through the GROUP BY below.
                    .CommandText &= String.Format(" JOIN orden_pago_retencion opr ON opr.orden_pago_id = {0}.id{1}", prefijo, vbCrLf)
                End If
                ' "1=1" lets every optional filter below start with AND whichever of them are
                ' present.
                .CommandText &= " WHERE 1=1"
                ' The number is matched as a substring: "12" also finds 120 and 312.
                If nro.Length > 0 Then
                    .CommandText &= " AND nro_orden LIKE ?nro"
                    .Parameters.AddWithValue("nro", "%" & nro & "%")
                End If
                If usuario_id > 0 Then
                    .CommandText &= " AND p.usuario_id = ?usuario "
                    .Parameters.AddWithValue("usuario", usuario_id)
                End If
                If proveedor_id > 0 Then
                    .CommandText &= " AND o.proveedor_id = ?proveedor_id"
                    .Parameters.AddWithValue("proveedor_id", proveedor_id)
                End If
                ' The date range applies only when both ends are set, since a Date left at Nothing
                ' equals its minimum value. DATE() on both sides drops the time, so both end days
                ' are included in full.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= " AND DATE(o.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"
                    .Parameters.AddWithValue("desde", desde.Date)
                    .Parameters.AddWithValue("hasta", hasta.Date)
                End If
                If cuenta_id > 0 Then
                    ' The account filter is applied in SQL by the stored function sfGetAdicional,
                    ' reading the adicionales column under the same key as vAdicCuentaProveedorId.
                    .CommandText &= " AND sfGetAdicional(o.adicionales, ?nombreAdicional)=?cuenta_id "
                    .Parameters.AddWithValue("?nombreAdicional", orden_pago.vNombreAdicCuentaProveedorId)
                    .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                End If
                .CommandText &= " AND o.empresa_id = ?empresa_id "
                .Parameters.AddWithValue("empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                If lstRetencionIds IsNot Nothing AndAlso lstRetencionIds.Count > 0 Then
                    ' The withholding ids are written into the text as a comma list, matching the
                    ' join added above only when that list has items.
                    Dim retencionIds As String = String.Join(",", lstRetencionIds)
                    .CommandText &= " AND opr.retencion_id IN (" & retencionIds & ")"
                    .CommandText &= " GROUP BY o.id"
                End If

                .CommandText &= "
 ORDER BY o.fechahora desc, o.nro_orden desc "
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty list without querying when no ids are given.
    ''' </summary>
    Public Shared Function FillListByIds(OrdenPagoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            If OrdenPagoIDs.Count > 0 Then
                With cmd
                    Dim str As String = ""
                    For Each aa As Integer In OrdenPagoIDs
                        str &= aa & ","
                    Next
                    ' Drops the trailing comma left by the loop: ids 3 and 7 build "3,7," and
                    ' become "3,7".
                    str = str.Remove(str.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE id IN (" & str & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    CargarLista(Dt, myLista)
                End With
            End If
            Return myLista
        End Using
    End Function
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim str As String = String.Join(",", ProcesoIDs)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE proceso_id IN (" & str & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    CargarLista(Dt, myLista)
                End With
            End If
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' Matches anulado against the given ids, because anulado stores the id of the voiding process;
    ''' this returns the orders those processes voided.
    ''' </summary>
    Public Shared Function FillListByProcesoAnulaIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim str As String = String.Join(",", ProcesoIDs)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE anulado IN (" & str & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    CargarLista(Dt, myLista)
                End With
            End If
            Return myLista
        End Using
    End Function

    Public Shared Function FillListByPagoProvProceso(PagoProvProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            If PagoProvProcesoIDs.Count > 0 Then
                With cmd
                    Dim str As String = String.Join(",", PagoProvProcesoIDs)
                    ' Finds orders reached through either kind of process link: via a payment's
                    ' pago_prov, or via the withholding that matches both orden_pago_id and
                    ' retencion_id. The UNION is wrapped in a derived table aliased o, and GROUP
                    ' BY id keeps one row per order.
                    .CommandText =
                        "SELECT " & CAMPOS & "
 FROM ((SELECT " & CAMPOS & "
 FROM pago_prov_proceso p " & "
 JOIN pago_prov pp ON pp.id=p.pago_prov_id
 JOIN orden_pago o ON o.id=p.orden_pago_id
 WHERE p.id IN (" & str & ")
) UNION " & "
(SELECT " & CAMPOS & "
 FROM pago_prov_proceso p " & "
 JOIN orden_pago_retencion opr ON opr.orden_pago_id=p.orden_pago_id AND opr.retencion_id=p.retencion_id
 JOIN orden_pago o ON o.id=opr.orden_pago_id
WHERE p.id IN (" & str & ")
)) o GROUP BY id"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    CargarLista(Dt, myLista)
                End With
            End If
            Return myLista
        End Using
    End Function
    ''' <summary>
    ''' Returns the non-voided orders of the session's company whose supplier belongs to one of the
    ''' given entities. An empty id list returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListByEntidadIds(ByRef _Conexion As MySqlConnection, EntidadIDs As List(Of Integer), Optional pendientes As Boolean? = Nothing) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            If EntidadIDs.Count > 0 Then
                With cmd
                    Dim str As String = String.Join(",", EntidadIDs)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 JOIN proveedor p ON p.id=o.proveedor_id WHERE ISNULL(o.anulado) AND o.empresa_id=?empresa_id AND p.entidad_id IN (" & str & ")"
                    .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                    ' pendientes is three-valued: Nothing applies no filter, True keeps orders
                    ' with confirmado NULL, and False keeps confirmed ones.
                    If pendientes IsNot Nothing Then
                        If pendientes Then
                            .CommandText &= " AND ISNULL(o.confirmado)"
                        Else
                            .CommandText &= " AND NOT ISNULL(o.confirmado)"
                        End If
                    End If
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    CargarLista(Dt, myLista)
                End With
            End If
            Return myLista
        End Using
    End Function

    <Obsolete("¿Esto se usa? En realidad no devuelve las órdenes pendientes, sólo las trae según los filtros. Creo que no debería usarse el método y luego borrarlo.")>
    Public Shared Function FillListPendientes(ByRef _Conexion As MySqlConnection, Optional ByVal nro As String = "", Optional ByVal usuario_id As Integer = 0, Optional ByVal proveedor_id As Integer = 0, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 LEFT JOIN proceso p ON o.proceso_id = p.id  WHERE 1=1"
                If nro.Length > 0 Then
                    .CommandText &= " AND nro_orden LIKE ?nro"
                    .Parameters.AddWithValue("nro", "%" & nro & "%")
                End If
                If usuario_id > 0 Then
                    .CommandText &= " AND p.usuario_id = ?usuario "
                    .Parameters.AddWithValue("usuario", usuario_id)
                End If
                If proveedor_id > 0 Then
                    .CommandText &= " AND o.proveedor_id = ?proveedor_id"
                    .Parameters.AddWithValue("proveedor_id", proveedor_id)
                End If
                If desde <> Nothing And hasta <> Nothing Then
                    ' Compares the dates as formatted year, month and day text, so the time of day
                    ' is ignored and both end days are included.
                    .CommandText &= " AND DATE_FORMAT(o.fechahora, '%y %m %d') BETWEEN DATE_FORMAT(?desde, '%y %m %d') AND DATE_FORMAT(?hasta, '%y %m %d')"
                    .Parameters.AddWithValue("desde", desde.Date)
                    .Parameters.AddWithValue("hasta", hasta.Date)
                End If
                .CommandText &= " AND o.empresa_id = ?empresa_id "
                .Parameters.AddWithValue("empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                .CommandText &= " ORDER BY o.fechahora desc "
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' The left joins with ISNULL on pp.id and opr.retencion_id keep only non-voided orders of the
    ''' session's company with no payment and no withholding at all. GROUP BY o.id then returns one
    ''' row per order.
    ''' </summary>
    Public Shared Function FillListSinLiquidar(ByRef _Conexion As MySqlConnection, Optional proveedor_id As Integer = 0, Optional cuentaProvId As Integer = 0) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 LEFT JOIN pago_prov pp ON pp.orden_pago_id=o.id
 LEFT JOIN orden_pago_retencion opr ON opr.orden_pago_id=o.id
 WHERE ISNULL(" & prefijo & ".anulado) AND empresa_id=?empresa_id AND ISNULL(pp.id) AND ISNULL(opr.retencion_id)"
                .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                If proveedor_id > 0 Then
                    .CommandText &= " AND proveedor_id=?proveedor_id"
                    .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                End If
                If cuentaProvId > 0 Then
                    .CommandText &= " AND sfGetAdicional(o.adicionales, ?nombreAdicional)=?cuentaProvId "
                    .Parameters.AddWithValue("?nombreAdicional", orden_pago.vNombreAdicCuentaProveedorId)
                    .Parameters.AddWithValue("?cuentaProvId", cuentaProvId)
                End If
                .CommandText &= "
GROUP BY o.id"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' Loads the first non-voided order that has a line for the given invoice; anulado 0 and NULL
    ''' both count as not voided. When no row matches, this object is left unchanged.
    ''' </summary>
    Public Sub FillByFactura(FacturaId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .Parameters.AddWithValue("?FacturaId", FacturaId)
                .CommandText = "SELECT DISTINCT " & CAMPOS & "
 FROM orden_pago o INNER JOIN orden_pago_linea opl ON o.id = opl.orden_pago_id " & vbCrLf

                .CommandText &= "WHERE opl.factura_id = ?FacturaId AND (o.anulado = 0 OR ISNULL(o.anulado)) "
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#Region "SHOD ORDENES DE PAGO SIN ASIENTOS"
    ''' <summary>
    ''' Lists orders with at least one line, no libro_diario entry for their process, a date from
    ''' the fixed year in the query onward, and a positive summed importe over the joined lines.
    ''' </summary>
    Public Shared Function FillListTEMPSinContab(ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM orden_pago o " & "
 JOIN orden_pago_linea opl ON o.id=opl.orden_pago_id
 LEFT JOIN libro_diario l ON l.proceso_id=o.proceso_id
 WHERE(ISNULL(l.id) And Year(o.fechahora)>= 2014)
 GROUP BY o.id
 HAVING sum(importe)>0
"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function
#End Region

    ' ***************************************
    ' Propiedades del objeto orden_pago
    ' ***************************************

#Region "Propiedades del Objeto"

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Private _fechahora As Date
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As Date)
            _fechahora = Value
        End Set
    End Property
    Private _nro_orden As Integer
    Public Property nro_orden() As Integer
        Get
            Return _nro_orden
        End Get
        Set(ByVal Value As Integer)
            _nro_orden = Value
        End Set
    End Property
    Private _observaciones As String
    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal Value As String)
            _observaciones = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the id of the process that voided this order, not a flag: v_EstaAnulada,
    ''' ProcesoAnulado and the queries on anulado all rely on that.
    ''' </summary>
    Private _anulado As Integer
    Public Property anulado() As Integer
        Get
            Return _anulado
        End Get
        Set(ByVal Value As Integer)
            _anulado = Value
        End Set
    End Property
    ''' <summary>
    ''' A Date in memory, while the queries test confirmado for NULL to tell pending orders from
    ''' confirmed ones.
    ''' </summary>
    Private _confirmado As Date
    Public Property confirmado() As Date
        Get
            Return _confirmado
        End Get
        Set(ByVal Value As Date)
            _confirmado = Value
        End Set
    End Property
    Private _proveedor_id As Integer
    Public Property proveedor_id() As Integer
        Get
            Return _proveedor_id
        End Get
        Set(ByVal Value As Integer)
            _proveedor_id = Value
        End Set
    End Property
    Private _comunicacion_linea_id As Integer
    Public Property comunicacion_linea_id() As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(ByVal Value As Integer)
            _comunicacion_linea_id = Value
        End Set
    End Property
    Private _proceso_id As Integer
    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal Value As Integer)
            _proceso_id = Value
        End Set
    End Property
    Private _empresa_id As Integer
    Public Property empresa_id() As Integer
        Get
            Return _empresa_id
        End Get
        Set(ByVal Value As Integer)
            _empresa_id = Value
        End Set
    End Property
    Private _pto_vta_id As Integer
    Public Property pto_vta_id() As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(ByVal Value As Integer)
            _pto_vta_id = Value
        End Set
    End Property
    Private _adicionales As String
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal Value As String)
            _adicionales = Value
        End Set
    End Property
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
#End Region
#Region "import proveedor"

    ' ***************************************
    ' Relaciones con otras Tablas (N a 1)
    ' ***************************************

    Private _Proveedor As proveedor
    ''' <summary>
    ''' Looked up in the shared enumerated supplier list, not in the database. When the id is 0 or
    ''' not found, an empty proveedor is cached, so later reads keep that placeholder until
    ''' something assigns this property.
    ''' </summary>
    Public Property Proveedor() As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor()
                If _proveedor_id <> 0 Then
                    Dim myProveedor As proveedor = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = _proveedor_id)
                    If myProveedor IsNot Nothing Then _Proveedor = myProveedor
                End If
            End If
            Return _Proveedor
        End Get
        Set(ByVal Value As proveedor)
            _Proveedor = Value
        End Set
    End Property
#End Region
#Region "import comunicacion_linea"

    Private _Comunicacion_linea As comunicacion_linea
    Public Property Comunicacion_linea() As comunicacion_linea
        Get
            If _Comunicacion_linea Is Nothing Then
                _Comunicacion_linea = New comunicacion_linea()
                ' Queries even when comunicacion_linea_id is 0, so reading this on an order
                ' without a communication line still runs the fill.
                _Comunicacion_linea.FillBycomunicacion_linea(_comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Comunicacion_linea
        End Get
        Set(ByVal Value As comunicacion_linea)
            _Comunicacion_linea = Value
        End Set
    End Property
#End Region
#Region "import proceso"

    Private _Proceso As proceso
    Public Property Proceso() As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                ' With proceso_id 0, an empty proceso is cached without a query, so checks such as
                ' Proceso.usuario_id stay at their defaults.
                If _proceso_id > 0 Then _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(ByVal Value As proceso)
            _Proceso = Value
        End Set
    End Property

    Private _ProcesoAnulado As proceso
    Public Property ProcesoAnulado As proceso
        Get
            If _ProcesoAnulado Is Nothing Then
                _ProcesoAnulado = New proceso
                ' Loads the voiding process through the id stored in anulado; for an order that is
                ' not voided, an empty proceso is returned.
                If anulado > 0 Then _ProcesoAnulado.FillByproceso(anulado, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ProcesoAnulado
        End Get
        Set(ByVal Value As proceso)
            _ProcesoAnulado = Value
        End Set
    End Property
#End Region
#Region "import empresa"

    Private _Empresa As empresa
    Public Property Empresa() As empresa
        Get
            If _Empresa Is Nothing Then
                _Empresa = New empresa()
                _Empresa.FillByempresa(_empresa_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Empresa
        End Get
        Set(ByVal Value As empresa)
            _Empresa = Value
        End Set
    End Property
#End Region
#Region "import pto_vta"

    Private _PtoVta As pto_vta
    Public Property PtoVta() As pto_vta
        Get
            If _PtoVta Is Nothing Then
                _PtoVta = New pto_vta()
                If pto_vta_id > 0 Then
                    ' Found in the shared list of points of sale; an empty pto_vta remains when
                    ' the id is 0 or unknown, which vNroOrden only reads when pto_vta_id is
                    ' positive.
                    Dim res As pto_vta = ClsEnumerados.Instancia.lstPtoVta.Find(Function(x) x.id = pto_vta_id)
                    If res IsNot Nothing Then _PtoVta = res
                End If
            End If
            Return _PtoVta
        End Get
        Set(ByVal Value As pto_vta)
            _PtoVta = Value
        End Set
    End Property
#End Region
#Region "import devengamiento_proceso"

    Private _DevengamientoProceso As devengamiento_proceso
    Public Property DevengamientoProceso() As devengamiento_proceso
        Get
            If _DevengamientoProceso Is Nothing Then
                _DevengamientoProceso = New devengamiento_proceso()
                ' Needs both a stored order and a process; otherwise an empty
                ' devengamiento_proceso is cached.
                If id > 0 AndAlso proceso_id > 0 Then
                    _DevengamientoProceso.FillByProceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _DevengamientoProceso
        End Get
        Set(ByVal Value As devengamiento_proceso)
            _DevengamientoProceso = Value
        End Set
    End Property
#End Region
#Region "linea"

    ' ***************************************
    ' Relaciones con otras Tablas (1 a 1)
    ' ***************************************

#End Region

#Region "lineas 1 a n"
    Private _lst_OrdenPagoLinea As List(Of orden_pago_linea)
    Public Property lst_OrdenPagoLinea As List(Of orden_pago_linea)
        Get
            ' An unsaved order with id 0 gets an empty list without querying; since the empty list
            ' is cached, lines added to it stay in memory and feed every total.
            If _lst_OrdenPagoLinea Is Nothing Then
                _lst_OrdenPagoLinea = New List(Of orden_pago_linea)()
                If id > 0 Then
                    _lst_OrdenPagoLinea = orden_pago_linea.FillListByOrden_pago(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenPagoLinea
        End Get
        Set(ByVal Value As List(Of orden_pago_linea))
            _lst_OrdenPagoLinea = Value
        End Set
    End Property

#End Region


#Region "lista realcion n a n"

#Region "PAGO_PROV"
    ' ***************************************
    ' Relaciones con Tablas intermedias  ( 0 a 0)
    ' ***************************************
    Private _lst_PagoProv As List(Of pago_prov)
    Public Property lst_PagoProv As List(Of pago_prov)
        Get
            If _lst_PagoProv Is Nothing Then
                _lst_PagoProv = New List(Of pago_prov)()
                ' Unlike the line and withholding lists, this queries even when id is 0, replacing
                ' the placeholder created on the line before.
                _lst_PagoProv = pago_prov.FillListByOrden_pago(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PagoProv
        End Get
        Set(ByVal Value As List(Of pago_prov))
            _lst_PagoProv = Value
        End Set
    End Property
#End Region

#Region "ORDEN_PAGO_RETENCION"
    ' ***************************************
    ' Relaciones con Tablas intermedias  ( 0 a 0)
    ' ***************************************
    Private _lst_OrdenPagoRetencion As List(Of orden_pago_retencion)
    Public Property lst_OrdenPagoRetencion As List(Of orden_pago_retencion)
        Get
            If _lst_OrdenPagoRetencion Is Nothing Then
                _lst_OrdenPagoRetencion = New List(Of orden_pago_retencion)()
                ' Skipped for an unsaved order, leaving an empty cached list.
                If id > 0 Then
                    _lst_OrdenPagoRetencion = orden_pago_retencion.FillListByOrden_pago(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenPagoRetencion
        End Get
        Set(ByVal Value As List(Of orden_pago_retencion))
            _lst_OrdenPagoRetencion = Value
        End Set
    End Property
#End Region


#End Region
#Region "Metodos y funciones de la clase"

    ' ***************************************
    ' Metodos "Shared" del objeto orden_pago
    ' ***************************************

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_pago"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo() As String
        Get
            ' Alias, column metadata and the SELECT column list all come from dbTABLAS, keyed by
            ' the table name, so every query in the class depends on that registry.
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ' ***************************************
    ' Constructores del objeto orden_pago
    ' ***************************************
    Public Sub New()
        ' Initializes the object's fields through dbTABLAS for this table.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As orden_pago
        Dim newOBJ As New orden_pago
        ' The copy is done by dbTABLAS on the new instance, so only what that helper copies
        ' reaches the clone.
        dbTABLAS.Clone(Me, tabla, newOBJ)
        Return newOBJ
    End Function

    ' ***************************************
    ' GET LISTA DE TODOS LOS REGISTROS
    ' ***************************************
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                ' Returns every order without a company filter.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    Public Shared Function FillListByProveedor(proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"

                ' Filters only by supplier, so orders of every company and voided ones are
                ' included.
                .CommandText &= "WHERE proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    Public Shared Function FillListByComunicacion_linea(comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"

                .CommandText &= "WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    <Obsolete("Un proceso es para una única orden de pago, la relación es 1 a 1. Utilizar FillByProceso.")>
    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"

                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' Loads the first order with the given process into this object; with no match the object is
    ''' left unchanged.
    ''' </summary>
    Public Sub FillByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"

                .CommandText &= "WHERE proceso_id =?proceso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", proceso_id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Sub FillByProcesoAnulado(proceso_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"

                ' The parameter is named proceso_id but is matched against anulado, so this loads
                ' the order voided by that process.
                .CommandText &= "WHERE anulado =?proceso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", proceso_id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Shared Function FillListByEmpresa(empresa_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using cmd As New MySqlCommand()
            Dim myLista As New List(Of orden_pago)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"

                .CommandText &= "WHERE empresa_id = ?empresa_id"
                .Parameters.AddWithValue("?empresa_id", empresa_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ' *********************************************************************************
    ' Proceso que carga la lista apartir de un DataTable
    ' *********************************************************************************
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_pago))
        ' Builds a new orden_pago for each row, so list entries never share cached relations.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim OC As New orden_pago()
                CargarFila(Fila, OC)
                Lista.Add(OC)
            Next
        End If
    End Sub

    ' *********************************************************************************
    ' Proceso que carga las propiedades del Objeto apartir de un DataRow
    ' *********************************************************************************
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_pago)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ' ***************************************
    ' Metodos del objeto orden_pago
    ' ***************************************

    Public Sub FillByorden_pago(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"

                .CommandText &= " WHERE Id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ' *********************************************************************************
    ' Inserta El Objeto actual en la base de datos.
    ' retorna el Id del registro nuevo 
    ' si devuelve "-1" Existe algun datos que hay que validar y que impide el INSERT
    ' *********************************************************************************
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The returned value becomes this object's id, including the -1 the helper returns when an
        ' insert is blocked.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    ' *********************************************************************************
    ' Actualiza El Objeto actual en la base de datos.
    ' *********************************************************************************
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ' *********************************************************************************
    ' Inserta / Actualiza Segun Corresponda El Objeto actual en la base de datos.
    ' Si el id=0 lo da de alta como nuevo y toma el valor del ID
    ' Si el id>0 Actualiza el registo en la tabla
    ' *********************************************************************************
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id is updated only when the helper returns a positive value, so on any other result
        ' the previous id is returned unchanged.
        Dim resultado As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If resultado > 0 Then
            id = resultado
        End If
        Return id
    End Function

    ' *********************************************************************************
    ' Borra el Objeto actual en la base de datos.
    ' retorna True si fue Exitoso
    ' *********************************************************************************
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' The delete is passed the optional transaction, so it commits or rolls back together with
        ' the caller's other work when one is given.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region


End Class
