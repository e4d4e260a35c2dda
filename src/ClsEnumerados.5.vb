Imports modFunciones

Partial Public Class ClsEnumerados
    ''' <summary>
    ''' Builds the list on the first read and keeps it in _lst_medios. Later reads return that same
    ''' List instance, so an entry a caller adds or removes is seen by every later caller. The eight
    ''' values keep the order shown, with OTRO last.
    ''' </summary>
    Public ReadOnly Property lst_medios As List(Of String)
        Get
            ' The Nothing check is the only guard. Once the field holds a list, the Add calls
            ' below are skipped for good. Every other property here uses the same fill-once
            ' pattern.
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
                    .Add("OTRO")
                End With
            End If
            ' The stored reference is returned, not a copy.
            Return _lst_medios
        End Get
    End Property

    ''' <summary>
    ''' The values come from BuscarEnumeradoEnBD("ordencompra", "tipo") rather than a fixed list.
    ''' The entries are whatever that lookup returns on the first read. Because the result is
    ''' cached, later changes to the source are not picked up.
    ''' </summary>
    Public ReadOnly Property lst_tipoOrdenCompra As List(Of String)
        Get
            If _lst_tipo_ordenCompra Is Nothing Then
                _lst_tipo_ordenCompra = New List(Of String)

                ' The lookup's result replaces the empty list created on the line above. If the
                ' lookup returns Nothing, the field is Nothing again, and the next read repeats
                ' the lookup.
                _lst_tipo_ordenCompra = BuscarEnumeradoEnBD("ordencompra", "tipo")

            End If
            Return _lst_tipo_ordenCompra
        End Get
    End Property

    ''' <summary>
    ''' A fixed list of four states, from INICIADO at index 0 to CANCELADO at index 3. Inserting an
    ''' entry ahead of them shifts every later index.
    ''' </summary>
    Public ReadOnly Property lst_EstadoOrdenCompra As List(Of String)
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
    ''' Holds CREDITO and DEBITO. lst_Tarjeta_Tipo has the same two strings but in a separate List
    ''' instance, so changing one list leaves the other as it is.
    ''' </summary>
    Public ReadOnly Property lst_tipoImpuesto As List(Of String)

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
    ''' Two fixed entries: BRUTO at index 0 and BRUTO GRAVADO at index 1.
    ''' </summary>
    Public ReadOnly Property lst_baseCalculoImpuesto As List(Of String)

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

    ''' <summary>
    ''' Filled from BuscarEnumeradoEnBD("impuesto", "grupo") on the first read and cached as
    ''' returned. Order and contents are whatever that lookup yields.
    ''' </summary>
    Public ReadOnly Property lstImpuestoGrupo As List(Of String)
        Get
            If _lstImpuestoGrupo Is Nothing Then
                _lstImpuestoGrupo = New List(Of String)

                _lstImpuestoGrupo = BuscarEnumeradoEnBD("impuesto", "grupo")

            End If
            Return _lstImpuestoGrupo
        End Get
    End Property

    ''' <summary>
    ''' Eight fixed entries, from CONSUMIDOR FINAL at index 0 to IVA NO ALCANZADO at index 7. A
    ''' string compared against this list must match these capitals and spaces exactly.
    ''' </summary>
    Public ReadOnly Property lst_CondicionIVA As List(Of String)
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


    ''' <summary>
    ''' No empty list is created first here. The field takes the lookup's result directly and is
    ''' cached in the same way.
    ''' </summary>
    Public ReadOnly Property lst_tipo_pago As List(Of String)
        Get
            If _lst_tipo_pago Is Nothing Then
                _lst_tipo_pago = BuscarEnumeradoEnBD("contrato_entrega", "tipo_pago")
            End If
            Return _lst_tipo_pago
        End Get
    End Property


    ''' <summary>
    ''' Filled from BuscarEnumeradoEnBD("gasto_tipo", "pertenece"). lstTipoGastoTipo reads the
    ''' "tipo" column of the same table. The two are cached separately, so each one triggers its own
    ''' lookup.
    ''' </summary>
    Public ReadOnly Property lst_tipo_gasto_pertenece As List(Of String)
        Get
            If _lst_tipo_gasto_pertenece Is Nothing Then
                _lst_tipo_gasto_pertenece = New List(Of String)
                _lst_tipo_gasto_pertenece = BuscarEnumeradoEnBD("gasto_tipo", "pertenece")
            End If
            Return _lst_tipo_gasto_pertenece
        End Get
    End Property


    ''' <summary>
    ''' Reading this property never fills lst_tipo_gasto_pertenece, and reading that one never fills
    ''' this, even though both query "gasto_tipo".
    ''' </summary>
    Public ReadOnly Property lstTipoGastoTipo As List(Of String)
        Get
            If _lstTipoGastoTipo Is Nothing Then
                _lstTipoGastoTipo = New List(Of String)
                _lstTipoGastoTipo = BuscarEnumeradoEnBD("gasto_tipo", "tipo")
            End If
            Return _lstTipoGastoTipo
        End Get
    End Property


    ''' <summary>
    ''' Same fill-once lookup as lst_tipo_gasto_pertenece, but against the "ingreso_tipo" table and
    ''' its "pertenece" column.
    ''' </summary>
    Public ReadOnly Property lst_tipo_ingreso_pertenece As List(Of String)
        Get
            If _lst_tipo_ingreso_pertenece Is Nothing Then
                _lst_tipo_ingreso_pertenece = New List(Of String)
                _lst_tipo_ingreso_pertenece = BuscarEnumeradoEnBD("ingreso_tipo", "pertenece")
            End If
            Return _lst_tipo_ingreso_pertenece
        End Get
    End Property

    ''' <summary>
    ''' Fixed letters A, B, C and X. lst_NotasCD_Tipo holds the same four in the same order, and
    ''' lst_Factura_Tipo puts T in front of them.
    ''' </summary>
    Public ReadOnly Property lst_Tipo_Gasto As List(Of String)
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

    ''' <summary>
    ''' The source is chosen once, on the first read: a non-empty configured value wins over the
    ''' built-in nine entries. Whichever list gets built is kept, even if the configuration changes
    ''' later.
    ''' </summary>
    Public ReadOnly Property lst_Relacion As List(Of String)
        Get
            If _lst_Relacion Is Nothing Then
                _lst_Relacion = New List(Of String)

                ' In VB, Nothing compares equal to "", so an unset parameter also falls back to
                ' the built-in list below.
                If cfg_Configuracion.Param_LISTA_RELACIONES <> "" Then
                    ' ABUELO/A,HERMANO/A,HIJO/A,NIETO/A,PADRE/MADRE,PAREJA,PRIMO/A,SOBRINO/A,TIO/A
                    For Each valor As String In cfg_Configuracion.Param_LISTA_RELACIONES.Split(","c)
                        ' Each piece of the split is added unchanged. Spaces are not trimmed and
                        ' empty pieces are kept, so "PADRE, HIJO,," yields four entries: "PADRE",
                        ' " HIJO", "" and "".
                        _lst_Relacion.Add(valor)
                    Next

                Else
                    ' The built-in entries are in alphabetical order and give the same nine values
                    ' as the sample shown for the configured branch.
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
    ''' Two fixed states, INICIADA then FINALIZADA.
    ''' </summary>
    Public ReadOnly Property lst_Estado_Comunicacion As List(Of String)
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

    ''' <summary>
    ''' Three fixed values, with INTERNA last.
    ''' </summary>
    Public ReadOnly Property lst_Comunicacion_Pertenece As List(Of String)
        Get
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

    ''' <summary>
    ''' No empty list is created first. The field is cached exactly as BuscarEnumeradoEnBD("motivo",
    ''' "pertenece") returns it.
    ''' </summary>
    Public ReadOnly Property lstMotivoPertenece As List(Of String)
        Get
            If _lstMotivoPertenece Is Nothing Then
                _lstMotivoPertenece = BuscarEnumeradoEnBD("motivo", "pertenece")
            End If
            Return _lstMotivoPertenece
        End Get
    End Property

    ''' <summary>
    ''' There are five entries in all. The ratings sit at indexes 1 to 4, so "Bueno" is at index 3
    ''' and "Muy Bueno" at index 4.
    ''' </summary>
    Public ReadOnly Property lst_Valoracion_Com_Linea As List(Of String)
        Get
            If _lst_Valoracion_Com_Linea Is Nothing Then
                _lst_Valoracion_Com_Linea = New List(Of String)
                With _lst_Valoracion_Com_Linea
                    ' The blank first entry gives a no-value choice ahead of the ratings, which
                    ' then run from lowest to highest.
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

    ''' <summary>
    ''' Holds the same five strings as lst_Valoracion_Com_Linea, including the blank first entry and
    ''' the spelling "Insuficente", but in its own List instance. Changing one list leaves the other
    ''' as it is, and comparisons must use that exact spelling.
    ''' </summary>
    Public ReadOnly Property lst_Valoracion_Auditoria As List(Of String)
        Get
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
    ''' Five fixed entries. The first four are in alphabetical order and "Otros" is placed last.
    ''' </summary>
    Public ReadOnly Property lst_Estado_Propiedad As List(Of String)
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

    ''' <summary>
    ''' Two fixed values written with accents. A comparison must match "Pagó" and "Pagándose"
    ''' character for character.
    ''' </summary>
    Public ReadOnly Property lst_Pago_Propiedad As List(Of String)
        Get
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

    ''' <summary>
    ''' Three fixed values in mixed case. "Monotributista" here differs in case from
    ''' "MONOTRIBUTISTA" in lst_CondicionIVA, so the two lists share no string.
    ''' </summary>
    Public ReadOnly Property lst_Relacion_Laborales As List(Of String)
        Get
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

    ''' <summary>
    ''' Four fixed kinds in alphabetical order, then "Otros" last, the same layout as
    ''' lst_Estado_Propiedad.
    ''' </summary>
    Public ReadOnly Property lst_Tipo_Propiedad As List(Of String)
        Get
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

    ''' <summary>
    ''' This list differs from lst_Tipo_Propietario_Rodado only in "Hipotecado" here versus
    ''' "Prendado" there. The other entries and their order are the same in both.
    ''' </summary>
    Public ReadOnly Property Tipos_Propietario As List(Of String)
        Get
            ' The backing field is _lst_Tipo_Propietario, whose name differs from the property
            ' name Tipos_Propietario.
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

    ''' <summary>
    ''' Cached apart from Tipos_Propietario, so the two lists never share an instance, even though
    ''' four of their five strings are the same.
    ''' </summary>
    Public ReadOnly Property lst_Tipo_Propietario_Rodado As List(Of String)
        Get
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

    ''' <summary>
    ''' Five fixed values with Soltero at index 0 and Concubinato at index 4.
    ''' </summary>
    Public ReadOnly Property lst_Estado_Civil As List(Of String)
        Get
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


    Public ReadOnly Property lst_ingesta_alimentaria_actual As List(Of String)
        Get
            ' The backing field is _lst_ingesta_alimentaria, without the "_actual" ending of the
            ' property name. It holds two fixed values.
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


    ''' <summary>
    ''' Seven fixed day names in capitals, written without accents.
    ''' </summary>
    Public ReadOnly Property lstDiasSemana As List(Of String)
        Get
            If _lstDiasSemana Is Nothing Then

                _lstDiasSemana = New List(Of String)
                With _lstDiasSemana
                    ' The list starts on Monday, so a position here does not equal the .NET
                    ' DayOfWeek value. For example, DOMINGO is at index 6, while DayOfWeek.Sunday
                    ' is 0 and DayOfWeek.Monday is 1.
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


    ''' <summary>
    ''' Two fixed values, Masculino at index 0 and Femenino at index 1.
    ''' </summary>
    Public ReadOnly Property lst_Sexo As List(Of String)
        Get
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
    ''' <summary>
    ''' Filled from the "entidad" table's "tipo_documento" column on the first read and then cached.
    ''' </summary>
    Public ReadOnly Property lst_Tipo_Doc As List(Of String)
        Get
            If _lst_Tipo_Doc Is Nothing Then
                _lst_Tipo_Doc = BuscarEnumeradoEnBD("entidad", "tipo_documento")

            End If
            Return _lst_Tipo_Doc
        End Get
    End Property

    Public ReadOnly Property lst_Estado_Tarea As List(Of String)
        Get
            If _lst_Estado_Tarea Is Nothing Then

                _lst_Estado_Tarea = New List(Of String)
                ' Unlike the other lookup-backed properties, this one calls BuscarEnumeradoEnBD
                ' through Instancia rather than unqualified. Its result replaces the empty list
                ' from the line above and is cached in the same way.
                _lst_Estado_Tarea = Instancia.BuscarEnumeradoEnBD("tarea", "estado")


            End If
            Return _lst_Estado_Tarea
        End Get
    End Property

    ''' <summary>
    ''' Index 0 holds the text "No Definido", where several other lists here use an empty string as
    ''' their first entry.
    ''' </summary>
    Public ReadOnly Property lst_Cliente_Valora As List(Of String)
        Get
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

    ''' <summary>
    ''' Four fixed values, all in capitals.
    ''' </summary>
    Public ReadOnly Property lst_Fuente_tipo As List(Of String)
        Get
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

    Public ReadOnly Property lst_Tipo_Nota_Pedido As List(Of String)
        Get
            If _lst_Tipo_Nota_Pedido Is Nothing Then
                _lst_Tipo_Nota_Pedido = New List(Of String)
                With _lst_Tipo_Nota_Pedido
                    ' The blank first entry allows an order-note type to be left unset.
                    .Add("")
                    ' The three choices sit at indexes 1 to 3, after the blank entry.
                    .Add("Tipo 1")
                    .Add("Tipo 2")
                    .Add("Tipo Nada")
                End With
            End If
            Return _lst_Tipo_Nota_Pedido
        End Get
    End Property

    Public ReadOnly Property lst_Personalidad_cliente As List(Of String)
        Get
            If _lst_Personalidad_cliente Is Nothing Then
                _lst_Personalidad_cliente = New List(Of String)
                With _lst_Personalidad_cliente
                    ' The blank first entry allows the personality code to be left unset. The
                    ' codes are used as they stand.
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

    Public ReadOnly Property lst_Tarea_categoria_proceso As List(Of String)
        Get
            If _lst_Tarea_categoria_proceso Is Nothing Then
                _lst_Tarea_categoria_proceso = New List(Of String)
                With _lst_Tarea_categoria_proceso
                    ' The blank first entry allows no process category, and SALUTACION is the only
                    ' other choice.
                    .Add("")
                    .Add("SALUTACION")
                End With
            End If
            Return _lst_Tarea_categoria_proceso
        End Get
    End Property


    Public ReadOnly Property lst_Factura_Tipo As List(Of String)
        Get
            If _lst_Factura_Tipo Is Nothing Then
                _lst_Factura_Tipo = New List(Of String)
                With _lst_Factura_Tipo
                    ' Sale invoice letters put "T" first, then A, B, C and X. The purchase list
                    ' below holds only A, B and C, and the test purchase list only X.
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

    Public ReadOnly Property lst_FacturaTipoCompra As List(Of String)
        Get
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

    Public ReadOnly Property lst_FacturaTipoCompraPrueba As List(Of String)
        Get
            If _lst_FacturaTipoCompraPrueba Is Nothing Then
                _lst_FacturaTipoCompraPrueba = New List(Of String)
                _lst_FacturaTipoCompraPrueba.Add("X")
            End If
            Return _lst_FacturaTipoCompraPrueba
        End Get
    End Property


    Public ReadOnly Property lst_Recibo_Tipo As List(Of String)
        Get
            If _lst_Recibo_Tipo Is Nothing Then
                _lst_Recibo_Tipo = New List(Of String)
                With _lst_Recibo_Tipo
                    ' Receipts offer only X and T, with X first, unlike the invoice list, which
                    ' starts with T.
                    .Add("X")
                    .Add("T")
                End With
            End If
            Return _lst_Recibo_Tipo
        End Get
    End Property

    ''' <summary>
    ''' The same four letters in the same order as lst_Tipo_Gasto, held in a separate list.
    ''' </summary>
    Public ReadOnly Property lst_NotasCD_Tipo As List(Of String)
        Get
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

    ''' <summary>
    ''' Two fixed values, COMPRA then VENTA.
    ''' </summary>
    Public ReadOnly Property lst_Cred_Deb_Tipo_Aplicable As List(Of String)
        Get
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


    ''' <summary>
    ''' Filled from factura.EnumTipoFacturaOperacion() on the first read and cached with every
    ''' operation that method returns. lst_FacturaTipoFacturaVenta calls the method again instead of
    ''' reading this cache, so the two lists can be built at different times.
    ''' </summary>
    Public ReadOnly Property lst_Factura_Operacion As List(Of String)
        Get
            If _lst_Factura_Operacion Is Nothing Then
                _lst_Factura_Operacion = New List(Of String)

                _lst_Factura_Operacion = factura.EnumTipoFacturaOperacion()

            End If
            Return _lst_Factura_Operacion
        End Get
    End Property

    ''' <summary>
    ''' Each string of lst_FacturaTipoFacturaVenta is wrapped in a datoCadena. The first read of
    ''' this property also fills that list's cache if it is still empty.
    ''' </summary>
    Public ReadOnly Property lstFacturaTipoVentaClaveValor As List(Of FuncUtiles.datoCadena)
        Get
            If _lstFacturaTipoVentaClaveValor Is Nothing Then
                _lstFacturaTipoVentaClaveValor = New List(Of FuncUtiles.datoCadena)

                ' The keyed list is built from lst_FacturaTipoFacturaVenta, so it holds only the
                ' operations that property keeps.
                For Each item As String In lst_FacturaTipoFacturaVenta

                    ' id and valor are both the operation text. A bound control therefore returns
                    ' the same string it displays.
                    _lstFacturaTipoVentaClaveValor.Add(New FuncUtiles.datoCadena With {.id = item, .valor = item})


                Next

            End If
            Return _lstFacturaTipoVentaClaveValor
        End Get
    End Property

    ''' <summary>
    ''' Backing field for lst_FacturaTipoFacturaVenta, declared next to its property. Its name says
    ''' OperacionVenta, while the property says TipoFacturaVenta.
    ''' </summary>
    Private _lst_FacturaOperacionVenta As List(Of String)
    ''' <summary>
    ''' For example, if EnumTipoFacturaOperacion returns COMPRA, VENTA and NOTA DE CREDITO, this
    ''' list becomes VENTA and NOTA DE CREDITO. The match is exact and case-sensitive, so "Venta"
    ''' would be dropped, and a repeated match would be kept twice.
    ''' </summary>
    Public ReadOnly Property lst_FacturaTipoFacturaVenta As List(Of String)
        Get
            If _lst_FacturaOperacionVenta Is Nothing Then
                _lst_FacturaOperacionVenta = New List(Of String)

                For Each item As String In factura.EnumTipoFacturaOperacion()

                    ' Only items that exactly match one of these three strings are kept, in the
                    ' order EnumTipoFacturaOperacion returns them. Every other operation is
                    ' dropped.
                    If {"VENTA", "NOTA DE CREDITO", "NOTA DE DEBITO"}.Contains(item) Then
                        _lst_FacturaOperacionVenta.Add(item)
                    End If

                Next

            End If
            Return _lst_FacturaOperacionVenta
        End Get
    End Property

    Public ReadOnly Property lst_Forma_pago_aplicable As List(Of String)
        Get
            If _lst_Forma_pago_aplicable Is Nothing Then
                _lst_Forma_pago_aplicable = New List(Of String)
                With _lst_Forma_pago_aplicable

                    ' The blank first entry allows a payment form with no applicable party.
                    .Add("")

                    ' The party values sit at indexes 1 to 3, with the combined value
                    ' CLIENTE/PROVEEDOR last.
                    .Add("PROVEEDOR")
                    .Add("CLIENTE")
                    .Add("CLIENTE/PROVEEDOR")
                End With
            End If
            Return _lst_Forma_pago_aplicable
        End Get
    End Property

    ''' <summary>
    ''' The result of BuscarEnumeradoEnBD("forma_pago", "tipo") replaces the empty list from the
    ''' previous line and is cached.
    ''' </summary>
    Public ReadOnly Property lst_Forma_pago_tipo As List(Of String)
        Get
            If _lst_Forma_pago_tipo Is Nothing Then
                _lst_Forma_pago_tipo = New List(Of String)
                _lst_Forma_pago_tipo = BuscarEnumeradoEnBD("forma_pago", "tipo")

            End If
            Return _lst_Forma_pago_tipo
        End Get
    End Property

    Public ReadOnly Property lst_PropiedadPertenece As List(Of String)
        Get
            ' This list is not cached. Every read runs the database lookup again and returns a new
            ' list.
            Dim result As List(Of String) = BuscarEnumeradoEnBD("propiedad", "pertenece")
            Return result
        End Get
    End Property


    ''' <summary>
    ''' Returns PropiedadTipo objects rather than strings, with only Nombre set on each. The same
    ''' four objects come back on every later read.
    ''' </summary>
    Public ReadOnly Property Propiedad_Tipo As List(Of PropiedadTipo)
        Get
            Dim r As New PropiedadTipo
            ' Only the first read builds the four entries. Later reads go straight to the return.
            If _Propiedad_Tipo Is Nothing Then
                _Propiedad_Tipo = New List(Of PropiedadTipo)


                ' A new PropiedadTipo is created before each Add, so the four entries are separate
                ' objects. Reassigning r.Nombre without New would rename the object already added.
                r = New PropiedadTipo
                r.Nombre = "NUMERO"
                _Propiedad_Tipo.Add(r)

                r = New PropiedadTipo
                r.Nombre = "TEXTO"
                _Propiedad_Tipo.Add(r)

                r = New PropiedadTipo
                r.Nombre = "SELECCION"
                _Propiedad_Tipo.Add(r)

                r = New PropiedadTipo
                r.Nombre = "MULTIPLE"
                _Propiedad_Tipo.Add(r)

            End If
            Return _Propiedad_Tipo
        End Get
    End Property

    ''' <summary>
    ''' Filled from the "orden_linea" table's "estado" column on the first read and cached as
    ''' returned.
    ''' </summary>
    Public ReadOnly Property lst_Orden_Estado As List(Of String)
        Get
            If _lst_Orden_Estado Is Nothing Then
                _lst_Orden_Estado = BuscarEnumeradoEnBD("orden_linea", "estado")
            End If
            Return _lst_Orden_Estado
        End Get
    End Property

    ''' <summary>
    ''' Cache for the list without the TODAS entry. A second cache is needed because the two lists
    ''' differ in their first entry.
    ''' </summary>
    Private Property _lst_CaracteristicaPresupuestoSituacion As List(Of caracteristica)
    ''' <summary>
    ''' Cache for the list that starts with the TODAS entry.
    ''' </summary>
    Private Property _lst_CaracteristicaPresupuestoSituacionTodas As List(Of caracteristica)
    ''' <summary>
    ''' The IncluirTodas flag picks one of two caches, so each list is built once. Each is a
    ''' snapshot of the matching entries at its first build, so entries added to lstCaracteristica
    ''' later do not appear.
    ''' </summary>
    Public ReadOnly Property lst_CaracteristicaPresupuestoSituacion(IncluirTodas As Boolean) As List(Of caracteristica)
        Get
            ' lista starts as the cached list for the chosen flag. When that is Nothing, a new
            ' list is built below and stored back into the matching field.
            Dim lista As List(Of caracteristica) = If(IncluirTodas, _lst_CaracteristicaPresupuestoSituacionTodas, _lst_CaracteristicaPresupuestoSituacion)
            If lista Is Nothing Then
                lista = New List(Of caracteristica)

                ' When requested, a "TODAS" entry with id 0 goes first, ahead of the stored
                ' situations.
                If IncluirTodas Then
                    Dim caracteristicaTodas As New caracteristica
                    caracteristicaTodas.id = 0
                    caracteristicaTodas.descripcion = "TODAS"
                    ' With IncluirTodas True and three matching situations, the result has four
                    ' entries, and the stored situations sit at indexes 1 to 3.
                    lista.Add(caracteristicaTodas)
                End If

                ' Only entries whose tipo equals "PRESUPUESTO.SITUACION" are copied, in the order
                ' they appear in lstCaracteristica.
                lista.AddRange(Instancia.lstCaracteristica.FindAll(Function(x)
                                                                                                         Return x.tipo = "PRESUPUESTO.SITUACION"
                                                                                                     End Function))

                ' Storing the list in the field that matches the flag is what lets the next call
                ' with the same flag return it. Without this step, every read would rebuild it.
                If IncluirTodas Then
                    _lst_CaracteristicaPresupuestoSituacionTodas = lista
                Else
                    _lst_CaracteristicaPresupuestoSituacion = lista
                End If
            End If
            Return lista
        End Get
    End Property
    ''' <summary>
    ''' Two fixed values, PORCENTAJE then IMPORTE.
    ''' </summary>
    Public ReadOnly Property lst_Promocion_Linea_Tipo As List(Of String)
        Get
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

    ''' <summary>
    ''' Three fixed values with NORMAL first. lstTipoPromocion below is filled from the database
    ''' instead, so the two lists can differ.
    ''' </summary>
    Public ReadOnly Property lstPromocionTipo As List(Of String)
        Get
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

    ''' <summary>
    ''' PORCENTAJE and FIJO. The first value is the same string as in lst_Promocion_Linea_Tipo, but
    ''' the second is not.
    ''' </summary>
    Public ReadOnly Property lstComisionTipoValor As List(Of String)
        Get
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

    ''' <summary>
    ''' Same two values as lst_tipoImpuesto, in a separate List instance.
    ''' </summary>
    Public ReadOnly Property lst_Tarjeta_Tipo As List(Of String)
        Get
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

    ''' <summary>
    ''' Five fixed values. The last two join the first three, so "DIAS Y FECHA CIERRE" combines DIAS
    ''' with FECHA CIERRE.
    ''' </summary>
    Public ReadOnly Property lst_Tarjeta_Cuota_Tipo As List(Of String)
        Get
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

    ''' <summary>
    ''' Filled from the "producto_grupo" table's "tipo" column on the first read and cached as
    ''' returned.
    ''' </summary>
    Public ReadOnly Property lst_Tipo_ProductoGrupo As List(Of String)
        Get
            If _lst_Tipo_ProductoGrupo Is Nothing Then
                _lst_Tipo_ProductoGrupo = BuscarEnumeradoEnBD("producto_grupo", "tipo")
            End If
            Return _lst_Tipo_ProductoGrupo
        End Get
    End Property

    ''' <summary>
    ''' Filled from the "promocion" table's "tipo" column and cached. This is separate from the
    ''' fixed list in lstPromocionTipo.
    ''' </summary>
    Public ReadOnly Property lstTipoPromocion As List(Of String)
        Get

            If _lstTipoPromocion Is Nothing Then
                _lstTipoPromocion = BuscarEnumeradoEnBD("promocion", "tipo")
            End If
            Return _lstTipoPromocion
        End Get
    End Property

    ''' <summary>
    ''' Filled from the "sector" table's "tipo" column on the first read and cached as returned.
    ''' </summary>
    Public ReadOnly Property lst_Tipo_Sector As List(Of String)
        Get
            If _lst_Tipo_Sector Is Nothing Then
                _lst_Tipo_Sector = BuscarEnumeradoEnBD("sector", "tipo")
            End If
            Return _lst_Tipo_Sector
        End Get
    End Property


    ''' <summary>
    ''' The list returned by movimiento.EnumEstado() replaces the empty list from the line above and
    ''' is cached from the first read on.
    ''' </summary>
    Public ReadOnly Property lst_EstadoMovimiento As List(Of String)
        Get
            If _lst_EstadoMovimiento Is Nothing Then
                _lst_EstadoMovimiento = New List(Of String)

                _lst_EstadoMovimiento = movimiento.EnumEstado()

            End If
            Return _lst_EstadoMovimiento
        End Get
    End Property

    ''' <summary>
    ''' Filled from the "banco_sucursal_cuenta" table's "tipo" column on the first read and cached
    ''' as returned.
    ''' </summary>
    Public ReadOnly Property lst_TipoCuentaBancaria As List(Of String)
        Get
            If _lst_TipoCuentaBancaria Is Nothing Then

                _lst_TipoCuentaBancaria = BuscarEnumeradoEnBD("banco_sucursal_cuenta", "tipo")

            End If
            Return _lst_TipoCuentaBancaria
        End Get
    End Property

End Class
