' Works out the tax, interest and subtotal figures of one invoice line, mostly converted through
' the line's Moneda by Cotizar (current rate) or CotizarAFecha (rate at a given date). Prices are
' treated as including IVA and suntuario, so each tax is taken out with the share rate/(100 + iva
' + suntuario); interest carries only IVA. The tax amounts become 0 while the parent Factura is
' not conciliado, but the subtotals do not. Each dated property handles a missing date by using
' the current rate, and each undated property passes Nothing to its dated form.
Imports modEntities.MIVOMEXException
Imports modEntities.modCalculos
Imports System.Linq.Enumerable
Imports System.Windows.Forms
Partial Public Class factura_linea



    ''' <summary>
    ''' Each of these names is shared by every instance and set once by its initializer, so changing
    ''' the text here changes it for every line object.
    ''' </summary>
    Private Shared Property vNombreAdicUtilidad As String = "utilidad"
    Private Shared Property vNombreAdicIVA As String = "IVA"
    Private Shared Property vNombreAdicPrecioCalculadoNuevo As String = "precio_calculado_nuevo"
    Private Shared Property vNombreAdicPrecioFijoNuevo As String = "precio_fijo_nuevo"
    Private Shared Property vNombreAdicCodProv As String = "cod_prov"
    Private Shared Property vNombreAdicFacturaAnticipoId As String = "factura_anticipo_id"
    Private Shared Property vNombreAdicTipoBonificacion As String = "tipo_bonif"
    Private Shared Property vNombreAdicValorBonificacion As String = "valor_bonif"
    Private Shared Property vNombreAdicRemitoLineaId As String = "remito_linea_id"
    Private Shared Property vNombreAdicProductoPromocion As String = "producto_id"
    Private Shared Property vNombreAdicPromocionLineaID As String = "promocion_linea_id"
    Private Shared Property vNombreAdicGarantiaProducto As String = "garantia_producto_id"


    'ago 2016 Carga desde Cta Cte Proveedor pendiente
    Private Shared Property vNombreAdicMonedaIdFleteImp As String = "moneda_id_flete_imp"
    Private Shared Property vNombreAdicMonedaIdFletePorc As String = "moneda_id_flete_porc"

    Private Shared Property vNombreAdicTipoIva As String = "tipo_iva"
    Private Shared Property vNombreAdiccVencimientoLote As String = "vencimiento_lote"
    ''' <summary>
    ''' Instance state held alongside the shared names and kept separate for each line.
    ''' </summary>
    Private Property _npImpIVa As impuesto
    Private Property _npCantidad As Decimal


#Region "COMBUSTIBLE"

    ''' <summary>
    ''' Interest converted at the current rate; unlike the tax figures below, this does not depend
    ''' on Factura.conciliado.
    ''' </summary>
    Public ReadOnly Property vInteresPeso As Decimal
        Get
            Return Moneda.Cotizar(interes)
        End Get
    End Property
    ''' <summary>
    ''' Only IVA is taken out of interest, with no suntuario: interes 122 and iva 22 give 122*22/122
    ''' = 22 before conversion.
    ''' </summary>
    Public ReadOnly Property vMontoIvaInteresPeso As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            Return Moneda.Cotizar((interes * iva) / (100 + iva))
        End Get
    End Property
    ''' <summary>
    ''' Being the Default property, it lets a line be indexed by a date, as linea(fecha). A missing
    ''' date falls back to the current rate.
    ''' </summary>
    Default Public ReadOnly Property vMontoIvaInteresPesoCotizadoAFecha(ByVal fh As Date?) As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            If Not fh.HasValue Then Return Moneda.Cotizar((interes * iva) / (100 + iva))
            Return Moneda.CotizarAFecha((interes * iva) / (100 + iva), fh)
        End Get
    End Property

    <Obsolete("Usar v_montoIvaPeso")>
    Public ReadOnly Property v_montoIva As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            ' Left in the line's own currency, with no conversion. cantidad 2, precio 122, iva 22
            ' and suntuario 0 give 244*22/122 = 44.
            Return cantidad * precio * iva / (100 + iva + suntuario)
        End Get
    End Property
    <Obsolete("Usar v_montoSuntuarioPeso")>
    Public ReadOnly Property v_montoSuntuario As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            Return cantidad * precio * suntuario / (100 + iva + suntuario)
        End Get
    End Property
    Public ReadOnly Property vMontoTotalIvaPeso As Decimal
        Get
            Return vMontoTotalIvaPesoAFecha(Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Net IVA of the line: IVA on goods and extra price rows, minus the IVA inside the
    ''' bonification, plus the IVA inside the interest, all converted at the same date or all at the
    ''' current rate.
    ''' </summary>
    Public ReadOnly Property vMontoTotalIvaPesoAFecha(ByVal fechahora As Date?) As Decimal
        Get
            Return v_montoIvaPesoCotizadoAFecha(fechahora) - v_iva_bonificacionCotizadoAFecha(fechahora) + vMontoIvaInteresPesoCotizadoAFecha(fechahora)
        End Get
    End Property
    Public ReadOnly Property v_montoIvaPeso As Decimal
        Get
            Return v_montoIvaPesoCotizadoAFecha(Nothing)
        End Get
    End Property

    Public ReadOnly Property v_montoIvaPesoCotizadoAFecha(ByVal fechahora As Date?) As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            If Not fechahora.HasValue Then
                Dim montoIva As Decimal = Moneda.Cotizar(cantidad * precio * iva / (100 + iva + suntuario))
                ' Extra price rows count only when their EstadoFila is not "D" and the row itself
                ' is conciliado. Each row is converted with its own Moneda, not the line's, so the
                ' rows may be in other currencies.
                Dim llp As Decimal = Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) (x.EstadoFila <> "D") And x.conciliado = True), Function(x As factura_linea_precio) x.Moneda.Cotizar((x.importe * iva) / (100 + iva + suntuario)))
                Return montoIva + llp
            Else
                Dim montoIva As Decimal = Moneda.CotizarAFecha(cantidad * precio * iva / (100 + iva + suntuario), fechahora)
                Dim llp As Decimal = Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) (x.EstadoFila <> "D") And x.conciliado = True), Function(x As factura_linea_precio) x.Moneda.CotizarAFecha(x.importe * iva / (100 + iva + suntuario), fechahora))
                Return montoIva + llp
            End If

        End Get
    End Property

    ''' <summary>
    ''' Gives the IVA that falls in currency M, without conversion. The line's own amount counts
    ''' only when moneda_id equals M.id. Price rows count when they have no Moneda or one with M's
    ''' id, and here they are not filtered by EstadoFila or conciliado. M is late-bound, so it must
    ''' expose an id member.
    ''' </summary>
    Public ReadOnly Property v_montoIva(M As Object) As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            v_montoIva = IIf(moneda_id = M.id, cantidad * precio * iva / (100 + iva + suntuario), 0) +
                Sum(lst_Factura_Linea_Precio.Where(Function(flp As factura_linea_precio) (flp.Moneda Is Nothing) OrElse flp.Moneda.id = M.id), Function(flp As factura_linea_precio) flp.importe * iva / (100 + iva + suntuario))
        End Get
    End Property
    Public ReadOnly Property v_montoSuntuarioPeso As Decimal
        Get
            Return v_montoSuntuarioPesoCotizadoAFecha(Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Same structure as the IVA version, with suntuario in the numerator. The 0 result for an
    ''' unconciliated Factura and the row filter are the same as for IVA.
    ''' </summary>
    Public ReadOnly Property v_montoSuntuarioPesoCotizadoAFecha(ByVal fechahora As Date?) As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            If Not fechahora.HasValue Then
                Dim montoSuntuario As Decimal = Moneda.Cotizar(cantidad * precio * suntuario / (100 + iva + suntuario))
                Return montoSuntuario + Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) (x.EstadoFila <> "D") And x.conciliado = True), Function(x As factura_linea_precio) x.Moneda.Cotizar((x.importe * suntuario) / (100 + iva + suntuario)))
            Else
                Dim montoSuntuario As Decimal = Moneda.CotizarAFecha(cantidad * precio * suntuario / (100 + iva + suntuario), fechahora)
                Return montoSuntuario + Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) (x.EstadoFila <> "D") And x.conciliado = True), Function(x As factura_linea_precio) x.Moneda.CotizarAFecha(x.importe * suntuario / (100 + iva + suntuario), fechahora))

            End If

        End Get
    End Property

    ''' <summary>
    ''' Currency-matching counterpart of v_montoSuntuario, selecting price rows in the same way as
    ''' v_montoIva(M).
    ''' </summary>
    Public ReadOnly Property v_montoSuntuario(M As Object) As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            v_montoSuntuario = IIf(moneda_id = M.id, cantidad * precio * suntuario / (100 + iva + suntuario), 0) +
                Sum(lst_Factura_Linea_Precio.Where(Function(flp As factura_linea_precio) (flp.Moneda Is Nothing) OrElse flp.Moneda.id = M.id), Function(flp As factura_linea_precio) flp.importe * suntuario / (100 + iva + suntuario))
        End Get
    End Property
    Public ReadOnly Property v_iva_bonificacion As Decimal
        Get
            Return v_iva_bonificacionCotizadoAFecha(Nothing)
        End Get
    End Property

    Public ReadOnly Property v_iva_bonificacionCotizadoAFecha(ByVal fh As Date?) As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            v_iva_bonificacionCotizadoAFecha = 0
            ' For stock products the bonification is converted first and then the IVA share is
            ' applied. When producto_stk_id is 0 the share is taken first and the result
            ' converted. A negative producto_stk_id matches neither branch and leaves 0.
            If producto_stk_id > 0 Then
                If Not fh.HasValue Then
                    v_iva_bonificacionCotizadoAFecha = Moneda.Cotizar(bonificacion) * iva / (100 + iva + suntuario)
                Else
                    v_iva_bonificacionCotizadoAFecha = Moneda.CotizarAFecha(bonificacion, fh) * iva / (100 + iva + suntuario)
                End If
            End If
            If producto_stk_id = 0 Then
                If Not fh.HasValue Then
                    v_iva_bonificacionCotizadoAFecha = Moneda.Cotizar((bonificacion * iva) / (100 + iva + suntuario))
                Else
                    v_iva_bonificacionCotizadoAFecha = Moneda.CotizarAFecha((bonificacion * iva) / (100 + iva + suntuario), fh)
                End If

            End If
            v_iva_bonificacionCotizadoAFecha = v_iva_bonificacionCotizadoAFecha
        End Get
    End Property
    Public ReadOnly Property v_suntuario_bonificacion As Decimal
        Get
            If Not Factura.conciliado Then Return 0
            v_suntuario_bonificacion = 0
            ' Only stock products (producto_stk_id > 0) give a suntuario on the bonification; any
            ' other id returns 0.
            If producto_stk_id > 0 Then
                v_suntuario_bonificacion = Moneda.Cotizar(bonificacion) * suntuario / (100 + iva + suntuario)
            End If
            v_suntuario_bonificacion = v_suntuario_bonificacion
        End Get
    End Property

