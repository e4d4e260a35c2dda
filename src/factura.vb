' Builds display text for a factura from its payments, lines, customer, branch and user, and also
' holds a few cached members and two database count checks. The text properties read lst_Pago and
' lst_FacturaLinea on every call and rebuild the string each time. The guarantor list, the marking
' remito and the marked quantity are filled on first read and kept in backing fields. nroRepetido
' and ExistenFacturas run COUNT(*) queries with MySqlCommand on the session connection from
' ClsVariablesSesion, so that connection must be usable before either is read.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Transactions

Imports modFunciones

Partial Public Class factura

    ''' <summary>
    ''' These are the tipo_factura values that the type checks below compare against. nroRepetido
    ''' writes the same texts as SQL literals, so changing a value here without changing those
    ''' literals makes the numbering check match different rows.
    ''' </summary>
    Public Const TIPO_ORDEN_BENEFICIO As String = "ORDEN BENEFICIO"
    Public Const TIPO_BAJA_STOCK As String = "BAJA STOCK"
    Public Const TIPO_REINGRESO_STOCK As String = "REINGRESO STOCK"
    Public Const TIPO_VENTA As String = "VENTA"
    Public Const TIPO_NC_VENTA As String = "NOTA DE CREDITO"
    Public Const TIPO_ND_VENTA As String = "NOTA DE DEBITO"
    Public Const TIPO_COMPRA As String = "COMPRA"
    Public Const TIPO_NC_COMPRA As String = "NC COMPRA"
    Public Const TIPO_ND_COMPRA As String = "ND COMPRA"
    Public Const TIPO_PAGO_IMPUESTO As String = "PAGO IMPUESTO"
    ''' <summary>
    ''' Backing fields for the private wrapper properties further down. Nothing in
    ''' __npLstGarantesContratoCtaCte means the guarantor list has not been loaded yet.
    ''' </summary>
    Dim __npLstGarantesContratoCtaCte As List(Of entidad)
    Dim __v_TotalPromocion As Decimal

#Region "Fields CTE"

#End Region

    ''' <summary>
    ''' A card payment shows as installments plus card name, and any other payment shows its method
    ''' name. The rounded amount and a " | " separator are added only when there is more than one
    ''' payment, so a single payment gives just the text and one trailing space. For example, a
    ''' 3-installment card payment of 100.456 next to a second payment gives "3c &lt;card&gt;
    ''' $100.46 | " followed by the second entry.
    ''' </summary>
    Public ReadOnly Property vDetalleFormaPago As String
        Get
            Dim result As String = ""
            For Each pag As modEntities.pago In lst_Pago
                If pag.Forma_pago.tipo = "TARJETA" Then
                    result &= pag.PagoTarjeta.cuotas & "c " & pag.PagoTarjeta.v_TarjetaNombre & If(lst_Pago.Count > 1, " $" & Math.Round(pag.vImportePeso, 2) & " | ", " ")
                Else
                    result &= pag.NombreFormaPago & If(lst_Pago.Count > 1, " $" & Math.Round(pag.vImportePeso, 2) & " | ", " ")
                End If
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Uses the same layout as vDetalleFormaPago, except the amount and " | " are always added. Any
    ''' non-empty payment list therefore ends with a separator, and an empty list gives "".
    ''' </summary>
    Public ReadOnly Property vDetalleFormasPago As String
        Get
            Dim result As String = ""
            For Each pag As pago In lst_Pago
                If pag.Forma_pago.tipo = "TARJETA" Then
                    result &= pag.PagoTarjeta.cuotas & "c " & pag.PagoTarjeta.v_TarjetaNombre & " $" & Math.Round(pag.vImportePeso, 2) & " | "
                Else
                    result &= pag.NombreFormaPago & " $" & Math.Round(pag.vImportePeso, 2) & " | "
                End If
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Gives one entry per payment, joined with no trailing separator. The method abbreviation is
    ''' used when it is non-empty, otherwise the full name. It is followed by importe rather than
    ''' vImportePeso, formatted with FormatCurrency in the current culture.
    ''' </summary>
    Public ReadOnly Property vDetallePagosAbrev As String
        Get
            Return String.Join(" | ", Me.lst_Pago.Select(Function(x) (If(x.Forma_pago.abreviatura <> "", x.Forma_pago.abreviatura, x.NombreFormaPago)) & " " & FormatCurrency(Math.Round(x.importe, 2), 2)))
        End Get
    End Property

    ''' <summary>
    ''' Each description is followed by a space and a newline. TrimEnd strips the last space and
    ''' newline, so the final line has no trailing break.
    ''' </summary>
    Public ReadOnly Property vDetalleLineas As String
        Get
            Dim result As String = ""
            For Each linea As factura_linea In lst_FacturaLinea
                result &= String.Format("{0} {1}", linea.descripcion, Environment.NewLine)
            Next
            Return result.TrimEnd
        End Get
    End Property

    Public ReadOnly Property vDetalleCantLineasPrecio As String
        Get
            Dim result As String = ""
            For Each linea As factura_linea In lst_FacturaLinea
                ' Convert.ToInt32 rounds a fractional quantity to the nearest even integer at the
                ' midpoint, so a quantity of 2.5 is shown as 2. The amount is the line subtotal
                ' from vSubtotalAFecha, rounded to two decimals.
                result &= String.Format("{0} {1} ${2} {3}", Convert.ToInt32(linea.cantidad), linea.descripcion, Math.Round(linea.vSubtotalAFecha(), 2), Environment.NewLine)
            Next
            Return result.TrimEnd
        End Get
    End Property

    Public ReadOnly Property vDetallePagos As String
        Get
            ' Puts the rounded importe before the method text, which is the reverse of the order
            ' in vDetallePagosAbrev.
            Return String.Join(" | ", Me.lst_Pago.Select(Function(x) Math.Round(x.importe, 2) & " " & x.vFormaPago))
        End Get
    End Property

    Public ReadOnly Property vStrNroContratos As String
        Get
            ' Only lines with a non-zero contrato_id contribute, and a repeated contract number is
            ' listed once.
            Return String.Join(" | ", Me.lst_FacturaLinea.Where(Function(fl) fl.contrato_id <> 0).Select(Function(fl) fl.Contrato.numero).Distinct.Distinct)
        End Get
    End Property

    Public ReadOnly Property v_NombreFormaPago As String
        Get
            If Me.lst_Pago.Any Then
                ' Returns only the first payment's method name, so a split payment reports only
                ' its first method.
                Return Me.lst_Pago(0).NombreFormaPago
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_TipoComprobante As String
        Get
            ' Credit and debit notes on either the sales or purchase side are recognised first.
            ' Only after that is tipo checked: "X" gives "PREFACTURA", and any other letter gives
            ' "FACTURA " plus the letter, so tipo "B" gives "FACTURA B". The returned texts carry
            ' accents that the constants do not.
            Return If(tipo_factura = factura.TIPO_NC_COMPRA Or tipo_factura = factura.TIPO_NC_VENTA, "NOTA DE CRÉDITO", If(tipo_factura = factura.TIPO_ND_COMPRA Or tipo_factura = factura.TIPO_ND_VENTA, "NOTA DE DÉBITO", If(tipo = "X", "PREFACTURA", "FACTURA " & tipo)))
        End Get
    End Property

    Public ReadOnly Property vAbreviacionTipoFac As String
        Get
            Dim result As String
            ' Purchases and sales both map to "Fc". Stock, benefit order and tax payment types
            ' fall through to "".
            Select Case tipo_factura
                Case factura.TIPO_COMPRA
                    result = "Fc"
                Case factura.TIPO_NC_COMPRA
                    result = "Nc"
                Case factura.TIPO_NC_VENTA
                    result = "Nc"
                Case factura.TIPO_ND_COMPRA
                    result = "Nd"
                Case factura.TIPO_ND_VENTA
                    result = "Nd"
                Case factura.TIPO_VENTA
                    result = "Fc"
                Case Else
                    result = ""
            End Select
            Return result
        End Get
    End Property

    Public ReadOnly Property AyNentidad As String
        Get
            Return Entidad.vAyN
        End Get
    End Property

    Public ReadOnly Property vClienteIdentificacion As String
        Get
            Dim _entidadApyN As String = AyNentidad
            ' The legajo part is added only for a positive legajo, so legajo 0 leaves a trailing
            ' space after the name. The branch trade name is appended after " - " only when
            ' vNombreFantasia, given the entity name, returns non-empty text.
            Dim result As String = String.Format("{0} {1}", _entidadApyN, IIf(Cliente.legajo > 0, String.Format("(Legajo:{0})", Cliente.legajo), ""))
            Dim _vSucNombreFantasia As String = ClienteSucursal.vNombreFantasia(_entidadApyN)
            If _vSucNombreFantasia <> "" Then
                result &= " - " & _vSucNombreFantasia
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property v_zonaId As Integer
        Get
            Return Me.ClienteSucursal.zona_id
        End Get
    End Property

    Public ReadOnly Property v_SucursalNombre As String
        Get
            Return Me.Sucursal.v_EmpresaSucursal
        End Get
    End Property

    Public ReadOnly Property v_SucursalNombreSimple As String
        Get
            Return Me.Sucursal.nombre
        End Get
    End Property

    Public ReadOnly Property UsuarioNombre As String
        Get
            Return Usuario.usuario
        End Get
    End Property

    Public ReadOnly Property v_ApeyNom As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property vEntidadApeYNom As String
        Get
            Return Entidad.ApeyNom
        End Get
    End Property

    Public ReadOnly Property vDireccCliente As String
        Get
            Return Cliente.domicilio
        End Get
    End Property

    Public ReadOnly Property vZonaCliente As String
        Get
            Return ClienteSucursal.vZonaNombre
        End Get
    End Property

    Public ReadOnly Property v_cuitOdni As String
        Get
            Return Entidad.cuitOdni
        End Get
    End Property

    Public ReadOnly Property vRazonSocialProvOrdenBeneficio As String
        Get
            Return Me.ProveedorOrdenBeneficio.razon_social
        End Get
    End Property

    Public ReadOnly Property v_Registro As String
        Get
            ' Produces text such as "<user> en <branch name>".
            Return Me.UsuarioNombre & " en " & Me.v_SucursalNombreSimple
        End Get
    End Property

    Public ReadOnly Property v_Marcado As String
        Get
            ' Reads the "marcado" extra only when the marcado flag is set; otherwise it returns
            ' "".
            Return If(Me.marcado, Me.getAdicional("marcado"), "")
        End Get
    End Property

    Public ReadOnly Property visFcCliente As Boolean
        Get
            Return If((tipo_factura = TIPO_VENTA Or tipo_factura = TIPO_NC_VENTA Or tipo_factura = TIPO_ND_VENTA), True, False)
        End Get
    End Property

    Public ReadOnly Property v_MasDatos As String
        Get
            Dim result As String = ""
            ' Reading Length throws if ticket_proforma is Nothing. The " / " separator appears
            ' only when a proforma ticket exists.
            If ticket_proforma.Length > 0 Then
                result = ticket_proforma & " / "
            End If
            result &= observacion
            Return result

        End Get
    End Property

    Public ReadOnly Property v_isPreFactura As Boolean
        Get
            ' The "X" letter is the same pre-invoice marker that v_TipoComprobante turns into
            ' "PREFACTURA".
            Return If(tipo = "X", True, False)
        End Get
    End Property

    Public Shared ReadOnly Property vNombreAdicTipoNota As String
        Get
            ' This is the key under which the kind of note is stored among the extras;
            ' vEsDevolucion reads it.
            Return "tipo_nota"
        End Get
    End Property

    Public ReadOnly Property vAdicionalesFactura() As String
        Get
            Dim _Transporte As String = Me.getAdicional("transporte_remito")
            Dim _valorDeclarado As String = Me.getAdicional("valor_declarado_remito")
            If _valorDeclarado.Length > 0 Then
                _valorDeclarado = _valorDeclarado
            Else
                ' An empty declared value becomes 0. The "> 0" test below then relies on Visual
                ' Basic converting the stored text to a number.
                _valorDeclarado = 0
            End If
            Dim _Descripcion_linea_remito As String = Me.getAdicional("descripcion_linea_remito")
            Dim _Cantidad_linea_remito As String = Me.getAdicional("cantidad_linea_remito")

            ' Each part appears only when its extra is present. Every part after the transport
            ' starts with "/ ", so without a transport the text begins with "/". For example,
            ' transport "T1" and declared value "500" give "Transporte : T1 / Valor Declarado :
            ' 500 ".
            Return IIf(_Transporte.Length > 0, "Transporte : " & _Transporte & " ", "") +
                    IIf(_valorDeclarado > 0, "/ Valor Declarado : " & _valorDeclarado & " ", "") +
                    IIf(_Descripcion_linea_remito.Length > 0, "/ Lineas : " & _Descripcion_linea_remito & " ", "") +
                    IIf(_Cantidad_linea_remito.Length > 0, "/ Cantidad : " & _Cantidad_linea_remito & " ", "")
        End Get
    End Property

    Public ReadOnly Property vEsDevolucion As Boolean
        Get
            ' Only sales credit notes can count as returns; every other type gives False.
            If tipo_factura = TIPO_NC_VENTA Then
                ' When the tipo_nota extra is filled, its value alone decides the result through
                ' hasAdicional with "DEVOLUCION".
                If Not String.IsNullOrWhiteSpace(Me.getAdicional(vNombreAdicTipoNota)) Then
                    Return Me.hasAdicional(vNombreAdicTipoNota, "DEVOLUCION")
                Else
                    ' Without that extra, the lines decide: a product line with no service, any
                    ' stock line, or a service line whose service equals that of the credited line
                    ' reached through CredDeb.Factura_linea. The operators are evaluated left to
                    ' right, so the service comparison is reached only when neither of the first
                    ' two tests holds.
                    Return Me.lst_FacturaLinea.Exists(Function(x) (x.producto_id > 0 And x.servicio_id = 0) Or
                                                                x.producto_stk_id > 0 OrElse
                                                                (x.servicio_id > 0 And x.servicio_id = x.CredDeb.Factura_linea.servicio_id))
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property v_isHavePagoTarjeta() As Boolean
        Get
            ' Matches on the method name containing "tarjeta" in any case. vDetalleFormaPago
            ' instead checks whether tipo equals "TARJETA".
            If (Me.lst_Pago.Where(Function(p) p.Forma_pago.nombre.ToLower.Contains("tarjeta")).Count > 0) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property v_isHaveCompleteDataPagoTarjeta() As Boolean
        Get
            ' Returns True when there are no card payments. It returns False at the first card
            ' payment whose coupon is 0 or whose batch is Nothing.
            For Each pp In Me.lst_Pago.Where(Function(p) p.Forma_pago.nombre.ToLower.Contains("tarjeta")).ToList
                If pp.PagoTarjeta.cupon = 0 Or pp.PagoTarjeta.Lote_ Is Nothing Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property v_isHavePagoChequeTercero() As Boolean
        Get
            ' Matches any payment type whose uppercased text contains "CHEQUE TERCERO", which also
            ' covers the E-CHEQ variant.
            If (Me.lst_Pago.Where(Function(p) p.Forma_pago.tipo.ToUpper.Contains("CHEQUE TERCERO") Or p.Forma_pago.tipo.ToUpper.Contains("E-CHEQ CHEQUE TERCERO")).Count > 0) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property v_isHaveCompleteDataPagoCheque() As Boolean
        Get
            ' Returns True when there are no third-party cheque payments, and False as soon as one
            ' has an empty cheque number.
            For Each pp In Me.lst_Pago.Where(Function(p) p.Forma_pago.tipo.ToUpper.Contains("CHEQUE TERCERO") Or p.Forma_pago.tipo.ToUpper.Contains("E-CHEQ CHEQUE TERCERO")).ToList
                If pp.ChequeMovimiento.Cheque.nro_cheque.Length = 0 Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property lst_Productos_stk() As List(Of producto_stk)
        Get
            ' Builds a new list on every read, holding the stock items of lines with a positive
            ' producto_stk_id in line order.
            Dim result As New List(Of producto_stk)
            For Each linea In Me.lst_FacturaLinea
                If linea.producto_stk_id > 0 Then
                    result.Add(linea.Producto_stk)
                End If
            Next
            Return result
        End Get
    End Property

    Private Property _npLstGarantesContratoCtaCte As List(Of entidad)
        Get
            Return __npLstGarantesContratoCtaCte
        End Get
        Set(value As List(Of entidad))
            __npLstGarantesContratoCtaCte = value
        End Set
    End Property

    Public Property nplstGarantesContratoCtaCte As List(Of entidad)
        Get
            ' On first read the list starts empty. When the JSON data holds guarantor ids, it is
            ' replaced by the entities loaded for those ids through the session connection. The
            ' result, even an empty list, is cached, so later changes to the id list are not seen
            ' until the setter puts Nothing back.
            If _npLstGarantesContratoCtaCte Is Nothing Then
                _npLstGarantesContratoCtaCte = New List(Of entidad)
                If JsonFactura.lstIdGarantesContratoCtaCte IsNot Nothing AndAlso JsonFactura.lstIdGarantesContratoCtaCte.Any Then
                    _npLstGarantesContratoCtaCte = modEntities.entidad.FillListByEntidadIds(JsonFactura.lstIdGarantesContratoCtaCte, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _npLstGarantesContratoCtaCte
        End Get
        Set(value As List(Of entidad))
            _npLstGarantesContratoCtaCte = value
        End Set
    End Property

    Private Property _v_TotalPromocion As Decimal
        Get
            Return __v_TotalPromocion
        End Get
        Set(value As Decimal)
            __v_TotalPromocion = value
        End Set
    End Property

    Public Property v_TotalPromocion As Decimal
        Get
            ' This is a stored value; nothing in this class computes it.
            Return Me._v_TotalPromocion
        End Get
        Set(value As Decimal)
            Me._v_TotalPromocion = value
        End Set

    End Property

    Public ReadOnly Property v_cantidadMarcada As Integer
        Get
            ' Zero is taken to mean "not yet counted", so a factura with no marked products calls
            ' cantidadProductosMarcados again on every read.
            If _v_cantidadMarcada = 0 Then
                _v_cantidadMarcada = Me.cantidadProductosMarcados()
            End If
            Return _v_cantidadMarcada
        End Get
    End Property
    Public ReadOnly Property nroRepetido(Optional entidadID As Integer = 0) As Boolean
        Get
            Using cmd As New MySqlCommand()
                With cmd
                    .CommandText = "SELECT COUNT(*) FROM factura "
                    ' The query excludes this row's own id, so a saved factura does not match
                    ' itself. It counts rows with the same number, letter and conciliado value,
                    ' and the narrowing below then picks which types share a numbering.
                    .CommandText &= " WHERE id <> ?id AND nro_factura = ?nro_factura AND tipo = ?tipo AND conciliado = ?conciliado"
                    .Parameters.AddWithValue("?id", id)
                    .Parameters.AddWithValue("?tipo", tipo)
                    .Parameters.AddWithValue("?conciliado", conciliado)
                    .Parameters.AddWithValue("?nro_factura", nro_factura)
                    ' Contains is a substring test, so "COMPRA", "NC COMPRA" and "ND COMPRA" all
                    ' take the purchase path at the end. That path adds no branch or point-of-sale
                    ' filter.
                    If Not tipo_factura.Contains(TIPO_COMPRA) Then
                        .CommandText &= " AND sucursal_id = ?sucursal_id AND  pto_vta_id=?pto_vta_id "
                        .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                        .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                        ' Stock removals and stock reentries share one numbering per branch and
                        ' point of sale.
                        If {TIPO_BAJA_STOCK, TIPO_REINGRESO_STOCK}.Contains(tipo_factura) Then
                            .CommandText &= " AND tipo_factura IN ('BAJA STOCK','REINGRESO STOCK') "
                        ElseIf {TIPO_PAGO_IMPUESTO}.Contains(tipo_factura.ToUpper) Then
                            .CommandText &= " AND tipo_factura IN ('PAGO IMPUESTO') "
                        ElseIf tipo_factura = TIPO_ORDEN_BENEFICIO Then
                            .CommandText &= " AND tipo_factura IN ('ORDEN BENEFICIO') "
                        Else
                            ' On a fiscal printer, sales credit notes are numbered apart from
                            ' sales and debit notes. Other fiscal points of sale compare the exact
                            ' type through a parameter.
                            If Pto_vta.vEsFiscal Then
                                If Pto_vta.vEsImpresoraFiscal Then
                                    If tipo_factura = TIPO_NC_VENTA Then
                                        .CommandText &= " AND tipo_factura IN ('NOTA DE CREDITO') "
                                    Else
                                        .CommandText &= " AND tipo_factura IN ('VENTA','NOTA DE DEBITO') "
                                    End If

                                Else
                                    ' Se evalua estrictamente el tipo de factura en datos no fiscales
                                    ' en fiscales se hace lo mismo pero por el momento y previo al 
                                    ' testeo de numeracion fiscal de las facturas desde aqui
                                    .CommandText &= " AND tipo_factura = ?tipo_factura"
                                    .Parameters.AddWithValue("?tipo_factura", tipo_factura)
                                End If
                            Else
                                ' A non-fiscal point of sale shares one sequence among sales,
                                ' credit notes and debit notes.
                                .CommandText &= " AND tipo_factura IN ('VENTA','NOTA DE CREDITO','NOTA DE DEBITO') "
                            End If
                        End If
                    Else
                        ' Purchase credit notes are checked on their own, while purchases and
                        ' purchase debit notes share a sequence.
                        If tipo_factura = TIPO_NC_COMPRA Then
                            .CommandText &= " AND tipo_factura IN ('NC COMPRA') "
                        Else
                            .CommandText &= " AND tipo_factura IN ('COMPRA','ND COMPRA') "
                        End If
                    End If
                    ' entidadID 0 leaves the check open to every entity; a positive value limits
                    ' it to that entity.
                    If entidadID > 0 Then
                        .CommandText &= " AND entidad_id = ?entidadID"
                        .Parameters.AddWithValue("?entidadID", entidadID)
                    End If
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    ' ExecuteScalar returns an Object holding the count, and "> 0" relies on
                    ' late-bound conversion. Any match means the number is repeated.
                    If .ExecuteScalar > 0 Then
                        nroRepetido = True
                    Else
                        nroRepetido = False
                    End If
                End With
            End Using
        End Get
    End Property

    Public Shared Function ExistenFacturas(lstTipoFactura As List(Of String), Optional entidad_id As Integer = 0, Optional sucursal_id As Integer = 0) As Boolean
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT COUNT(*) FROM factura f" & vbCrLf
                ' Creates one numbered parameter per requested type. For example,
                ' {"VENTA","COMPRA"} gives "IN (?tipo_factura0,?tipo_factura1)", bound to the
                ' trimmed values.
                .CommandText &= " WHERE f.tipo_factura IN (" & String.Join(",", lstTipoFactura.Select(Function(x, i) "?tipo_factura" & i)) & ") "
                For i As Integer = 0 To lstTipoFactura.Count - 1
                    .Parameters.AddWithValue("?tipo_factura" & i, lstTipoFactura(i).Trim)
                Next
                If entidad_id > 0 Then
                    .CommandText &= " AND f.entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If sucursal_id > 0 Then
                    .CommandText &= " AND f.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    ' Without a branch, the count is limited to the company's branches by
                    ' inserting the id text from StringIdsSucursales directly into the SQL.
                    .CommandText &= " AND f.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                If .ExecuteScalar > 0 Then
                    ExistenFacturas = True
                Else
                    ExistenFacturas = False
                End If
            End With
        End Using
    End Function

    Private _RemitoMarcacion As remito
    Public Property RemitoMarcacion As remito
        Get
            ' The remito is created empty and filled from the database only when marcado is set.
            ' It is cached, so setting marcado later does not reload it unless the setter puts
            ' Nothing back.
            If _RemitoMarcacion Is Nothing Then
                _RemitoMarcacion = New remito
                If marcado Then
                    _RemitoMarcacion.FillByFactura(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _RemitoMarcacion
        End Get
        Set(value As remito)
            _RemitoMarcacion = value
        End Set
    End Property

    Public ReadOnly Property v_isHaveNotaCredito() As Boolean
        Get
            ' True when any line has at least one credit or debit entry.
            If (Me.lst_FacturaLinea.Where(Function(fl) fl.lst_CredDeb.Count > 0).ToList.Count > 0) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property visHaveNotaCreditoTotal As Boolean
        Get
            ' Compares the number of product lines that have credit or debit entries with the
            ' total number of product lines; lines with producto_id 0 are ignored. With 3 product
            ' lines and 2 credited, 2 differs from 3 and the result is False. With no product
            ' lines both counts are 0, so the result is True.
            If (Me.lst_FacturaLinea.Where(Function(fl) fl.producto_id > 0 And fl.lst_CredDeb.Count > 0).ToList.Count = Me.lst_FacturaLinea.Where(Function(fl) fl.producto_id > 0).ToList.Count) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class
