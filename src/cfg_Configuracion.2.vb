''' <summary>
''' Central read-only access to the system's configuration parameters, with a small instance part
''' for per-object options. Each Shared Param_ property asks parametro.GetValor for one named
''' parameter. It passes a default text, a description and, in many cases, an access level from
''' ClsEnumerados.Acceso and a module label. It then turns the returned text into what callers need:
''' Booleans by exact comparison with "1" or "SI", numbers through IsNumeric checks with a fallback,
''' or the raw string. Nothing is cached here, so every property read goes back to parametro and
''' reflects its current value. A few readers combine others, such as the weighing-scale price
''' length built from three barcode parameters or tipoDeProducto built from two product flags.
''' Readers that pass ClsVariablesSesion.Instancia.Sucursal.id depend on a session branch being set
''' before they are called.
''' </summary>
Public Class cfg_Configuracion

#Region "Enums"

    ''' <summary>
    ''' The three possible results of the tipoDeProducto property. Which one applies is decided only
    ''' by the COMBINA PRODUCTO STOCK Y CANTIDAD and USA PRODUCTO_CANTIDAD parameters, with
    ''' PRODUCTO_STK as the fallback.
    ''' </summary>
    Public Enum cfg_tipoDeProducto
        PRODUCTO_STK
        PRODUCTO_CANTIDAD
        PRODUCTO_STK_Y_CANTIDAD
    End Enum
    ''' <summary>
    ''' Values for the instance's proyecto property. The parameterless constructor picks
    ''' POR_DEFECTO, and Param_PROYECTO falls back to the stored value when the PROYECTO parameter
    ''' comes back empty.
    ''' </summary>
    Public Enum cfg_proyecto
        POR_DEFECTO
        CERAMICA_RUTA_12
        EL_NONO
        DISTRIBUIDORA_BELVITIX
        NORTARIO
        SR_JALRAVIO
        LOCOS_POR_EL_POLLO
        SIMPLE_CLIMA
        BRIVILIX
        EMERGENCIAS_INFORMATICAS
        ZALRITIX
        WELLEREL
        EVER
        RODA
        EL_LITORAL
        ELNERA
        LITORAL_NEUMATICOS
        LIENZOS
        GRUPO_MOTE
        LANSALIA
    End Enum
    ''' <summary>
    ''' Two-state option held by generarFacturaAPartirDeRemito; the parameterless constructor starts
    ''' it at SI.
    ''' </summary>
    Public Enum cfg_generarFacturaAPartirDeRemito

        SI
        NO

    End Enum
    ''' <summary>
    ''' Two-state option held by utilizaRemitosValorizados; the parameterless constructor starts it
    ''' at NO.
    ''' </summary>
    Public Enum cfg_utilizaRemitosValorizados

        SI
        NO

    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Computed on every read from two parameters rather than stored, and the combined flag wins.
    ''' With COMBINA = "1" the result is PRODUCTO_STK_Y_CANTIDAD even if USA PRODUCTO_CANTIDAD is
    ''' also "1". With COMBINA = "0" and USA = "1" it is PRODUCTO_CANTIDAD, and with both "0" it is
    ''' PRODUCTO_STK. Both parameters are Strings, so the If relies on VB's String-to-Boolean
    ''' conversion: "0" is False, other numeric text is True, and non-numeric text throws
    ''' InvalidCastException here.
    ''' </summary>
    Public ReadOnly Property tipoDeProducto As cfg_tipoDeProducto
        Get
            If Param_COMBINA_PRODUCTO_STOCK_Y_CANTIDAD Then
                Return cfg_tipoDeProducto.PRODUCTO_STK_Y_CANTIDAD
            ElseIf Param_USA_PRODUCTO_CANTIDAD Then
                Return cfg_tipoDeProducto.PRODUCTO_CANTIDAD
            End If
            Return cfg_tipoDeProducto.PRODUCTO_STK
        End Get
    End Property
    ''' <summary>
    ''' Plain auto-property. Its hidden backing field _proyecto is what Param_PROYECTO returns when
    ''' the PROYECTO parameter is empty.
    ''' </summary>
    Public Property proyecto() As cfg_proyecto
    ''' <summary>
    ''' Auto-properties set by both constructors; the parameterless one uses SI for this option and
    ''' NO for the valued-remito option.
    ''' </summary>
    Public Property generarFacturaAPartirDeRemito() As cfg_generarFacturaAPartirDeRemito
    Public Property utilizaRemitosValorizados() As cfg_utilizaRemitosValorizados
#End Region

#Region "Constructores"

    ''' <summary>
    ''' Starting state: POR_DEFECTO project, invoices from remitos enabled and valued remitos off.
    ''' tipoDeProducto needs no initial value because it is read from the parameters each time.
    ''' </summary>
    Public Sub New()

        proyecto = cfg_proyecto.POR_DEFECTO
        generarFacturaAPartirDeRemito = cfg_generarFacturaAPartirDeRemito.SI
        utilizaRemitosValorizados = cfg_utilizaRemitosValorizados.NO

    End Sub
    ''' <summary>
    ''' Copies the project and the two remito options from the caller unchanged; the enum values are
    ''' not range-checked.
    ''' </summary>
    Public Sub New(ByVal tipoDeProducto As cfg_tipoDeProducto, ByVal proyecto As cfg_proyecto, ByVal generarFacturaAPartirDeRemito As cfg_generarFacturaAPartirDeRemito, ByVal utilizaRemitosValorizado As cfg_utilizaRemitosValorizados)

        Me.proyecto = proyecto
        Me.generarFacturaAPartirDeRemito = generarFacturaAPartirDeRemito
        Me.utilizaRemitosValorizados = utilizaRemitosValorizado

    End Sub

#End Region