#End Region

    ''' <summary>
    ''' An omitted Date equals Nothing, its default value, so the first branch uses current rates.
    ''' Example with a rate of 1: cantidad 3, precio 10, bonificacion 5, interes 2 and one row of 4
    ''' give 30 - 5 + 2 + 4 = 31. Rows here skip only EstadoFila "D", with no conciliado filter.
    ''' </summary>
    Public ReadOnly Property vSubtotalAFecha(Optional [fechahora] As Date = Nothing) As Decimal
        Get
            If fechahora = Nothing Then
                Dim vLineasSinBonif As Decimal = Moneda.Cotizar(cantidad * precio) - Moneda.Cotizar(bonificacion)
                Dim vInteres As Decimal = Moneda.Cotizar(interes)
                Dim vLineasPreciosNoIncluidasTotalSinBonifSinIva As Decimal = Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) x.EstadoFila <> "D"), Function(x As factura_linea_precio) x.Moneda.Cotizar(x.importe))
                Return vLineasSinBonif + vInteres + vLineasPreciosNoIncluidasTotalSinBonifSinIva

            Else
                Dim vLineasSinBonif As Decimal = Moneda.CotizarAFecha(cantidad * precio, fechahora) - Moneda.CotizarAFecha(bonificacion, fechahora)
                Dim vInteres As Decimal = Moneda.CotizarAFecha(interes, fechahora)
                Dim vLineasPreciosNoIncluidasTotalSinBonifSinIva As Decimal = Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) x.EstadoFila <> "D"), Function(x As factura_linea_precio) x.Moneda.CotizarAFecha(x.importe, fechahora))
                Return vLineasSinBonif + vInteres + vLineasPreciosNoIncluidasTotalSinBonifSinIva
            End If

        End Get
    End Property


    ''' <summary>
    ''' Calls the indexed property with its optional date left out, so the result uses current
    ''' rates.
    ''' </summary>
    Public ReadOnly Property v_Subtotal As Decimal
        Get
            Return vSubtotalAFecha
        End Get
    End Property

    Public ReadOnly Property v_SubtotalParcial As Decimal
        Get
            Return vSubtotalAFechaParcial
        End Get
    End Property

    ''' <summary>
    ''' Same sum as vSubtotalAFecha, except that it multiplies precio by
    ''' v_CantidadPendienteRemitoLinea instead of cantidad. The whole bonification, the interest and
    ''' the extra rows are still included.
    ''' </summary>
    Public ReadOnly Property vSubtotalAFechaParcial(Optional [fechahora] As Date = Nothing) As Decimal
        Get
            If fechahora = Nothing Then
                Dim vLineasSinBonif As Decimal = Moneda.Cotizar(v_CantidadPendienteRemitoLinea * precio) - Moneda.Cotizar(bonificacion)
                Dim vInteres As Decimal = Moneda.Cotizar(interes)
                Dim vLineasPreciosNoIncluidasTotalSinBonifSinIva As Decimal = Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) x.EstadoFila <> "D"), Function(x As factura_linea_precio) x.Moneda.Cotizar(x.importe))
                Return vLineasSinBonif + vInteres + vLineasPreciosNoIncluidasTotalSinBonifSinIva

            Else
                Dim vLineasSinBonif As Decimal = Moneda.CotizarAFecha(v_CantidadPendienteRemitoLinea * precio, fechahora) - Moneda.CotizarAFecha(bonificacion, fechahora)
                Dim vInteres As Decimal = Moneda.CotizarAFecha(interes, fechahora)
                Dim vLineasPreciosNoIncluidasTotalSinBonifSinIva As Decimal = Sum(lst_Factura_Linea_Precio.FindAll(Function(x As factura_linea_precio) x.EstadoFila <> "D"), Function(x As factura_linea_precio) x.Moneda.CotizarAFecha(x.importe, fechahora))
                Return vLineasSinBonif + vInteres + vLineasPreciosNoIncluidasTotalSinBonifSinIva
            End If

        End Get
    End Property
    ''' <summary>
    ''' Takes the taxes out of the current-rate subtotal: a subtotal of 122 with iva 22 and
    ''' suntuario 0 gives 122*100/122 = 100.
    ''' </summary>
    Public ReadOnly Property vSubtotalSinIva As Decimal
        Get
            Return v_Subtotal * (100 / (100 + iva + suntuario))
        End Get
    End Property

    Public ReadOnly Property v_SubtotalBruto As Decimal
        Get
            Return v_SubtotalBrutoAFecha()
        End Get
    End Property

    ''' <summary>
    ''' Built from the tax-free unit price rather than by dividing the subtotal. Only the price
    ''' changes with the date; v_BonificacionSinIva and v_InteresSinIva are the same in both
    ''' branches.
    ''' </summary>
    Public ReadOnly Property v_SubtotalBrutoAFecha(Optional [fechahora] As Date = Nothing) As Decimal
        Get
            If fechahora = Nothing Then
                Return cantidad * v_PrecioSinIva - v_BonificacionSinIva + v_InteresSinIva
            Else
                Return cantidad * v_PrecioSinIvaAFecha(fechahora) - v_BonificacionSinIva + v_InteresSinIva
            End If

        End Get
    End Property


    ''' <summary>
    ''' Overload of v_Subtotal taking a conciliado flag. It passes the flag and no date to
    ''' v_SubtotalCotizadoAFecha, which does the work.
    ''' </summary>
    Public ReadOnly Property v_Subtotal(conciliado As Boolean) As Decimal
        Get
            Return v_SubtotalCotizadoAFecha(conciliado, Nothing)
        End Get
    End Property


End Class
