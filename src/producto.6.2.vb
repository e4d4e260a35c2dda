' Computes a product's sale price from its past calculation rows and builds its human-readable
' code. The price is built by composing bonuses, VAT, freight, utility and financial cost, each
' one calling back into the same function. The human code comes either from the rubro code or from
' the rubro codes plus the codes of the product's properties, depending on a system parameter. The
' file also loads combo products through a filtered MySQL query and sums the current cost
' components with taxes. The remaining members are get/set wrappers over backing fields.
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports Newtonsoft.Json


Partial Public Class producto

    ''' <summary>
    ''' Works out one price component from past calculation rows of one supplier, 0 by default. An
    ''' unknown tipo, or a tipo with no rows, gives 0. Nested calls filter again with the same
    ''' supplier.
    ''' </summary>
    Private Function ObtenerCalculoHistorico(tipo As String, LstProductoCalculoEmpresa As List(Of producto_calculo_historico), Optional proveedor_id As Integer = 0) As Decimal
        ' With the default proveedor_id of 0, only rows with supplier 0 are kept. Nested calls
        ' pass this already-filtered list with the same supplier, so filtering it again keeps
        ' every row.
        Dim lstCalculos As List(Of producto_calculo_historico) = LstProductoCalculoEmpresa.FindAll(Function(x) x.proveedor_id = proveedor_id)
        Select Case tipo
            Case "COSTO BRUTO"
                If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "COSTO BRUTO") IsNot Nothing Then
                    ' Gross cost sums vImportePeso, while the bonuses below sum importe and treat
                    ' it as a percentage.
                    Dim costo As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "COSTO BRUTO").Sum(Function(x) x.vImportePeso)
                    If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF1") IsNot Nothing Then
                        Dim bonif1 As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF1").Sum(Function(x) x.importe)
                        ' Bonuses cascade, each applied to the already discounted cost. Example:
                        ' 1000 with BONIF1 10 gives 900, then BONIF2 5 gives 855. Several rows of
                        ' one bonus are added together before applying, so two BONIF1 rows of 5
                        ' take a single 10% step.
                        costo = costo * (1 - bonif1 / 100)
                    End If
                    If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF2") IsNot Nothing Then
                        Dim bonif2 As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF2").Sum(Function(x) x.importe)
                        costo = costo * (1 - bonif2 / 100)
                    End If
                    If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF3") IsNot Nothing Then
                        Dim bonif3 As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF3").Sum(Function(x) x.importe)
                        costo = costo * (1 - bonif3 / 100)
                    End If
                    If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF4") IsNot Nothing Then
                        Dim bonif4 As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "BONIF4").Sum(Function(x) x.importe)
                        costo = costo * (1 - bonif4 / 100)
                    End If
                    Return costo
                End If
                Return 0
            Case "IVA"
                If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "IVA") IsNot Nothing Then
                    ' VAT is a percentage of the net cost after all bonuses. Example: 855 at 21
                    ' gives 179.55.
                    Dim costoIva As Decimal = ObtenerCalculoHistorico("COSTO BRUTO", lstCalculos, proveedor_id)
                    Dim porcIva As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "IVA").Sum(Function(x) x.importe)
                    Return costoIva * porcIva / 100
                End If
                Return 0
            Case "UTILIDAD"
                If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "UTILIDAD") IsNot Nothing Then
                    ' Utility is taken on cost plus VAT plus freight. Example with every row on
                    ' supplier 0 and no freight: (855 + 179.55) at 30 gives 310.365.
                    Dim costoUtil As Decimal = ObtenerCalculoHistorico("COSTO BRUTO", lstCalculos, proveedor_id)
                    Dim ivaUtil As Decimal = ObtenerCalculoHistorico("IVA", lstCalculos, proveedor_id)
                    Dim fleteUtil As Decimal = ObtenerCalculoHistorico("FLETE", lstCalculos, proveedor_id)
                    Dim porcUtil As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "UTILIDAD").Sum(Function(x) x.importe)
                    Return (costoUtil + ivaUtil + fleteUtil) * porcUtil / 100
                End If
                Return 0
            Case "COSTO FINANCIERO"
                If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "COSTO FINANCIERO") IsNot Nothing Then
                    Dim costoFin As Decimal = ObtenerCalculoHistorico("COSTO BRUTO", lstCalculos, proveedor_id)
                    Dim ivaFin As Decimal = ObtenerCalculoHistorico("IVA", lstCalculos, proveedor_id)
                    Dim fleteFin As Decimal = ObtenerCalculoHistorico("FLETE", lstCalculos, proveedor_id)
                    ' Utility is recomputed from the full list with supplier 0 rather than from
                    ' this supplier's rows. So the utility's own cost, VAT and freight come from
                    ' supplier-0 rows even when proveedor_id is not 0.
                    Dim utilFin As Decimal = ObtenerCalculoHistorico("UTILIDAD", LstProductoCalculoEmpresa, 0)
                    Dim porcFin As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "COSTO FINANCIERO").Sum(Function(x) x.importe)
                    ' The financial cost base also includes utility, so it is the last component
                    ' to build on the others.
                    Return (costoFin + ivaFin + fleteFin + utilFin) * porcFin / 100
                End If
                Return 0
            Case "FLETE"
                If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE") IsNot Nothing Then
                    Dim totalFlete As Decimal = 0
                    ' Freight can mix percentage rows and fixed-amount rows, and both are added
                    ' together. The percentage base is cost plus VAT only, which keeps FLETE from
                    ' calling itself. FLETE rows with any other formacalculo pass the existence
                    ' check but add nothing.
                    If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Porcentaje") IsNot Nothing Then
                        Dim costoFlete As Decimal = ObtenerCalculoHistorico("COSTO BRUTO", lstCalculos, proveedor_id)
                        Dim ivaFlete As Decimal = ObtenerCalculoHistorico("IVA", lstCalculos, proveedor_id)
                        Dim porcFlete As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Porcentaje").Sum(Function(x) x.importe)
                        totalFlete = (costoFlete + ivaFlete) * porcFlete / 100
                    End If
                    If lstCalculos.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Importe") IsNot Nothing Then
                        ' Fixed freight sums vImportePeso, just like the gross cost does.
                        Dim importeFlete As Decimal = lstCalculos.FindAll(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Importe").Sum(Function(x) x.vImportePeso)
                        totalFlete += importeFlete
                    End If
                    Return totalFlete
                End If
                Return 0
            Case "PRECIO VTA"
                ' Sale price has no existence check. Each missing component returns 0, so a list
                ' with no rows gives 0.
                Dim costoVta As Decimal = ObtenerCalculoHistorico("COSTO BRUTO", lstCalculos, proveedor_id)
                Dim costoFinVta As Decimal
                Dim ivaVta As Decimal = ObtenerCalculoHistorico("IVA", lstCalculos, proveedor_id)
                Dim fleteVta As Decimal
                ' As in COSTO FINANCIERO, utility always comes from the supplier-0 rows of the
                ' full list.
                Dim utilVta As Decimal = ObtenerCalculoHistorico("UTILIDAD", LstProductoCalculoEmpresa, 0)
                costoFinVta = ObtenerCalculoHistorico("COSTO FINANCIERO", lstCalculos, proveedor_id)
                fleteVta = ObtenerCalculoHistorico("FLETE", lstCalculos, proveedor_id)
                ' The components are computed independently: COSTO FINANCIERO rebuilds its own
                ' freight and utility, so the assignment order above does not matter. Decimal
                ' Math.Round rounds halves to even: 855 + 179.55 + 310.365 = 1344.915 becomes
                ' 1344.92.
                Return Math.Round(costoVta + ivaVta + fleteVta + utilVta + costoFinVta, 2)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' The parameter is compared as text. Only "1" returns the rubro code; any other value builds
    ''' the code from rubros and properties of this product.
    ''' </summary>
    Public Function codigoHumano() As String
        If "1" = parametro.GetValor("CODIGO HUMANO CONFIGURADO", "0", "1=Si el código humano se configura por el usuario. 0=El código humano se toma automáticamente según las propiedades y rubros.", ClsEnumerados.Acceso.ALTO, "SISTEMA") Then
            Return Me.vRubroCodigo
        End If
        Return ArmarCodigoProducto(Me)
    End Function
    ''' <summary>
    ''' The code is all parent rubro codes in RubrosPadres order, then the rubro's own code. After
    ''' that comes each rubro's coding property values, grouped by rubro in the same order. Example:
    ''' parents A and B, own rubro C, and one SELECCION property on C with value code R give "ABCR".
    ''' </summary>
    Protected Function ArmarCodigoProducto(Pro As producto) As String

        ' cod starts as Nothing. VB's & treats Nothing as an empty string, so the result is never
        ' Nothing.
        Dim cod As String
        For Each rub As rubro In Pro.Rubro.RubrosPadres
            cod &= rub.cod_bar
        Next

        cod &= Rubro.cod_bar

        ' Select(...).ToList copies into a new list, so adding the product's own rubro leaves
        ' RubrosPadres untouched.
        Dim lstRubros As List(Of rubro) = Pro.Rubro.RubrosPadres.Select(Function(rub) rub).ToList()
        lstRubros.Add(Pro.Rubro)

        For Each rub As rubro In lstRubros
            ' Only properties of the current rubro are kept, and only if they are active and their
            ' baja still has the default year 1. They are taken in Propiedad.orden order.
            For Each pp As propiedad_producto In Pro.lst_PropiedadProducto.Where(Function(pr) pr.Propiedad.rubro_id = rub.id And pr.Propiedad.IsActive And pr.baja.Year = 1).OrderBy(Function(po) po.Propiedad.orden).ToList
                If pp.Propiedad.codifica Then
                    ' SELECCION properties contribute the chosen value's codigo, and every other
                    ' type contributes the raw valor text.
                    If pp.Propiedad.tipo = "SELECCION" Then
                        cod &= pp.Propiedad_valor.codigo
                    Else
                        cod &= pp.valor
                    End If
                End If
            Next
        Next

        Return cod
    End Function

    Public ReadOnly Property vRubroCodigo() As String
        Get
            Return rubro_codigo.vCodigo(Me, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Only products with a row in combo are returned, because of the inner join. A product with
    ''' several combo rows comes back once per row. Each non-empty argument adds a substring LIKE
    ''' filter, and empty or Nothing arguments are ignored, so all three empty return every combo
    ''' product.
    ''' </summary>
    Public Shared Function FillListCombos(desc As String, cod As String, codProv As String) As List(Of producto)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto p" & vbCrLf
                .CommandText &= " JOIN combo c on c.producto_id = p.id" & vbCrLf
                ' The always-true condition lets each optional filter be appended as " AND ..."
                ' without checking whether it is the first.
                .CommandText &= " WHERE 1=1" & vbCrLf
                If Not String.IsNullOrEmpty(desc) Then
                    .CommandText &= " AND p.descripcion LIKE @desc" & vbCrLf
                    ' The value is sent as a parameter wrapped in %. Any % or _ typed by the user
                    ' still act as LIKE wildcards.
                    .Parameters.AddWithValue("@desc", "%" & desc & "%")
                End If
                If Not String.IsNullOrEmpty(cod) Then
                    .CommandText &= " AND p.cod_bar LIKE @cod" & vbCrLf
                    .Parameters.AddWithValue("@cod", "%" & cod & "%")
                End If
                If Not String.IsNullOrEmpty(codProv) Then
                    .CommandText &= " AND p.cod_bar_proveedor LIKE @codProv" & vbCrLf
                    .Parameters.AddWithValue("@codProv", "%" & codProv & "%")
                End If
                ' The connection comes from the session singleton. DataAdapter.Fill opens a closed
                ' connection and closes it again after filling.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' CargarLista turns each DataTable row into a producto appended to lst.
                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Property vSeleccionado() As Boolean
        Get
            Return _seleccionado
        End Get
        Set(ByVal Value As Boolean)
            _seleccionado = Value
        End Set
    End Property

    ''' <summary>
    ''' The Decimal result is returned as Object. It is the sum of the gross cost (held in
    ''' impuesto), VAT and sumptuary tax, percentage and fixed freight, and financial cost. The
    ''' components all use the product's own calculation rows and the given price list.
    ''' </summary>
    Public Function obtenerCostoMasImpuestos(prod As producto, listaPrecioId As Integer) As Object
        Dim ResultadoPrecio As Decimal
        Dim impuesto As Decimal = prod.ObtenerCostoBruto(prod.lstProductoCalculo, False, 0, Nothing, listaPrecioId, 0)
        Dim costofinanc As Decimal
        Dim iva As Decimal
        Dim sunt As Decimal
        Dim flete As Decimal
        Dim fleteImp As Decimal
        Dim util As Decimal
        ' The parameter defaults to "1", so taxes are included unless the setting is changed.
        Dim pc As String = parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS",
                                    "1",
                                    "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta  " & vbCrLf &
                                    "                                                     de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.")
        ' For any value other than "1", iva and sunt stay 0, and the result is cost plus freight
        ' plus financial cost only.
        If pc = "1" Then
            iva = prod.ObtenerIVA(prod.lstProductoCalculo, False, 0, Nothing, listaPrecioId, 0)
            sunt = prod.ObtenerSUNTUARIO(prod.lstProductoCalculo, False, 0, Nothing, listaPrecioId, 0)
        End If
        util = prod.ObtenerUtilidad(prod.lstProductoCalculo.FindAll(Function(x) x.proveedor_id = 0 Or x.Tipo_producto_calculo.tipo = "UTILIDAD"), False,
                                                                 Nothing, listaPrecioId, 0)

        costofinanc = prod.ObtenerCostoFinanciero(prod.lstProductoCalculo, False, 0, Nothing, listaPrecioId, 0)
        flete = prod.ObtenerFletePorcentaje(prod.lstProductoCalculo, False, 0, Nothing, listaPrecioId, 0)
        fleteImp = prod.ObtenerFleteImporte(prod.lstProductoCalculo, True, 0, Nothing, listaPrecioId, 0)
        ' Rounded to two decimals with the same half-to-even Decimal rounding as the historic sale
        ' price.
        ResultadoPrecio = Math.Round(impuesto + iva + sunt + fleteImp + flete + costofinanc, 2)
        Return ResultadoPrecio
    End Function
    ''' <summary>
    ''' This is the auto-property that detalles_html reads and writes. The compiler-generated
    ''' backing field stores the value.
    ''' </summary>
    Public Property _detalles_html As String

    Public Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal value As DateTime)
            _updated_at = value
        End Set
    End Property


    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal Value As String)
            _descripcion = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns v_Marca, not the _marca field that the setter writes. So a value assigned
    ''' here is not what a later get returns.
    ''' </summary>
    <Obsolete("Usar la propiedad v_Marca que trae la marca de la relacion con la tabla Marca")>
    Public Property marca() As String
        Get
            Return v_Marca
        End Get
        Set(ByVal Value As String)
            _marca = Value
        End Set
    End Property

    Public Property cod_bar() As String
        Get
            Return _cod_bar
        End Get
        Set(ByVal Value As String)
            _cod_bar = Value
        End Set
    End Property


    <Obsolete("Usar la propiedad vCodBarProveedores que trae el codigo de barras del proveedor")>
    Public Property cod_bar_proveedor() As String
        Get
            Return _cod_bar_proveedor
        End Get
        Set(ByVal Value As String)
            _cod_bar_proveedor = Value
        End Set
    End Property

    Public Property detalles() As String
        Get
            Return _detalles
        End Get
        Set(ByVal Value As String)
            _detalles = Value
        End Set
    End Property

    ''' <summary>
    ''' This wraps the _detalles_html auto-property rather than a plain field.
    ''' </summary>
    Public Property detalles_html() As String
        Get
            Return _detalles_html
        End Get
        Set(ByVal Value As String)
            _detalles_html = Value
        End Set
    End Property

    <Obsolete("No se usa mas, proximamente eliminaremos la columna de la base de datos 2015-01-10")>
    Public Property garantia() As Integer
        Get
            Return _garantia
        End Get
        Set(ByVal Value As Integer)
            _garantia = Value
        End Set
    End Property

    Public Property magnitud() As String
        Get
            Return _magnitud
        End Get
        Set(ByVal Value As String)
            _magnitud = Value
        End Set
    End Property

    Public Property externo() As Boolean
        Get
            Return _externo
        End Get
        Set(ByVal Value As Boolean)
            _externo = Value
        End Set
    End Property

    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal Value As String)
            _adicionales = Value
        End Set
    End Property

    Public Property seo_titulo() As String
        Get
            Return _seo_titulo
        End Get
        Set(ByVal Value As String)
            _seo_titulo = Value
        End Set
    End Property

    Public Property seo_descripcion() As String
        Get
            Return _seo_descripcion
        End Get
        Set(ByVal Value As String)
            _seo_descripcion = Value
        End Set
    End Property

    Public Property tags() As String
        Get
            Return _tags
        End Get
        Set(ByVal Value As String)
            _tags = Value
        End Set
    End Property


    Public Property rubro_id() As Integer
        Get
            Return _rubro_id
        End Get
        Set(ByVal Value As Integer)
            _rubro_id = Value
        End Set
    End Property

    Public Property marca_id() As Integer
        Get
            Return _marca_id
        End Get
        Set(ByVal Value As Integer)
            _marca_id = Value
        End Set
    End Property

    Public Property padre_producto_id() As Integer
        Get
            Return _padre_producto_id
        End Get
        Set(ByVal Value As Integer)
            _padre_producto_id = Value
        End Set
    End Property

    Public Property id_web() As Integer
        Get
            Return _id_web
        End Get
        Set(ByVal Value As Integer)
            _id_web = Value
        End Set
    End Property

    Public Property baja() As DateTime
        Get
            Return _baja
        End Get
        Set(ByVal Value As DateTime)
            _baja = Value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Public Property es_producto_stk() As Boolean
        Get
            Return _es_producto_stk
        End Get
        Set(ByVal Value As Boolean)
            _es_producto_stk = Value
        End Set
    End Property

End Class
