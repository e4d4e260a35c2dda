' Supplies the fixed lists of allowed values that the rest of ClsEnumerados hands to callers, such
' as order states, tax kinds, invoice letters and relationship names. Each property builds its
' list on first read, keeps it in a private field and returns that same field on every later read.
' Lists come from literal Add calls in the getter, from BuscarEnumeradoEnBD called with two
' strings, from a configuration parameter, or from lists held by factura, movimiento and
' Instancia. Because the stored list object itself is returned, an item a caller adds or removes
' is seen by every later reader of the same ClsEnumerados object. Option Strict Off lets the
' relationship parser pass a String where Split expects a Char.
Option Strict Off
Imports modFunciones
Imports Newtonsoft.Json
Partial Public Class ClsEnumerados

#Region "Enumerados ORDEN COMPRA"

    ''' <summary>
    ''' Stays Nothing until lst_medios is first read. Nothing here sets it back to Nothing, so the
    ''' eight values are built once per object.
    ''' </summary>
    Dim _lst_medios As List(Of String)
    Public ReadOnly Property lst_medios() As List(Of String)
        Get
            ' The same lazy pattern repeats in nearly every property below: test the field for
            ' Nothing, fill it, then return the field. A list that is already filled is returned
            ' as is, including any changes callers have made to it.
            If _lst_medios Is Nothing Then
                _lst_medios = New List(Of String)
                With _lst_medios
                    .Add("GRAFICA")
                    .Add("INTERNET")
                    .Add("RADIO")
                    .Add("RECOMENDACION")
                    .Add("TV")
                    .Add("VIA PUBLICA")
                    .Add("VISTA LOCAL")
                    ' Items come back in insertion order, so OTRO is last, at index 7.
                    .Add("OTRO")
                End With
            End If
            Return _lst_medios
        End Get
    End Property


    ''' <summary>
    ''' Holds whatever list BuscarEnumeradoEnBD("ordencompra", "tipo") returned. The field keeps
    ''' that reference and does not copy the items.
    ''' </summary>
    Dim _lst_tipo_ordenCompra As List(Of String)
    Public ReadOnly Property lst_tipoOrdenCompra() As List(Of String)
        Get
            If _lst_tipo_ordenCompra Is Nothing Then
                ' If the lookup gives Nothing or throws, the field stays Nothing and the next read
                ' queries again.
                ' An empty list counts as filled and is never requeried. The same holds for every
                ' property that calls BuscarEnumeradoEnBD.
                _lst_tipo_ordenCompra = BuscarEnumeradoEnBD("ordencompra", "tipo")
            End If
            Return _lst_tipo_ordenCompra
        End Get
    End Property

    ''' <summary>
    ''' The order is INICIADO, APROBADO, FINALIZADO, CANCELADO, so index 0 is INICIADO and index 3
    ''' is CANCELADO for any caller that reads by position.
    ''' </summary>
    Dim _lst_EstadoOrdenCompra As List(Of String)
    Public ReadOnly Property lst_EstadoOrdenCompra() As List(Of String)
        Get
            If _lst_EstadoOrdenCompra Is Nothing Then
                _lst_EstadoOrdenCompra = New List(Of String)
                With _lst_EstadoOrdenCompra
                    .Add("INICIADO")
                    .Add("APROBADO")
                    .Add("FINALIZADO")
                    .Add("CANCELADO")
                End With
            End If
            Return _lst_EstadoOrdenCompra
        End Get
    End Property

    ''' <summary>
    ''' lst_Tarjeta_Tipo further down holds the same two strings in a separate list, so editing one
    ''' list does not change the other.
    ''' </summary>
    Dim _lst_tipoImpuesto As List(Of String)
    Public ReadOnly Property lst_tipoImpuesto() As List(Of String)
        Get
            If _lst_tipoImpuesto Is Nothing Then
                _lst_tipoImpuesto = New List(Of String)
                With _lst_tipoImpuesto
                    .Add("CREDITO")
                    .Add("DEBITO")
                End With
            End If
            Return _lst_tipoImpuesto
        End Get
    End Property

    ''' <summary>
    ''' Two entries. BRUTO GRAVADO is a single item that contains a space, not two items.
    ''' </summary>
    Dim _lst_baseCalculoImpuesto As List(Of String)
    Public ReadOnly Property lst_baseCalculoImpuesto() As List(Of String)
        Get
            If _lst_baseCalculoImpuesto Is Nothing Then
                _lst_baseCalculoImpuesto = New List(Of String)
                With _lst_baseCalculoImpuesto
                    .Add("BRUTO")
                    .Add("BRUTO GRAVADO")
                End With
            End If
            Return _lst_baseCalculoImpuesto
        End Get
    End Property

    Dim _lstImpuestoGrupo As List(Of String)
    Public ReadOnly Property lstImpuestoGrupo() As List(Of String)
        Get
            ' Loaded once through BuscarEnumeradoEnBD("impuesto", "grupo") and then served from
            ' the field.
            If _lstImpuestoGrupo Is Nothing Then
                _lstImpuestoGrupo = BuscarEnumeradoEnBD("impuesto", "grupo")
            End If
            Return _lstImpuestoGrupo
        End Get
    End Property

    ''' <summary>
    ''' The getter returns these eight strings exactly as written, with their spaces, so a stored
    ''' value matches only if it is spelled the same way.
    ''' </summary>
    Dim _lst_CondicionIVA As List(Of String)
    Public ReadOnly Property lst_CondicionIVA() As List(Of String)
        Get
            If _lst_CondicionIVA Is Nothing Then
                _lst_CondicionIVA = New List(Of String)
                With _lst_CondicionIVA
                    .Add("CONSUMIDOR FINAL")
                    .Add("RESPONSABLE INSCRIPTO")
                    .Add("MONOTRIBUTISTA")
                    .Add("MONOTRIBUTO EVENTUAL")
                    .Add("NO RESPONSABLE")
                    .Add("RESPONSABLE NO INSCRIPTO")
                    .Add("EXENTO")
                    .Add("IVA NO ALCANZADO")
                End With
            End If
            Return _lst_CondicionIVA
        End Get
    End Property

    Dim _lst_tipo_pago As List(Of String)
    Public ReadOnly Property lst_tipo_pago() As List(Of String)
        Get
            ' This list sits in the purchase-order region but is loaded from "contrato_entrega"
            ' with "tipo_pago".
            If _lst_tipo_pago Is Nothing Then
                _lst_tipo_pago = BuscarEnumeradoEnBD("contrato_entrega", "tipo_pago")
            End If
            Return _lst_tipo_pago
        End Get
    End Property
#End Region


#Region "Enumerados STOCK"

    Dim _lstTipoErrorStock As List(Of String)
    Public ReadOnly Property lstTipoErrorStock() As List(Of String)
        Get
            ' Loaded from "error_stock" with "tipo" on first read only.
            If _lstTipoErrorStock Is Nothing Then
                _lstTipoErrorStock = BuscarEnumeradoEnBD("error_stock", "tipo")
            End If
            Return _lstTipoErrorStock
        End Get
    End Property


#End Region

#Region "Enumerados de GASTO / INGRESO"

    Dim _lst_tipo_gasto_pertenece As List(Of String)
    Public ReadOnly Property lst_tipo_gasto_pertenece() As List(Of String)
        Get
            ' This property and lstTipoGastoTipo both pass "gasto_tipo" but different second
            ' arguments, and each has its own field, so reading both runs two separate lookups.
            If _lst_tipo_gasto_pertenece Is Nothing Then

                _lst_tipo_gasto_pertenece = BuscarEnumeradoEnBD("gasto_tipo", "pertenece")

            End If
            Return _lst_tipo_gasto_pertenece
        End Get
    End Property
    Dim _lstTipoGastoTipo As List(Of String)
    Public ReadOnly Property lstTipoGastoTipo() As List(Of String)
        Get
            ' Uses the same first argument as lst_tipo_gasto_pertenece but asks for "tipo", and is
            ' cached on its own.
            If _lstTipoGastoTipo Is Nothing Then

                _lstTipoGastoTipo = BuscarEnumeradoEnBD("gasto_tipo", "tipo")

            End If
            Return _lstTipoGastoTipo
        End Get
    End Property
    Dim _lst_tipo_ingreso_pertenece As List(Of String)
    Public ReadOnly Property lst_tipo_ingreso_pertenece() As List(Of String)
        Get
            ' This is the income counterpart of lst_tipo_gasto_pertenece, with "ingreso_tipo" as
            ' the first argument.
            If _lst_tipo_ingreso_pertenece Is Nothing Then

                _lst_tipo_ingreso_pertenece = BuscarEnumeradoEnBD("ingreso_tipo", "pertenece")

            End If
            Return _lst_tipo_ingreso_pertenece
        End Get
    End Property

#End Region

#Region "Enumerados Cliente"
    ''' <summary>
    ''' Holds A, B, C and X. lst_NotasCD_Tipo holds the same letters in a separate list.
    ''' </summary>
    Dim _lst_Tipo_Gasto As List(Of String)
    Public ReadOnly Property lst_Tipo_Gasto() As List(Of String)
        Get
            If _lst_Tipo_Gasto Is Nothing Then

                _lst_Tipo_Gasto = New List(Of String)
                With _lst_Tipo_Gasto
                    .Add("A")
                    .Add("B")
                    .Add("C")
                    .Add("X")
                End With
            End If
            Return _lst_Tipo_Gasto
        End Get
    End Property
    Dim _lst_Relacion As List(Of String)
    Public ReadOnly Property lst_Relacion() As List(Of String)
        Get
            If _lst_Relacion Is Nothing Then

                ' The list is created before the source is chosen, so the field is never Nothing
                ' after the first read, whichever branch runs.
                _lst_Relacion = New List(Of String)

                ' Visual Basic string comparison treats Nothing as "", so a parameter that is
                ' Nothing also takes the default branch.
                If "" <> cfg_Configuracion.Param_LISTA_RELACIONES Then
                    Dim devLista As String = cfg_Configuracion.Param_LISTA_RELACIONES
                    ' Under Option Strict Off the "," string is narrowed to its first character
                    ' for Split. Pieces are not trimmed: "PADRE, HIJO," gives "PADRE", " HIJO"
                    ' with a leading space, and a last empty item.
                    Dim Spliteado As String() = devLista.Split(",")

                    ' Pieces are added in the order they appear in the parameter, including empty
                    ' or repeated ones.
                    For Each itemSplit In Spliteado
                        _lst_Relacion.Add(itemSplit)
                    Next
                Else
                    ' These nine defaults apply only when the parameter is empty. A configured
                    ' list replaces them rather than adding to them.
                    With _lst_Relacion
                        .Add("ABUELO/A")
                        .Add("HERMANO/A")
                        .Add("HIJO/A")
                        .Add("NIETO/A")
                        .Add("PADRE/MADRE")
                        .Add("PAREJA")
                        .Add("PRIMO/A")
                        .Add("SOBRINO/A")
                        .Add("TIO/A")
                    End With
                End If

            End If
            Return _lst_Relacion
        End Get
    End Property
    ''' <summary>
    ''' Two states. Index 0 is INICIADA and index 1 is FINALIZADA.
    ''' </summary>
    Dim _lst_Estado_Comunicacion As List(Of String)
    Public ReadOnly Property lst_Estado_Comunicacion() As List(Of String)
        Get
            If _lst_Estado_Comunicacion Is Nothing Then
                _lst_Estado_Comunicacion = New List(Of String)
                With _lst_Estado_Comunicacion
                    .Add("INICIADA")
                    .Add("FINALIZADA")
                End With
            End If
            Return _lst_Estado_Comunicacion
        End Get
    End Property
    Dim _lst_Comunicacion_Pertenece As List(Of String)
    Public ReadOnly Property lst_Comunicacion_Pertenece() As List(Of String)
        Get
            ' Holds three owners: CLIENTE, PROVEEDOR and INTERNA.
            If _lst_Comunicacion_Pertenece Is Nothing Then
                _lst_Comunicacion_Pertenece = New List(Of String)
                With _lst_Comunicacion_Pertenece
                    .Add("CLIENTE")
                    .Add("PROVEEDOR")
                    .Add("INTERNA")

                End With
            End If
            Return _lst_Comunicacion_Pertenece
        End Get
    End Property

    Dim _lstMotivoPertenece As List(Of String)
    Public ReadOnly Property lstMotivoPertenece() As List(Of String)
        Get
            ' Loaded from "motivo" with "pertenece" on first read.
            If _lstMotivoPertenece Is Nothing Then
                _lstMotivoPertenece = BuscarEnumeradoEnBD("motivo", "pertenece")

            End If
            Return _lstMotivoPertenece
        End Get
    End Property

    Dim _lst_Valoracion_Com_Linea As List(Of String)
    Public ReadOnly Property lst_Valoracion_Com_Linea() As List(Of String)
        Get
            ' The leading "" entry gives an item that means no rating. The four ratings follow it,
            ' so index 1 is the first real rating.
            If _lst_Valoracion_Com_Linea Is Nothing Then

                _lst_Valoracion_Com_Linea = New List(Of String)
                With _lst_Valoracion_Com_Linea
                    .Add("")
                    .Add("Insuficente")
                    .Add("Regular")
                    .Add("Bueno")
                    .Add("Muy Bueno")
                End With
            End If
            Return _lst_Valoracion_Com_Linea
        End Get
    End Property
    Dim _lst_Valoracion_Auditoria As List(Of String)
    Public ReadOnly Property lst_Valoracion_Auditoria() As List(Of String)
        Get
            ' This list has the same five strings as lst_Valoracion_Com_Linea but is a separate
            ' object with its own cache.
            If _lst_Valoracion_Auditoria Is Nothing Then

                _lst_Valoracion_Auditoria = New List(Of String)
                With _lst_Valoracion_Auditoria
                    .Add("")
                    .Add("Insuficente")
                    .Add("Regular")
                    .Add("Bueno")
                    .Add("Muy Bueno")
                End With
            End If
            Return _lst_Valoracion_Auditoria
        End Get
    End Property
    ''' <summary>
    ''' Unlike most lists here, these values are in mixed case. Default .NET string equality is
    ''' case-sensitive, so "ALQUILADA" would not match "Alquilada".
    ''' </summary>
    Dim _lst_Estado_Propiedad As List(Of String)
    Public ReadOnly Property lst_Estado_Propiedad() As List(Of String)
        Get
            If _lst_Estado_Propiedad Is Nothing Then
                _lst_Estado_Propiedad = New List(Of String)
                With _lst_Estado_Propiedad
                    .Add("Alquilada")
                    .Add("Compartida")
                    .Add("Prestada")
                    .Add("Propia")
                    .Add("Otros")
                End With
            End If
            Return _lst_Estado_Propiedad
        End Get
    End Property
    Dim _lst_Pago_Propiedad As List(Of String)
    Public ReadOnly Property lst_Pago_Propiedad() As List(Of String)
        Get
            ' The values contain accented letters, so stored text must use the same characters to
            ' compare equal.
            If _lst_Pago_Propiedad Is Nothing Then
                _lst_Pago_Propiedad = New List(Of String)
                With _lst_Pago_Propiedad
                    .Add("Pagó")
                    .Add("Pagándose")
                End With
            End If
            Return _lst_Pago_Propiedad
        End Get
    End Property
    Dim _lst_Relacion_Laborales As List(Of String)
    Public ReadOnly Property lst_Relacion_Laborales() As List(Of String)
        Get
            ' Holds three labour relations in mixed case.
            If _lst_Relacion_Laborales Is Nothing Then
                _lst_Relacion_Laborales = New List(Of String)
                With _lst_Relacion_Laborales
                    .Add("Dependiente")
                    .Add("Independiente")
                    .Add("Monotributista")
                End With
            End If
            Return _lst_Relacion_Laborales
        End Get
    End Property
    Dim _lst_Tipo_Propiedad As List(Of String)
    Public ReadOnly Property lst_Tipo_Propiedad() As List(Of String)
        Get
            ' Otros is last, following the four property kinds.
            If _lst_Tipo_Propiedad Is Nothing Then
                _lst_Tipo_Propiedad = New List(Of String)
                With _lst_Tipo_Propiedad
                    .Add("Casa")
                    .Add("Departamento")
                    .Add("Fracción")
                    .Add("Lote")
                    .Add("Otros")

                End With
            End If
            Return _lst_Tipo_Propiedad
        End Get
    End Property
    Dim _lst_Tipo_Propietario As List(Of String)
    ''' <summary>
    ''' The property name differs from its backing field _lst_Tipo_Propietario. Both refer to the
    ''' same cached list.
    ''' </summary>
    Public ReadOnly Property Tipos_Propietario() As List(Of String)
        Get
            If _lst_Tipo_Propietario Is Nothing Then
                _lst_Tipo_Propietario = New List(Of String)
                With _lst_Tipo_Propietario
                    .Add("Compartido")
                    .Add("Dueño")
                    .Add("Hipotecado")
                    .Add("Suseción")
                    .Add("Otros")

                End With
            End If
            Return _lst_Tipo_Propietario
        End Get
    End Property
    Dim _lst_Tipo_Propietario_Rodado As List(Of String)
    Public ReadOnly Property lst_Tipo_Propietario_Rodado() As List(Of String)
        Get
            ' This list matches Tipos_Propietario except that Prendado takes the place of
            ' Hipotecado. It is a separate list.
            If _lst_Tipo_Propietario_Rodado Is Nothing Then
                _lst_Tipo_Propietario_Rodado = New List(Of String)
                With _lst_Tipo_Propietario_Rodado
                    .Add("Compartido")
                    .Add("Dueño")
                    .Add("Prendado")
                    .Add("Suseción")
                    .Add("Otros")

                End With
            End If
            Return _lst_Tipo_Propietario_Rodado
        End Get
    End Property
    Dim _lst_Estado_Civil As List(Of String)
    Public ReadOnly Property lst_Estado_Civil() As List(Of String)
        Get
            ' Holds five civil states in mixed case, in the order listed.
            If _lst_Estado_Civil Is Nothing Then
                _lst_Estado_Civil = New List(Of String)
                With _lst_Estado_Civil
                    .Add("Soltero")
                    .Add("Casado")
                    .Add("Viudo")
                    .Add("Divorciado")
                    .Add("Concubinato")

                End With
            End If
            Return _lst_Estado_Civil
        End Get
    End Property
    Dim _lst_ingesta_alimentaria As List(Of String)
    ''' <summary>
    ''' The property is named lst_ingesta_alimentaria_actual but is backed by
    ''' _lst_ingesta_alimentaria.
    ''' </summary>
    Public ReadOnly Property lst_ingesta_alimentaria_actual() As List(Of String)
        Get
            If _lst_ingesta_alimentaria Is Nothing Then
                _lst_ingesta_alimentaria = New List(Of String)
                With _lst_ingesta_alimentaria
                    .Add("ADECUADA")
                    .Add("DESORDENADA")

                End With
            End If
            Return _lst_ingesta_alimentaria
        End Get
    End Property

    Dim _lstDiasSemana As List(Of String)
    Public ReadOnly Property lstDiasSemana() As List(Of String)
        Get
            ' The week starts on LUNES at index 0. In .NET's DayOfWeek, Monday is 1 and Sunday is
            ' 0, so a DayOfWeek value cannot be used directly as an index here. For example,
            ' Sunday (0) would give LUNES instead of DOMINGO.
            If _lstDiasSemana Is Nothing Then
                _lstDiasSemana = New List(Of String)
                With _lstDiasSemana
                    .Add("LUNES")
                    .Add("MARTES")
                    .Add("MIERCOLES")
                    .Add("JUEVES")
                    .Add("VIERNES")
                    .Add("SABADO")
                    .Add("DOMINGO")

                End With
            End If
            Return _lstDiasSemana
        End Get
    End Property

    Dim _lst_Sexo As List(Of String)
    Public ReadOnly Property lst_Sexo() As List(Of String)
        Get
            ' Two entries, in mixed case.
            If _lst_Sexo Is Nothing Then
                _lst_Sexo = New List(Of String)
                With _lst_Sexo
                    .Add("Masculino")
                    .Add("Femenino")
                End With
            End If
            Return _lst_Sexo
        End Get
    End Property
    Dim _lst_Tipo_Doc As List(Of String)
    Public ReadOnly Property lst_Tipo_Doc() As List(Of String)
        Get
            ' Document types come from the "entidad" lookup with "tipo_documento".
            If _lst_Tipo_Doc Is Nothing Then
                _lst_Tipo_Doc = BuscarEnumeradoEnBD("entidad", "tipo_documento")
            End If
            Return _lst_Tipo_Doc
        End Get
    End Property
    Dim _lst_Estado_Tarea As List(Of String)
    Public ReadOnly Property lst_Estado_Tarea() As List(Of String)
        Get
            If _lst_Estado_Tarea Is Nothing Then
                ' The lookup goes through the shared Instancia rather than this object's own
                ' BuscarEnumeradoEnBD. The result is still cached in this object's field.
                _lst_Estado_Tarea = Instancia.BuscarEnumeradoEnBD("tarea", "estado")
            End If
            Return _lst_Estado_Tarea
        End Get
    End Property
    Dim _lst_Cliente_Valora As List(Of String)
    Public ReadOnly Property lst_Cliente_Valora() As List(Of String)
        Get
            ' "No Definido" is the first entry, at index 0, ahead of the four valued traits.
            If _lst_Cliente_Valora Is Nothing Then
                _lst_Cliente_Valora = New List(Of String)
                With _lst_Cliente_Valora
                    .Add("No Definido")
                    .Add("Atencion Rapida")
                    .Add("Precio")
                    .Add("Calidad")
                    .Add("Atencion Personalizada")
                End With
            End If
            Return _lst_Cliente_Valora
        End Get
    End Property
    Dim _lst_Fuente_tipo As List(Of String)
    Public ReadOnly Property lst_Fuente_tipo() As List(Of String)
        Get
            ' Holds four source kinds, all in upper case.
            If _lst_Fuente_tipo Is Nothing Then
                _lst_Fuente_tipo = New List(Of String)
                With _lst_Fuente_tipo
                    .Add("EVENTO DEPORTIVO")
                    .Add("PUBLICIDAD DIARIOS")
                    .Add("PUBLICIDAD CALLE")
                    .Add("OTRO CLIENTE")
                End With
            End If
            Return _lst_Fuente_tipo
        End Get
    End Property

#End Region

    Dim _lst_Tipo_Nota_Pedido As List(Of String)
    Public ReadOnly Property lst_Tipo_Nota_Pedido() As List(Of String)
        Get
            ' Starts with an empty entry, followed by three type names.
            If _lst_Tipo_Nota_Pedido Is Nothing Then
                _lst_Tipo_Nota_Pedido = New List(Of String)
                With _lst_Tipo_Nota_Pedido
                    .Add("")
                    .Add("Tipo 1")
                    .Add("Tipo 2")
                    .Add("Tipo Nada")
                End With
            End If
            Return _lst_Tipo_Nota_Pedido
        End Get
    End Property
    Dim _lst_Personalidad_cliente As List(Of String)
    Public ReadOnly Property lst_Personalidad_cliente() As List(Of String)
        Get
            ' The empty first entry is followed by eight short codes, which are returned exactly
            ' as written.
            If _lst_Personalidad_cliente Is Nothing Then
                _lst_Personalidad_cliente = New List(Of String)
                With _lst_Personalidad_cliente
                    .Add("")
                    .Add("T")
                    .Add("C")
                    .Add("J")
                    .Add("CA")
                    .Add("O")
                    .Add("H")
                    .Add("S")
                    .Add("ND")
                End With
            End If
            Return _lst_Personalidad_cliente
        End Get
    End Property

    Dim _lst_Tarea_categoria_proceso As List(Of String)
    Public ReadOnly Property lst_Tarea_categoria_proceso() As List(Of String)
        Get
            ' Holds only two items: the empty entry and SALUTACION.
            If _lst_Tarea_categoria_proceso Is Nothing Then
                _lst_Tarea_categoria_proceso = New List(Of String)
                With _lst_Tarea_categoria_proceso
                    .Add("")
                    .Add("SALUTACION")
                End With
            End If
            Return _lst_Tarea_categoria_proceso
        End Get
    End Property

    Dim _lst_Factura_Tipo As List(Of String)
    Public ReadOnly Property lst_Factura_Tipo() As List(Of String)
        Get
            ' T comes first and is followed by A, B, C and X. lst_FacturaTipoCompra offers only A,
            ' B and C.
            If _lst_Factura_Tipo Is Nothing Then
                _lst_Factura_Tipo = New List(Of String)
                With _lst_Factura_Tipo
                    .Add("T")
                    .Add("A")
                    .Add("B")
                    .Add("C")
                    .Add("X")
                End With
            End If
            Return _lst_Factura_Tipo
        End Get
    End Property


    Dim _lst_FacturaTipoCompra As List(Of String)
    Public ReadOnly Property lst_FacturaTipoCompra() As List(Of String)
        Get
            ' This list is separate from lst_Factura_Tipo and does not include T or X.
            If _lst_FacturaTipoCompra Is Nothing Then
                _lst_FacturaTipoCompra = New List(Of String)
                With _lst_FacturaTipoCompra
                    .Add("A")
                    .Add("B")
                    .Add("C")
                End With
            End If
            Return _lst_FacturaTipoCompra
        End Get
    End Property
    Dim _lst_FacturaTipoCompraPrueba As List(Of String)
    Public ReadOnly Property lst_FacturaTipoCompraPrueba() As List(Of String)
        Get
            ' A one-item list that holds only X.
            If _lst_FacturaTipoCompraPrueba Is Nothing Then
                _lst_FacturaTipoCompraPrueba = New List(Of String)
                With _lst_FacturaTipoCompraPrueba
                    .Add("X")
                End With
            End If
            Return _lst_FacturaTipoCompraPrueba
        End Get
    End Property


    Dim _lst_Recibo_Tipo As List(Of String)
    Public ReadOnly Property lst_Recibo_Tipo() As List(Of String)
        Get
            ' Holds two letters, X first and then T.
            If _lst_Recibo_Tipo Is Nothing Then
                _lst_Recibo_Tipo = New List(Of String)
                With _lst_Recibo_Tipo
                    .Add("X")
                    .Add("T")
                End With
            End If
            Return _lst_Recibo_Tipo
        End Get
    End Property

    Dim _lst_NotasCD_Tipo As List(Of String)
    Public ReadOnly Property lst_NotasCD_Tipo() As List(Of String)
        Get
            ' Holds the same four letters as lst_Tipo_Gasto, in a separate list.
            If _lst_NotasCD_Tipo Is Nothing Then
                _lst_NotasCD_Tipo = New List(Of String)
                With _lst_NotasCD_Tipo
                    .Add("A")
                    .Add("B")
                    .Add("C")
                    .Add("X")
                End With
            End If
            Return _lst_NotasCD_Tipo
        End Get
    End Property

    Dim _lst_Cred_Deb_Tipo_Aplicable As List(Of String)
    Public ReadOnly Property lst_Cred_Deb_Tipo_Aplicable() As List(Of String)
        Get
            ' Holds COMPRA and VENTA, the two values this getter offers.
            If _lst_Cred_Deb_Tipo_Aplicable Is Nothing Then
                _lst_Cred_Deb_Tipo_Aplicable = New List(Of String)
                With _lst_Cred_Deb_Tipo_Aplicable
                    .Add("COMPRA")
                    .Add("VENTA")
                End With
            End If
            Return _lst_Cred_Deb_Tipo_Aplicable
        End Get
    End Property

    Dim _lst_Factura_Operacion As List(Of String)
    Public ReadOnly Property lst_Factura_Operacion() As List(Of String)
        Get
            ' Reads factura.EnumTipoFacturaOperacion once and keeps that reference. Later reads
            ' return the stored reference without asking factura again.
            If _lst_Factura_Operacion Is Nothing Then
                _lst_Factura_Operacion = factura.EnumTipoFacturaOperacion

            End If
            Return _lst_Factura_Operacion
        End Get
    End Property
    Dim _lstFacturaTipoVentaClaveValor As List(Of datoCadena)
    Public ReadOnly Property lstFacturaTipoVentaClaveValor() As List(Of datoCadena)
        Get
            ' Reading lst_FacturaTipoFacturaVenta here builds that list if it is not yet cached.
            ' The key-value list is a snapshot: items added to the source list later do not appear
            ' in it.
            If _lstFacturaTipoVentaClaveValor Is Nothing Then
                _lstFacturaTipoVentaClaveValor = New List(Of datoCadena)
                For Each item As String In lst_FacturaTipoFacturaVenta
                    ' Each entry uses the same string for id and valor. For example, "VENTA" gives
                    ' id "VENTA" and valor "VENTA".
                    _lstFacturaTipoVentaClaveValor.Add(New datoCadena With {.id = item, .valor = item})
                Next
            End If
            Return _lstFacturaTipoVentaClaveValor
        End Get
    End Property
    Dim _lst_FacturaTipoFacturaVenta As List(Of String)
    Public ReadOnly Property lst_FacturaTipoFacturaVenta() As List(Of String)
        Get
            If _lst_FacturaTipoFacturaVenta Is Nothing Then
                _lst_FacturaTipoFacturaVenta = New List(Of String)
                ' The loop goes through factura's list, so the kept items follow factura's order
                ' and not the order of the array literal below.
                For Each itemTF In factura.EnumTipoFacturaOperacion
                    ' Contains uses exact, case-sensitive equality. "NOTA DE CREDITO" is kept,
                    ' while "Nota de Credito" or the same text with a trailing space is dropped.
                    If {"VENTA",
                        "NOTA DE CREDITO",
                        "NOTA DE DEBITO"}.Contains(itemTF) Then
                        _lst_FacturaTipoFacturaVenta.Add(itemTF)
                    End If
                Next
            End If
            Return _lst_FacturaTipoFacturaVenta
        End Get
    End Property


    Dim _lst_Forma_pago_aplicable As List(Of String)
    Public ReadOnly Property lst_Forma_pago_aplicable() As List(Of String)
        Get
            ' Starts with an empty entry, then PROVEEDOR, CLIENTE and the combined
            ' CLIENTE/PROVEEDOR as a single item.
            If _lst_Forma_pago_aplicable Is Nothing Then
                _lst_Forma_pago_aplicable = New List(Of String)
                With _lst_Forma_pago_aplicable
                    .Add("")
                    .Add("PROVEEDOR")
                    .Add("CLIENTE")
                    .Add("CLIENTE/PROVEEDOR")
                End With
            End If
            Return _lst_Forma_pago_aplicable
        End Get
    End Property

    Dim _lst_Forma_pago_tipo As List(Of String)
    Public ReadOnly Property lst_Forma_pago_tipo() As List(Of String)
        Get
            ' Payment-method kinds come from the "forma_pago" lookup with "tipo".
            If _lst_Forma_pago_tipo Is Nothing Then
                _lst_Forma_pago_tipo = BuscarEnumeradoEnBD("forma_pago", "tipo")
            End If
            Return _lst_Forma_pago_tipo
        End Get
    End Property

    ''' <summary>
    ''' This property has no backing field, so every read calls BuscarEnumeradoEnBD("propiedad",
    ''' "pertenece") again. Reading it inside a loop repeats the lookup on each pass.
    ''' </summary>
    Public ReadOnly Property lst_PropiedadPertenece() As List(Of String)
        Get
            Return BuscarEnumeradoEnBD("propiedad", "pertenece")
        End Get
    End Property
    Dim _Propiedad_Tipo As List(Of PropiedadTipo)
    Public ReadOnly Property Propiedad_Tipo() As List(Of PropiedadTipo)
        Get
            ' The PropiedadTipo made here is never added to the list. Each added entry comes from
            ' the New on the line before its Nombre is set.
            Dim data As New PropiedadTipo
            ' Builds four entries, NUMERO, TEXTO, SELECCION and MULTIPLE, setting only Nombre on
            ' each.
            If _Propiedad_Tipo Is Nothing Then
                _Propiedad_Tipo = New List(Of PropiedadTipo)

                data = New PropiedadTipo
                data.Nombre = "NUMERO"
                _Propiedad_Tipo.Add(data)

                data = New PropiedadTipo
                data.Nombre = "TEXTO"
                _Propiedad_Tipo.Add(data)

                data = New PropiedadTipo
                data.Nombre = "SELECCION"
                _Propiedad_Tipo.Add(data)

                data = New PropiedadTipo
                data.Nombre = "MULTIPLE"
                _Propiedad_Tipo.Add(data)

            End If
            Return _Propiedad_Tipo
        End Get
    End Property

    Dim _lst_Orden_Estado As List(Of String)
    Public ReadOnly Property lst_Orden_Estado() As List(Of String)
        Get
            ' Line states are loaded from "orden_linea" with "estado".
            If _lst_Orden_Estado Is Nothing Then
                _lst_Orden_Estado = BuscarEnumeradoEnBD("orden_linea", "estado")
            End If
            Return _lst_Orden_Estado
        End Get
    End Property

    Dim _lst_CaracteristicaPresupuestoSituacion As List(Of caracteristica)
    Dim _lst_CaracteristicaPresupuestoSituacionTodas As List(Of caracteristica)
    ''' <summary>
    ''' Each variant is built on its first read and cached apart, so only a caller that passes True
    ''' gets the "TODAS" entry.
    ''' </summary>
    Public ReadOnly Property lst_CaracteristicaPresupuestoSituacion(IncluirTodas As Boolean) As List(Of caracteristica)
        Get

            ' Chooses one of the two caches from the flag, so True and False each keep their own
            ' list.
            Dim lista As List(Of caracteristica) = If(IncluirTodas, _lst_CaracteristicaPresupuestoSituacionTodas, _lst_CaracteristicaPresupuestoSituacion)
            If lista Is Nothing Then


                ' A new local list is filled first and stored in the matching field only at the
                ' end of this block.
                lista = New List(Of caracteristica)


                ' With the flag True, TODAS goes in first with id 0. For example, three matching
                ' characteristics give four items, with TODAS at index 0.
                If IncluirTodas Then
                    Dim msituacion As New caracteristica
                    msituacion.id = 0
                    msituacion.descripcion = "TODAS"

                    lista.Add(msituacion)
                End If

                ' Keeps only entries whose tipo equals "PRESUPUESTO.SITUACION" exactly. FindAll
                ' runs once per variant, so characteristics added to Instancia.lstCaracteristica
                ' later do not appear.
                lista.AddRange(Instancia.lstCaracteristica.FindAll(Function(x) x.tipo = "PRESUPUESTO.SITUACION"))

                ' Stores the filled list in the field for this flag value. The next read with the
                ' same flag returns it without filtering again.
                If IncluirTodas Then
                    _lst_CaracteristicaPresupuestoSituacionTodas = lista
                Else
                    _lst_CaracteristicaPresupuestoSituacion = lista
                End If
            End If

            Return lista


        End Get

    End Property
    Dim _lst_Promocion_Linea_Tipo As List(Of String)
    Public ReadOnly Property lst_Promocion_Linea_Tipo() As List(Of String)
        Get
            ' Holds PORCENTAJE and IMPORTE, the two kinds of promotion line.
            If _lst_Promocion_Linea_Tipo Is Nothing Then
                _lst_Promocion_Linea_Tipo = New List(Of String)


                With _lst_Promocion_Linea_Tipo
                    .Add("PORCENTAJE")
                    .Add("IMPORTE")
                End With
            End If
            Return _lst_Promocion_Linea_Tipo
        End Get
    End Property

    Dim _lstPromocionTipo As List(Of String)
    Public ReadOnly Property lstPromocionTipo() As List(Of String)
        Get
            ' This fixed list is separate from lstTipoPromocion, which is loaded through
            ' BuscarEnumeradoEnBD.
            If _lstPromocionTipo Is Nothing Then
                _lstPromocionTipo = New List(Of String)


                With _lstPromocionTipo
                    .Add("NORMAL")
                    .Add("GARANTIA")
                    .Add("ANULACION")
                End With
            End If
            Return _lstPromocionTipo
        End Get
    End Property
    Dim _lstComisionTipoValor As List(Of String)
    Public ReadOnly Property lstComisionTipoValor() As List(Of String)
        Get
            ' Shares the PORCENTAJE value with lst_Promocion_Linea_Tipo, but here it is paired
            ' with FIJO.
            If _lstComisionTipoValor Is Nothing Then
                _lstComisionTipoValor = New List(Of String)


                With _lstComisionTipoValor
                    .Add("PORCENTAJE")
                    .Add("FIJO")
                End With
            End If
            Return _lstComisionTipoValor
        End Get
    End Property

    Dim _lst_Tarjeta_Tipo As List(Of String)
    Public ReadOnly Property lst_Tarjeta_Tipo() As List(Of String)
        Get
            ' Holds the same two strings as lst_tipoImpuesto, kept in a separate list.
            If _lst_Tarjeta_Tipo Is Nothing Then
                _lst_Tarjeta_Tipo = New List(Of String)
                With _lst_Tarjeta_Tipo
                    .Add("CREDITO")
                    .Add("DEBITO")
                End With
            End If
            Return _lst_Tarjeta_Tipo
        End Get
    End Property
    Dim _lst_Tarjeta_Cuota_Tipo As List(Of String)
    Public ReadOnly Property lst_Tarjeta_Cuota_Tipo() As List(Of String)
        Get
            ' Holds five schedule kinds. The last two combine a day count with FECHA CIERRE as
            ' single items.
            If _lst_Tarjeta_Cuota_Tipo Is Nothing Then
                _lst_Tarjeta_Cuota_Tipo = New List(Of String)
                With _lst_Tarjeta_Cuota_Tipo
                    .Add("DIAS")
                    .Add("DIAS HABILES")
                    .Add("FECHA CIERRE")
                    .Add("DIAS Y FECHA CIERRE")
                    .Add("DIAS HABILES Y FECHA CIERRE")
                End With
            End If
            Return _lst_Tarjeta_Cuota_Tipo
        End Get
    End Property

    Dim _lst_Tipo_ProductoGrupo As List(Of String)
    Public ReadOnly Property lst_Tipo_ProductoGrupo() As List(Of String)
        Get
            ' Product group types come from the "producto_grupo" lookup with "tipo".
            If _lst_Tipo_ProductoGrupo Is Nothing Then
                _lst_Tipo_ProductoGrupo = BuscarEnumeradoEnBD("producto_grupo", "tipo")
            End If
            Return _lst_Tipo_ProductoGrupo
        End Get
    End Property


    Dim _lstTipoPromocion As List(Of String)
    Public ReadOnly Property lstTipoPromocion() As List(Of String)
        Get
            ' Loaded from "promocion" with "tipo", independently of the fixed lstPromocionTipo
            ' list.
            If _lstTipoPromocion Is Nothing Then
                _lstTipoPromocion = BuscarEnumeradoEnBD("promocion", "tipo")
            End If
            Return _lstTipoPromocion
        End Get
    End Property
    Dim _lst_Tipo_Sector As List(Of String)
    Public ReadOnly Property lst_Tipo_Sector() As List(Of String)
        Get
            ' Sector types come from the "sector" lookup with "tipo".
            If _lst_Tipo_Sector Is Nothing Then
                _lst_Tipo_Sector = BuscarEnumeradoEnBD("sector", "tipo")
            End If
            Return _lst_Tipo_Sector
        End Get
    End Property
    Dim _lst_EstadoMovimiento As List(Of String)
    Public ReadOnly Property lst_EstadoMovimiento() As List(Of String)
        Get
            ' Keeps the reference returned by movimiento.EnumEstado on first read, just as
            ' lst_Factura_Operacion does with factura.
            If _lst_EstadoMovimiento Is Nothing Then
                _lst_EstadoMovimiento = movimiento.EnumEstado
            End If
            Return _lst_EstadoMovimiento
        End Get
    End Property

    Dim _lst_TipoCuentaBancaria As List(Of String)
    Public ReadOnly Property lst_TipoCuentaBancaria() As List(Of String)
        Get
            ' Account types come from the "banco_sucursal_cuenta" lookup with "tipo".
            If _lst_TipoCuentaBancaria Is Nothing Then
                _lst_TipoCuentaBancaria = BuscarEnumeradoEnBD("banco_sucursal_cuenta", "tipo")
            End If
            Return _lst_TipoCuentaBancaria
        End Get
    End Property


    Dim _lstTipoPercepcion As List(Of String)
    Public ReadOnly Property lstTipoPercepcion() As List(Of String)
        Get
            ' Holds three values. CUPON/LIQUIDACION is one item, not two.
            If _lstTipoPercepcion Is Nothing Then
                _lstTipoPercepcion = New List(Of String)
                _lstTipoPercepcion.Add("CUPON")
                _lstTipoPercepcion.Add("LIQUIDACION")
                _lstTipoPercepcion.Add("CUPON/LIQUIDACION")
            End If
            Return _lstTipoPercepcion
        End Get
    End Property

    Dim _lst_OrdenMaterialPertenece As List(Of String)
    Public ReadOnly Property lst_OrdenMaterialPertenece() As List(Of String)
        Get
            ' Holds two owners, CLIENTE and TALLER.
            If _lst_OrdenMaterialPertenece Is Nothing Then
                _lst_OrdenMaterialPertenece = New List(Of String)
                With _lst_OrdenMaterialPertenece
                    .Add("CLIENTE")
                    .Add("TALLER")
                End With
            End If
            Return _lst_OrdenMaterialPertenece
        End Get
    End Property

    Dim _lstIvaCliente As List(Of String)
    Public ReadOnly Property lstIvaCliente() As List(Of String)
        Get
            ' Holds four receipt kinds, with OTRO last.
            If _lstIvaCliente Is Nothing Then
                _lstIvaCliente = New List(Of String)
                With _lstIvaCliente
                    .Add("FACTURA")
                    .Add("RECIBO")
                    .Add("TICKET")
                    .Add("OTRO")
                End With
            End If
            Return _lstIvaCliente
        End Get
    End Property

    Dim _lst_ComisionTipo As List(Of String)
    Public ReadOnly Property lst_ComisionTipo As List(Of String)
        Get
            ' Commission types come from the "comision" lookup with "tipo".
            If _lst_ComisionTipo Is Nothing Then
                _lst_ComisionTipo = BuscarEnumeradoEnBD("comision", "tipo")
            End If
            Return _lst_ComisionTipo
        End Get
    End Property
    Dim _lstClienteIIBB As List(Of String)
    Public ReadOnly Property lstClienteIIBB As List(Of String)
        Get
            ' Loaded from "cliente" with "iibb" on first read.
            If _lstClienteIIBB Is Nothing Then
                _lstClienteIIBB = BuscarEnumeradoEnBD("cliente", "iibb")
            End If
            Return _lstClienteIIBB
        End Get
    End Property
    Dim _lst_TipoTramite As List(Of String)
    Public ReadOnly Property lst_TipoTramite As List(Of String)
        Get
            ' Procedure types come from the "tramite" lookup with "tipo_tramite".
            If _lst_TipoTramite Is Nothing Then
                _lst_TipoTramite = BuscarEnumeradoEnBD("tramite", "tipo_tramite")
            End If
            Return _lst_TipoTramite
        End Get
    End Property

    Dim _lstNeumaticosCaracteristicaTecnologia As List(Of String)
    Public ReadOnly Property lstNeumaticosCaracteristicaTecnologia As List(Of String)
        Get
            ' This property and lstNeumaticosCaracteristicaTyre share the first argument but ask
            ' for different columns, and each caches its result on its own.
            If _lstNeumaticosCaracteristicaTecnologia Is Nothing Then
                _lstNeumaticosCaracteristicaTecnologia = BuscarEnumeradoEnBD("neumaticos_caracteristica_sucursal", "tecnologia")
            End If
            Return _lstNeumaticosCaracteristicaTecnologia
        End Get
    End Property

    Dim _lstNeumaticosCaracteristicaTyre As List(Of String)
    Public ReadOnly Property lstNeumaticosCaracteristicaTyre As List(Of String)
        Get
            ' Loaded from the same first argument as the technology list, with "tyre" as the
            ' second argument.
            If _lstNeumaticosCaracteristicaTyre Is Nothing Then
                _lstNeumaticosCaracteristicaTyre = BuscarEnumeradoEnBD("neumaticos_caracteristica_sucursal", "tyre")
            End If
            Return _lstNeumaticosCaracteristicaTyre
        End Get
    End Property

    Dim _lstTipoPregunta As List(Of String)
    Public ReadOnly Property lstTipoPregunta As List(Of String)
        Get
            If _lstTipoPregunta Is Nothing Then
                ' Holds three question kinds. SINO is a single item.
                _lstTipoPregunta = New List(Of String)

                With _lstTipoPregunta
                    .Add("VALORACION")
                    .Add("COMENTARIO")
                    .Add("SINO")
                End With
            End If
            Return _lstTipoPregunta
        End Get
    End Property

End Class
