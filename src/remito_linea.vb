' Maps one row of the remito_linea table to an object and layers derived values on top of its
' columns. Related entities (Remito, Producto, Producto_Stk, Factura_Linea, deposits, links to
' invoice lines and more) load on first read through the session connection and are cached in
' private fields. Extra per-line values go through an adicional helper, and typed properties wrap
' fixed key names for them. Static FillList… methods run SELECTs and turn rows into objects
' through CargarLista and CargarFila. The grouped loader also fills vGroupConcatIds, which makes
' the pending-quantity properties re-query by every id in the group. Insert, Update and Delete
' hand the object to dbTABLAS.
Imports System.Drawing
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modDatos
Public Class remito_linea

#Region "Adicionales"
    ''' <summary>
    ''' Created with this line as its owner; every getAdicional and setAdicional call below, and
    ''' every typed extra-value property, goes through this one instance.
    ''' </summary>
    Private _adicional As adicional = New adicional(Me)

    ''' <summary>
    ''' vLstMonedasImportes scans these names for keys of the form importe_&lt;id&gt; to learn which
    ''' currencies have an amount.
    ''' </summary>
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales
    End Function
    ''' <summary>
    ''' The value comes back as text, so the typed wrappers below compare it with "1" or test it
    ''' with IsNumeric before converting.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    ''' <summary>
    ''' The Integer setters of vNroBolsa and vIdBolsa resolve to this Decimal overload, because
    ''' Integer widens to Decimal but only narrows to String.
    ''' </summary>
    Public Sub setAdicional(nombreAdicional As String, valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores() As Decimal)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' Key name exposed as Shared so other code can use the same key without an instance.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicSinEgreso As String = "sin_egreso"
    ''' <summary>
    ''' Reads True only when the stored text is exactly "1"; a missing key, "0" or any other text
    ''' reads False. The setter stores the strings "1" or "0" through the String overload.
    ''' </summary>
    Public Property vSinEgreso As Boolean
        Get
            Return Me.getAdicional(Me.vNombreAdicSinEgreso) = "1"
        End Get
        Set(value As Boolean)
            Me.setAdicional(Me.vNombreAdicSinEgreso, If(value, "1", "0"))
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicEgresoDirecto As String = "egreso_directo"
    ''' <summary>
    ''' Same "1"/"0" encoding as vSinEgreso, kept under its own key.
    ''' </summary>
    Public Property vEgresoDirecto As Boolean
        Get
            Return Me.getAdicional(Me.vNombreAdicEgresoDirecto) = "1"
        End Get
        Set(value As Boolean)
            Me.setAdicional(Me.vNombreAdicEgresoDirecto, If(value, "1", "0"))
        End Set
    End Property


    Public Shared ReadOnly Property vNombreAdicCodProv As String = "cod_prov"
    ''' <summary>
    ''' Plain text pass-through, with no conversion in either direction.
    ''' </summary>
    Public Property vCodProvAdic As String
        Get
            Return Me.getAdicional(Me.vNombreAdicCodProv)
        End Get
        Set(value As String)
            Me.setAdicional(Me.vNombreAdicCodProv, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccTipoBolsa As String = "tipo_bulto"
    Public Property vTipoBolsa As String
        Get
            Return Me.getAdicional(Me.vNombreAdiccTipoBolsa)
        End Get
        Set(value As String)
            Me.setAdicional(Me.vNombreAdiccTipoBolsa, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccNroBolsa As String = "nro_bulto"
    ''' <summary>
    ''' Non-numeric or missing text reads as 0. Numeric text is converted implicitly to Integer,
    ''' which rounds: "12" gives 12 and "12.6" gives 13.
    ''' </summary>
    Public Property vNroBolsa As Integer
        Get
            Dim ret As Integer
            Dim vlc As String = Me.getAdicional(Me.vNombreAdiccNroBolsa)
            If (IsNumeric(vlc)) Then
                ret = vlc
            Else
                ret = 0
            End If

            Return ret
        End Get
        Set(value As Integer)
            Me.setAdicional(Me.vNombreAdiccNroBolsa, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccIdBolsa As String = "id_bulto"
    ''' <summary>
    ''' Same reading rule as vNroBolsa: numeric text is converted and rounded to Integer, and
    ''' anything else gives 0.
    ''' </summary>
    Public Property vIdBolsa As Integer
        Get
            Dim ret As Integer
            Dim vlc As String = Me.getAdicional(Me.vNombreAdiccIdBolsa)
            If (IsNumeric(vlc)) Then
                ret = vlc
            Else
                ret = 0
            End If

            Return ret
        End Get
        Set(value As Integer)
            Me.setAdicional(Me.vNombreAdiccIdBolsa, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccCodBolsa As String = "cod_bulto"
    Public Property vCodBolsa As String
        Get
            Return Me.getAdicional(Me.vNombreAdiccCodBolsa)
        End Get
        Set(value As String)
            Me.setAdicional(Me.vNombreAdiccCodBolsa, value)
        End Set
    End Property

    Public Shared Property vNombreAdiccNroCodBolsa As String = "nro_cod_bulto"
    ''' <summary>
    ''' The getter returns the stored text unchanged when it is numeric, and otherwise the text "0",
    ''' because the Integer 0 is converted to a String on return.
    ''' </summary>
    Public Property vNroCodBolsa As String
        Get
            Dim ret As String
            Dim vlc As String = Me.getAdicional(Me.vNombreAdiccNroCodBolsa)
            If (IsNumeric(vlc)) Then
                ret = vlc
            Else
                ret = 0
            End If

            Return ret
        End Get
        Set(value As String)

        End Set
    End Property


    Public Shared ReadOnly Property vNombreAdiccVencimientoLote As String = "vencimiento_lote"
    ''' <summary>
    ''' Kept as raw text; vVencimientoLote parses it into a Date and vLote formats it.
    ''' </summary>
    Public Property vAdicVencimientoLote As String
        Get
            Return Me.getAdicional(Me.vNombreAdiccVencimientoLote)
        End Get
        Set(value As String)
            Me.setAdicional(Me.vNombreAdiccVencimientoLote, value)
        End Set
    End Property

    '--Prop que ya no se usa, dejar de grabar... en caso de tener que generar valir modificar FillByCodigoLoteCorto para no tener que hacer join.
    Public Shared Property vNombreAdiccNroLote As String = "nro_lote"
    ''' <summary>
    ''' vLote reads this value, treating blank text and "SIN LOTE" as having no lot number.
    ''' </summary>
    Public Property vAdicNroLote As String
        Get
            Return Me.getAdicional(vNombreAdiccNroLote)
        End Get
        Set(value As String)
            Me.setAdicional(Me.vNombreAdiccNroLote, value)
        End Set
    End Property


#End Region


#Region "Props no DB"
    ''' <summary>
    ''' anulada is a DateTime, so any value other than the default that dbCOLUMNS gives for DateTime
    ''' counts as annulled.
    ''' </summary>
    Public ReadOnly Property vEstaAnulada() As Boolean
        Get
            Return Me.anulada <> dbCOLUMNS.getDefaultValue(Me.anulada.GetType)
        End Get
    End Property

    ''' <summary>
    ''' With more than one route-sheet entry on the Remito, the line counts as loaded when the given
    ''' entry is "NO ENTREGADO" or fecha_entrega is set. Without an entry id, only fecha_entrega
    ''' decides. With zero or one entry, an unsaved line (id 0) is always True.
    ''' </summary>
    Public _
    ReadOnly Property vCargada(Optional hrcId As Integer = 0) As Boolean 'bueno pero no se usa
        Get
            Dim ret As Boolean

            Dim _hrcId As Integer = hrcId
            ' Reading ListaHojaRutaComprobante goes through the lazily loaded Remito, so the first
            ' call may load the remito from the database.
            If Me.Remito.ListaHojaRutaComprobante.Count > 1 Then
                If _hrcId > 0 Then
                    ' The hrcId must match an entry in the list, because the result of Find is
                    ' dereferenced directly.
                    ret = Me.Remito.ListaHojaRutaComprobante.Find(Function(hrc) hrc.id = _hrcId).estado = "NO ENTREGADO" OrElse Me.fecha_entrega <> dbCOLUMNS.getDefaultValue(Me.fecha_entrega.GetType)
                Else
                    ret = Me.fecha_entrega <> dbCOLUMNS.getDefaultValue(Me.fecha_entrega.GetType)
                End If
            Else 'no importa qué pase.. siempre se marca como cargada
                If Me.id > 0 Then
                    ret = Me.fecha_entrega <> dbCOLUMNS.getDefaultValue(Me.fecha_entrega.GetType)
                Else
                    ret = True
                End If
            End If

            Return ret
        End Get
    End Property

    'Funcion para ordenar items dentro de un remito (reordenar factura xaxa)
    Public Shared Function vNombreAdicOrden() As String
        Return "orden"
    End Function
    ''' <summary>
    ''' Val returns a Double that is then rounded to Integer: "3.7" gives 4. Text that is not
    ''' numeric, or a missing key, gives 0.
    ''' </summary>
    Public ReadOnly Property vAdicOrden() As Integer
        Get
            Dim ret As Integer
            Dim vlc As String
            vlc = Me.getAdicional(vNombreAdicOrden)
            If IsNumeric(vlc) Then
                ret = Val(vlc)
            Else
                ret = 0
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Reading this triggers the lazy load of Remito when remito_id &gt; 0.
    ''' </summary>
    Public ReadOnly Property vRemitoNro() As String
        Get
            Return Me.Remito.num_remito
        End Get
    End Property
    Public ReadOnly Property vRemitoFecha() As String
        Get
            Return Me.Remito.v_fecha
        End Get
    End Property
    ''' <summary>
    ''' When invoice-link rows exist, they are grouped by factura_id so each invoice appears once:
    ''' two links to one invoice and one to another give two numbers joined by " / ". Otherwise the
    ''' property falls back to the single factura_linea_id, or "" when it is 0.
    ''' </summary>
    Public ReadOnly Property v_FacturasNro() As String 'pk, puede tener + de una factura
        Get
            Dim ret As String = ""
            If Me.lst_factura_Linea_Remito_Linea.Count > 0 Then
                Dim newLstFacts = (From frrl In Me.lst_factura_Linea_Remito_Linea
                                   Group By frrl.Factura_linea.factura_id Into Group
                                   Select Group.First.Factura_linea.Factura.v_PrefijoTipoNro).ToList


                ret = String.Join(" / ", newLstFacts)
            Else
                If Me.factura_linea_id = 0 Then
                    ret = ""
                Else
                    ret = Me.Factura_Linea.Factura.v_PrefijoTipoNro
                End If
            End If
            Return ret
        End Get

    End Property

    Private Property _v_FacturaNros() As String

    ''' <summary>
    ''' Pending quantity is cantidad minus the quantities already linked to invoice lines. For a
    ''' grouped row, cantidad is the group's sum, so links are fetched for every id in
    ''' vGroupConcatIds: with ids "5,7", a total of 10 and links of 4 and 3, the result is 3.
    ''' </summary>
    Public ReadOnly Property v_CantidadPendienteFacturaLinea() As Decimal
        Get
            Dim ret As Decimal

            If Not String.IsNullOrWhiteSpace(Me.vGroupConcatIds) Then

                Dim newLstFLRL As New List(Of factura_linea_remito_linea)

                Dim lstProdStkId As New List(Of Integer)
                ' Pieces of the comma list that are not numeric, such as empty text, are skipped.
                ' The rest convert implicitly to Integer.
                For Each item In Me.vGroupConcatIds.Split(",")
                    If IsNumeric(item) Then
                        lstProdStkId.Add(item)
                    End If
                Next
                newLstFLRL = factura_linea_remito_linea.FillListByRemitoLineaIds(lstProdStkId).Distinct.ToList

                ret = Me.cantidad - newLstFLRL.Sum(Function(x) x.cantidad)

            Else
                ' An unsaved line has an empty link list, so the result here is the full cantidad.
                ret = Me.cantidad - Me.lst_factura_Linea_Remito_Linea.Sum(Function(x) x.cantidad)
            End If

            Return ret
        End Get
    End Property


    ''' <summary>
    ''' True when there is no invoice line, when its invoice is annulled (anulado &gt; 0), or when
    ''' any of its credit/debit notes belongs to an invoice that is not annulled. Otherwise False.
    ''' </summary>
    Public ReadOnly Property vTienePendienteFacturaClienteDirecta As Boolean
        Get
            Dim ret As Boolean
            If Me.factura_linea_id = 0 Then
                ret = True
            Else
                Dim facturaLinea As New modEntities.factura_linea
                With facturaLinea
                    ' Loads a fresh factura_linea on every read instead of using the cached
                    ' Factura_Linea, so unsaved changes on that cached object are not seen here.
                    .FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End With

                If Not facturaLinea Is Nothing Then
                    If facturaLinea.Factura.anulado > 0 Then
                        ret = True
                    Else
                        If facturaLinea.lst_CredDeb.Any Then
                            If facturaLinea.lst_CredDeb.Exists(Function(x) x.Cred_Deb_Linea.Factura.anulado = 0) Then
                                ret = True
                            Else
                                ret = False
                            End If
                        Else
                            ret = False
                        End If
                    End If
                Else
                    ret = True
                End If

            End If

            Return ret


        End Get
    End Property

    Public Property vCantidadPendienteParcialFL As Decimal


    ''' <summary>
    ''' Works in two steps. First it finds the invoice lines linked to this line, or to the whole
    ''' group. Then it loads every remito-line link of those invoice lines and subtracts the
    ''' quantities whose remito is not annulled and is of type "EGRESO". Example: cantidad 5, with
    ''' links of 2 and 1 on such remitos, gives 2. With no links the result is cantidad.
    ''' </summary>
    Public ReadOnly Property v_CantidadPendienteEgrFacturaLinea() As Decimal 'para las NC a clientes y remitos egreso que se devuelven a la mesa de salida.
        Get
            Dim ret As Decimal
            Dim frlL As New List(Of factura_linea_remito_linea)
            If Not String.IsNullOrWhiteSpace(Me.vGroupConcatIds) Then
                Dim newLstFLRL As New List(Of factura_linea_remito_linea)

                Dim lstProdStkId As New List(Of Integer)
                For Each item In Me.vGroupConcatIds.Split(",")
                    If IsNumeric(item) Then
                        lstProdStkId.Add(item)
                    End If
                Next
                newLstFLRL = factura_linea_remito_linea.FillListByRemitoLineaIds(lstProdStkId).Distinct.ToList
                If Not newLstFLRL Is Nothing AndAlso newLstFLRL.Any Then
                    ' Only invoice line ids are kept; the second query fetches every remito line
                    ' tied to them, which can include lines of other remitos.
                    Dim listaIds = newLstFLRL.Select(Function(flrl) flrl.factura_linea_id).Distinct.Distinct.ToList
                    frlL = factura_linea_remito_linea.FillListByFacturaLineaIds(listaIds, ClsVariablesSesion.Instancia.getConn)
                End If
                ret = Me.cantidad - frlL.Where(Function(e)
                                                   Return e.Remito_linea.Remito.anulado = False AndAlso e.Remito_linea.Remito.v_Tipo = "EGRESO"
                                               End Function).Sum(Function(x) x.cantidad)

            Else
                If Not Me.lst_factura_Linea_Remito_Linea Is Nothing AndAlso Me.lst_factura_Linea_Remito_Linea.Any Then
                    Dim listaIds = Me.lst_factura_Linea_Remito_Linea.Select(Function(flrl) flrl.factura_linea_id).Distinct.Distinct.ToList
                    frlL = factura_linea_remito_linea.FillListByFacturaLineaIds(listaIds, ClsVariablesSesion.Instancia.getConn)
                End If
                ret = Me.cantidad - frlL.Where(Function(e)
                                                   Return e.Remito_linea.Remito.anulado = False AndAlso e.Remito_linea.Remito.v_Tipo = "EGRESO"
                                               End Function).Sum(Function(x) x.cantidad)
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' v_CantPendienteIngr is 0 for any remito that is not a PROVEEDOR INGRESO or EGRESO, so lines
    ''' on other remitos never count as pending.
    ''' </summary>
    Public ReadOnly Property v_pendiente() As Boolean

        Get
            Dim ret As Boolean
            If Me.v_CantPendienteIngr > 0 Then 'PR_3
                ret = True
            Else
                ret = False
            End If

            Return ret
        End Get

    End Property

    'Cantidad que está pendiente de que venga el remito de proveedor
    Public ReadOnly Property v_CantPendienteIngr(Optional agrupa As Boolean = False) As Decimal

        Get
            Dim ret As Decimal
            ' INGRESO remitos from PROVEEDOR subtract only quantities linked to invoices of type
            ' "COMPRA". A grouped row gathers the links of all ids in vGroupConcatIds, because its
            ' cantidad is the group's sum.
            If Me.Remito.pertenece = "PROVEEDOR" AndAlso Me.Remito.v_Tipo = "INGRESO" Then 'hay que leer sólo de factura_linea_remito_linea donde factura.tipofactura ='COMPRA'
                Dim CantidadFacturada As Decimal = 0
                Dim lstFLRL As List(Of factura_linea_remito_linea)
                If Not String.IsNullOrWhiteSpace(Me.vGroupConcatIds) Then
                    Dim lstIds As List(Of Integer) = New List(Of Integer)
                    For Each item In Me.vGroupConcatIds.Split(",")
                        If IsNumeric(item) Then
                            lstIds.Add(item)
                        End If
                    Next
                    lstFLRL = factura_linea_remito_linea.FillListByRemitoLineaIds(lstIds).Distinct.ToList
                Else
                    lstFLRL = Me.lst_factura_Linea_Remito_Linea
                End If
                CantidadFacturada = lstFLRL.FindAll(Function(x) x.Factura_linea.Factura.tipo_factura = "COMPRA").Sum(Function(x) x.cantidad)
                ret = Me.cantidad - CantidadFacturada
            ElseIf Me.Remito.pertenece = "PROVEEDOR" AndAlso Me.Remito.v_Tipo = "EGRESO" Then 'PR_5, tantos movimientos de ingreso tengan aplica en esa linea
                ' Lines whose stock unit is itself a stock item count INGRESO movements one per
                ' unit. Other lines sum movement quantities instead.
                If Me.producto_stk_id > 0 AndAlso Me.Producto_Stk.es_producto_stk Then
                    Dim CantidadIngresada As Decimal = 0
                    Dim lstFLRL As List(Of factura_linea_remito_linea)
                    If Not String.IsNullOrWhiteSpace(Me.vGroupConcatIds) Then
                        Dim lstProdStkId As List(Of Integer) = New List(Of Integer)
                        For Each item In Me.vGroupConcatIds.Split(",")
                            If IsNumeric(item) Then
                                lstProdStkId.Add(item)
                            End If
                        Next
                        lstFLRL = factura_linea_remito_linea.FillListByRemitoLineaIds(lstProdStkId).Distinct.ToList
                    Else
                        lstFLRL = Me.lst_factura_Linea_Remito_Linea
                    End If

                    ' Quantities already returned through "NC COMPRA" invoices are subtracted
                    ' before the received movements.
                    CantidadIngresada = lstFLRL.FindAll(Function(x) x.Factura_linea.Factura.tipo_factura = "NC COMPRA").Sum(Function(x) x.cantidad)
                    Dim CantIngReales As Decimal = 0
                    ' Without agrupa, movements must match this exact producto_stk_id. With
                    ' agrupa, any stock unit of the same producto_id counts. Example: cantidad 3,
                    ' one NC COMPRA link of 1 and one matching INGRESO movement give 1.
                    If Not agrupa Then 'Este código hace illegible la lectura, pero funciona re bien
                        CantIngReales = Me.Remito.lstMovimientos.FindAll(Function(m) m.Movimiento_estado.efecto = "INGRESO" And m.remito_id = Me.remito_id AndAlso m.producto_stk_id = Me.producto_stk_id).Count
                    Else
                        CantIngReales = Me.Remito.lstMovimientos.FindAll(Function(m) m.Movimiento_estado.efecto = "INGRESO" And m.remito_id = Me.remito_id AndAlso m.Producto_stk.producto_id = Me.Producto_Stk.producto_id).Count
                    End If


                    ret = Me.cantidad - CantidadIngresada - CantIngReales
                Else
                    Dim ingTotal As Decimal = 0
                    ' This branch sums lst_MovimientoCantidad quantities for producto_id and reads
                    ' only this line's own invoice links, not the group's.
                    ingTotal = Me.Remito.lst_MovimientoCantidad.FindAll(Function(m) m.remito_id = Me.remito_id AndAlso m.Movimiento_estado.efecto = "INGRESO" AndAlso m.producto_id = Me.producto_id).Sum(Function(x) x.cantidad)
                    Dim ingNCCOmpra As Decimal = 0
                    ingNCCOmpra = Me.lst_factura_Linea_Remito_Linea.FindAll(Function(x) x.Factura_linea.Factura.tipo_factura = "NC COMPRA").Sum(Function(x) x.cantidad)
                    ret = Me.cantidad - ingTotal - ingNCCOmpra
                End If

            Else
                ret = 0
            End If
            Return ret
        End Get

    End Property

    Public ReadOnly Property v_NroPedidoInternoAsociado As String
        Get
            Dim ret As String
            ' Reading Pedido_Linea triggers its lazy load and then the load of its Pedido.
            If Me.pedido_linea_id > 0 Then
                ret = Me.Pedido_Linea.Pedido.nro
            Else
                ret = ""
            End If
            Return ret
        End Get
    End Property

    Public Property v_reingresar As Boolean

    ''' <summary>
    ''' A direct producto_id takes precedence. Otherwise the code comes from the stock unit's parent
    ''' Producto, unlike vProductoCodBar, which reads the stock unit's own cod_bar.
    ''' </summary>
    Public ReadOnly Property v_ProductoCodBar As String
        Get
            Dim ret As String
            If Me.producto_id > 0 Then
                ret = Me.Producto.cod_bar
            Else
                If Me.producto_stk_id > 0 Then
                    ret = Me.Producto_Stk.Producto.cod_bar
                Else
                    ret = ""
                End If
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Same precedence as v_ProductoCodBar, but here the stock unit's own DescMarc is used.
    ''' </summary>
    Public ReadOnly Property v_DescMarcMod As String
        Get

            Dim ret As String
            If Me.producto_id > 0 Then
                ret = Me.Producto.DescMarc
            Else
                If Me.producto_stk_id > 0 Then
                    ret = Me.Producto_Stk.DescMarc
                Else
                    ret = ""
                End If
            End If

            Return ret
        End Get
    End Property
    ''' <summary>
    ''' The description source is checked in the order producto, stock unit, then servicio; the
    ''' first id above 0 wins.
    ''' </summary>
    Public ReadOnly Property v_Descripcion As String

        Get

            Dim ret As String
            If Me.producto_id > 0 Then
                ret = Me.Producto.descripcion
            Else
                If Me.producto_stk_id > 0 Then
                    ret = Me.Producto_Stk.descripcion
                Else
                    If Me.servicio_id > 0 Then
                        ret = Me.Servicio.descripcion
                    Else
                        ret = ""
                    End If
                End If
            End If

            Return ret
        End Get

    End Property
    ''' <summary>
    ''' For a product, the supplier barcode wins unless it is empty, then its own cod_bar is used. A
    ''' stock unit uses its v_CodigoBarra. With neither id set the result is Nothing.
    ''' </summary>
    Public ReadOnly Property v_CodBarProv As String

        Get

            Dim ret As String
            If Me.producto_id > 0 Then
                If Me.Producto.cod_bar_proveedor <> "" Then
                    ret = Me.Producto.cod_bar_proveedor
                Else
                    ret = Me.Producto.cod_bar
                End If
            ElseIf Me.producto_stk_id > 0 Then
                ret = Me.Producto_Stk.v_CodigoBarra
            End If

            Return ret
        End Get

    End Property
    ''' <summary>
    ''' Only a catalog supplier with id &gt; 0 yields a value. In every other case the result is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property vCodBarProvCatalogo() As String
        Get
            Dim ret As String
            If producto_id > 0 Then
                If Me.Producto.ProveedorCatalogo IsNot Nothing AndAlso Me.Producto.ProveedorCatalogo.id > 0 Then
                    ret = Me.Producto.vCodBarProvCatalogo
                End If
            ElseIf producto_stk_id > 0 Then 'Si hay prod
                If Me.Producto_Stk.ProveedorCatalogo IsNot Nothing AndAlso Me.Producto_Stk.ProveedorCatalogo.id > 0 Then
                    ret = Me.Producto_Stk.vCodBarProvCatalogo
                End If
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Needs the remito's additional supplier to have id &gt; 0. The code is then looked up on the
    ''' product, directly or through the stock unit's Producto, for that supplier.
    ''' </summary>
    Public ReadOnly Property vCodBarProvAdicional() As String
        Get
            Dim ret As String
            If Me.Remito.vProveedorAdicional.id > 0 Then
                If producto_id > 0 Then 'Si hay prod
                    ret = Me.Producto.vCodBarProv(Me.Remito.vProveedorAdicional)
                ElseIf producto_stk_id > 0 Then 'Si hay prod
                    ret = Me.Producto_Stk.Producto.vCodBarProv(Me.Remito.vProveedorAdicional)
                Else
                    ret = ""
                End If
            Else
                ret = ""
            End If
            Return ret
        End Get

    End Property

    Public ReadOnly Property vRemitoEntidadOrigenNombre() As String
        Get
            Return Me.Remito.vEntidadOrigenNombre
        End Get
    End Property
    Public ReadOnly Property vRemitoEntidadDestinoNombre() As String
        Get
            Return Me.Remito.v_EntidadDestino_AyN
        End Get
    End Property
    Public ReadOnly Property vRemitoDireccionDestino() As String
        Get
            Return Me.Remito.v_DireccionDestinoDelCliente
        End Get
    End Property
    ''' <summary>
    ''' Goes through Factura_Linea rather than Remito. With factura_linea_id 0 it reads from an
    ''' empty factura_linea.
    ''' </summary>
    Public ReadOnly Property vRemitoZona() As String
        Get
            Return Me.Factura_Linea.Factura.vZonaCliente
        End Get
    End Property

    ''' <summary>
    ''' Only product calculation records for the session's Empresa are used. With none, the result
    ''' is 0; otherwise ObtenerUtilidad runs on the same product that supplied the records.
    ''' </summary>
    Public ReadOnly Property vUtilidad As Double
        Get
            Dim vprodCalc As New List(Of producto_calculo)
            If Me.producto_id > 0 Then
                vprodCalc = Me.Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id)
            ElseIf Me.producto_stk_id > 0 Then
                vprodCalc = Me.Producto_Stk.Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id)
            End If

            If vprodCalc.Count > 0 Then
                Return Convert.ToDouble(If(Me.producto_id > 0, Me.Producto, Me.Producto_Stk.Producto).ObtenerUtilidad(vprodCalc, True))
            Else
                Return 0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Direct producto_id first, then the stock unit's parent product. With neither, the result is
    ''' 0.
    ''' </summary>
    Public ReadOnly Property vPrecioVta As Double
        Get
            If Me.producto_id > 0 Then
                Return Convert.ToDouble(Me.Producto.vPrecioVta)
            Else
                If Me.producto_stk_id > 0 Then
                    Return Convert.ToDouble(Me.Producto_Stk.Producto.vPrecioVta)
                Else
                    Return 0
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Falls back from own cod_bar to cod_bar_proveedor for a product or stock unit. Lines with
    ''' only a trabajo_precio_id use this line's own cod_bar column.
    ''' </summary>
    <Obsolete("Devuelve, del producto, código de proveedor y si no tiene, el propio. Está mal que no sea consistente.")>
    Public ReadOnly Property v_CodigoBarra As String

        Get
            Dim ret As String
            If Me.producto_id > 0 Then
                If Me.Producto.cod_bar.Trim.Length = 0 Then
                    ret = Me.Producto.cod_bar_proveedor
                Else
                    ret = Me.Producto.cod_bar
                End If
            Else
                If Me.producto_stk_id > 0 Then
                    If Me.Producto_Stk.cod_bar.Trim.Length = 0 Then
                        ret = Me.Producto_Stk.cod_bar_proveedor
                    Else
                        ret = Me.Producto_Stk.cod_bar
                    End If
                Else
                    If Me.trabajo_precio_id > 0 Then
                        ret = Me.cod_bar
                    Else
                        ret = ""
                    End If
                End If
            End If

            Return ret
        End Get

    End Property


    ''' <summary>
    ''' Appends the product-side description after " / " only when it is not blank and differs
    ''' ignoring case. Example: "Tornillo" with "TORNILLO 3MM" gives "Tornillo / TORNILLO 3MM"; with
    ''' "tornillo" the result is just "Tornillo".
    ''' </summary>
    Public ReadOnly Property vDescripcionCompleta As String
        Get
            Dim ret As String = Me.descripcion.Trim
            'agregado 30/11/23, para mostrar tb el prod con el modelo.
            Dim vprod = v_Descripcion
            If vprod.Trim.ToUpper <> Me.descripcion.Trim.ToUpper And Not String.IsNullOrWhiteSpace(vprod) Then
                ret += " / " + vprod.Trim
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Same joining rule as vDescripcionCompleta, applied to this line's cod_bar and
    ''' vProductoCodBar.
    ''' </summary>
    Public ReadOnly Property vCodigoCompleto As String
        Get
            Dim ret As String = Me.cod_bar.Trim
            'agregado 30/11/23, para mostrar tb el prod con el modelo.
            Dim vprod = vProductoCodBar
            If vprod.Trim.ToUpper <> Me.cod_bar.Trim.ToUpper And Not String.IsNullOrWhiteSpace(vprod) Then
                ret += " / " + vprod.Trim
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Unlike v_ProductoCodBar, a stock-unit line returns the stock unit's own cod_bar.
    ''' </summary>
    Public ReadOnly Property vProductoCodBar As String
        Get
            Dim ret As String
            If Me.producto_id > 0 Then
                ret = Me.Producto.cod_bar
            Else
                If Me.producto_stk_id > 0 Then
                    ret = Me.Producto_Stk.cod_bar
                Else
                    ret = ""
                End If
            End If

            Return ret
        End Get
    End Property

    Private _vMesaEntradaLinea As mesa_entrada_linea
    ''' <summary>
    ''' Loaded once, from the id stored in the "mesa_entrada_linea_id" extra value, and then cached.
    ''' Changing that value later has no effect until the property is set to Nothing, which makes
    ''' the next read rebuild it.
    ''' </summary>
    Public Property vMesaEntradaLinea() As mesa_entrada_linea
        Get
            If _vMesaEntradaLinea Is Nothing Then
                _vMesaEntradaLinea = New mesa_entrada_linea
                If vMesaEntradaLineaId > 0 Then
                    Me._vMesaEntradaLinea.FillBymesa_entrada_linea(vMesaEntradaLineaId, ClsVariablesSesion.Instancia.getConn)
                End If

            End If
            Return _vMesaEntradaLinea
        End Get
        Set(value As mesa_entrada_linea)
            _vMesaEntradaLinea = value
        End Set
    End Property
    ''' <summary>
    ''' Non-numeric or missing text reads as 0, which leaves vMesaEntradaLinea as an empty object.
    ''' </summary>
    Public ReadOnly Property vMesaEntradaLineaId() As Integer
        Get
            Dim ret As Integer


            Dim vlc As String = Me.getAdicional("mesa_entrada_linea_id")
            If (IsNumeric(vlc)) Then
                ret = vlc
            Else
                ret = 0
            End If


            Return ret
        End Get
    End Property

    Public Property v_cantidad_recibida As Decimal

    Private _vProductoPadreId As Integer

    ''' <summary>
    ''' Stored as Integer through Convert.ToInt32, which rounds to the nearest even number: 2.5
    ''' gives 2 and 3.5 gives 4. Values outside the Int32 range throw OverflowException.
    ''' </summary>
    Public Property vProductoPadreId As Decimal
        Get
            Return Me._vProductoPadreId
        End Get
        Set(value As Decimal)
            Me._vProductoPadreId = Convert.ToInt32(value)
        End Set
    End Property

    ''' <summary>
    ''' A stock-unit line uses its parent product's vCostoBruto. Any other line uses Producto, which
    ''' is an empty producto when producto_id is 0.
    ''' </summary>
    Public ReadOnly Property vCostoEstrategicoPesosSubtotal As Decimal
        Get
            If Me.producto_stk_id > 0 Then
                Return Me.cantidad * Me.Producto_Stk.Producto.vCostoBruto
            Else
                Return Me.cantidad * Me.Producto.vCostoBruto
            End If

        End Get
    End Property


    ''' <summary>
    ''' Nothing on rows loaded normally. CargarFilaAgrupado sets it to the comma-separated ids of
    ''' the grouped rows, or "" when the database gives NULL. Any non-blank value makes the
    ''' pending-quantity properties query by those ids.
    ''' </summary>
    Public Property vGroupConcatIds As String = Nothing

    ''' <summary>
    ''' Keeps extra-value names that start with "importe" (case-insensitive) and end in a numeric id
    ''' after the first underscore. "Importe_2" gives 2; "importe_x" and "importe_" are skipped. The
    ''' result lists only currencies present in the session currency list, each once.
    ''' </summary>
    Public ReadOnly Property vLstMonedasImportes As List(Of moneda)
        Get
            Dim lstIds As New List(Of Integer)

            For Each item As String In Me.vLstNombresAdicionales
                Dim i = item.Trim.IndexOf("_")
                If i > -1 AndAlso item.Trim.ToLower.Substring(0, i) = "importe" AndAlso item.Trim.Length > i Then
                    Dim _id As String = item.Trim.ToLower.Substring(i + 1)
                    If IsNumeric(_id) Then
                        lstIds.Add(_id)
                    End If
                End If

            Next
            Dim ret = ClsEnumerados.Instancia.lst_Moneda.FindAll(Function(x) lstIds.Contains(x.id)) 'traemos todas las que tengan import q matchee con las ids de mondea

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Writes only the factura_linea_id column. Without a caller transaction, it opens, commits or
    ''' rolls back its own transaction on the session connection. With one, commit and rollback are
    ''' left to the caller, which must belong to that same session connection. Errors come back as a
    ''' plain Exception that carries only the message.
    ''' </summary>
    Public Sub UpdateFacturaLinea(ByVal _tran As MySqlTransaction)
        Dim param As New MySqlParameter
        Dim cmd As New MySqlCommand
        Dim Transaction As MySqlTransaction = _tran
        Using cmd
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            If Transaction Is Nothing Then
                Transaction = cmd.Connection.BeginTransaction()
            End If
            cmd.Transaction = Transaction
            Try

                cmd.CommandText = "UPDATE remito_linea SET factura_linea_id=?factura_linea_id WHERE id=?id"

                cmd.Parameters.AddWithValue("factura_linea_id", Me.factura_linea_id)
                cmd.Parameters.AddWithValue("id", Me.id)
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaction.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaction.Rollback()
                End If
                Throw New Exception(ex.Message)

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the extra value "importe_&lt;monedaId&gt;", for example "importe_2" for id 2. Missing
    ''' or non-numeric text gives 0.
    ''' </summary>
    Public ReadOnly Property vImporte(monedaId As Integer) As Decimal
        Get
            Dim ret As Decimal
            Dim vlc As String = Me.getAdicional("importe_" & monedaId.ToString.Trim)
            If (IsNumeric(vlc)) Then
                ret = vlc
            Else
                ret = 0
            End If

            Return ret
        End Get

    End Property

    ''' <summary>
    ''' For each currency, the per-unit amount times cantidad is passed to that currency's Cotizar,
    ''' and the results are summed. Example: importe_2 = "3" with cantidad 4 sends 12.
    ''' </summary>
    Public ReadOnly Property vImportesAdicionalesPesos() As Decimal
        Get
            Return Me.vLstMonedasImportes.Sum(Function(m) m.Cotizar(Me.vImporte(m.id) * Me.cantidad))
        End Get
    End Property

    Public ReadOnly Property vImportesAdicionales As String
        Get
            ' cantidad is narrowed to the Integer parameter, which rounds: 2.5 becomes 2 and 3.5
            ' becomes 4.
            Return Me.vImportesAdicionalesSubtotal(Me.cantidad)
        End Get
    End Property

    ''' <summary>
    ''' Each currency's symbol is followed by its amount times cant, and the parts are joined by " |
    ''' ". Amounts 3 and 1.5 with cant 2 give the two symbols followed by 6 and 3.0.
    ''' </summary>
    Public ReadOnly Property vImportesAdicionalesSubtotal(cant As Integer) As String
        Get
            Dim vmAd = From m As moneda In Me.vLstMonedasImportes
                       Select m.simbolo & (Me.vImporte(m.id) * cant)

            Return String.Join(" | ", vmAd)
        End Get
    End Property


    Public Property vBolsaCerrada As Boolean = False


    ''' <summary>
    ''' CDate parses with the current culture, so text that does not parse throws
    ''' InvalidCastException. Blank text gives the dbCOLUMNS default for Date.
    ''' </summary>
    Public ReadOnly Property vVencimientoLote() As Date
        Get
            Dim ret As Date

            If Not String.IsNullOrWhiteSpace(Me.vAdicVencimientoLote) Then
                ret = CDate(Me.vAdicVencimientoLote)
            Else
                ret = dbCOLUMNS.getDefaultValue(GetType(Date))
            End If

            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Combines the lot number and the expiry date formatted dd/MM/yyyy, joined by " - ", whenever
    ''' both are present. Either one alone is returned by itself, and "" when neither is. A lot
    ''' number of "SIN LOTE" counts as absent.
    ''' </summary>
    Public ReadOnly Property vLote As String
        Get
            Dim ret As String

            Dim booEstaNumeroLote As Boolean = Me.vAdicNroLote <> "SIN LOTE" AndAlso Not String.IsNullOrWhiteSpace(Me.vAdicNroLote)
            Dim booTieneVencimiento As Boolean = Me.vVencimientoLote <> Nothing AndAlso Me.vVencimientoLote <> dbCOLUMNS.getDefaultValue(GetType(Date))


            If booEstaNumeroLote AndAlso booTieneVencimiento Then
                ret = String.Concat(Me.vAdicNroLote, " - ", Me.vVencimientoLote.ToString("dd/MM/yyyy"))
            ElseIf Not booEstaNumeroLote AndAlso booTieneVencimiento Then
                ret = String.Concat(Me.vVencimientoLote.ToString("dd/MM/yyyy"))
            ElseIf booEstaNumeroLote AndAlso Not booTieneVencimiento Then
                ret = String.Concat(Me.vAdicNroLote)
            Else
                ret = ""
            End If

            Return ret

        End Get
    End Property

    Public Property npLoteOriginal() As producto_lote

#End Region

#Region "Nombres de Locación"

    ''' <summary>
    ''' The destination deposit is checked first. A remito whose origin and destination are both the
    ''' session's sucursal therefore shows the destination name. A remito unrelated to that sucursal
    ''' gives "".
    ''' </summary>
    Public ReadOnly Property v_DepositoNombre() As String
        Get
            Dim ret As String
            If Me.Remito.sucursal_destino_id = ClsVariablesSesion.Instancia.Sucursal.id Then
                ret = Me.v_DepositoDestinoNombre
            ElseIf Me.Remito.sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id Then
                ret = Me.v_DepositoOrigenNombre
            Else
                ret = ""
            End If

            Return ret
        End Get
    End Property

    Public ReadOnly Property v_DepositoOrigenNombre() As String
        Get
            Dim ret As String
            If Me.deposito_origen_id > 0 Then
                ret = Me.Deposito_Origen.nombre
            Else
                ret = ""
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property v_DepositoDestinoNombre() As String
        Get
            Dim ret As String
            If Me.deposito_destino_id > 0 Then
                ret = Me.Deposito_Destino.nombre
            Else
                ret = ""
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Goes through Deposito_Destino, so the sector name follows the cached deposit object.
    ''' </summary>
    Public ReadOnly Property v_SectorDestinoNombre() As String
        Get
            Dim ret As String
            If Me.deposito_destino_id > 0 Then
                ret = Me.Deposito_Destino.v_SectorNombre
            Else
                ret = ""
            End If
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Same destination-first rule as v_DepositoNombre, applied to the company/branch text.
    ''' </summary>
    Public ReadOnly Property v_DepositoEmpresaSucursal() As String
        Get
            Dim ret As String
            If Me.Remito.sucursal_destino_id = ClsVariablesSesion.Instancia.Sucursal.id Then
                ret = Me.v_DepositoEmpresaSucursalDestino
            ElseIf Me.Remito.sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id Then
                ret = Me.v_DepositoEmpresaSucursalOrigen
            Else
                ret = ""
            End If


            Return ret
        End Get
    End Property

    ''' <summary>
    ''' No id check here. With deposito_destino_id 0 it reads the Sector of an empty deposito.
    ''' </summary>
    Public ReadOnly Property v_DepositoEmpresaSucursalDestino() As String
        Get
            Return Me.Deposito_Destino.Sector.v_EmpresaSucursal
        End Get
    End Property

    Public ReadOnly Property v_DepositoEmpresaSucursalOrigen() As String
        Get
            Return Me.Deposito_Origen.Sector.v_EmpresaSucursal
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Builds one line per promotion of Producto, as its description, a space and the discount,
    ''' each ending in CRLF, so the text ends with a trailing CRLF. Only producto_id is used;
    ''' stock-unit lines reach an empty producto.
    ''' </summary>
    Public ReadOnly Property vPromocionesDescripcion() As String
        Get
            Dim ret As String = ""
            For Each p As promocion_linea In Me.Producto.lst_Promocion_linea
                ret += p.Promocion.descripcion & " " & p.descuento & vbCrLf
            Next

            Return ret

        End Get
    End Property


    ''' <summary>
    ''' Sources are tried in order: extra currency amounts, stock-unit variable cost, product gross
    ''' cost, then the invoice line's unit price. The first source that applies wins. Example: an
    ''' invoice subtotal of 100 over cantidad 4, with this line at 3, gives 75.
    ''' </summary>
    Public ReadOnly Property v_CostoLinea() As Decimal
        Get
            Dim ret As Decimal

            If Me.vLstMonedasImportes.Count > 0 Then
                ret = Me.vImportesAdicionalesPesos

            ElseIf Me.producto_stk_id > 0 Then 'Si hay prod
                ret = Me.Producto_Stk.v_CostoVariable * Me.cantidad 'Atencion
            ElseIf Me.producto_id > 0 Then 'Si NO hay prod... sería para trabajos y servicios que se factura, pero no ingresan mercadería... servicio de limpieza facturado.
                ret = Me.Producto.vCostoBruto * Me.cantidad
            Else
                If Me.factura_linea_id > 0 Then
                    If Me.Factura_Linea.cantidad > 0 Then
                        ret = ((Me.Factura_Linea.v_Subtotal / Me.Factura_Linea.cantidad) * Me.cantidad)
                    Else
                        ret = ((Me.Factura_Linea.v_Subtotal) * Me.cantidad)
                    End If
                Else
                    ret = 0
                End If
            End If

            Return ret
        End Get
    End Property
    ''' <summary>
    ''' A linked invoice line of zero cantidad gives its subtotal times the quantity, as in
    ''' v_CostoLinea. Without an invoice line the result is 0.
    ''' </summary>
    Public ReadOnly Property vSubTotal As Decimal
        Get
            Dim ret As Decimal
            If Me.factura_linea_id > 0 Then
                ' A negative invoice cantidad is divided here, while v_CostoLinea divides only
                ' when it is positive: a subtotal of -100 over -4 with cantidad 2 gives 50 here.
                If Me.Factura_Linea.cantidad <> 0 Then
                    ret = ((Me.Factura_Linea.v_Subtotal / Me.Factura_Linea.cantidad) * Me.cantidad)
                Else
                    ret = ((Me.Factura_Linea.v_Subtotal) * Me.cantidad)
                End If
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' The stock unit is checked before producto_id here, the opposite order from vPrecioVta. The
    ''' full calculation list is passed, not filtered by company as in vUtilidad.
    ''' </summary>
    Public ReadOnly Property vSubTotalProd() As Decimal
        Get
            Dim ret As Decimal

            If Me.producto_stk_id > 0 Then
                ret = Me.Producto_Stk.ObtenerPrecioVta(Me.Producto_Stk.Producto.lstProductoCalculo) * Me.cantidad
            ElseIf Me.producto_id > 0 Then
                ret = Me.Producto.ObtenerPrecioVta(Me.Producto.lstProductoCalculo) * Me.cantidad
            Else
                ret = 0
            End If

            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Uses v_CantPendienteIngr without agrupa, so the value is 0 for any remito that is not
    ''' PROVEEDOR INGRESO or EGRESO.
    ''' </summary>
    Public ReadOnly Property vSubTotalProdPendientes() As Decimal
        Get
            Dim ret As Decimal
            If Me.producto_stk_id > 0 Then
                ret = Me.Producto_Stk.ObtenerPrecioVta(Me.Producto_Stk.Producto.lstProductoCalculo) * Me.v_CantPendienteIngr
            ElseIf Me.producto_id > 0 Then
                ret = Me.Producto.ObtenerPrecioVta(Me.Producto.lstProductoCalculo) * Me.v_CantPendienteIngr
            Else
                ret = 0
            End If

            Return ret
        End Get
    End Property


    Public ReadOnly Property v_CostoLineaStrUnitario() As String
        Get
            Return Me.v_CostoLineaStrSubtotal(1)
        End Get
    End Property

    ''' <summary>
    ''' Follows the same source order as v_CostoLinea, but returns text. A stock unit uses the
    ''' strategic-cost string when its product has calculation records, and otherwise the material
    ''' cost. Invoice values are formatted with "{0:c}" in the current culture. With no source the
    ''' result is the text "0".
    ''' </summary>
    Public ReadOnly Property v_CostoLineaStrSubtotal(cant As Integer) As String
        Get

            Dim ret As String
            If Me.vLstMonedasImportes.Count > 0 Then
                ret = Me.vImportesAdicionalesSubtotal(cant)
            ElseIf Me.producto_stk_id > 0 Then 'Si hay prod
                If Me.Producto_Stk.Producto.lstProductoCalculo.Count > 0 Then
                    ret = Me.Producto_Stk.Producto.vStrCostoEstrategicoSubtotal(cant)
                Else
                    ret = Me.Producto_Stk.v_costoMaterialSubtotal(cant)
                End If

            Else
                If Me.producto_id > 0 Then 'Si NO hay prod... sería para trabajos y servicios que se factura, pero no ingresan mercadería... servicio de limpieza facturado.
                    ret = Me.Producto.vStrCostoEstrategicoSubtotal(cant)
                Else
                    If Me.factura_linea_id > 0 Then
                        If Me.Factura_Linea.cantidad > 0 Then
                            ret = String.Format("{0:c}", Me.Factura_Linea.v_Subtotal / Me.Factura_Linea.cantidad * cant)
                        Else
                            ret = String.Format("{0:c}", Me.Factura_Linea.v_Subtotal * cant)
                        End If
                    Else
                        ret = 0
                    End If
                End If

            End If

            Return ret
        End Get
    End Property

    Public ReadOnly Property v_CostoLineaStr() As String
        Get
            ' cantidad is narrowed to the Integer parameter with rounding, so 2.5 becomes 2.
            Return Me.v_CostoLineaStrSubtotal(Me.cantidad)
        End Get
    End Property
    <Obsolete("Es muy específico, sólo si se trata de un producto_stk devuelve el string de costo material.")>
    Public ReadOnly Property v_costoMaterial() As String
        Get
            Dim ret As String
            If Me.Producto_Stk.id > 0 Then
                ret = Me.Producto_Stk.v_costoMaterial
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Reads the stock unit directly; with producto_stk_id 0 this is the costo of an empty
    ''' producto_stk.
    ''' </summary>
    ReadOnly Property v_costo() As Decimal
        Get
            Return Me.Producto_Stk.costo
        End Get
    End Property

    ReadOnly Property v_UtilidadProdStk() As Decimal
        Get
            Return Me.Producto_Stk.utilidad
        End Get
    End Property
    <Obsolete("Es muy específico, sólo si se trata de un producto_stk devuelve el string de costo material.")>
    Public ReadOnly Property v_CostoVariable() As Decimal
        Get
            Dim ret As Decimal = 0
            ' Sums v_costo over the stock unit's material costs; with no materials the result is
            ' 0.
            If Me.Producto_Stk.lst_CostoMaterial.Count > 0 Then
                For Each cm As costo_material In Me.Producto_Stk.lst_CostoMaterial
                    ret += cm.v_costo
                Next
            End If
            Return ret
        End Get
    End Property

    Private _vMagnitud As String

    ''' <summary>
    ''' Only the first per-branch quantity record's abbreviation is used. Lines that have only a
    ''' stock unit give "".
    ''' </summary>
    Public ReadOnly Property vMagnitud() As String
        Get
            Dim ret As String
            If Me.producto_id > 0 AndAlso Me.Producto.v_lstProductoCantidadSucursal.Count > 0 Then
                ret = Me.Producto.v_lstProductoCantidadSucursal.First.vMagnitudAbreviada
            Else
                ret = ""
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property v_CodBarProducto() As String
        Get
            Return Me.Producto.cod_bar
        End Get
    End Property

    Public ReadOnly Property v_CantidadStock() As Decimal
        Get
            Return Me.Producto.vSucursalStock
        End Get
    End Property

    ''' <summary>
    ''' Example: cantidad 5 against stock 3 shows the notification image; equal values show the
    ''' empty one.
    ''' </summary>
    Public ReadOnly Property v_CantidadErrorImagen() As Image
        Get
            If Me.cantidad > Me.v_CantidadStock Then
                Return My.Resources.Resources.notificaciones
            Else
                Return My.Resources.Resources.vacio
            End If
        End Get
    End Property

    Public ReadOnly Property v_CantidadPendienteEnPedidoLinea() As Decimal
        Get
            Return Me.Pedido_Linea.v_PendienteEntrega
        End Get
    End Property

    ''' <summary>
    ''' When the loaded invoice line has id 0, as it does when factura_linea_id is 0, the result is
    ''' "" without calling the invoice line.
    ''' </summary>
    Public Function getDiferenciaLineaNCyRemito() As String
        If Me.Factura_Linea.id = 0 Then
            Return ""
        Else
            Return Me.Factura_Linea.getDiferenciaLineaNCyRemito()
        End If
    End Function

    ''' <summary>
    ''' Clone copies the table columns. The related objects are then assigned by reference, so the
    ''' copy shares the same instances. Lazy lists such as lst_factura_Linea_Remito_Linea are not
    ''' assigned, so the copy loads them by its own id.
    ''' </summary>
    Public Function CloneAll() As remito_linea
        Dim ret As remito_linea = Clone()
        ret.Producto_Stk = Me.Producto_Stk
        ret.Producto = Me.Producto
        ret.Factura_Linea = Me.Factura_Linea
        ret.Remito = Me.Remito
        ret.Deposito_Origen = Me.Deposito_Origen
        ret.Deposito_Destino = Me.Deposito_Destino
        ret.cod_bar = Me.cod_bar
        ret.Servicio = Me.Servicio
        ret.Pedido_Linea = Me.Pedido_Linea
        ret.gasto_tipo_id = Me.gasto_tipo_id
        ret.GastoTipo = Me.GastoTipo
        Return ret
    End Function

    Public Shared Function _
    FillListByProducto_stk(ByVal producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & remito_linea.prefijo & modEntities.strSQL.ENTER _
                    & " WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("producto_stk_id", producto_stk_id)
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                DA.Fill(dt)
                remito_linea.CargarLista(dt, ret)
            End With
            Return ret
        End Using
    End Function


    ''' <summary>
    ''' Queries at most 100 ids per statement and appends every batch to one list: 250 ids run three
    ''' queries of 100, 100 and 50. A Nothing or empty list returns an empty list without querying.
    ''' </summary>
    Public Shared _
    Function FillListByFacturaLineaIds(ByVal FacturaLineaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) _
        As List(Of remito_linea)
        Dim ret As List(Of remito_linea) = New List(Of remito_linea)
        If FacturaLineaIDs Is Nothing OrElse FacturaLineaIDs.Count = 0 Then Return ret
        For i As Integer = 0 To FacturaLineaIDs.Count - 1 Step 100
            Dim batchFacturaLineaIDs As List(Of Integer) = FacturaLineaIDs.GetRange(i, Math.Min(100, FacturaLineaIDs.Count - i))
            Using cmd As New MySqlCommand
                With cmd
                    ' Ids are Integers, so the IN list holds only digits, minus signs and commas.
                    Dim strIds As String = String.Join(",", (From x In batchFacturaLineaIDs Select s = x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & remito_linea.prefijo & modEntities.strSQL.ENTER _
                       & " WHERE factura_linea_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim DA As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    DA.Fill(dt)
                    remito_linea.CargarLista(dt, ret)
                End With
            End Using
        Next
        Return ret
    End Function

    ''' <summary>
    ''' An empty list skips the query, but the list itself must not be Nothing, since Count is read
    ''' first.
    ''' </summary>
    Public Shared Function _
        FillListByRemitoIds(ByVal RemitoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of _
                                                                                                               remito_linea
                                                                                                               )
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            If RemitoIDs.Count > 0 Then
                With cmd
                    Dim strIds As String = String.Join(",", (From x In RemitoIDs Select s = x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & remito_linea.prefijo & modEntities.strSQL.ENTER _
                       & " WHERE remito_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim DA As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    DA.Fill(dt)
                    remito_linea.CargarLista(dt, ret)
                End With

            End If
            Return ret
        End Using
    End Function

    Public Shared Function _
        FillListByRemitoIdsAgrupado(ByVal RemitoIDs As List(Of Integer)) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            If RemitoIDs.Any Then
                With cmd
                    Dim strIds As String = String.Join(",", (From x In RemitoIDs Select s = x.ToString))
                    ' Depends on CAMPOS containing the exact text "rl.cantidad,", so that the
                    ' plain column is replaced by the SUM below.
                    .CommandText = "SELECT " & CAMPOS.Replace("rl.cantidad,", "")
                    .CommandText += ",GROUP_CONCAT(rl.id) as vGroupConcatIds"
                    .CommandText += "
                       , sum(rl.cantidad) AS cantidad
                    FROM
	                    remito r
                    JOIN remito_linea rl ON rl.remito_id = r.id
                    LEFT JOIN producto_stk ps ON ps.id = rl.producto_stk_id
                    LEFT JOIN producto p ON p.id = rl.producto_id                    
                    WHERE rl.remito_id IN (" & strIds & ")
                    GROUP BY rl.remito_id, IFNULL(rl.producto_id, ps.producto_id), rl.gasto_tipo_id, rl.descripcion"

                    ' Always uses the session connection; the caller cannot choose one.
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim DA As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    DA.Fill(dt)
                    remito_linea.CargarListaAgrupado(dt, ret)
                End With

            End If
            Return ret
        End Using
    End Function


    Private Shared Sub CargarListaAgrupado(ByRef Dt As DataTable, ByRef Lista As List(Of remito_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New remito_linea
                CargarFilaAgrupado(Fila, O)
                Lista.Add(O)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The shared column mapping fills the normal fields. Columns.Item returns Nothing when the
    ''' result set has no vGroupConcatIds column, and the field is then left untouched. A NULL value
    ''' becomes "", which the pending-quantity properties treat as ungrouped.
    ''' </summary>
    Private Shared Sub CargarFilaAgrupado(ByRef Fila As DataRow, ByRef O As remito_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)

        If Fila.Table.Columns.Item("vGroupConcatIds") IsNot Nothing Then
            If Fila("vGroupConcatIds") IsNot DBNull.Value Then
                O._vGroupConcatIds = Fila("vGroupConcatIds")
            Else
                O._vGroupConcatIds = ""
            End If
        End If
    End Sub

    Public Shared Function _
        FillListByIds(ByVal RemitoLineaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of _
                                                                                                            remito_linea
                                                                                                            )
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            If RemitoLineaIDs.Count > 0 Then
                With cmd
                    Dim strIds As String = String.Join(",", (From x In RemitoLineaIDs Select s = x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & remito_linea.prefijo & modEntities.strSQL.ENTER _
                       & " WHERE id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim DA As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    DA.Fill(dt)
                    remito_linea.CargarLista(dt, ret)
                End With

            End If
            Return ret
        End Using
    End Function

    ''' <summary>
    ''' Selects lines of remitos bound for the given sucursal that are not yet delivered (entregado
    ''' NULL), have an origin sucursal, are not annulled (NULL or 0) and whose pertenece is not
    ''' 'VNL'. Matching is on producto_id only, so lines that carry only a stock unit are excluded.
    ''' </summary>
    Public Shared Function _
        FillListProductosEnTraslado(productosIDs As List(Of Integer),
                                    sucursalDestinoId As Integer) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            If productosIDs.Count > 0 Then
                With cmd
                    Dim strIds As String = String.Join(",", (From x In productosIDs Select s = x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & remito_linea.prefijo & modEntities.strSQL.ENTER _
                       & " JOIN remito r ON r.id=rl.remito_id" & modEntities.strSQL.ENTER _
                       & " WHERE r.sucursal_destino_id = ?sucursalDestinoId" & modEntities.strSQL.ENTER _
                       & " AND rl.producto_id IN (" & strIds & ")" & modEntities.strSQL.ENTER _
                       & " AND ISNULL(r.entregado)" & modEntities.strSQL.ENTER _
                       & " AND r.sucursal_origen_id > 0" & modEntities.strSQL.ENTER _
                       & " AND (ISNULL(r.anulado) OR r.anulado=0)" & modEntities.strSQL.ENTER _
                       & " AND r.pertenece <> 'VNL'"
                    .Parameters.AddWithValue("sucursalDestinoId", sucursalDestinoId)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim DA As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    DA.Fill(dt)
                    remito_linea.CargarLista(dt, ret)
                End With

            End If
            Return ret
        End Using
    End Function

    ''' <summary>
    ''' Uses the session connection. An empty list returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListByPedidoLineaIds(PedidoLineaIDs As List(Of Integer)) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            If PedidoLineaIDs.Count > 0 Then
                With cmd
                    Dim strIds As String = String.Join(",", (From x In PedidoLineaIDs Select s = x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & remito_linea.prefijo & modEntities.strSQL.ENTER _
                       & " WHERE pedido_linea_id IN (" & strIds & ")"
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim DA As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    DA.Fill(dt)
                    remito_linea.CargarLista(dt, ret)
                End With

            End If
            Return ret
        End Using
    End Function
    ''' <summary>
    ''' Runs the same factura_linea_id IN query as FillListByFacturaLineaIds, but as one unbatched
    ''' statement, and the list must not be Nothing.
    ''' </summary>
    Public Shared Function FillListByVNLFacturaLineaIds(ByVal FacturaLineaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            If FacturaLineaIDs.Count > 0 Then
                With cmd
                    Dim strIds As String = String.Join(",", (From x In FacturaLineaIDs Select s = x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & remito_linea.prefijo & modEntities.strSQL.ENTER _
                       & " WHERE factura_linea_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim DA As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    DA.Fill(dt)
                    remito_linea.CargarLista(dt, ret)
                End With

            End If
            Return ret
        End Using
    End Function
#Region "Props"

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property


    Private _remito_id As Integer
    Public Property remito_id() As Integer
        Get
            Return _remito_id
        End Get
        Set(ByVal Value As Integer)
            _remito_id = Value
        End Set
    End Property


    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal Value As String)
            _descripcion = Value
        End Set
    End Property


    ''' <summary>
    ''' On rows from FillListByRemitoIdsAgrupado this holds the sum of the grouped lines'
    ''' quantities.
    ''' </summary>
    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return _cantidad
        End Get
        Set(ByVal Value As Decimal)
            _cantidad = Value
        End Set
    End Property


    Private _precio As Decimal
    Public Property precio() As Decimal
        Get
            Return _precio
        End Get
        Set(ByVal Value As Decimal)
            _precio = Value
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


    Private _producto_stk_id As Integer
    Public Property producto_stk_id() As Integer
        Get
            Return _producto_stk_id
        End Get
        Set(ByVal Value As Integer)
            _producto_stk_id = Value
        End Set
    End Property


    Private _deposito_origen_id As Integer
    Public Property deposito_origen_id() As Integer
        Get
            Return _deposito_origen_id
        End Get
        Set(ByVal Value As Integer)
            _deposito_origen_id = Value
        End Set
    End Property


    Private _deposito_destino_id As Integer
    Public Property deposito_destino_id() As Integer
        Get
            Return _deposito_destino_id
        End Get
        Set(ByVal Value As Integer)
            _deposito_destino_id = Value
        End Set
    End Property


    Private _factura_linea_id As Integer
    Public Property factura_linea_id() As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(ByVal Value As Integer)
            _factura_linea_id = Value
        End Set
    End Property


    Private _producto_id As Integer
    Public Property producto_id() As Integer
        Get
            Return _producto_id
        End Get
        Set(ByVal Value As Integer)
            _producto_id = Value
        End Set
    End Property


    Private _cod_bar As String
    Public Property cod_bar() As String
        Get
            Return _cod_bar
        End Get
        Set(ByVal Value As String)
            _cod_bar = Value
        End Set
    End Property


    Private _servicio_id As Integer
    Public Property servicio_id() As Integer
        Get
            Return _servicio_id
        End Get
        Set(ByVal Value As Integer)
            _servicio_id = Value
        End Set
    End Property


    Private _trabajo_precio_id As Integer
    Public Property trabajo_precio_id() As Integer
        Get
            Return _trabajo_precio_id
        End Get
        Set(ByVal Value As Integer)
            _trabajo_precio_id = Value
        End Set
    End Property


    ''' <summary>
    ''' Id of another remito_linea row; Remito_Linea loads that row on first read.
    ''' </summary>
    Private _remito_linea_id As Integer
    Public Property remito_linea_id() As Integer
        Get
            Return _remito_linea_id
        End Get
        Set(ByVal Value As Integer)
            _remito_linea_id = Value
        End Set
    End Property

    Private _pedido_linea_id As Integer
    Public Property pedido_linea_id() As Integer
        Get
            Return _pedido_linea_id
        End Get
        Set(ByVal Value As Integer)
            _pedido_linea_id = Value
        End Set
    End Property

    Private _gasto_tipo_id As Integer
    Public Property gasto_tipo_id() As Integer
        Get
            Return _gasto_tipo_id
        End Get
        Set(ByVal Value As Integer)
            _gasto_tipo_id = Value
        End Set
    End Property


    ''' <summary>
    ''' Compared against the dbCOLUMNS default by vEstaAnulada, so only a real date marks the line
    ''' as annulled.
    ''' </summary>
    Private _anulada As DateTime
    Public Property anulada() As DateTime
        Get
            Return _anulada
        End Get
        Set(ByVal Value As DateTime)
            _anulada = Value
        End Set
    End Property


    ''' <summary>
    ''' vCargada treats any non-default value as a delivered line.
    ''' </summary>
    Private _fecha_entrega As DateTime
    Public Property fecha_entrega() As DateTime
        Get
            Return _fecha_entrega
        End Get
        Set(ByVal Value As DateTime)
            _fecha_entrega = Value
        End Set
    End Property


    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value

        End Set
    End Property

    Private _Remito As remito
    Public Property Remito() As remito
        Get
            ' Lazy pattern shared by the related-object properties: the first read creates an
            ' empty object, loads it only when the id is above 0, and caches it. Later changes to
            ' remito_id do not reload it until the property is set to Nothing.
            If _Remito Is Nothing Then
                _Remito = New remito
                If _remito_id > 0 Then _Remito.FillByremito(_remito_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Remito
        End Get
        Set(ByVal value As remito)
            _Remito = value
        End Set
    End Property


    Private _Producto_Stk As producto_stk
    Public Property Producto_Stk() As producto_stk
        Get
            ' Loading the stock unit also loads its parent Producto explicitly, which the cost,
            ' price and barcode properties read through Producto_Stk.Producto.
            If _Producto_Stk Is Nothing Then
                _Producto_Stk = New producto_stk
                If _producto_stk_id > 0 Then
                    _Producto_Stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                    _Producto_Stk.Producto.FillByproducto(_Producto_Stk.producto_id, ClsVariablesSesion.Instancia.getConn)
                End If

            End If
            Return _Producto_Stk
        End Get
        Set(ByVal value As producto_stk)
            _Producto_Stk = value
        End Set
    End Property

    Dim _ProductoCantidad As producto_cantidad

    Public Property ProductoCantidad() As producto_cantidad 'Sirve para generar (y marcar caduco en caso de que se modifique) remitos de ajuste de stock.
        Get
            If _ProductoCantidad Is Nothing Then
                _ProductoCantidad = New producto_cantidad
                ' Built only for lines with a product, no stock unit, and a product that is not a
                ' stock item; otherwise it stays an empty producto_cantidad. The origin deposit is
                ' preferred over the destination. cantidad is copied on the first read only, so
                ' later changes to cantidad are not reflected.
                If Me.producto_stk_id = 0 AndAlso Me.producto_id > 0 AndAlso Not Me.Producto.es_producto_stk Then
                    _ProductoCantidad.producto_id = Me.producto_id
                    If Me.deposito_origen_id > 0 Then
                        _ProductoCantidad.deposito_id = Me.deposito_origen_id
                    Else
                        _ProductoCantidad.deposito_id = Me.deposito_destino_id
                    End If
                    _ProductoCantidad.cantidad = Me.cantidad
                End If

            End If
            Return _ProductoCantidad
        End Get
        Set(ByVal value As producto_cantidad)
            _ProductoCantidad = value
        End Set
    End Property


    Dim _Deposito_Origen As deposito


    Public Property Deposito_Origen() As deposito
        Get
            ' The deposit comes from the session's enumeration list, not from the database, so the
            ' returned object is the same instance every other holder of that list sees.
            If _Deposito_Origen Is Nothing Then
                _Deposito_Origen = New deposito
                If _deposito_origen_id > 0 Then
                    ' An id of 0, or one missing from ClsEnumerados.Instancia.lst_Deposito, gives an
                    ' empty deposito.
                    _Deposito_Origen = If(ClsEnumerados.Instancia.lst_Deposito.FirstOrDefault(Function(d) d.id = _deposito_origen_id), _Deposito_Origen)
                End If

            End If
            Return _Deposito_Origen
        End Get
        Set(ByVal value As deposito)
            _Deposito_Origen = value
        End Set
    End Property
    Dim _Deposito_Destino As deposito


    Public Property Deposito_Destino() As deposito
        Get
            ' Resolved the same way as Deposito_Origen, through deposito_destino_id and the shared
            ' enumeration list.
            If _Deposito_Destino Is Nothing Then
                _Deposito_Destino = New deposito
                If _deposito_destino_id > 0 Then
                    _Deposito_Destino = If(ClsEnumerados.Instancia.lst_Deposito.FirstOrDefault(Function(d) d.id = _deposito_destino_id), _Deposito_Destino)
                End If

            End If
            Return _Deposito_Destino
        End Get
        Set(ByVal value As deposito)
            _Deposito_Destino = value
        End Set
    End Property

    Private _Factura_Linea As factura_linea
    Public Property Factura_Linea() As factura_linea
        Get
            If _Factura_Linea Is Nothing Then
                _Factura_Linea = New factura_linea
                If _factura_linea_id > 0 Then
                    If Me._factura_linea_id > 0 Then _Factura_Linea.FillByfactura_linea(Me.factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_Linea
        End Get
        Set(ByVal value As factura_linea)
            _Factura_Linea = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If _producto_id > 0 Then _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property

    Private _OrdenEntregaRetiroLinea As orden_entrega_retiro_linea
    ''' <summary>
    ''' Reverse lookup by this line's own id, so an unsaved line (id 0) keeps an empty object.
    ''' </summary>
    Public Property OrdenEntregaRetiroLinea() As orden_entrega_retiro_linea
        Get
            If _OrdenEntregaRetiroLinea Is Nothing Then
                _OrdenEntregaRetiroLinea = New orden_entrega_retiro_linea

                If _id > 0 Then _OrdenEntregaRetiroLinea.FillByRemitoLinea(_id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _OrdenEntregaRetiroLinea
        End Get
        Set(ByVal value As orden_entrega_retiro_linea)
            _OrdenEntregaRetiroLinea = value
        End Set
    End Property

    Dim _lst_ordencompra_linea_comprobante_linea As List(Of ordencompra_linea_comprobante_linea)
    Public Property lst_ordencompra_linea_comprobante_linea() As List(Of ordencompra_linea_comprobante_linea)
        Get
            If _lst_ordencompra_linea_comprobante_linea Is Nothing Then
                _lst_ordencompra_linea_comprobante_linea = New List(Of ordencompra_linea_comprobante_linea)
                If _id > 0 Then _lst_ordencompra_linea_comprobante_linea = ordencompra_linea_comprobante_linea.FillListByRemito_linea(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ordencompra_linea_comprobante_linea
        End Get
        Set(ByVal value As List(Of ordencompra_linea_comprobante_linea))
            _lst_ordencompra_linea_comprobante_linea = value
        End Set
    End Property

    Dim _lst_Factura_Linea_Remito_Linea As List(Of factura_linea_remito_linea)


    ''' <summary>
    ''' An unsaved line gets an empty list, so the pending quantities equal cantidad. On grouped
    ''' rows id is only one member of the group, which is why the pending properties use
    ''' vGroupConcatIds instead.
    ''' </summary>
    Public Property lst_factura_Linea_Remito_Linea() As List(Of factura_linea_remito_linea)
        Get
            If _lst_Factura_Linea_Remito_Linea Is Nothing Then
                _lst_Factura_Linea_Remito_Linea = New List(Of factura_linea_remito_linea)
                If _id > 0 Then _lst_Factura_Linea_Remito_Linea = factura_linea_remito_linea.FillListByRemito_linea(id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _lst_Factura_Linea_Remito_Linea
        End Get
        Set(ByVal value As List(Of factura_linea_remito_linea))
            _lst_Factura_Linea_Remito_Linea = value
        End Set
    End Property

    Dim _Servicio As servicio


    ''' <summary>
    ''' Taken from the session's service list; an id that is not in it leaves an empty servicio.
    ''' </summary>
    Public Property Servicio() As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New servicio
                If _servicio_id > 0 Then
                    Dim _Servicios = ClsEnumerados.Instancia.lstServicio.Find(Function(x) x.id = _servicio_id)
                    If _Servicios IsNot Nothing Then
                        _Servicio = _Servicios
                    End If
                End If
            End If
            Return _Servicio
        End Get
        Set(ByVal value As servicio)
            _Servicio = value
        End Set
    End Property
    Dim _Pedido_Linea As pedido_linea


    Public Property Pedido_Linea() As pedido_linea
        Get
            If _Pedido_Linea Is Nothing Then
                _Pedido_Linea = New pedido_linea
                If _pedido_linea_id > 0 Then _Pedido_Linea.FillBypedido_linea(_pedido_linea_id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _Pedido_Linea
        End Get
        Set(ByVal value As pedido_linea)
            _Pedido_Linea = value
        End Set
    End Property
    Dim _Trabajo_Precio As trabajo_precio


    Public Property Trabajo_Precio() As trabajo_precio
        Get
            If _Trabajo_Precio Is Nothing Then
                _Trabajo_Precio = New trabajo_precio
                If _trabajo_precio_id > 0 Then _Trabajo_Precio.FillBytrabajo_precio(_trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _Trabajo_Precio
        End Get
        Set(ByVal value As trabajo_precio)
            _Trabajo_Precio = value
        End Set
    End Property
    Dim _Remito_Linea As remito_linea


    Public Property Remito_Linea() As remito_linea
        Get
            If _Remito_Linea Is Nothing Then
                _Remito_Linea = New remito_linea
                If Me._remito_linea_id > 0 AndAlso _remito_linea_id > 0 Then _Remito_Linea.FillByremito_linea(Me.remito_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Remito_Linea
        End Get
        Set(ByVal value As remito_linea)
            _Remito_Linea = value
        End Set
    End Property

    Dim _GastoTipo As gasto_tipo
    Public Property GastoTipo() As gasto_tipo
        Get
            If _GastoTipo Is Nothing Then
                _GastoTipo = New gasto_tipo
                If _gasto_tipo_id > 0 AndAlso _gasto_tipo_id > 0 Then _GastoTipo.FillBygasto_tipo(_gasto_tipo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _GastoTipo
        End Get
        Set(value As gasto_tipo)
            _GastoTipo = value
        End Set
    End Property


#End Region

#Region "Propiedades de Clase"

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "remito_linea"
        End Get
    End Property

    ''' <summary>
    ''' Every SELECT aliases the table as "rl", which is why conditions such as rl.servicio_id and
    ''' the JOINs on rl.remito_id resolve.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return "rl"
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    ''' <summary>
    ''' Rewrites the column list's own table prefix to "rl." so it matches the alias used in the
    ''' FROM clauses of this class.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo() & ".")
        End Get
    End Property

    ''' <summary>
    ''' dbTABLAS.Nuevo runs for every instance, including the empty ones the lazy getters and
    ''' loaders create before filling them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
#End Region

#Region "Manejo de Datos"

    Public Function Clone() As remito_linea
        Dim ret As New remito_linea

        dbTABLAS.Clone(Me, tabla, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Appends to the given list instead of replacing it, which lets FillListByFacturaLineaIds
    ''' collect all its batches into one list.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of remito_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New remito_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As remito_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Shared _
    Function FillList(ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo()
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                DA.Fill(dt)
                remito_linea.CargarLista(dt, ret)
            End With
            Return ret
        End Using
    End Function

    Public Shared _
    Function FillListByRemito(ByVal remito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo() & strSQL.ENTER
                .CommandText &= "WHERE remito_id = ?remito_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("remito_id", remito_id)

                Dim DA As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                DA.Fill(dt)
                remito_linea.CargarLista(dt, ret)
            End With
            Return ret
        End Using
    End Function

    Public Shared _
    Function FillListByFacturaLinea(ByVal factura_linea_id As Integer, _
                                    ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo() & strSQL.ENTER
                .CommandText &= "WHERE factura_linea_id = ?factura_linea_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("factura_linea_id", factura_linea_id)

                Dim DA As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                DA.Fill(dt)
                remito_linea.CargarLista(dt, ret)
            End With
            Return ret
        End Using
    End Function


    Public Shared _
    Function FillListByServicio(ByVal servicio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo() & strSQL.ENTER
                .CommandText &= "WHERE rl.servicio_id = ?servicio_id " & strSQL.ENTER
                .Parameters.AddWithValue("?servicio_id", servicio_id)
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                DA.Fill(dt)
                remito_linea.CargarLista(dt, ret)
            End With
            Return ret
        End Using

    End Function


    Public Shared _
    Function FillListByPedido_Linea_Id(ByVal pedido_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim ret As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo() & strSQL.ENTER
                .CommandText &= "WHERE rl.pedido_linea_id = ?pedido_linea_id " & strSQL.ENTER
                .Parameters.AddWithValue("?pedido_linea_id", pedido_linea_id)
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                DA.Fill(dt)
                remito_linea.CargarLista(dt, ret)
            End With
            Return ret
        End Using

    End Function
    ''' <summary>
    ''' When no row matches, the object is left unchanged, including its id.
    ''' </summary>
    Public Sub FillByremito_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo() & strSQL.ENTER
                .CommandText &= "WHERE id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DA As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                DA.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, _
                           Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id returned by dbTABLAS.Insert is written back to this object, so lazy lists keyed
        ' on id can load afterwards.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A result of 0 or less leaves the current id in place, so the method returns the id the
        ' object already had.
        Dim _id = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If _id > 0 Then
            Me.id = _id
        End If
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

End Class