#Region "Parametros"

    Public Shared ReadOnly Property Param_PRESUPUESTO_DIAS_VENCIMIENTO As Integer
        Get

            ' Budget validity days, with default "7".
            Dim valor As String = parametro.GetValor("PRESUPUESTO DIAS VENCIMIENTO", "7", "Numero de dias para la leyenda de vencimiento del presupuesto")
            ' The numeric string is returned from an Integer property, so VB converts it. Decimal
            ' text is rounded with banker's rounding, for example "7.5" gives 8 and "6.5" gives 6,
            ' in a culture that uses a dot decimal mark. Non-numeric text falls through to 0.
            If IsNumeric(valor) Then Return valor
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_VENCIMIENTO_EN_PRESUPUESTO As Boolean
        Get
            ' Compared as "1" = value, so only the exact text "1" turns the flag on; "01", " 1" or
            ' "SI" all read as False. The same exact-match rule applies to every "1" comparison in
            ' this class.
            Return "1" = parametro.GetValor("USA VENCIMIENTO EN PRESUPUESTO", "0", "1=Se utiliza la fecha de vencimiento en presupuesto (Pantalla Presupuesto Existencia). 0=No se muestra la fecha de vencimiento al cargar el presupuesto.", ClsEnumerados.Acceso.TOTAL, "VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_ORDEN_ENTREGA As Boolean
        Get
            ' System-wide flag under access level TOTAL and module SISTEMA; same exact "1"
            ' comparison.
            Return "1" = parametro.GetValor("USA ORDEN ENTREGA", "0", "1=Si el sistema utiliza Ordenes de Entrega. 0=No utiliza.", ClsEnumerados.Acceso.TOTAL, "SISTEMA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_PREFIJO_CODIGO_BALANZA As String
        Get
            ' Returned untrimmed. Its length is subtracted in Param_LONGITUD_PRECIO_PESO, and
            ' whether it is blank drives Param_USA_CODIGO_BALANZA. A prefix of two spaces
            ' therefore makes USA_CODIGO_BALANZA False while still taking 2 characters off the
            ' price length.
            Return parametro.GetValor("PREFIJO CODIGO BALANZA", "", "Si el sistema utiliza una balanza que imprime los códigos, aquí se configura el caracter que permite identificar. Si no se utiliza, se lo deja vacío", ClsEnumerados.Acceso.TOTAL, "VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_SEPARADOR_EXPORTAR_PRECIOS_BALANZA As String
        Get
            ' Returned exactly as stored, with "," as the default. A multi-character value is
            ' passed through unchanged, with no check here.
            Return parametro.GetValor("SEPARADOR EXPORTAR PRECIOS BALANZA", ",", "Separador que se utiliza por defecto para exportar los precios a la balanza.", ClsEnumerados.Acceso.TOTAL, "SISTEMA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_PREFIJO_FACTURA As String
        Get
            ' No access level or module is passed, so GetValor's own defaults for those arguments
            ' apply; the prefix text is returned untouched.
            Return parametro.GetValor("PREFIJO FACTURA", "", "Se permite configurar el Prefijo de una Factura que se muestra en el Estado De Cuenta, por ejemplo 'Fact.' o 'Cbte'. Si no se utiliza, se lo deja vacío")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_CODIGO_BALANZA As Boolean
        Get
            ' Derived rather than stored. It is True as soon as the prefix holds any
            ' non-whitespace character, so prefix "2" gives True and a prefix of only spaces gives
            ' False.
            Return Not String.IsNullOrWhiteSpace(Param_PREFIJO_CODIGO_BALANZA)
        End Get
    End Property
    Public Shared ReadOnly Property Param_LONGITUD_CODIGO_BARRA As Integer
        Get
            ' Total printed barcode length, default "13".
            Dim longitudCod As String = parametro.GetValor("LONGITUD CODIGO BARRA", "13", "Longitud del código de barras que se imprime. Es necesario para poder parsear cuando se debe leer de allí el código del producto y su peso/precio.", ClsEnumerados.Acceso.TOTAL, "VENTA")
            ' Numeric text is converted on return and anything else gives 0. A 0 here carries into
            ' Param_LONGITUD_PRECIO_PESO, where 0 - 1 - 5 - 1 = -7 with a one-character prefix and
            ' the default product length.
            If IsNumeric(longitudCod) Then Return longitudCod
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_CODIGO_BARRA_CONTIENE_PESO As Boolean
        Get
            ' Only "1" selects weight; every other value means the barcode is read as carrying a
            ' price.
            Return "1" = parametro.GetValor("CODIGO BARRA CONTIENE PESO", "0", "1=En el código de barras se imprime el PESO (kg) del producto. 0=Se imprime el PRECIO ($) del producto.", ClsEnumerados.Acceso.TOTAL, "VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_LONGITUD_CODIGO_PRODUCTO As Integer
        Get
            ' Returned straight from GetValor with no IsNumeric guard, so the String is converted
            ' to Integer implicitly. Non-numeric text raises InvalidCastException in the caller
            ' instead of falling back to 0.
            Return parametro.GetValor("LONGITUD CODIGO PRODUCTO", "5", "Longitud del código de un producto, dentro del código de barras que se imprime. Es necesario para poder parsear cuando se debe leer de allí el código del producto y su peso/precio.", ClsEnumerados.Acceso.TOTAL, "VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_TIPO_PRECIO_EN_REMITO As String
        Get
            ' Returned as raw text. The codes 0 to 3 listed in the description are not checked
            ' here, so callers must handle any other value themselves.
            Return parametro.GetValor("TIPO PRECIO EN REMITO", "", "0=Se utiliza PRECIOS ACTUALES cuando se genera una Factura Venta de Remito y también desde la GC. 1=Se utilizan PRECIOS HISTÓRICOS cuando se genera una Factura Venta de Remito y también desde la GC. 2=Se utiliza PRECIOS ACTUALES cuando se genera una Factura Venta de Remito y en la GC se utilizan PRECIOS HISTÓRICOS. 3=Se utiliza PRECIOS HISTÓRICOS cuando se genera una Factura Venta de Remito y en la GC se utilizan PRECIOS ACTUALES.")
        End Get
    End Property
    ''' <summary>
    ''' Digits left for the weight or price in a scale barcode once the prefix, the product code and
    ''' one extra character are removed. For another case, barcode length 12, prefix "20" and
    ''' product code length 4 give 12 - 2 - 4 - 1 = 5. Each term reads its parameter again, so one
    ''' read makes three GetValor calls. The result is not clamped and goes to zero or below when
    ''' the parts reach the barcode length.
    ''' </summary>
    Public Shared ReadOnly Property Param_LONGITUD_PRECIO_PESO As Integer
        Get
            Dim longitudCarcterAux = 1
            ' Longitud Codigo Barra - Longitud PREFIJ balanza(prefijo) - Longitus codigo(codigo) - 1 caracter separador
            '  13           - 1 digito        - 5 digitos      - 1
            ' 13 - - 1 - 5 - 1 = 6
            Return (Param_LONGITUD_CODIGO_BARRA - Param_PREFIJO_CODIGO_BALANZA.Length - Param_LONGITUD_CODIGO_PRODUCTO - longitudCarcterAux)
        End Get
    End Property

    Public Shared ReadOnly Property Param_ACTIVA_INDICAR_DIAS_VALIDEZ_PRESUPUESTO As Boolean
        Get
            ' Written as value = "1" instead of "1" = value; the outcome is the same exact-text
            ' match. Stored under module STOCK.
            Return parametro.GetValor("ACTIVA INDICAR DIAS VALIDEZ PRESUPUESTO", "0", "Habilita poder indicar la validez del presupuesto en el reporte", ClsEnumerados.Acceso.TOTAL, "STOCK") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_INDICAR_MOTIVO_DEVOLUCION_NOTA_DE_CREDITO As Boolean
        Get
            ' Passes only the access level TOTAL and leaves the module argument at its default.
            Return parametro.GetValor("INDICAR MOTIVO DEVOLUCION NOTA DE CREDITO", "0", "Indicar motivo devolución en una Nota de Crédito", ClsEnumerados.Acceso.TOTAL) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_CLIENTE_SUCURSAL As Boolean
        Get
            ' Branch handling for customers, read at access level ALTO.
            Return parametro.GetValor("USA CLIENTE SUCURSAL", "0", "Si el sistema maneja sucursales para clientes", ClsEnumerados.Acceso.ALTO) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_CLIENTE_SIMPLIFICADO As Boolean
        Get
            ' The only reader in this class that uses access level MEDIO.
            Dim paramsval = parametro.GetValor("USA CLIENTE SIMPLIFICADO", "0", "0=No / 1=Si valor por defecto 0", ClsEnumerados.Acceso.MEDIO)

            ' IsNumeric adds nothing beyond the text comparison that follows: "1.0" passes
            ' IsNumeric but fails the "1" test, so only the exact text "1" returns True.
            If IsNumeric(paramsval) Then
                If paramsval = "1" Then Return True
            End If
            Return False
        End Get
    End Property
    Public Shared ReadOnly Property Param_TABS_CLIENTE As String
        Get
            ' Comma-separated tab names returned as one string. They are not split, trimmed or
            ' checked against the allowed names here.
            Return parametro.GetValor("TABS_CLIENTE", "DATOSCOMPLE,RELACIONES", "Especifica que tabs va a mostrar,pueden ser: DATOSCOMPLE,RELACIONES,NUTRICIONALES,FIDELIZACION")
        End Get
    End Property
    Public Shared ReadOnly Property Param_MULTIEMPRESA_COMBINA_SUCURSALES As Boolean
        Get
            ' When on, branches are shared across companies; read at access level ALTO.
            Return parametro.GetValor("MULTIEMPRESA COMBINA SUCURSALES", "0", "1=Habilita el manejo de las sucursales de todas las empresas. O=Cada empresa admimistra sus sucursales por separado.", ClsEnumerados.Acceso.ALTO) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_BUSCAR_STOCK_TODAS_SUCURSALES As Boolean
        Get
            ' Independent of Param_CONSULTAR_STOCK_TODAS_SUCURSALES: turning on one flag does not
            ' turn on the other.
            Return parametro.GetValor("BUSCAR STOCK TODAS SUCURSALES", "0", "1=Habilita que la busqueda de stock también se haga por sucursal en un Presupuesto. O=No se visualiza dicho combo.", ClsEnumerados.Acceso.ALTO) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_CONSULTAR_STOCK_TODAS_SUCURSALES As Boolean
        Get
            ' Separate parameter from the budget-only search above. This one covers query-only
            ' stock lookup in any voucher.
            Return parametro.GetValor("CONSULTAR STOCK TODAS SUCURSALES", "0", "1=Habilita que la busqueda de stock también se haga por sucursal en cualquier comprobante pero solo a modo de consulta. O=No se visualiza dicho combo.", ClsEnumerados.Acceso.ALTO) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_BUSCA_POR_TELEFONO As String
        Get
            ' Returned as the raw text "0" or "1" rather than a Boolean, so callers compare the
            ' string themselves.
            Return parametro.GetValor("BUSCA_POR_TELEFONO", "0", "1 Si quiero que busque tambien por numero de telefono")
        End Get
    End Property
    Public Shared ReadOnly Property Param_BUSCA_POR_CATEGORIA As String
        Get
            ' Same raw-text pattern as the phone search flag; no Boolean conversion happens here.
            Return parametro.GetValor("BUSCA_POR_CATEGORIA", "0", "1 Si quiero que busque tambien por categoria CLIENTE")
        End Get
    End Property
    Public Shared ReadOnly Property Param_ACTIVA_BUSQUEDA_POR_DETALLE_PROD As Boolean
        Get
            ' Exact "1" match under module STOCK.
            Return parametro.GetValor("ACTIVA BUSQUEDA POR DETALLE PROD", "0", "Habilita que las busquedas tambien se hagan en el detalle de los articulos", ClsEnumerados.Acceso.TOTAL, "STOCK") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_UTILIZA_NUEVO_DISEÑO_CABAL As Boolean
        Get
            ' Selects between two layouts; anything but "1" means the older one.
            Return parametro.GetValor("UTILIZA NUEVO DISEÑO CABAL", "0", "1=Utiliza Nuevo diseño CABAL. 0=Utiliza viejo diseño CABAL.") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_COMPROBANTE_PEDIDO As Boolean
        Get
            ' Only "1" enables printing of the order report; the report name itself comes from
            ' Param_REPORTE_COMPROBANTE_PEDIDO.
            Return parametro.GetValor("USA COMPROBANTE PEDIDO", "0", "1=Se imprime el reporte para Pedidos de Clientes. 0=No imprime nada.") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_REPORTE_COMPROBANTE_PEDIDO As String
        Get
            ' Report name returned as stored. Whether a report with that name exists is not
            ' checked here.
            Return parametro.GetValor("REPORTE COMPROBANTE PEDIDO", "", "Se configura el nombre del reporte para Pedidos")
        End Get
    End Property
    Public Shared ReadOnly Property Param_REPORTE_COMPROBANTE_REMITO As String
        Get
            ' Report name for incoming remitos, returned as stored with no check.
            Return parametro.GetValor("REPORTE COMPROBANTE REMITO", "", "Se configura el nombre del reporte para Remitos de Ingreso")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_NFU As Boolean
        Get
            ' Exact "1" match; no access level or module is passed.
            Return parametro.GetValor("USA NFU", "0", "1=El sistema utiliza circuito de NEUMATICOS FUERA de USO. 0=El sistema no utiliza NEUMATICOS FUERA de USO.") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_ES_AGENTE_DE_PERCEPCION As Boolean
        Get
            ' Access level ALTO. Only "1" makes the company act as a perception agent in screens
            ' and AFIP submissions.
            Return parametro.GetValor("ES AGENTE DE PERCEPCION", "0", "1=La empresa es agente de percepción, se enviarán a AFIP las percepciones configuradas. 0=No se envía ni se muestra en pantalla las percepciones.", ClsEnumerados.Acceso.ALTO) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_ES_AGENTE_DE_RETENCION As Boolean
        Get
            ' Counterpart of the perception flag for retentions, read the same way at access level
            ' ALTO.
            Return parametro.GetValor("ES AGENTE DE RETENCION", "0", "1=La empresa es agente de retención, se enviarán a AFIP las retenciones configuradas. 0=No se envía ni se muestra en pantalla las retenciones.", ClsEnumerados.Acceso.ALTO) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_CONFIGURACION_COMISION As String
        Get
            ' Returned as one raw text list of configuration kinds; not split or validated here.
            Return parametro.GetValor("CONFIGURACION COMISION", "", "Tipos de configuraciones posibles sobre una comision. Por ejemplo: RUBRO, MARCA, PRODUCTO, etc", ClsEnumerados.Acceso.TOTAL, "STOCK")
        End Get
    End Property
    Public Shared ReadOnly Property Param_NRO_COMERCIO_CONVENIO As String
        Get
            ' Returned as stored; no format or length check is made.
            Return parametro.GetValor("NRO COMERCIO CONVENIO", "YOUR_MERCHANT_NUMBER", "Nro. Comercio que se utiliza para Convenios: CABAL por ejemplo")
        End Get
    End Property
    Public Shared ReadOnly Property Param_MOSTRAR_BONIFICACION_EN_PORCENTAJE As Boolean
        Get
            ' Exact "1" switches the display from amount to percentage.
            Return parametro.GetValor("MOSTRAR BONIFICACION EN PORCENTAJE", "0", "1=Se muestra la bonificación en porcentaje (propiedad vBonifImportePorcentaje de factLinea y pedidoLinea). 0=Muestra la bonificación en importe.") = "1"
        End Get
    End Property

    Public Shared ReadOnly Property Param_PRECARGAR_CODIGO_EN_BUSCADOR_PRODUCTO As Boolean
        Get
            ' Only "1" pre-loads the typed code into the product search; any other value keeps
            ' pre-loading the description.
            Return parametro.GetValor("PRECARGAR CODIGO EN BUSCADOR PRODUCTO", "0", "1=Si no encuentra el producto, se precarga el código ingresado en el campo código en el buscador. 0=No se precarga el código, sino la descripción, como venía haciendo.") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_PERMITE_VENTA_SIN_STOCK As Boolean
        Get
            ' One of the flags whose default is "1", so it stays on unless the parameter is set to
            ' some other text.
            Return parametro.GetValor("PERMITE VENTA SIN STOCK", "1", "1=Aparece el check 'Sin Stock' en consultar stock, 0=No aparece", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_VERIFICA_STOCK_PEDIDO As Boolean
        Get
            ' When "1", product search inside an order is limited to items with stock.
            Return parametro.GetValor("VERIFICA STOCK PEDIDO", "0", "1=El sistema solo buscará Productos en Stock dentro de un Pedido. 0=Permite buscar y agregar Productos Sin Stock en un Pedido.", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_PREGUNTAR_RESERVAR_PRODUCTOS As Boolean
        Get
            ' Read together with Param_POR_DEFECTO_RESERVAR_PRODUCTOS: this one decides whether
            ' the question is asked, the other sets the preselected answer.
            Return parametro.GetValor("PREGUNTAR RESERVAR PRODUCTOS", "0", "1=El sistema pregunta si debe reservar los productos al momento de checkear Retiro Posterior. 0=Comportamiento normal.", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_POR_DEFECTO_RESERVAR_PRODUCTOS As Boolean
        Get
            ' Default "1", so the reserve option comes preselected unless configured otherwise.
            Return parametro.GetValor("POR DEFECTO RESERVAR PRODUCTOS", "1", "1=Por defecto el check Reservar Producto viene tildado. 0=Por defecto el check No Reservar Producto viene tildado.", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_PERMITE_FACTURAR_PEDIDO As Boolean
        Get
            ' Exact "1" enables invoicing the order in progress from the F10 key.
            Return parametro.GetValor("PERMITE FACTURAR PEDIDO", "0", "1=Con F10 permite Facturar el Pedido que se está generando, 0=No lo permite", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_DEPOSITOS_DEL_VENDEDOR_EN_VENTAS As Boolean
        Get
            ' When "1", a depot selector filtered by salesperson appears in several sales screens
            ' and product search follows the chosen depot.
            Return parametro.GetValor("USA DEPOSITOS DEL VENDEDOR EN VENTAS", "0", "1=Al seleccionar un vendedor se muestra un combo con los depósitos habilitados para ese vendedor en prefactura, factura y presupuesto. La búsqueda de productos se filtra por dicho depósito. 0=No se muestra el combo.", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_ESTADO_CUENTA_VERSION_SIMPLIFICADA As Boolean
        Get
            ' Exact "1" match; no access level or module is passed.
            Return parametro.GetValor("USA ESTADO CUENTA VERSION SIMPLIFICADA", "0", "1=Se visualiza la posibilidad de ver la Versión Simplificada del Estado de Cuenta (#16448), 0=No se visualiza") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_CHECK_SIN_STOCK_CHEQUEADO As Boolean
        Get
            ' Controls only whether the 'Sin Stock' check starts ticked. Whether it is shown at
            ' all is Param_PERMITE_VENTA_SIN_STOCK.
            Return parametro.GetValor("CHECK SIN STOCK CHEQUEADO", "0", "1=Aparece el check 'Sin Stock' chequeado por defecto, 0=No aparece", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_CHECK_RETIRO_POSTERIOR_CHEQUEADO As Boolean
        Get
            ' Starting state of the 'Retiro Posterior' check; exact "1" match.
            Return parametro.GetValor("CHECK RETIRO POSTERIOR CHEQUEADO", "0", "1=Aparece el check 'Retiro Posterior' chequeado por defecto, 0=No aparece", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_FACTURAR_CON_STOCK_NEGATIVO As Boolean
        Get
            ' Matched against the exact upper-case "SI", unlike most flags here that use "1", so
            ' "si" or "1" read as False.
            Return parametro.GetValor("FACTURAR CON STOCK NEGATIVO", "", "SI: para facturar con stock negativo, NO: para facturar solamente los productos para los cuales hay stock", ClsEnumerados.Acceso.ALTO, "VENTA") = "SI"
        End Get
    End Property
    Public Shared ReadOnly Property Param_FACTURAR_GARANTIA_SEPARADA As Boolean
        Get
            ' Exact "1" enables invoicing a pre-invoice with the warranty split out.
            Return parametro.GetValor("FACTURAR GARANTIA SEPARADA", "0", "1=Se habilita la opción de poder Facturar una Prefactura separando la Garantía. 0=No se habilita dicha opción", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_CONTROL_LOTE As Boolean
        Get
            ' Exact "1" turns on lot expiry control, under access level ALTO and module VENTA.
            Return parametro.GetValor("USA CONTROL LOTE", "0", "1=Si se hace un contol de vencimiento de los productos, 0=No se lleva un control de los vencimiento.", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_REMITO_VNL As Boolean
        Get
            ' Passes the session branch id as the fourth argument instead of an access level, so
            ' the branch is part of the lookup. Reading it needs
            ' ClsVariablesSesion.Instancia.Sucursal to be set; without it a NullReferenceException
            ' is raised before GetValor runs.
            Return parametro.GetValor("USA REMITO VNL", "0", "1=Usa Remito tipo VNL y todo el circuito de HR, 0=No usa Remito VNL ni circuito de HR.", ClsVariablesSesion.Instancia.Sucursal.id) = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_CONTRATO_CTA_CTE As Boolean
        Get
            ' Exact "1" enables the current-account contract printing option.
            Return parametro.GetValor("USA CONTRATO CTA CTE", "0", "1=Habilita la opción de imprimir un contrato de adhesion y o apertura de credito en cta cte. 0=No se habilita dicha opción", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property

    Public Shared ReadOnly Property Param_INCLUYE_BAJA_STOCK_PUNTO_PEDIDO As Boolean
        Get
            ' When "1", internal-consumption stock removals count as sales for the reorder point.
            Return parametro.GetValor("INCLUYE BAJA STOCK PUNTO PEDIDO", "0", "1=Habilita incluir las bajas de stock por consumo interno en el punto de pedido como ventas, 0=No se habilita dicha opción", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_EQUIPO As Boolean
        Get
            ' Exact "1" match; no access level or module is passed.
            Return parametro.GetValor("USA EQUIPO", "0", "1=Usa EQUIPO, 0=No usa EQUIPO") = "1"
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_VEHICULO As Boolean
        Get
            ' Same pattern as Param_USA_EQUIPO, for vehicles.
            Return parametro.GetValor("USA VEHICULO", "0", "1=Usa VEHICULO, 0=No usa VEHICULO") = "1"
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_NRO_LOTE_PRODUCTO As Boolean
        Get
            ' Default "1", so lot numbers are asked for unless the parameter says otherwise.
            Return parametro.GetValor("USA NRO LOTE PRODUCTO", "1", "1=Usa el nro. de lote al cargar el vencimiento de un producto, 0=No usa el nro de lote, solo carga la fecha de vencimiento.", ClsEnumerados.Acceso.ALTO, "VENTA") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_DIAS_LIMITE_VENCIMIENTO_LOTE As Integer
        Get
            ' Returned straight into an Integer without a guard. This is also true of the expiry
            ' and notice day readers that follow, so non-numeric text raises InvalidCastException
            ' instead of becoming 0.
            Return parametro.GetValor("DIAS LIMITE VENCIMIENTO LOTE", "3", "Cantidad de días con anterioridad al vencimiento que el prod. dejará de estar disponible.", ClsEnumerados.Acceso.ALTO, "VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_FECHA_VENCIMIENTO_DEFECTO As Integer
        Get
            ' The number of days is added to today for the default date in lot entry; the default
            ' 1 gives tomorrow.
            Return parametro.GetValor("FECHA VENCIMIENTO POR DEFECTO", "1", "Indica la cantidad de días a sumarle a la fecha actual para mostrar por defecto en la ventana que se ingresa el lote y el vencimiento.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_DIAS_AVISO_VENCIMIENTO_DEFECTO As Integer
        Get
            ' Default 30 days of advance notice before a product's expiry; unguarded Integer
            ' conversion.
            Return parametro.GetValor("DIAS AVISO VENCIMIENTO DEFECTO", "30", "Indica la cantidad de días con anterioridad a notificar o avisar por defecto del vencimiento de un prod.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_DIAS_DE_VENCIDO As Integer
        Get
            ' Days past expiry before a product counts as expired; unguarded Integer conversion.
            Return parametro.GetValor("DIAS DE VENCIDO", "1", "Indica la cantidad de días que debe pasar para considerarse un Producto Vencido")
        End Get
    End Property
    Public Shared ReadOnly Property Param_DIAS_ADVERTENCIA_BLOQUEO_CLIENTE As Integer
        Get
            ' Advance warning days before a customer block; 0 gives no early notice. Unguarded
            ' Integer conversion.
            Return parametro.GetValor("DIAS ADVERTENCIA BLOQUEO CLIENTE", "0", "Indica la cantidad de dias con anticipacion que desea ser notificado que el cliente sera bloqueado. Si el 0 no se lo notificara con anticipacion.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CANTIDAD_LINEAS_PEDIDO As Integer
        Get
            ' The default is passed as the Integer 0 rather than text. The result still goes
            ' through IsNumeric and CInt, so "12" gives 12, "12.5" gives 12 by banker's rounding,
            ' and non-numeric text gives 0.
            Dim valor As String = parametro.GetValor("cantidad_lineas_pedido", 0, "Cantidad máxima de lineas que puede tener un pedido")
            If IsNumeric(valor) Then Return CInt(valor)
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_CONTROLA_LINEAS_PEDIDO As Integer
        Get
            ' Declared as Integer, not Boolean, so callers get the raw number: 2 is passed on as 2
            ' rather than collapsed to a flag.
            Dim valor As String = parametro.GetValor("CONTROLA CANTIDAD DE LINEAS EN PEDIDO", 0, "Controla la cantidad de lineas en el pedido? no es el mismo que cantidad_lineas_pedido")
            If IsNumeric(valor) Then Return CInt(valor)
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_CANTIDAD_COMPROBANTES_MASIVOS_A_MOSTRAR As Integer
        Get
            ' Page size for bulk voucher lists, default "10"; non-numeric text gives 0.
            Dim valor As String = parametro.GetValor("CANTIDAD COMPROBANTES MASIVOS A MOSTRAR", "10", "Indica la cantidad de comprobantes (facturas, recibos, etc) a mostrar por pantalla cuando se realiza la Facturación Masiva, por ejemplo, o se Administran los devengamientos.")
            If IsNumeric(valor) Then Return CInt(valor)
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_ID_CLIENTE_CONSUMIDOR_FINAL As Integer
        Get
            ' Delegates to parametro.GetIdClienteConsumidorFinal; no key, default or conversion is
            ' handled here.
            Return parametro.GetIdClienteConsumidorFinal
        End Get
    End Property
    Public Shared ReadOnly Property Param_CANTIDAD_DECIMALES_A_MOSTRAR_EN_CALCULOS As Integer
        Get
            ' Default passed as the Integer 2. Non-numeric text yields 0, which callers would then
            ' treat as zero decimals.
            Dim valor As String = parametro.GetValor("CANTIDAD DECIMALES A MOSTRAR EN CALCULOS", 2, "Cantidad de decimales que se muestran en los cálculos de totales en Factura Compra Proveedor. Por defecto es 2.")
            If IsNumeric(valor) Then Return CInt(valor)
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_CANTIDAD_MAXIMA_DECIMALES_BALANZA As Integer
        Get
            ' Non-numeric text falls back to 2, the same number as the lookup default.
            Dim valor As String = parametro.GetValor("CANTIDAD MAXIMA DECIMALES BALANZA", 2, "Cantidad máxima de decimales que se utilizan, ya sea para el precio o para el peso (según lo que se imprima en la etiqueta). Por defecto 2")
            If IsNumeric(valor) Then Return CInt(valor)
            Return 2
        End Get
    End Property
    Public Shared ReadOnly Property Param_CANTIDAD_DIGITOS_BALANZA As Integer
        Get
            ' Non-numeric text falls back to 2, not to the lookup default of 6.
            Dim valor As String = parametro.GetValor("CANTIDAD DIGITOS BALANZA", 6, "Cantidad de dígitos que se utilizan para mostrar ya sea para el precio o para el peso, sin contar el punto decimal (según lo que se imprima en la etiqueta). Por defecto 6")
            If IsNumeric(valor) Then Return CInt(valor)
            Return 2
        End Get
    End Property
    Public Shared ReadOnly Property Param_DIAS_AVISO_ALERTA_CUMPLEANIOS As Integer
        Get
            ' Returned straight into an Integer, default 7 days; non-numeric text raises
            ' InvalidCastException.
            Return parametro.GetValor("DIAS AVISO ALERTA CUMPLEANIOS", "7", "Indica la cantidad de días con anterioridad a notificar o avisar por defecto del cumpleaños de un cliente con contrato.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CONTRATO_CONCILIADO_DEFECTO As Boolean
        Get
            ' Default "1", so new contracts start marked as reconciled unless configured
            ' otherwise.
            Return parametro.GetValor("CONTRATO CONCILIADO DEFECTO", "1", "Indica si en un Nuevo Contrato el check Conciliado viene seleccionado por defecto.") = "1"
        End Get
    End Property
    ''' <summary>
    ''' Exact "1" match; no access level or module is passed.
    ''' </summary>
    Public Shared ReadOnly Property Param_USA_NO_CONCILIADO As Boolean
        Get
            Return parametro.GetValor("USA NO CONCILIADO", "0", "Si el sistema usa operaciones no conciliadas o no") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_IVA_VENTA_POR_DEFECTO As String
        Get
            ' The lookup default is the Integer 21, not text.
            Dim valor = parametro.GetValor("IVA VENTA POR DEFECTO", 21, "Porcentaje o TIPO (EX/NG) de IVA a tomar por defecto cuando no viene definido en los productos o conceptos de que se trate.")
            Dim numero As Decimal
            ' Parsing and formatting both follow the current culture, so 21 comes back as "21.00"
            ' or "21,00" depending on the decimal mark. The type codes EX and NG are not
            ' numeric and are returned as the code itself, in upper case. Other unreadable text
            ' comes back as "0.00".
            If Decimal.TryParse(valor, numero) Then
                Return numero.ToString("0.00")
            End If
            ' Trim and ToUpper let " ex " or "ng" match the type codes; no other characters are
            ' stripped.
            Dim tipoIva As String = valor.Trim().ToUpper()
            If tipoIva = "EX" OrElse tipoIva = "NG" Then Return tipoIva
            Return "0.00"
        End Get
    End Property
    ''' <summary>
    ''' Normalises a percentage. "0.##" drops trailing zeros, so 10.50 is returned as "10.5", 10.00
    ''' as "10" and 7.25 as "7.25". Parsing and formatting follow the current culture. Blank text,
    ''' unparsable text and any exception from the lookup all give an empty string, so callers test
    ''' for "" rather than for zero.
    ''' </summary>
    Public Shared ReadOnly Property Param_DESCUENTO_EFECTIVO_REPARTO As String
        Get

            ' The Try also covers GetValor, so a failing lookup ends as "" instead of reaching the
            ' caller.
            Try
                Dim Valor As String = parametro.GetValor("DESCUENTO EFECTIVO REPARTO", "", "Porcentaje de descuento por Pago en Efectivo en Reparto")
                If String.IsNullOrWhiteSpace(Valor) Then Return ""

                Dim numero As Decimal
                If Decimal.TryParse(Valor, numero) Then
                    Return numero.ToString("0.##")
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get


    End Property
    Public Shared ReadOnly Property Param_LEYENDA_DESCUENTO_REPARTO() As String
        Get
            ' The default is a composite format string for String.Format with two slots, {0:N2}
            ' and {1:N2}, each after a literal "$". N2 renders a number with group separators and
            ' two decimals, for example 1234.5 as 1,234.50 in an English culture. acceso and
            ' modulo are passed by name, and the module text joins two modules with "|".
            Return parametro.GetValor("LEYENDA DESCUENTO REPARTO", "# Descuento por Pago en EFECTIVO ${0:N2}, Total ${1:N2}",
                                      "Leyenda para mostrar al pie del comprobante de las Facturas de Reparto para informar sobre descuentos. Las variables a reemplazar deben respetar el formato ${0:N2}",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES|VENTA")
        End Get
    End Property
    ''' <summary>
    ''' Same normalisation and error handling as Param_DESCUENTO_EFECTIVO_REPARTO. The default "1"
    ''' comes back as "1", and 2.50 comes back as "2.5".
    ''' </summary>
    Public Shared ReadOnly Property Param_PORCENTAJE_COMISIONABLE As String
        Get

            Try
                Dim Valor As String = parametro.GetValor("PORCENTAJE COMISIONABLE", "1", "Porcentaje utilizado para aplicar Comisiones")
                If String.IsNullOrWhiteSpace(Valor) Then Return ""

                Dim numero As Decimal
                If Decimal.TryParse(Valor, numero) Then
                    Return numero.ToString("0.##")
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get


    End Property

    Public Shared ReadOnly Property Param_ESTADOS_HOJA_RUTA As String
        Get
            ' The comma-separated list of route-sheet states is returned as one string; it is not
            ' split here.
            Return parametro.GetValor("ESTADOS HOJA RUTA", "NUEVA,DESPACHADA,DESCARGADA,LIQUIDADA", "Acciones y/o estados disponibles para una Hoja de Ruta. Los valores normales son NUEVA,DESPACHADA,DESCARGADA,LIQUIDADA")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_PROPIEDAD_PRODUCTO As String
        Get
            ' Raw "0" or "1" text, not a Boolean.
            Return parametro.GetValor("USA PROPIEDAD_PRODUCTO", "0", "Si el sistema usa o no propiedades para los productos.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_REMITO_CLIENTE_DIRECTO As Boolean
        Get
            ' Same exact "1" comparison, kept in a local only to be returned. The pattern repeats
            ' in the readers that follow.
            Dim valor As Boolean = "1" = parametro.GetValor("USA REMITO CLIENTE DIRECTO", "0", "1=El sistema habilita la posibilidad de poder generar Remitos de Clientes de manera directa sin pasar previamente por una Factura con OE. 0=Caso normal, se generan Remitos de Clientes a partir de una OE.")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_CATALAGO_PROVEEDOR As Boolean
        Get
            ' Module COMPRAS. When "1", the supplier catalogue relation decides supplier codes
            ' instead of the product table.
            Dim valor As Boolean = "1" = parametro.GetValor("USA CATALAGO PROVEEDOR", "0", "1=El sistema guarda en la tabla producto_calculo la relación entre productos y proveedores, con los costos y códigos que éstos manejan. 0=No lo usa, y el código de proveedor se toma de la tabla Producto.", ClsEnumerados.Acceso.TOTAL, "COMPRAS")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_MANEJA_MISMO_PROVEEDOR_CATALOGO_TODAS_EMPRESAS As Boolean
        Get
            ' Only meaningful together with the supplier catalogue flag above. When "1", a
            ' supplier linked to a product is updated for every company.
            Dim valor As Boolean = "1" = parametro.GetValor("MANEJA MISMO PROVEEDOR DE CATALOGO TODAS EMPRESAS", "0", "1=Cuando se asocia un proveedor a un producto se actualiza para todas las empresas. 0=Solo se actualiza para la empresa actual", ClsEnumerados.Acceso.TOTAL, "COMPRAS")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_MOSTRAR_NRO_USUARIO_FE As Boolean
        Get
            ' Exact "1" prints the user's configured number instead of the name on FE reports.
            Dim valor As Boolean = "1" = parametro.GetValor("MOSTRAR NRO USUARIO FE", "0", "1=En el reporte de Factura FE muestra el Nro. configurado en el usuario en lugar del Apellido y Nombre. 0=Se comporta como siempre, imprimiendo Apellido y Nombre de la Entidad asociada al usuario")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_VENTA_AGIL As Boolean
        Get
            ' Exact "1" switches to the Venta Agil screen; read under module VENTA.
            Dim valor As Boolean = "1" = parametro.GetValor("USA VENTA AGIL", "0", "1=El sistema usa una pantalla de Venta Agil. 0=Utiliza una pantalla de ventas convnecional.", ClsEnumerados.Acceso.TOTAL, "VENTA")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_MOSTRAR_CUENTA_ESTADO_CUENTA As Boolean
        Get
            ' Column visibility flag with no access level or module.
            Dim valor As Boolean = "1" = parametro.GetValor("MOSTRAR CUENTA ESTADO CUENTA", "0", "1=Se muestra la columna CUENTA en el Estado de Cuenta del Cliente. 0= Se oculta dicha columna.")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_MOSTRAR_PROVINCIA_LIBRO_IVA_COMPRA As Boolean
        Get
            ' Column visibility flag for the purchase VAT book.
            Dim valor As Boolean = "1" = parametro.GetValor("MOSTRAR PROVINCIA LIBRO IVA COMPRA", "0", "1=Se muestra la columna PROVINCIA en el LIBRO IVA COMPRA. 0= Se oculta dicha columna.")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_ACTUALIZA_PUNTOS_INTERES_HOJARUTA As Boolean
        Get
            ' Access level ALTO. When "1", route-sheet uploads update points of interest.
            Return "1" = parametro.GetValor("ACTUALIZA PUNTOS INTERES HOJA RUTA", "0", "1=Cuando sube la hoja de ruta actualiza/crea los puntos de interes en siut 0=No lo hace.", ClsEnumerados.Acceso.ALTO, "Siut")
        End Get
    End Property
    Public Shared ReadOnly Property Param_RETORNA_ULTIMO_LEGAJO_CLIENTE As Boolean
        Get
            ' Exact "1" match; it is only relevant where Param_USA_LEGAJO_CLIENTE is on.
            Dim valor As Boolean = "1" = parametro.GetValor("RETORNA ULTIMO LEGAJO CLIENTE", "0", "1=El sistema retorna el ultimo numero disponible del legajo del cliente. 0=No se retorna nada.")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_LEGAJO_CLIENTE As Boolean
        Get
            ' Exact "1" turns on legajo numbers for customers.
            Dim valor As Boolean = "1" = parametro.GetValor("USA LEGAJO CLIENTE", "0", "1=El sistema usa nro. de legajo para los clientes. 0=No usa nro. de legajo para el cliente.")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_FORMATO_LEGAJO_CLIENTE As String
        Get
            ' The pattern is returned as stored. Expanding the N, P and S letters into an actual
            ' legajo number is not done here.
            Dim valor As String = parametro.GetValor("FORMATO LEGAJO CLIENTE", "NNNNNN", "Formato del legajo del cliente. Formatos Validos: utilice N para indicar la longitud del legajo, por ej. NNNN -> 0000, NNNNNN -> 000001. Utilice P para indicar que corresponde a un prefijo, por ej. PPNNNN -> 110001. Utilice S para indicar que el prefijo es el nro de sucursal, por ej.: SSNNNN -> 010001.")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_DATOS_OBLIGATORIOS_CLIENTE_FACTURA As String
        Get
            ' Raw text list of required customer fields; not split or validated here.
            Dim valor As String = parametro.GetValor("DATOS OBLIGATORIOS CLIENTE FACTURA", "", "Datos obligatorios del cliente, por ejemplo dni o cuil, para poder generar una Prefactura o Factura")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_RECIBO_FORMATO_AGRUPADO As Boolean
        Get
            ' Exact "1" groups receipt lines when printing.
            Dim valor As Boolean = "1" = parametro.GetValor("RECIBO FORMATO AGRUPADO", "0", "1=Al imprimir el Recibo se agrupan las líneas por comprobante, vencimiento y descripción. 0=Se muestran todas las líneas separadas.", ClsEnumerados.Acceso.TOTAL, "VENTAS")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_RECIBO_MULTICOLOR As Boolean
        Get
            ' Exact "1" merges the reconciled and test receipt options into one.
            Dim valor As Boolean = "1" = parametro.GetValor("USA RECIBO MULTICOLOR", "0", "1=Habilita el uso de una opción unificada para recibos conciliado y prueba. 0=Se muestran las operaciones separadas de Recibo y Recibo Prueba.", ClsEnumerados.Acceso.TOTAL, "VENTAS")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_PRODUCTO_REFERENCIA_RECETA As Boolean
        Get
            ' Exact "1" match under module PRODUCCION.
            Dim valor As Boolean = "1" = parametro.GetValor("USA PRODUCTO REFERENCIA RECETA", "0", "1=El sistema permite identificar cuál es el producto de referencia en una receta. 0=No se indica un producto de referencia.", ClsEnumerados.Acceso.TOTAL, "PRODUCCION")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_IMPRIME_COPIA_FACTURA_CLIENTE As Boolean
        Get
            ' Exact "1" allows printing a copy of a customer invoice.
            Dim valor As Boolean = "1" = parametro.GetValor("IMPRIME COPIA FACTURA CLIENTE", "0", "1=El sistema permite imprimir una copia del contenido de una factura de cliente, sin importar su formato o tipo. 0=No permite.", ClsEnumerados.Acceso.TOTAL, "VENTAS")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_MOSTRAR_LEYENDA_COPIA_EN_REIMPRESION_FACTURAS As Boolean
        Get
            ' Passes the access level only; the module is left at its default.
            Dim valor As Boolean = "1" = parametro.GetValor("MOSTRAR LEYENDA COPIA EN REIMPRESION FACTURAS", "0", "1=Se visualiza la leyenda ES COPIA al reimprimir el comprobante. 0=No se visualiza la leyenda.", ClsEnumerados.Acceso.TOTAL)
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_IMPRIME_COMPROBANTE_PREFACTURA As Boolean
        Get
            ' Exact "1" enables printing a pre-invoice voucher.
            Dim valor As Boolean = "1" = parametro.GetValor("IMPRIME COMPROBANTE PREFACTURA", "0", "1=El sistema permite imprimir comprobante para Prefactura (Reporte rptFacturaPrueba). 0=No imprime el comprobante.")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_IMPRIME_COMPROBANTE_FACTURA_COMPRA As Boolean
        Get
            ' Exact "1" enables printing a purchase invoice voucher.
            Dim valor As Boolean = "1" = parametro.GetValor("IMPRIME COMPROBANTE FACTURA COMPRA", "0", "1=El sistema permite imprimir comprobante para Factura Compra (Reporte rptFacturaCompra). 0=No imprime el comprobante.")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_PREGUNTA_IVA_EN_COMPROBANTE_PRESUPUESTO As Boolean
        Get
            ' When "1", the user picks the VAT mode on print; the preselected choice comes from
            ' Param_IVA_DEFECTO_EN_COMPROBANTE_PRESUPUESTO.
            Dim valor As Boolean = "1" = parametro.GetValor("PREGUNTA IVA EN COMPROBANTE PRESUPUESTO", "0", "1=El sistema pregunta si desea imprimir el presupuesto CON IVA INCLUIDO, IVA DISCRIMINADO o SIN IVA. 0=El sistema imprime el presupuesto CON IVA INCLUIDO")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_IVA_DEFECTO_EN_COMPROBANTE_PRESUPUESTO As Integer
        Get
            ' The stored text is assigned to an Integer local, so "1" gives 1. Non-numeric text
            ' throws InvalidCastException here rather than defaulting, and the expected 0 to 2
            ' range is not checked.
            Dim valor As Integer = parametro.GetValor("IVA DEFECTO EN COMPROBANTE PRESUPUESTO", "0", "Indica la opcion que viene seleccionada por defecto cuando se pregunta que tipo de presupuesto desea imprimir. 0=IVA INCLUIDO,1=IVA DISCRIMINADO,2=SIN IVA.")
            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_COTIZACION_FACTURA_COMPRA As Boolean
        Get
            ' Module COMPRAS; exact "1" shows the currency and exchange-rate section.
            Dim valor As Boolean = "1" = parametro.GetValor("USA COTIZACION EN FACTURA COMPRA", "0", "1=En los comprobantes de Compra se muestra una sección para indicar la Moneda de carga y la cotización. 0=No se muestra esta sección.", ClsEnumerados.Acceso.TOTAL, "COMPRAS")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_FACTURA_AZUL_PROVEEDOR As Boolean
        Get
            ' Exact "1" match, access level TOTAL and module SISTEMA.
            Return "1" = parametro.GetValor("USA FACTURA AZUL PROVEEDOR", "0", "Si el sistema permite cargar facturas/NC/ND azules de proveedores.", ClsEnumerados.Acceso.TOTAL, "SISTEMA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_FACTURA_ASOCIADA_PROVEEDOR As Boolean
        Get
            ' Same access level and module as the flag above.
            Return "1" = parametro.GetValor("USA FACTURA ASOCIADA PROVEEDOR", "0", "Si el sistema permite cargar facturas asociadas (si la ofiginal es ficticia, cargar una Prueba, o viceversa) de proveedores.", ClsEnumerados.Acceso.TOTAL, "SISTEMA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_NOTA_CREDITO_CONCEPTO_DIRECTA As Boolean
        Get
            ' Exact "1" match; no access level or module is passed.
            Return "1" = parametro.GetValor("USA NOTA CREDITO CONCEPTO DIRECTA", "0", "Si el sistema permite cargar Notas de Crédito Concepto (prueba) Directas")
        End Get
    End Property
    Public Shared ReadOnly Property Param_GOOGLE_API_KEY As String
        Get

            ' Returned as stored with no check; no access level or module is passed.
            Return parametro.GetValor("GOOGLE API KEY", "YOUR_GOOGLE_API_KEY", "Api Key de google para usar la busqueda de coordenadas por direcciones principalmente")
        End Get
    End Property
    Public Shared ReadOnly Property Param_PROPIEDAD_PRODUCTO_DEFECTO As String
        Get
            ' The session branch id is part of the lookup, so this needs
            ' ClsVariablesSesion.Instancia.Sucursal to be set.
            Return parametro.GetValor("PROPIEDAD PRODUCTO DEFECTO", "", "Propiedad de Producto que carga por defecto al momento de indicar cantidades, por SUCURSAL", ClsVariablesSesion.Instancia.Sucursal.id)
        End Get
    End Property
    Public Shared ReadOnly Property Param_MAIL_TEXTO_REEMPLAZABLE_DEFECTO As String
        Get
            ' The text substituted for {texto_reemplazable} in mail templates, returned unchanged.
            Return parametro.GetValor("MAIL TEXTO REEMPLAZABLE DEFECTO", "", "Texto por defecto a utilizar para la variable {texto_reemplazable} en las plantillas de comunicación que se envían por mail a los clientes.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_COD_BAR_PRODUCTOS_NUMERICOS As Boolean
        Get
            ' Matched against the exact upper-case "SI"; the default "NO" and any lower-case value
            ' give False.
            Return "SI" = parametro.GetValor("COD_BAR_PRODUCTOS_NUMERICOS", "NO", "Especifica si los cod_bar de los productos son solo numeros para filtrar en la busqueda; en ese caso, omite los ceros a la izquierda.", ClsEnumerados.Acceso.TOTAL, "PRODUCTOS")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CANT_NUMERICA_CODIGO As Integer
        Get
            ' Default passed as the Integer 6. Numeric text is converted to Integer on return and
            ' non-numeric text gives 0.
            Dim valor As String = parametro.GetValor("CANTIDAD_NUMERICA_CODIGO", 6, "Especifica la cantidad de digitos que contendra la parte numerica del codigo de barra")
            If IsNumeric(valor) Then Return valor
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_CODIGO_HUMANO As Boolean
        Get
            ' Exact "1" match under module PRODUCTOS.
            Return "1" = parametro.GetValor("USA CODIGO HUMANO", "0", "Si el sistema usa código humano de productos o no.", ClsEnumerados.Acceso.TOTAL, "PRODUCTOS")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PEDIDO_FOCO_CODIGO_CLIENTE As Boolean
        Get
            ' Default "1", so focus starts on the customer code unless configured otherwise.
            Return "1" = parametro.GetValor("PEDIDO FOCO CODIGO CLIENTE", "1", "Al generar Nuevo Pedido, el foco viene en el código del cliente. De lo contrario viene en Ape. y Nomb.", ClsEnumerados.Acceso.TOTAL, "PRODUCTOS")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PRODUCTO_CANTIDAD_CON_DECIMALES As String
        Get
            ' Returned as "SI" or "NO" text. Callers compare it themselves, and case is not
            ' normalised.
            Return parametro.GetValor("PRODUCTO CANTIDAD CON DECIMALES", "SI", "SI: si es sistema maneja cantidades de productos con decimales, NO: si solo maneja cantidades entera", ClsEnumerados.Acceso.TOTAL, "")
        End Get
    End Property
    Public Shared ReadOnly Property Param_PRODUCTO_CANTIDAD_CON_DECIMALES_SOLO_MEDIO As String
        Get
            ' Same text form as the flag above, default "SI".
            Return parametro.GetValor("PRODUCTO CANTIDAD CON DECIMALES SOLO MEDIO", "SI", "SI: si es sistema maneja cantidades de productos con decimales de medio solamente", ClsEnumerados.Acceso.TOTAL, "")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CTA_CREDITO_COMPANIA_FINANCIERA As String
        Get
            ' The account code is returned as text, so any leading zeros in a stored value are
            ' kept.
            Return parametro.GetValor("CTA_CREDITO_COMPANIA_FINANCIERA", "11210041", "CUENTA CREDITO DONDE LE DEPOSITAN LAS RENDICIONES DE LAS TARJETAS")
        End Get
    End Property

    Public Shared ReadOnly Property Param_DEPOSITO_RECEPCION_PRODUCTOS As String
        Get
            ' Depot id returned as text, default "1"; callers convert it.
            Return parametro.GetValor("DEPOSITO RECEPCION PRODUCTOS", "1", "Depósito para ingreso de productos")
        End Get
    End Property
    Public Shared ReadOnly Property Param_APLICABLE_PROMOCION_PEDIDOS As String
        Get
            ' Raw text, not checked against the two allowed phrases.
            Return parametro.GetValor("APLICABLE PROMOCION AUTOMATICA PEDIDOS", "FACTURA LINEA CLIENTE", "Determina cuáles son las promociones automáticas que se utilizan en Pedidos (ERP y App). Valores posibles: FACTURA CLIENTE | FACTURA LINEA CLIENTE.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_PROCESOS_FACTURACION_MASIVA As String
        Get
            ' The comma-separated process list is returned as one string.
            Return parametro.GetValor("PROCESOS FACTURACION MASIVA", "", "Determina cuáles son los procesos (separados por coma) que se pueden devengar en la Facturación Masiva. Valores posibles: CONTRATO,CUOTA SOCIAL, etc")
        End Get
    End Property
    ''' <summary>
    ''' Resolves the default price list id to an object taken from
    ''' ClsEnumerados.Instancia.lstListaPrecioActivas. An id of 0 or less, or an id with no match,
    ''' both give a fresh lista_precio, so callers never receive Nothing.
    ''' </summary>
    Public Shared ReadOnly Property Param_LISTA_PRECIO_DEFECTO As lista_precio
        Get
            Dim listaPrecio_id = parametro.GetIdListaPrecioDefecto
            If listaPrecio_id > 0 Then
                ' List(Of T).Find returns the first element with that id, or Nothing when none
                ' matches.
                Dim auxiliar = ClsEnumerados.Instancia.lstListaPrecioActivas.Find(Function(x) x.id = listaPrecio_id)
                If auxiliar IsNot Nothing Then Return auxiliar
            End If
            Return New lista_precio
        End Get
    End Property

    Public Shared ReadOnly Property Param_ACTUALIZA_COSTOS_FACTURA As Boolean
        Get
            ' Default "1" under module COMPRA, so the cost-update function shows unless it is
            ' turned off.
            Return "1" = parametro.GetValor("ACTUALIZA COSTOS FACTURA", "1", "1=Aparece la función para actualizar costos en una Factura de Compra. 0=No aparece la función.", ClsEnumerados.Acceso.TOTAL, "COMPRA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_RESERVA_HABITACION_OBLIGATORIA As Boolean
        Get
            ' Default "1", so a room is required on a reservation unless configured otherwise.
            Return "1" = parametro.GetValor("RESERVA HABITACION OBLIGATORIA", "1", "1=En una Reserva se verificará que tenga una habitación asignada. 0=No es obligatorio que tenga una habitación asignada.", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property
    Public Shared ReadOnly Property Param_BLOQUEA_CTACTE_SIN_CUPO As Boolean
        Get
            ' Exact "1" limits current-account invoicing to the customer's credit limit.
            Return "1" = parametro.GetValor("BLOQUEA CTACTE SIN CUPO", "0", "Indica si el sistema solo permite facturar en Cta Cte hasta el cupo establecido", ClsEnumerados.Acceso.TOTAL, "SISTEMA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CUPON_EN_CARTERA As Boolean
        Get
            ' Default "1", so coupon search looks for coupons not yet transferred.
            Return "1" = parametro.GetValor("CUPON EN CARTERA", "1", "1 = Indica si el sistema busca por Cupones NO TRANSFERIDOS.", ClsEnumerados.Acceso.TOTAL, "SISTEMA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_ACTUALIZA_COSTOS_PRODUCTOS_FABRICADOS As Boolean
        Get
            ' Exact "1" recomputes manufactured product costs from their ingredients.
            Return "1" = parametro.GetValor("ACTUALIZA COSTOS PRODUCTOS FABRICADOS", "0", "1=Actualiza los costos de los productos fabricados que se compone de la suma de los costos de sus ingredientes. 0=No actualiza los costos.")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_WEBSERVICE_FOTOS As Boolean
        Get
            ' Default "1", so photos go to the web service unless set otherwise; module COMPRA.
            Return "1" = parametro.GetValor("USA WEBSERVICE FOTOS", "1", "1=Las fotos se guardan en un webservice. 0=Se guardan en la BD.", ClsEnumerados.Acceso.TOTAL, "COMPRA")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_WEBSERVICE_FOTO_PRESUPUESTO As Boolean
        Get
            ' Separate flag for budget vouchers; default "0".
            Return "1" = parametro.GetValor("USA WEBSERVICE FOTOS PRESUPUESTO", "0", "1=Indica que se guardan los comprobantes PRESUPUESTO en el webService. 0=No se guardan en el webService.", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_VENTA_WEB_SIMPLECOMMERCE As Boolean
        Get
            ' Exact "1" enables web sales through the commerce API.
            Return "1" = parametro.GetValor("VENTA WEB SIMPLECOMMERCE", "0", "1=Indicar que la empresa utiliza venta web con la API de SimpleCommerce. 0=No utiliza venta web de SimpleCommerce.", ClsEnumerados.Acceso.TOTAL, "VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_EMITE_FACTURA_M As Boolean
        Get
            ' ToUpper makes the check case-insensitive, so "si", "Si" and "SI" give True.
            ' Surrounding spaces are not trimmed, so " SI" gives False.
            Dim valor As String = parametro.GetValor("EMITE FACTURA M", "NO", "Indica si en vez de emitir factura A solo puede hacer factura M, para el caso de los responsables Inscriptos que no pueden emitir A")
            If valor.ToUpper = "SI" Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public Shared ReadOnly Property Param_REGISTRA_FACTURA_COMPRA_EXPORTACION As Boolean
        Get
            ' Same case-insensitive, untrimmed "SI" test as Param_EMITE_FACTURA_M.
            Dim valor As String = parametro.GetValor("REGISTRA FACTURA COMPRA EXPORTACION", "NO", "Indica si se registran facturas de compras de exportacion.")
            If valor.ToUpper = "SI" Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Instance property, unlike the Shared readers around it. A non-empty PROYECTO parameter wins.
    ''' Otherwise the value comes from the proyecto auto-property's backing field, turned into text
    ''' by VB's implicit conversion.
    ''' </summary>
    Public ReadOnly Property Param_PROYECTO As String
        Get
            Dim valor As String = parametro.GetValor("PROYECTO", "", "Almacena el nombre del proyecto. En base a esta informacion se puede trabajar sobre el formulario para mostrar o no determinadas funciones o campos.")

            If valor = "" Then
                Return _proyecto
            End If

            Return valor
        End Get
    End Property
    Public Shared ReadOnly Property Param_POR_DEFECTO_ES_PRODUCTO_STOCK As String
        Get
            ' Raw "0" or "1" text choosing which product kind is preselected when creating
            ' products.
            Return parametro.GetValor("POR DEFECTO ES PRODUCTO STOCK", "0", "1= Viene seleccionada por defecto la opción de 'Producto Único'. 0= Viene seleccionada por defecto la opción de 'Producto Por Cantidad'. Agiliza la creación de productos y sirve para cuando no se combinan ambos tipos.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CHECK_FILTRO_PRODUCTO_STK_ID As String
        Get
            ' Raw "0" or "1" text under module STOCK.
            Return parametro.GetValor("CHECK FILTRO PRODUCTO STK ID", "0", "Determina si muestra el filtro para buscar por producto_stk_id", ClsEnumerados.Acceso.TOTAL, "STOCK")
        End Get
    End Property
    Public Shared ReadOnly Property Param_BUCAR_STOCK_TEXT_LENGTH As String
        Get
            ' Minimum search length returned as text, default "3"; callers must convert it before
            ' comparing it with a length.
            Return parametro.GetValor("BUSCAR_STOCK_Text_Length", "3", "Especifica cuantos caracteres minimos (>=) tiene que tener el campo buscar para poder filtrar los productos en stock.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_PRODUCTO_CANTIDAD As String
        Get
            ' Raw text. tipoDeProducto converts it to Boolean, where "1" counts as True.
            Return parametro.GetValor("USA PRODUCTO_CANTIDAD", "0", "Si el sistema usa código humano de productos o no.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_ORDEN_COMPRA_GASTO As Boolean
        Get
            ' Exact "1" match; no access level or module is passed.
            Return "1" = parametro.GetValor("USA ORDEN COMPRA GASTO", "0", "1=Si el sistema utiliza Ordenes de Compra de Gastos. 0=No utiliza")
        End Get
    End Property
    Public Shared ReadOnly Property Param_STOCK_POR_PRODUCTO_PADRE As Boolean
        Get
            ' Default "1", so fractionated stock is kept on the parent product unless configured
            ' otherwise.
            Return "1" = parametro.GetValor("STOCK POR PRODUCTO PADRE", "1", "1=En fraccionamientos, el stock se lleva por producto padre, no hijos. 0=El stock se lleva de manera independiente por cada producto.", ClsEnumerados.Acceso.TOTAL, "STOCK")
        End Get
    End Property

    Public Shared ReadOnly Property Param_FRACCIONAMIENTO_UNO_A_UNO As Boolean
        Get
            ' Exact "1" selects the simpler one-to-one fractioning.
            Return "1" = parametro.GetValor("FRACCIONAMIENTO UNO A UNO", "0", "1=En fraccionamiento, la relación es uno a uno, más simple que la lógica normal. 0=Se usa el Fraccionamiento de antes, donde el usuario elige las cantidades.")
        End Get
    End Property

    ''' <summary>
    ''' Kept as a String and read by tipoDeProducto through implicit Boolean conversion, so it must
    ''' hold numeric text for that property to work.
    ''' </summary>
    Public Shared ReadOnly Property Param_COMBINA_PRODUCTO_STOCK_Y_CANTIDAD As String
        Get
            Return parametro.GetValor("COMBINA PRODUCTO STOCK Y CANTIDAD", "0", "1=El sistema utiliza producto-stk Y producto-cantidad en simultáneo. 0=Utiliza productos de un único tipo.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_STOCK_DE_COMBOS_AUTOMATICO As Boolean
        Get
            ' Exact "1" lets combo components move stock without stock being created for the combo
            ' first.
            Return "1" = parametro.GetValor("STOCK DE COMBOS AUTOMATICO", "0", "1=El sistema realiza los movimientos de stock de los productos que componen un combo sin que el usuario deba antes dar de alta el stock. 0=El usuario debe generar el stock de los combos.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_MOSTRAR_STOCK_DE_COMBOS_Y_FRACCIONES As Boolean
        Get
            ' The empty argument between description and module leaves the access level at
            ' GetValor's default. The module text names two modules separated by a comma and a
            ' space.
            Return "1" = parametro.GetValor("MOSTRAR STOCK DE COMBOS Y FRACCIONES", "0", "1=El sistema calcula el stock posible de productos que son Combos (cuando son automaticos) o que son fracciones. 0=El stock se muestar solo de cada producto.", , "SISTEMA, STOCK")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_COMBINACIONES_PROMOCIONES As Boolean
        Get
            ' Exact "1" enables configuring and checking promotion combinations.
            Return "1" = parametro.GetValor("USA COMBINACIONES DE PROMOCIONES", "0", "1=El sistema utiliza permite configurar (y controla) las combinaciones de promociones. 0=No permite configurar ni controla las combinaciones.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CONTRATOS_DE_ENTIDADES As Boolean
        Get
            ' Exact "1" allows entities on contracts.
            Return "1" = parametro.GetValor("CONTRATOS DE ENTIDADES", "0", "1=Si se permite cargar entidades en un contrato. 0=No se permite.")
        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_CONTROL_DE_CAJA As String
        Get
            ' Raw text returned under access level TOTAL and module VENTA; callers interpret "0".
            Return parametro.GetValor("USA CONTROL DE CAJA", "0", "Si el sistema utiliza múltiples cajas, lo cual le permite hacer apertura y cierre. =0, no se maneja caja", ClsEnumerados.Acceso.TOTAL, "VENTA")
        End Get
    End Property
    ''' <summary>
    ''' Decimal seconds; a value of 0 keeps the message open.
    ''' </summary>
    Public Shared ReadOnly Property Param_SEGUNDOS_MENSAJE_VENTA_AGIL As Decimal
        Get
            Dim ss As Decimal
            Dim aux As String = parametro.GetValor("SEGUNDOS MENSAJE VENTA AGIL", "1.5", "Cantidad de segundos que se muestra el mensaje de Éxito en la pantalla de Venta Ágil. Si es cero, no se cierra automáticamente (debe cerrarla el usuario).", ClsEnumerados.Acceso.ALTO, "VENTA")
            ' Dots are turned into commas before IsNumeric and the implicit conversion, so this
            ' relies on the current culture using a comma as the decimal mark. There "1.5" becomes
            ' "1,5" and yields 1.5, while unreadable text leaves ss at 0.
            aux = aux.Replace(".", ",")
            If IsNumeric(aux) Then
                ss = aux
            End If

            Return ss
        End Get
    End Property
    ''' <summary>
    ''' Same dot-to-comma handling. Under a comma-decimal culture the default "0.03" becomes 0.03,
    ''' and unreadable text gives 0.
    ''' </summary>
    Public Shared ReadOnly Property Param_TOLERANCIA_AJUSTE_CONTABLE As Decimal
        Get
            Dim ss As Decimal
            Dim aux As String = parametro.GetValor("TOLERANCIA AJUSTE CONTABLE", "0.03", "Margen de tolerancia aceptada como diferencia en un asiento contable. Se registrará una ajuste por el valor.", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            aux = aux.Replace(".", ",")
            If IsNumeric(aux) Then
                ss = aux
            End If

            Return ss
        End Get
    End Property
    ''' <summary>
    ''' Same dot-to-comma handling. The default "1" gives 1, and unreadable text gives 0, which lets
    ''' every amount through.
    ''' </summary>
    Public Shared ReadOnly Property Param_IMPORTE_MINIMO_REPORTE_DEUDA As Decimal
        Get
            Dim ss As Decimal
            Dim aux As String = parametro.GetValor("IMPORTE MINIMO REPORTE DEUDA", "1", "Importe mínimo para mostrar en Cuentas a Pagar")
            aux = aux.Replace(".", ",")
            If IsNumeric(aux) Then
                ss = aux
            End If

            Return ss
        End Get
    End Property


    Public Shared ReadOnly Property Param_NOMBRE_PROPIEDAD_VARIACION_PRODUCTO As String
        Get
            ' Name of the product property that marks variations, returned as stored under module
            ' VENTA WEB.
            Return parametro.GetValor("PROPIEDAD VARIACION PRODUCTO", "VARIACION", "Nombre de la propiedad que permite identificar el tipo de variación del producto (PESO / TALLE / COLOR). Ej: VARIACION.", ClsEnumerados.Acceso.TOTAL, "VENTA WEB")
        End Get
    End Property
    Public Shared ReadOnly Property Param_SLACK_WEBHOOK As String
        Get
            ' Returned as stored under access level TOTAL; no check is made here.
            Return parametro.GetValor("SLACK WEBHOOK", "YOUR_SLACK_WEBHOOK_URL", "Webhook de slack para publicar en el canal del proyecto. Ver https://api.slack.com/apps/YOUR_SLACK_APP_ID/incoming-webhooks?success=1", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property
    Public Shared ReadOnly Property Param_SLACK_TOKEN As String
        Get
            ' Returned as stored under access level TOTAL.
            Return parametro.GetValor("SLACK TOKEN", "YOUR_SLACK_TOKEN", "Token para consumir api REST de Slack. https://api.slack.com/apps/YOUR_SLACK_APP_ID/oauth?", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property
    Public Shared ReadOnly Property Param_SLACK_URL_BASE As String
        Get
            ' Base address of Slack's REST API. The post and upload method names come from
            ' separate readers and are not joined here.
            Return parametro.GetValor("SLACK_URL_SERVICE_POSTMESSAGE", "https://slack.com/api/", "API REST publicar mensajes https://api.slack.com/methods/chat.postMessage", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property
    Public Shared ReadOnly Property Param_URL_PERSONA_SERVICE_A5 As String
        Get
            ' The default is a service name rather than a full address; it is returned as stored.
            Return parametro.GetValor("URL PERSONA SERVICE A5", "ws_sr_constancia_inscripcion", "URL del servicio para solicitar la constancia de inscripcion de Afip")
        End Get
    End Property
    Public Shared ReadOnly Property Param_SLACK_SERVICE_POSTMESSAGE As String
        Get
            ' Method name only, meant to follow Param_SLACK_URL_BASE.
            Return parametro.GetValor("SLACK_SERVICE_POSTMESSAGE", "chat.postMessage", "API REST publicar mensajes https://api.slack.com/methods/chat.postMessage", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property
    Public Shared ReadOnly Property Param_SLACK_SERVICE_FILEUPLOAD As String
        Get
            ' Method name only, meant to follow Param_SLACK_URL_BASE.
            Return parametro.GetValor("SLACK_SERVICE_FILEUPLOAD", "files.upload", "API REST subir archivos https://api.slack.com/methods/files.upload", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property
    Public Shared ReadOnly Property Param_SLACK_CHANNEL_NAME As String
        Get
            ' Channel name returned as stored.
            Return parametro.GetValor("SLACK_CHANNEL_NAME", "distribuidora_belvitix", "Nombre del canal en slack", ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property
    Public Shared ReadOnly Property Param_AGREGAR_DETALLE_OBSERVACION_RECIBOS As String
        Get
            ' Raw "0" or "1" text, default "1".
            Return parametro.GetValor("AGREGAR DETALLE OBSERVACION RECIBOS", "1", "1=Se guarda el detalle de las líneas del Recibo en Observaciones. 0=No se guarda el detalle de las líneas del Recibo en Observaciones.")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_COSTOS_TRABAJOS As String
        Get
            ' Raw "0" or "1" text, default "0".
            Return parametro.GetValor("USA COSTOS TRABAJOS", "0", "1=El sistema utiliza costos para los trabajos. 0=No utiliza costos, sólo precios.")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_REMITOS_INTERNOS As String
        Get
            ' Uses the overload that takes the session branch id and also an access level and
            ' module. It needs a session branch, and the raw text "1" is the default.
            Return parametro.GetValor("USA REMITOS INTERNOS", "1", "1=Si el sistema utiliza Remitos Internos entre sucursales. 0=No utiliza.", ClsVariablesSesion.Instancia.Sucursal.id, ClsEnumerados.Acceso.TOTAL, "SISTEMA")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MUESTRA_INTERESES_EN_TOTALES As Boolean
        Get
            ' Default "1", so totals include interest unless configured otherwise.
            Return "1" = parametro.GetValor("MUESTRA INTERESES EN TOTALES", "1", "1=El sistema muestra los totales con intereses incluidos. 0=Se muestran los totales sin intereses.")
        End Get
    End Property

    Public Shared ReadOnly Property Param_LEYENDA_PIE_RECIBO() As String
        Get
            ' The footer legend readers from here on pass acceso and modulo by name and return the
            ' text unchanged.
            Return parametro.GetValor("LEYENDA PIE RECIBO", "", "Leyenda para mostrar al pie del comprobante del Recibo.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES|VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_LEYENDA_PIE_PEDIDO() As String
        Get
            ' Order footer legend, returned unchanged.
            Return parametro.GetValor("LEYENDA PIE PEDIDO", "", "Leyenda para mostrar al pie del comprobante del Pedido.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES|VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_TITULO_COLUMNA_DESCRIPCION_FE() As String
        Get
            ' Returned unchanged. A blank value leaves the report column title as it is.
            Return parametro.GetValor("TITULO COLUMNA DESCRIPCION FE", "",
                                      "Título de la columna descripción (Producto/Servicio) del Reporte FE. Si no tiene un valor configurado, se deja como está.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES|VENTA")
        End Get
    End Property

    Public Shared ReadOnly Property Param_LEYENDA_PIE_LISTA_PRECIOS() As String
        Get
            ' Module REPORTES only, unlike the other legends that add VENTA.
            Return parametro.GetValor("LEYENDA PIE LISTA PRECIOS", "", "Leyenda para mostrar al pie del Reporte Lista Precios.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES")
        End Get
    End Property

    Public Shared ReadOnly Property Param_INFO_HORARIOS_PEDIDO() As String
        Get
            ' Returned unchanged under REPORTES|VENTA.
            Return parametro.GetValor("INFO HORARIOS PEDIDO", "", "Leyenda para mostrar al pie del comprobante del Pedido.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES|VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_LEYENDA_VENCIMIENTO_FACTURA() As String
        Get
            ' Returned unchanged under REPORTES|VENTA.
            Return parametro.GetValor("LEYENDA VENCIMIENTO FACTURA", "", "Leyenda para mostrar al pie del comprobante de la factura.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES|VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_LEYENDA_FACTURA_CTA_CTE() As String
        Get
            ' Printed only for current-account invoices; returned unchanged.
            Return parametro.GetValor("LEYENDA FACTURA CTA CTE", "", "Leyenda que se muestra al pie del comprobante, solo para las facturas en CTA CTE.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES|VENTA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_VER_DETALLE_PRODCUTO() As String
        Get
            ' Raw "0" or "1" text; the key reads "PRODUCTO" even though the property name is
            ' spelled differently.
            Return parametro.GetValor("VER DETALLE PRODUCTO", "0", "1=Si muestra el campo detalle de un producto en la pantalla de productos en stock. 0=No muestra el campo detalle de un producto.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_VER_OBSERVACION_ADM_FACTURAS_COMPRA() As String
        Get
            ' Raw "0" or "1" text with access level TOTAL.
            Return parametro.GetValor("VER OBSERVACION ADM FACTURAS COMPRA", "0", "1=Se muestra la columna Observaciones de la FC en la pantalla FrmFacturasCompra. 0=No muestra la columna Observaciones.",
                                      acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_DIAS_LIMITE_PARA_COMPROBANTE_CLIENTE() As String
        Get
            ' The default is built with CStr(0). The day count is returned as text, so callers
            ' convert it themselves.
            Return parametro.GetValor("DIAS LIMITE PARA COMPROBANTE CLIENTE", CStr(0), "Cantidad de días hacia atrás que se permite cargar una factura o recibo del cliente")
        End Get
    End Property
    Public Shared ReadOnly Property Param_AGREGAR_PEDIDO_DESCARGA_HR As Boolean
        Get
            ' Exact "1" shows the add-orders button during route-sheet unloading.
            Return "1" = parametro.GetValor("AGREGAR PEDIDO DESCARGA HR", "0", "1=Se muestra el botón AGREGAR PEDIDOS desde la Descarga de la HR. 0=Se oculta el botón de AGREGAR PEDIDOS desde la Descarga de la HR")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CONCILIAR_FACTURA_HR As Boolean
        Get
            ' Applies only to payment methods configured with conciliar_en_hr; exact "1" match.
            Return "1" = parametro.GetValor("CONCILIAR FACTURA HR", "0", "Conciliar una factura en la etapa de Descarga de la HR cuando su forma de pago tiene configurado el adicional conciliar_en_hr")
        End Get
    End Property
    Public Shared ReadOnly Property Param_ATAJO_NUEVA_BUSQUEDA As String
        Get
            ' Key combination returned as text such as "F2" or "ALT+M+O". The "+"-separated parts
            ' are not parsed here.
            Return parametro.GetValor("ATAJO NUEVA BUSQUEDA", "F2", "Combinación de teclas para la función: NUEVA BUSQUEDA (para la pantalla de consular stock). Se separan con ""+"" y puede contener ALT, ENTER, SHIFT, CTRL. Ej: ALT+M+O",
                                      ClsEnumerados.Acceso.ALTO, "ATAJOS DE TECLADO")
        End Get
    End Property
    Public Shared ReadOnly Property Param_LISTA_RELACIONES As String
        Get
            ' Returned unchanged. A blank value leaves callers to show the generic relations.
            Return parametro.GetValor("LISTA RELACIONES", "",
                                      "Lista de relaciones (vínculos) entre entidades. Cada proyecto puede configurar su propia lista. Si la misma no se configura, se muestran las relaciones genéricas.",
                                      ClsEnumerados.Acceso.ALTO)
        End Get
    End Property
    Public Shared ReadOnly Property Param_ATAJO_COPIAR_INFO_PROD_SELECCIONADOS As String
        Get
            ' Shortcut text, default "F6", returned unparsed.
            Return parametro.GetValor("ATAJO COPIAR INFO PROD SELECCIONADO", "F6", "Combinación de teclas para la función: COPIAR INFO. PROD. SELECCIONADOS  (para la pantalla de consular stock, copia: cód., descripción, marca y precio del prod.). Se separan con ""+"" y puede contener ALT, ENTER, SHIFT, CTRL. Ej: ALT+M+O", ClsEnumerados.Acceso.ALTO, "ATAJOS DE TECLADO")
        End Get
    End Property
    Public Shared ReadOnly Property Param_ATAJO_ORDENAR_POR_COLUMNA As String
        Get
            ' Shortcut text, default "F4". The column it sorts by comes from
            ' Param_COLUMNA_A_ORDENAR_EN_ATAJO_RAPIDO.
            Return parametro.GetValor("ATAJO ORDENAR POR COLUMNA", "F4", "Combinación de teclas para la función: ORDENAR POR COLUMNA EN LA PANTALLA DE CONSULTAR STOCK. Se separan con ""+"" y puede contener ALT, ENTER, SHIFT, CTRL. Ej: ALT+M+O", ClsEnumerados.Acceso.ALTO, "ATAJOS DE TECLADO")
        End Get
    End Property
    Public Shared ReadOnly Property Param_COLUMNA_A_ORDENAR_EN_ATAJO_RAPIDO As String
        Get
            ' Grid column name returned as stored; whether the column exists is not checked here.
            Return parametro.GetValor("COLUMNA A ORDENAR EN ATAJO RAPIDO", "# Disponible", "Nombre de la columna por la cual se ordenara la grilla al utilizar el ATAJO ORDENAR POR COLUMNA en la pantalla de Consultar Stock", ClsEnumerados.Acceso.ALTO, "ATAJOS DE TECLADO")
        End Get
    End Property
    Public Shared ReadOnly Property Param_FORMATO_FECHA_VTO_FACTURA As String
        Get
            ' .NET custom date format string returned as stored. An invalid pattern is not
            ' detected here.
            Return parametro.GetValor("FORMATO FECHA VTO FACTURA", "dd-MM-yyyy", "Formato de la Fecha de Vto de una Factura que se mostrará en, por ejemplo, el Estado de Cuenta. Ejemplo: MMM-yy o MMMM-yyyy")
        End Get
    End Property
    Public Shared ReadOnly Property Param_FORMA_PAGO_DEFECTO_NOTA_CREDITO As Integer
        Get
            ' Uses the session branch id in the lookup. Numeric text such as "3" is converted to 3
            ' on return, and anything else gives 0.
            Dim valor = parametro.GetValor("FORMA PAGO DEFECTO NOTA CREDITO", "0", "Forma de Pago que se carga por defecto al generar una Nota de Crédito (siempre que los pagos no sean CTA CTE) Si no tiene valor configurado se carga Crédito a Favor", ClsVariablesSesion.Instancia.Sucursal.id)
            If IsNumeric(valor) Then Return valor
            Return 0

        End Get
    End Property
    Public Shared ReadOnly Property Param_IMPORTAR_PRODUCTO_MARCA_DEFECTO As Integer
        Get
            ' Brand id for auto-created products; non-numeric text gives 0.
            Dim valor = parametro.GetValor("IMPORTAR PRODUCTO MARCA POR DEFECTO", "0", "Marca que se carga por defecto al Crearse Automaticamente un Nuevo Producto")
            If IsNumeric(valor) Then Return valor
            Return 0

        End Get
    End Property
    Public Shared ReadOnly Property Param_IMPORTAR_PRODUCTO_RUBRO_DEFECTO As Integer
        Get
            ' Category id for auto-created products; non-numeric text gives 0.
            Dim valor = parametro.GetValor("IMPORTAR PRODUCTO RUBRO POR DEFECTO", "0", "Rubro que se carga por defecto al Crearse Automaticamente un Nuevo Producto")
            If IsNumeric(valor) Then Return valor
            Return 0

        End Get
    End Property
    Public Shared ReadOnly Property Param_TOLERANCIA_ESTADIA_RESERVA As Integer
        Get
            ' Minutes of tolerance, default 15; non-numeric text gives 0, meaning no tolerance.
            Dim valor = parametro.GetValor("TOLERANCIA ESTADIA RESERVA", "15", "Tolerancia en minutos para registrar la salida de una reserva. Se utiliza en el reporte Control Reservas para verificar las diferencias de horas de salida y facturadas")
            If IsNumeric(valor) Then Return valor
            Return 0

        End Get
    End Property
    Public Shared ReadOnly Property Param_TOLERANCIA_CANCELACION_RESERVA As Integer
        Get
            ' Minutes allowed to cancel after check-in, default 15; non-numeric text gives 0.
            Dim valor = parametro.GetValor("TOLERANCIA CANCELACION RESERVA", "15", "Tolerancia en minutos para cancelar la reserva luego de realizar el check-in sin autorización.")
            If IsNumeric(valor) Then Return valor
            Return 0

        End Get
    End Property
    Public Shared ReadOnly Property Param_DEUDA_MINIMA_PUNITORIOS As Decimal
        Get
            Dim ss As Decimal
            ' Minimum debt for penalty interest, default "0".
            Dim aux As String = parametro.GetValor("DEUDA MINIMA PUNITORIOS", "0", "Indica el importe mímimo de la deuda del cliente por el cual se le generaran intereses punitorios.", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            ' Same dot-to-comma handling as the other Decimal readers, relying on a comma-decimal
            ' culture.
            aux = aux.Replace(".", ",")
            If IsNumeric(aux) Then
                ss = aux
            End If

            Return ss
        End Get
    End Property
    Public Shared ReadOnly Property Param_DIAS_LIMITE_DEVENGAMIENTO_PUNITORIOS As Integer
        Get
            ' Minimum days between penalty debit notes, default 30; non-numeric text gives 0.
            Dim valor = parametro.GetValor("DIAS LIMITE DEVENGAMIENTO PUNITORIOS", "30", "Indica en el proceso de devengaminto de punitorios el minino de dias que debe trascurrir para generarle otra Nota de Debito al cliente.", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            If IsNumeric(valor) Then Return valor
            Return 0

        End Get
    End Property
    Public Shared ReadOnly Property Param_SUCURSAL_PROCESOS_AUTOMATICOS As Integer
        Get
            ' Branch id used by automatic processes; non-numeric text gives 0.
            Dim valor = parametro.GetValor("SUCURSAL PROCESOS AUTOMATICOS", "0", "Id de sucursal utilizada para los Procesos Automáticos", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            If IsNumeric(valor) Then Return valor
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_USUARIO_ID_ZENTANIX As Integer
        Get
            ' User id, default 1; non-numeric text gives 0.
            Dim valor = parametro.GetValor("USUARIO ID ZENTANIX", "1", "Id del usuario Zentanix", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            If IsNumeric(valor) Then Return valor
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_ID_CUENTA_MOVIMIENTO_CAJA As Integer
        Get
            ' Account id for cash movements; non-numeric text gives 0.
            Dim _id_cta As String = parametro.GetValor("ID CUENTA MOVIMIENTO CAJA", "", "Id de la cuenta referenciada al MOVIMIENTO DE CAJA desde Registrar Ingreso/Egreso de efectivo", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            If IsNumeric(_id_cta) Then Return _id_cta
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_ID_SUCURSAL_VNL As Integer
        Get
            ' Branch id read without access level or module; non-numeric text gives 0.
            Dim _id_Vnl As String = parametro.GetValor("ID SUCURSAL VNL", "", "Id de la Sucursal VNL")
            If IsNumeric(_id_Vnl) Then Return _id_Vnl
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_ID_FORMA_PAGO_INCOBRABLE As Integer
        Get
            ' Payment-method id used to cancel debt without touching cash; non-numeric text gives
            ' 0.
            Dim _id_forma_pago As String = parametro.GetValor("ID FORMA PAGO INCOBRABLE", "", "Id de la forma de pago 'Incobrable' (cuenta de gasto, planilla_caja='NO') con la que se cancela la deuda al dar de baja un cliente o finalizar un contrato con deuda, sin impactar caja.", ClsEnumerados.Acceso.ALTO, "COBRANZA")
            If IsNumeric(_id_forma_pago) Then Return _id_forma_pago
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_AVISO_VENCIMIENTO_FACTURA As Integer
        Get
            ' Notice days, default 3; non-numeric text gives 0.
            Dim _aviso_dias As String = parametro.GetValor("AVISO VENCIMIENTO FACTURA", "3", "Indica la cantidad de días con anticipación que se desea notificar al cliente sobre el vencimiento de su factura.", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            If IsNumeric(_aviso_dias) Then Return _aviso_dias
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_STRAIGHT_JOIN_PRODSTK As Boolean
        Get
            Dim _straight_join As String = parametro.GetValor("USA STRAIGHT_JOIN PRODSTK", "0", "Indica si se utiliza el STRAIGHT_JOIN directo en la consulta de productos en stock.", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            ' Numeric text is converted with CInt and compared with 1, so "1" and "1.0" give True
            ' while "2" gives False.
            If IsNumeric(_straight_join) Then Return CInt(_straight_join) = 1
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property Param_DIA_VENCIMIENTO_DEVENGAMIENTO_PUNITORIOS As Integer
        Get
            ' Day of the month, with 0 meaning the process does not run. It is not checked to fall
            ' between 1 and 31.
            Dim _dia_vto_devengamiento As String = parametro.GetValor("DIA VENCIMIENTO DEVENGAMIENTO PUNITORIOS", "0", "Indica el dia del mes que corresponde al vencimiento de los devengamientos de intereses punitorios. Se utiliza para el proceso DE DEVENGAMIENTO_PUNITORIOS, 0 si no se ejecuta el proces", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            If IsNumeric(_dia_vto_devengamiento) Then Return _dia_vto_devengamiento
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_CARACTERES_A_MOSTRAR_DETALLE_PRODUCTO As Integer
        Get
            ' Character limit for the product detail, where 0 shows the whole detail; non-numeric
            ' text gives 0.
            Dim _caracteres As String = parametro.GetValor("CARACTERES A MOSTRAR DETALLE PRODUCTO", "0", "Indica la cantidad de caracteres a mostrar del detalle del producto. Si el mismo es 0, se muestra todo el detalle.")
            If IsNumeric(_caracteres) Then Return _caracteres
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Declared As String while returning Booleans, so callers receive the text "True" or "False".
    ''' Only the exact text "1" gives "True".
    ''' </summary>
    Public Shared ReadOnly Property Param_DevengaInteresAutomatico As String
        Get
            Dim _devenga As String = parametro.GetValor("DEVENGAMIENTO INTERES PUNITORIO", "0", "0=no,1=Si, sugiere generar una ND por los intereses punitorios en la cobranza", ClsEnumerados.Acceso.ALTO)
            If IsNumeric(_devenga) Then
                If _devenga = "1" Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property Param_ADVERTENCIA_EDADES As String
        Get
            ' Raw text list of ages; not split here.
            Return parametro.GetValor("ADVERTENCIA EDADES", "", "Lista de edades de clientes que se debe advertir en caso que el mismo tenga un contrato activo")
        End Get
    End Property

    ''' <summary>
    ''' Splits a comma-separated list into an array. If the stored text is blank, lista is never
    ''' assigned and the property returns Nothing, so callers must check for it. Items are not
    ''' trimmed: "EFECTIVO, TARJETA" gives "EFECTIVO" and " TARJETA" with a leading space.
    ''' </summary>
    Public Shared ReadOnly Property Param_FORMA_PAGO_LEYENDA_PROMOCIONES As String()
        Get
            Dim lista() As String
            Dim valor As String = parametro.GetValor("FORMA PAGO LEYENDA PROMOCIONES", "", "Tipo de Forma de Pago, separadas por coma, que se usan para saber si se muestran las leyendas de bonificaciones y promociones en reporte Presupuesto de Nortario")
            If valor.Trim().Length() > 0 Then
                lista = valor.Split(",")
            End If

            Return lista
        End Get
    End Property

    Public Shared ReadOnly Property Param_LOGO_REPORTES_SIN_BORDE As Boolean
        Get
            ' Exact "1" match; modulo and acceso are passed by name in reverse order.
            Return "1" = parametro.GetValor("LOGO REPORTES SIN BORDE", "0", "1=Se quita el borde a los logos de los reportes. 0=Los logos salen con borde como siempre.", modulo:="REPORTES", acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_OCULTAR_FECHA_IMPRESION_PRESUPUESTO As Boolean
        Get
            ' Exact "1" hides the print date on budget vouchers.
            Return "1" = parametro.GetValor("OCULTAR FECHA IMPRESION PRESUPUESTO", "0", "1=Se oculta la fecha de impresion del comprobante de presupuesto. 0=Se muestra la fecha de impresion del comprobante presupuesto.", modulo:="REPORTES", acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property


    Public Shared ReadOnly Property Param_OCULTAR_FECHA_IMPRESION_FACTURA As Boolean
        Get
            ' Exact "1" hides the print date on test invoices.
            Return "1" = parametro.GetValor("OCULTAR FECHA IMPRESION FACTURA", "0", "1=Se oculta la fecha de impresion del comprobante de la factura prueba. 0=Se muestra la fecha de impresion del comprobante de la factura prueba.", modulo:="REPORTES", acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_MOSTRAR_PROVINCIA_PAIS_EN_REPORTES As Boolean
        Get
            ' Exact "1" prints the branch's province and country on reports.
            Return "1" = parametro.GetValor("MOSTRAR PROVINCIA Y PAIS EN REPORTES", "0", "1=Se muestra la Provincia y el Pais de la Sucursal en los reportes. 0=No se muestra la provincia y el pais.", modulo:="REPORTES", acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_LIMITE_ENVIO_MAILS_POR_HORA As Integer
        Get
            ' Returned straight into an Integer, default 500; non-numeric text raises
            ' InvalidCastException.
            Return parametro.GetValor("LIMITE ENVIO DE MAILS POR HORA", "500", "Cantidad maxima de emails que se pueden enviar por hora.", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="VENTA")
        End Get
    End Property

    Public Shared ReadOnly Property Param_ORDEN_DEFECTO_COMPROBANTES_EN_HOJA_RUTA As String
        Get
            ' Raw text expected to be one of two sort keys; not validated here.
            Return parametro.GetValor("ORDEN DEFECTO COMPROBANTES EN HOJA RUTA", "NRO FACTURA", "Valor por defecto por lo que los comprobantes se ordenan en la carga de una hoja de ruta. Los valores posibles son: NRO FACTURA o FECHA ENTREGA", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="HOJA DE RUTA")
        End Get
    End Property

    Public Shared ReadOnly Property Param_CARACTER_OCULTA_OBSERVACIONES As String
        Get
            ' The default is a two-character marker, returned unchanged.
            Return parametro.GetValor("CARACTER OCULTA OBSERVACIONES", "{}", "Caracter especial que se usará para ocultar observaciones que no se quiere que salga impreso en el reporte, por ejemplo del Remito de Cliente")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PINTAR_PRODUCTOS_EN_STOCK As Boolean
        Get
            ' Trimmed and upper-cased before comparison, so " si " gives True, unlike the plain
            ' "SI" checks elsewhere.
            Return "SI" = parametro.GetValor("PINTAR PRODUCTOS EN STOCK", "NO", "SI: para que en la ventana de consultar stock, resaltar aquellos productos que tengan stock disponible.", acceso:=ClsEnumerados.Acceso.ALTO).Trim.ToUpper
        End Get
    End Property

    Public Shared ReadOnly Property Param_FILTRAR_POR_PROVINCIA_LIBRO_IVA_VENTA As Boolean
        Get
            ' Exact "1" enables the province filter in the sales VAT book.
            Return "1" = parametro.GetValor("FILTRAR POR PROVINCIA LIBRO IVA VENTA", "0", "1=En el reporte le Libro Iva - Venta se podra filtrar por la provincia a la que pertenecen los clientes. 0=No se filtra por provincia.", modulo:="REPORTES", acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_FORMA_CALCULO_STOCK_FALTANTE As Integer
        Get
            ' Expected to be 0 or 1. Other numbers pass through unchanged, and non-numeric text
            ' gives 0.
            Dim valor As String = parametro.GetValor("FORMA CALCULO STOCK FALTANTE", "0", "0=Se tiene en cuenta el STOCK MÍNINO para el calculo del stock faltante en el reporte de Listado de Stock Mínimo. 1=Se tiene el cuenta el STOCK MÁXIMO para el calculo del stock faltante", modulo:="REPORTES", acceso:=ClsEnumerados.Acceso.TOTAL)

            If IsNumeric(valor) Then Return CInt(valor)

            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_URL_API_TIENDA_NUBE As String
        Get
            ' Base API address returned as stored under module TIENDA NUBE.
            Return parametro.GetValor("URL API TIENDA NUBE", "https://api.tiendanube.com/v1", "URL de la API de Tienda Nube", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA NUBE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_TIENDA_NUBE As Boolean
        Get
            ' Exact "1" enables the Tienda Nube integration.
            Return "1" = parametro.GetValor("USA TIENDA NUBE", "0", "1=La empresa cuenta con una pagina en TIENDA NUBE. 0=No utiliza TIENDA NUBE ", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA NUBE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_STORE_ID_TIENDA_NUBE As String
        Get
            ' Returned as stored; the lookup key is the bare "STORE ID".
            Return parametro.GetValor("STORE ID", "YOUR_STORE_ID", "Store ID de pagina web de Tienda Nube", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA NUBE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_TOKEN_TIENDA_NUBE As String
        Get
            ' Returned as stored under access level ALTO.
            Return parametro.GetValor("TOKEN TIENDA NUBE", "YOUR_TIENDA_NUBE_TOKEN", "Access Token para utilizar la API de Tienda Nube", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA NUBE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_FECHA_ULTIMA_SINCRONIZACION_TIENDA_NUBE As String
        Get
            ' Timestamp kept as text. Parsing it into a DateTime is left to callers.
            Return parametro.GetValor("FECHA ULTIMA SINCRONIZACION TIENDA NUBE", "1990-01-01 01:00:00", "Fecha de la ultima vez que se sincronizaron los productos con la web de Tienda Nube. Con el formato yyyy-MM-dd HH:mm:ss", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA NUBE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_CATEGORIA_CLIENTE_TIENDA_NUBE As Integer
        Get
            ' Customer category id used for wholesale discounts; non-numeric text gives 0.
            Dim valor = parametro.GetValor("CATEGORIA CLIENTE TIENDA NUBE", "0", "ID de la categoria del cliente para obtener el porcentaje de descuento a aplicarle al precio de venta de producto (Solo si usa precio MAYORISTA)", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA NUBE")

            If IsNumeric(valor) Then Return CInt(valor)

            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_TOKEN_TIENDA_DE_PUNTOS As String
        Get
            ' Returned as stored under module TIENDA DE PUNTOS.
            Return parametro.GetValor("TOKEN TIENDA DE PUNTOS", "", "Access Token para utilizar la API de Tienda de Puntos", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA DE PUNTOS")
        End Get
    End Property

    Public Shared ReadOnly Property Param_URL_API_TIEDA_DE_PUNTOS As String
        Get
            ' When the session's database domain equals one fixed host, the QA address is returned
            ' without reading the parameter. Otherwise the parameter is read with that same
            ' address as its default.
            If ClsVariablesSesion.DbDomain = "203.0.113.15" Then
                Return "https://api-qa.tiendadepuntos.com"
            End If
            Return parametro.GetValor("URL API TIENDA DE PUNTOS", "https://api-qa.tiendadepuntos.com", "URL de la API de Tienda de Puntos", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA DE PUNTOS")
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_TIENDA_DE_PUNTOS As Boolean
        Get
            ' Exact "1" enables the points store integration.
            Return "1" = parametro.GetValor("USA TIENDA DE PUNTOS", "0", "1=Usa la plataforma de tienda de puntos. 0=No utiliza TIENDA DE PUNTOS", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="TIENDA DE PUNTOS")
        End Get
    End Property

    Public Shared ReadOnly Property Param_URL_API_NOTIFICACION_PAGOS As String
        Get
            ' Base address for payment notifications, returned as stored.
            Return parametro.GetValor("URL API NOTIFICACION PAGOS", "https://pagos.example", "URL de la API a la cual se estarán enviando las notificaciones de pago", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="PAGOS ONLINE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MARGEN_DEMORA_RESPUESTA_PAGOS As Integer
        Get
            ' Minutes of slack added to payment searches, default 10; non-numeric text gives 0.
            Dim valor As String = parametro.GetValor("MARGEN DEMORA RESPUESTA PAGOS", "10", "Tiempo en minutos de retraso que tengo en cuenta para la busqueda de los pagos. En ocasiones, por desfasajes de segundos en la fecha suele suceder que no se encuentra un pago recientemente ingresado, por lo que definimos este margen de tiempo para solucionar el inconveniente.", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="PAGOS ONLINE")

            If IsNumeric(valor) Then Return CInt(valor)

            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_REGISTRA_LOG_PAGO_QR_MERCADOPAGO As Boolean
        Get
            ' Exact "1" enables error logging for QR payment checks.
            Dim valor As Boolean = "1" = parametro.GetValor("REGISTRA LOG DE PAGO QR MERCADO PAGO", "0", "1=El sistema registra en la API de pagos los logs de errores al verificar un pago por QR de Mercado Pago. 0=No registra los logs. Sólo activar cuando la API de pagos esté actualizada y exista la tabla de logs.", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="PAGOS ONLINE")
            Return valor
        End Get
    End Property

    Public Shared ReadOnly Property Param_PREFIJO_URL_NOTIFICACION_PAGOS_MERCADOPAGO As String
        Get
            ' Path prefix to append to the notification API address; it is not joined here.
            Return parametro.GetValor("PREFIJO URL NOTIFICACION PAGOS MERCADOPAGO", "/pagos/mercadopago", "Prefijo URL a la cual se estarán enviando las notificaciones del pago realizadas por MERCADOPAGO", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="PAGOS ONLINE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_SPONSOR_ID As String
        Get
            ' Returned as stored under module MERCADOPAGO.
            Return parametro.GetValor("MP_SPONSOR_ID", "YOUR_MP_SPONSOR_ID", "USER_ID de la cuenta de Mercado Pago del sistema integrador", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_CLIENT_ID As String
        Get
            ' Returned as stored under module MERCADOPAGO.
            Return parametro.GetValor("MP_CLIENT_ID", "YOUR_MP_CLIENT_ID", "Client ID de la integracion de Mercado Pago", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_CLIENT_SECRET As String
        Get
            ' Returned as stored under module MERCADOPAGO.
            Return parametro.GetValor("MP_CLIENT_SECRET", "YOUR_MP_CLIENT_SECRET", "Client Secret de la integracion de Mercado Pago", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_USER_ID As String
        Get
            ' Returned as stored under module MERCADOPAGO.
            Return parametro.GetValor("MP_USER_ID", "", "Usuario de mercado pago para la integracion de pagos con QR", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_USER_KEY As String
        Get
            ' Returned as stored; used together with the refresh key and its renewal date.
            Return parametro.GetValor("MP_USER_KEY", "", "Access Token de la cuenta de Mercadopago para la integracion de pagos con QR", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_USER_REFRESH_KEY As String
        Get
            ' Returned as stored under module MERCADOPAGO.
            Return parametro.GetValor("MP_USER_REFRESH_KEY", "", "Refresh Token de la cuenta de Mercadopago para la integracion de pagos con QR", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_EXPIRACION_USER_KEY As Integer
        Get
            ' Days before renewal, default 120; numeric text goes through CInt and anything else
            ' gives 0.
            Dim _exp As String = parametro.GetValor("MP_EXPIRACION_USER_KEY", "120", "Cantidad limite de dias que deben pasar para la renovacion del access token", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
            If IsNumeric(_exp) Then Return CInt(_exp)
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_FECHA_RENOVACION_USER_KEY As String
        Get
            ' Last renewal timestamp kept as text in the stated format. Comparing it with
            ' Param_MP_EXPIRACION_USER_KEY is left to callers.
            Return parametro.GetValor("MP_FECHA_RENOVACION_USER_KEY", "", "Registra la fecha de la ultima vez que se renovo el Access Token. Formato yyyy-MM-dd HH:mm:ss", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_AUTH_CODE As String
        Get
            ' Returned as stored under module MERCADOPAGO.
            Return parametro.GetValor("MP_AUTH_CODE", "", "Codigo de autorizacion del usuario de MercadoPago", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MP_URL_REDIRECT As String
        Get
            ' Redirect address returned as stored.
            Return parametro.GetValor("MP_URL_REDIRECT", "https://pagos.example/pagos/mercadopago/rc", "URL que se utiliza para recibir el codigo necesario para generar el token", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="MERCADOPAGO")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PREFIJO_URL_NOTIFICACION_PAGOS_PAGOTIC As String
        Get
            ' Path prefix for PAGOTIC notifications, read at access level TOTAL rather than ALTO.
            Return parametro.GetValor("PREFIJO URL NOTIFICACION PAGOS PAGOTIC", "/pagos/paypertic", "Prefijo URL a la cual se estarán enviando las notificaciones del pago realizadas por PAGOTIC", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="PAGOTIC")
        End Get
    End Property

    Public Shared ReadOnly Property Param_TOKEN_API_NOTIFICACION_PAGOS As String
        Get
            ' Returned as stored under module PAGOS ONLINE.
            Return parametro.GetValor("TOKEN API NOTIFICACION PAGOS", "YOUR_PAYMENTS_API_TOKEN", "Token para la api de notificación de pagos.", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="PAGOS ONLINE")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PAGOTIC_CLIENT_ID As String
        Get
            ' Returned as stored under module PAGOTIC.
            Return parametro.GetValor("PAGOTIC_CLIENT_ID", "", "Cliente ID de Pagotic.", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="PAGOTIC")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PAGOTIC_CLIENT_SECRET As String
        Get
            ' Returned as stored under module PAGOTIC.
            Return parametro.GetValor("PAGOTIC_CLIENT_SECRET", "", "Client Secret Pagotic", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="PAGOTIC")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PAGOTIC_USER As String
        Get
            ' Returned as stored under module PAGOTIC.
            Return parametro.GetValor("PAGOTIC_USER", "", "User Pagotic", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="PAGOTIC")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PAGOTIC_CLAVE As String
        Get
            ' Returned as stored under module PAGOTIC.
            Return parametro.GetValor("PAGOTIC_CLAVE", "", "Clave Pagotic", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="PAGOTIC")
        End Get
    End Property

    Public Shared ReadOnly Property Param_PAGOTIC_COLECTOR_ID As String
        Get
            ' Returned as stored under module PAGOTIC.
            Return parametro.GetValor("PAGOTIC_COLECTOR_ID", "", "Colector ID Pagotic", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="PAGOTIC")
        End Get
    End Property

    Public Shared ReadOnly Property Param_CLIENT_ID_AUTH_GMAIL As String
        Get
            ' The lookup key is matched exactly as written, so changing its spelling would read a
            ' different parameter.
            Return parametro.GetValor("CLIEN ID AUTH GMAIL", "YOUR_GOOGLE_CLIENT_ID", "Client Id de la API para el envio de correos desde una cuenta de google", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="AUTH GMAIL")
        End Get
    End Property

    Public Shared ReadOnly Property Param_CLIENT_SECRET_AUTH_GMAIL As String
        Get
            ' Same exact-key rule as the client id above.
            Return parametro.GetValor("CLIEN SECRET AUTH GMAIL", "YOUR_GOOGLE_CLIENT_SECRET", "Client Secret de la API para el envio de correos desde una cuenta de google", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="AUTH GMAIL")
        End Get
    End Property

    Public Shared ReadOnly Property Param_MOSTRAR_FECHA_COMPROMISO_EN_OT As Boolean
        Get
            ' Exact "1" prints the commitment date on work orders.
            Return "1" = parametro.GetValor("MOSTRAR FECHA COMPROMISO EN OT", "0", "1=En el reporte de Orden de Trabajo sale impreso la fecha de compromiso. 0=No se muestra la fecha de compromiso en el reporte .", modulo:="REPORTES", acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_USA_HORA_EN_FECHA_COMPROMISO_OT As Boolean
        Get
            ' Exact "1" enables the hour in the commitment date, under module ORDEN DE TRABAJO.
            Return "1" = parametro.GetValor("USA HORA EN FECHA COMPROMISO OT", "0", "1=Se permite cargar y mostrar la hora en la fecha de compromiso de una Orden de Trabajo. 0=No se muestra la hora en la fecha de compromiso.", modulo:="ORDEN DE TRABAJO", acceso:=ClsEnumerados.Acceso.TOTAL)
        End Get
    End Property

    Public Shared ReadOnly Property Param_CONTROLA_SALDO_CLIENTE_ID As Integer
        Get
            ' Here 0 turns the check off and any other number is the customer id to watch;
            ' non-numeric text also gives 0.
            Dim valor As String = parametro.GetValor("CONTROLA SALDO CLIENTE ID", "0", "Si es igual a 0 no se realiza ningun control. Caso contrario es igual al Id del cliente a controlar el saldo.", modulo:="SISTEMA", acceso:=ClsEnumerados.Acceso.TOTAL)

            If IsNumeric(valor) Then Return CInt(valor)

            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_MOSTRAR_CATEGORIA_CLIENTE As Boolean
        Get
            ' Matched against the exact upper-case "SI" with no trimming.
            Return parametro.GetValor("MOSTRAR_CATEGORIA_CLIENTE", "NO", "Indica si muestra categorias para seleccionar al cliente") = "SI"
        End Get
    End Property

    Public Shared ReadOnly Property Param_CANTIDAD_RESULTADOS_BUSCADOR_RAPIDO As Integer
        Get
            ' Result cap for the quick search, default 15; non-numeric text gives 0.
            Dim valor As String = parametro.GetValor("CANTIDAD RESULTADOS BUSCADOR RAPIDO", "15", "Indica el numero maximo de resultados que se pueden mostrar en el buscador rapido. Al superarse esa cantidad se abrira una ventana con todos los resultados encontrados.", modulo:="SISTEMA", acceso:=ClsEnumerados.Acceso.TOTAL)

            If IsNumeric(valor) Then Return CInt(valor)

            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_BUSQUEDA_INICIAL_DESDE_HASTA_RESERVAS_HABITACIONES As Integer
        Get

            ' Uses the session branch id in the lookup. Numeric text is converted to Integer on
            ' return, and anything else gives 0.
            Dim _busq_desde_hasta As String = parametro.GetValor("BUSQUEDA_INICIAL_DESDE_HASTA_RESERVAS_HABITACIONES", "1", "Valor en DIAS para el rango de fecha de busqueda inicial desde-hasta de la pestaña Disponibilidad Habitaciones", ClsVariablesSesion.Instancia.Sucursal.id)
            If IsNumeric(_busq_desde_hasta) Then Return _busq_desde_hasta
            Return 0

        End Get
    End Property
    Public Shared ReadOnly Property Param_MARGEN_OCUPACION_RESERVAS As Decimal
        Get

            Dim _margen As Decimal
            ' Hours of margin, looked up per session branch.
            Dim valor As String = parametro.GetValor("MARGEN OCUPACION RESERVAS", "1", "Margen de ocupación en horas que puede haber entre las reservas", ClsVariablesSesion.Instancia.Sucursal.id)
            ' Unlike the other Decimal readers, there is no dot-to-comma swap here, so "1.5" is
            ' read under the current culture as is.
            If IsNumeric(valor) Then
                _margen = valor
            Else
                _margen = 0
            End If

            Return _margen
        End Get
    End Property
    Public Shared ReadOnly Property Param_URL_API_IA_ZENTANIX As String
        Get
            ' Base API address returned as stored under module API IA.
            Return parametro.GetValor("URL API IA ZENTANIX", "https://api-ia.example", "URL de la API de la IA de Zentanix", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="API IA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_TOKEN_API_IA_ZENTANIX As String
        Get
            ' Returned as stored under module API IA.
            Return parametro.GetValor("TOKEN API IA ZENTANIX", "YOUR_API_IA_TOKEN", "Token para la api ia de Zentanix.", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="API IA")

        End Get
    End Property
    Public Shared ReadOnly Property Param_PREFIJO_URL_IMPORTAR_FACTURA_IA As String
        Get
            ' Path prefix to append to Param_URL_API_IA_ZENTANIX; it is not joined here.
            Return parametro.GetValor("PREFIJO URL IMPORTAR FACTURA IA", "/v1/get_data_fc_compra", "Prefijo URL de la api que se utiliza para importar las facturas de compra con IA", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="API IA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_PREFIJO_URL_SUGERENCIA_CAMPOS_IA As String
        Get
            ' Path prefix to append to the same base address.
            Return parametro.GetValor("PREFIJO URL SUGERENCIA CAMPOS IA", "/v1/get_autocomplete_info", "Prefijo URL de la api que se utiliza para obtener sugerencias para completar campos con IA", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="API IA")
        End Get
    End Property


    Public Shared ReadOnly Property Param_USA_CONTROL_ALEATORIO_STOCK As Boolean
        Get
            ' Exact "1" enables periodic stock checks.
            Return "1" = parametro.GetValor("USA CONTROL ALEATORIO DE STOCK", "0", "1=El sistema realiza controles periodicos de stock de los productos. 0=No se realiza controles de stock de los productos.", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="SISTEMA")
        End Get
    End Property


    Public Shared ReadOnly Property Param_VER_LST_PREFACTURAS_PLANILLA_CAJA As Boolean
        Get
            ' Exact "1" lists pending pre-invoices in the cash sheet.
            Return "1" = parametro.GetValor("VER PREFACTURAS PENDIENTES PLANILLA CAJA", "0", "1=Listamos las prefacturas pendientes en la planilla de caja. 0=No Listamos", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="REPORTES")
        End Get
    End Property
    Public Shared ReadOnly Property Param_DIA_CAMBIO_MES_VENCIMIENTO As Integer
        Get
            ' Day-of-month cut-off. Non-numeric text falls back to 15, the same number as the
            ' lookup default.
            Dim dia_cambio As String = parametro.GetValor("DIA CAMBIO MES VENCIMIENTO", "15", "Día del mes en que se produce un corte o cambio de vencimiento del mes en curso al mes siguiente.")

            If IsNumeric(dia_cambio) Then Return CInt(dia_cambio)

            Return 15
        End Get
    End Property

    Public Shared ReadOnly Property Param_AGRUPAR_X_CUENTAS_COBRANZAS As Boolean
        Get


            Dim agrupar_cobranza As String = parametro.GetValor("AGRUPAR X CUENTAS COBRANZAS", "1", "Indica si las operaciones mostradas en Cuotas Cliente de Recibos ademas se agrupan por cuenta contable", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="COBRANZAS")
            ' The String "1" is compared with CInt of the stored text, so VB compares numbers: "1"
            ' and "01" both give True.
            If (IsNumeric((agrupar_cobranza))) Then
                Return ("1" = CInt(agrupar_cobranza))
            End If
            Return False
        End Get
    End Property
    Public Shared ReadOnly Property Param_ID_SERVICIO_ORDEN_BENEFICIO As Integer
        Get

            ' Service id for benefit orders; non-numeric text gives 0.
            Dim id_servicio_ord_benef As String = parametro.GetValor("ID SERVICIO ORDEN BENEFICIO", "0", "Id del servicio que se tomaran para la confeccion de las ordenes de beneficio")
            If IsNumeric(id_servicio_ord_benef) Then Return CInt(id_servicio_ord_benef)
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Parama_ID_SERVICIO_CUOTA_SOCIAL As Integer
        Get
            ' Service id for social-fee accrual; non-numeric text gives 0.
            Dim id_servicio_cuota_social As String = parametro.GetValor("ID SERVICIO CUOTA SOCIAL", "0", "Id del servicio que se tomaran para el devengamiento de las cuotas sociales")
            If IsNumeric(id_servicio_cuota_social) Then Return CInt(id_servicio_cuota_social)
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_GENERAR_FACTURA_COMISION_PROVEEDOR As Boolean
        Get
            ' Exact "1" enables the commission invoice from the payment order.
            Return parametro.GetValor("GENERAR FACTURA COMISION PROVEEDOR", "0", "Habilita la opción de generar la Factura de Comisión a un proveedor desde la Orden de Pago (ordenes de beneficio). 1=SI, 0=NO") = "1"
        End Get
    End Property
    Public Shared ReadOnly Property Param_ID_SERVICIO_COMISION_ORDEN_BENEFICIO As Integer
        Get
            ' Service id used when invoicing that commission; non-numeric text gives 0.
            Dim id_servicio_ord_benef As String = parametro.GetValor("ID SERVICIO COMISION ORDEN BENEFICIO", "0", "Id del servicio que se utiliza para facturar la comisión de las ordenes de beneficio a los proveedores")
            If IsNumeric(id_servicio_ord_benef) Then Return CInt(id_servicio_ord_benef)
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_ID_CUENTA_COMISION_A_FACTURAR As Integer
        Get
            ' With 0 the income is recorded directly; a non-zero id names the interim account.
            Dim id_cuenta As String = parametro.GetValor("ID CUENTA COMISION A FACTURAR", "0", "Cuenta puente donde la orden de beneficio difiere la comisión hasta facturarla. 0 = se registra el ingreso directo en la orden de beneficio")
            If IsNumeric(id_cuenta) Then Return CInt(id_cuenta)
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_ID_FORMA_PAGO_COMISION_ORDEN_BENEFICIO As Integer
        Get
            ' Payment-method id that cancels the commission invoice; non-numeric text gives 0.
            Dim id_forma_pago As String = parametro.GetValor("ID FORMA PAGO COMISION ORDEN BENEFICIO", "0", "Id de la forma de pago (apunta a la cuenta puente) con la que se cancela la factura de comisión de ordenes de beneficio")
            If IsNumeric(id_forma_pago) Then Return CInt(id_forma_pago)
            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_MAXIMO_CARACTERES_DESCRIPCION_PRODUCTO As Integer
        Get

            ' Character cap for product descriptions, where 0 means no limit. Numeric text is
            ' converted to Integer on return.
            Dim _maximo = parametro.GetValor("MAXIMO CARACTERES DESCRIPCION PRODUCTO", "0", "Indica la cantidad maxima de caracteres que se puede mostrar en la descripcion del producto, por ej., en el reporte de factura. Si el mismo es 0, no hay limite.")
            If IsNumeric(_maximo) Then Return _maximo
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_TIPOS_DE_IMPRESORA_COMANDERA As String
        Get
            ' Upper-cased so that callers can compare it with upper-case printer type names.
            Return parametro.GetValor("TIPOS DE IMPRESORA COMANDERA", "", "Indica el tipo de impresora comandera que utiliza el cliente.").ToUpper
        End Get
    End Property
    Public Shared ReadOnly Property Param_NOMBRE_CARACTER As String
        Get
            ' Display label for customers, returned as stored.
            Return parametro.GetValor("NOMBRE_CARACTER", "Cliente", "Nombre con el cual identificamos a nuestro cliente, por lo general 'cliente'")
        End Get
    End Property

    ''' <summary>
    ''' Category ids as comma-separated text; not split or parsed here.
    ''' </summary>
    Public Shared ReadOnly Property Param_CAT_CLIENTE_IDS_GENERACION_ARCHIVO_BANCO As String
        Get
            Return parametro.GetValor("CAT CLIENTE IDS GENERACION ARCHIVO BANCO", "", "Obtiene las categorias de los clientes ids separados por comas que se utilizan para la generacion de archivos del banco")
        End Get
    End Property

    Public Shared ReadOnly Property Param_NUMERO_COMERCIO_TARJETA_CREDITO_NBCH As String
        Get
            ' The 13-digit length from the description is not enforced here.
            Return parametro.GetValor("NUMERO COMERCIO TARJETA CREDITO NBCH", "YOUR_MERCHANT_NUMBER", "N° de Comercio para Tarjeta de Credito NBCH (13 digitos)")
        End Get
    End Property

    Public Shared ReadOnly Property Param_DENOMINACION_COMERCIO_TARJETA_CREDITO_NBCH As String
        Get
            ' The 20-character limit from the description is not enforced here.
            Return parametro.GetValor("DENOMINACION COMERCIO TARJETA CREDITO NBCH", "DISTRIBUIDORA BELVITIX SRL", "Denominacion del Comercio para Tarjeta de Credito NBCH (max 20 caracteres)")
        End Get
    End Property

    Public Shared ReadOnly Property Param_THINFINITY_USA_IMPRESION_BROWSER As Boolean
        Get

            ' Exact "1" switches to browser-side printing, under access level ALTO and module
            ' SISTEMA.
            Return "1" = parametro.GetValor("THINFINITY USA IMPRESION BROWSER", "0", "0=Usa la impresion nativa de windows, que viene por defecto. 1=Usamos la impresion de thinfinity que muestra un preview del pdf para poder imprimir desde el navegador", ClsEnumerados.Acceso.ALTO, "SISTEMA")
        End Get
    End Property
    Public Shared ReadOnly Property Param_CTA_CREDITO_CABAL As Integer
        Get

            ' Account id. Numeric text is converted to Integer on return, and anything else gives
            ' 0.
            Dim _cta_cabal As String = parametro.GetValor("CTA_CREDITO_CABAL", "", "CUENTA CREDITO CABAL PARA LA RENDICION")
            If IsNumeric(_cta_cabal) Then
                Return _cta_cabal
            End If

            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_CTA_CREDITO_TARJETA_TUYA_NBCH As Integer
        Get

            ' Same conversion as the account above: numeric text becomes the Integer id, anything
            ' else gives 0.
            Dim _cta_tuya As String = parametro.GetValor("CTA_CREDITO_TARJETA_TUYA_NBCH", "", "CUENTA CREDITO TARJETA CREDITO NBCH (TUYA) PARA LA RENDICION")
            If IsNumeric(_cta_tuya) Then
                Return _cta_tuya
            End If

            Return 0
        End Get
    End Property
    Public Shared ReadOnly Property Param_CODIGO_SERVICIO_DD_NBCH As String
        Get


            ' Service code kept as text, default "850", so any leading zeros are kept.
            Dim _codigo_servicio As String = parametro.GetValor("CODIGO SERVICIO DD NBCH", "850", "Codigo del servicio para el archivo DD NBCH (entregado por el banco)")
            Return _codigo_servicio
        End Get
    End Property
    Public Shared ReadOnly Property Param_CTA_CREDITO_NBCH As Integer
        Get

            ' Same conversion as the other account ids: numeric text becomes the Integer id,
            ' anything else gives 0.
            Dim _cta_nubch As String = parametro.GetValor("CTA_CREDITO_NBCH", "", "CUENTA CREDITO BANCO NUEVO BANCO DEL CHACO PARA LA RENDICION")
            If IsNumeric(_cta_nubch) Then
                Return _cta_nubch
            End If

            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property Param_ND_INTERES_MORA_CONCILIADO As String
        Get

            ' Mode code "0", "1" or "2" returned as text; not range-checked.
            Return parametro.GetValor("ND INTERES MORA CONCILIADO", "2", "Modo de conciliación de la Nota de Débito por intereses. 0=Siempre Prueba, 1=Siempre Conciliado, 2=Según operaciones del recibo")

        End Get
    End Property

    Public Shared ReadOnly Property Param_REPORTES_DE_CAJA_POR_HORA As Boolean
        Get

            ' Exact "1" adds time-of-day filtering; the module text lists three modules separated
            ' by commas.
            Return parametro.GetValor("REPORTES DE CAJA POR HORA", "0", "1=Los reportes de caja se pueden filtrar por fecha y hora. 0=Se filtran solo por fecha.", acceso:=ClsEnumerados.Acceso.TOTAL, modulo:="REPORTES,CAJA,VENTAS") = "1"

        End Get
    End Property
    Public Shared ReadOnly Property Param_USA_GIFT_CARD As Boolean
        Get
            ' Exact "1" enables gift cards under access level ALTO.
            Return parametro.GetValor("USA GIFT CARD", "0", "1=El sistema permite emitir y cobrar Gift Cards. 0=La funcionalidad está oculta por completo.", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="VENTA") = "1"
        End Get
    End Property

    Public Shared ReadOnly Property Param_SEGUNDOS_ESPERA_CONEXION_ARCA As Integer
        Get
            ' Seconds to wait before the screen becomes usable, default 5; non-numeric text gives
            ' 0, meaning no wait.
            Dim valor As String = parametro.GetValor("SEGUNDOS ESPERA CONEXION ARCA", "5", "Segundos que la ventana de Venta Ágil espera la respuesta de Arca/AFIP al abrir, antes de mostrarse operativa. Pasado ese tiempo la conexión sigue intentándose en segundo plano.", acceso:=ClsEnumerados.Acceso.ALTO, modulo:="VENTA")
            If IsNumeric(valor) Then Return CInt(valor)
            Return 0
        End Get
    End Property

#End Region

End Class
