' Models one row of the salutacion_linea table: a message sent under a parent salutacion to a
' cliente or entidad. It can also be tied to an orden, factura, vehicle state, equipment state or
' comunicacion line. Shared VAR properties describe the template variables, lstVariables picks
' which ones apply to a category, and the default property vPropiedad reads any public property by
' name; the value properties between them supply the text for each variable. Related objects load
' lazily through the session connection on first read and are then cached. Queries, loading and
' saving go through dbTABLAS, keyed by the table name.
Imports System.Reflection
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modFunciones.FuncUtiles


Public Class salutacion_linea
    ''' <summary>
    ''' Every getAdicional, setAdicional, hasAdicional and vLstNombresAdicionales call on this row
    ''' forwards to this helper, which is built with a reference to the row itself.
    ''' </summary>
    Private _adicional As New adicional(Me)

#Region "Constructor"

    ''' <summary>
    ''' dbTABLAS.Nuevo prepares the instance for the table. CargarLista also builds each loaded row
    ''' through this constructor, before CargarFila copies the column values into it.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The copy is a freshly constructed instance that dbTABLAS.Clone fills from this one for the
    ''' same table, so it goes through the same constructor setup as any new row.
    ''' </summary>
    Public Function Clone() As salutacion_linea
        Dim _Clone As New salutacion_linea
        dbTABLAS.Clone(Me, tabla, _Clone)
        Return _Clone
    End Function

#End Region

#Region "Variables"
    ''' <summary>
    ''' Each VAR property builds a new datoCadena on every read. Its first argument is the name of
    ''' an instance property of this class (here vNombre), which is the kind of name vPropiedad
    ''' looks up by reflection.
    ''' </summary>
    Public Shared ReadOnly Property VARnombre As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vNombre", "nombre")
        End Get
    End Property

    Public Shared ReadOnly Property VARapellido As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vApellido", "apellido")
        End Get
    End Property

    Public Shared ReadOnly Property VARdni As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vNroDocumento", "dni")
        End Get
    End Property

    Public Shared ReadOnly Property VARnro_orden As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vNroOrden", "nro_orden")
        End Get
    End Property

    Public Shared ReadOnly Property VARsugerencias As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vSugerencias", "sugerencias")
        End Get
    End Property

    Public Shared ReadOnly Property VARdomicilio_sucursal As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDomicilioSucursal", "domicilio_sucursal")
        End Get
    End Property

    Public Shared ReadOnly Property VARtelefono_sucursal As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vTelefonoSucursal", "telefono_sucursal")
        End Get
    End Property

    ''' <summary>
    ''' lstVariables never adds this descriptor, so it only appears where a caller uses it directly.
    ''' </summary>
    Public Shared ReadOnly Property VARnueva_contrasenia As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vGenerarContraseña", "nueva_contraseña")
        End Get
    End Property

    Public Shared ReadOnly Property VARfacturas_proveedor As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vFacturasProveedor", "facturas_proveedor")
        End Get
    End Property

    Public Shared ReadOnly Property VARprefijoURL As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vPrefijoURL", "prefijoURL")
        End Get
    End Property

    Public Shared ReadOnly Property VARtableTrDetalleFactura As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vTableTrDetalleFactura", "tableTrDetalleFactura")
        End Get
    End Property

    Public Shared ReadOnly Property VARtotalFactLinea As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vTotalFactLinea", "totalFactLinea")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetalleDireccEnvio As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetalleDireccEnvio", "detalleDireccEnvio")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetalleLocalidadEnvio As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetalleLocalidadEnvio", "detalleLocalidadEnvio")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetalleProvinciaEnvio As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetalleProvinciaEnvio", "detalleProvinciaEnvio")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetallePaisEnvio As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetallePaisEnvio", "detallePaisEnvio")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetalleFechaEnvio As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetalleFechaEnvio", "detalleFechaEnvio")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetalleHoraEnvio As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetalleHoraEnvio", "detalleHoraEnvio")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetalleMedioPago As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetalleMedioPago", "detalleMedioPago")
        End Get
    End Property

    Public Shared ReadOnly Property VARlocalidadEmpresa As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vLocalidadEmpresa", "localidadEmpresa")
        End Get
    End Property

    Public Shared ReadOnly Property VARdireccionEmpresa As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDireccionEmpresa", "direccionEmpresa")
        End Get
    End Property

    Public Shared ReadOnly Property VARtelefonoEmpresa As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vTelefonoEmpresa", "telefonoEmpresa")
        End Get
    End Property

    Public Shared ReadOnly Property VARmailEmpresa As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vMailEmpresa", "mailEmpresa")
        End Get
    End Property

    Public Shared ReadOnly Property VARprefijoInstagram As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vPrefijoInstagram", "prefijoInstagram")
        End Get
    End Property

    Public Shared ReadOnly Property VARprefijoFacebook As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vPrefijoFacebook", "prefijoFacebook")
        End Get
    End Property

    Public Shared ReadOnly Property VARdetallePago As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vDetallePago", "detallePago")
        End Get
    End Property

    Public Shared ReadOnly Property VARtextoReemplazable As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vTextoReemplazable", "texto_reemplazable")
        End Get
    End Property

    Public Shared ReadOnly Property VARvencimientoDeuda As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vVencimientoDeuda", "vencimientoDeuda")
        End Get
    End Property

    Public Shared ReadOnly Property VARimporteDeuda As FuncUtiles.datoCadena
        Get
            Return New FuncUtiles.datoCadena("vImporteDeuda", "importeDeuda")
        End Get
    End Property


    ''' <summary>
    ''' Reads the lazily loaded parent Salutacion and its category, so the list follows the category
    ''' of this row's salutacion.
    ''' </summary>
    Public ReadOnly Property lstVariablesCategoria As List(Of FuncUtiles.datoCadena)
        Get
            Return lstVariables(Me.Salutacion.Salutacion_categoria)
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh list on each read, in a fixed order: the five cliente and branch entries
    ''' first, then any category-specific entries, then the factura, shipping, company and text
    ''' entries. With no category, only the fixed entries are returned. For example, a category
    ''' whose vTipoAdic is "ORDEN DE TRABAJO" gets nro_orden and sugerencias inserted right after
    ''' telefono_sucursal.
    ''' </summary>
    Public Shared ReadOnly Property lstVariables(Optional SalutacionCategoria As salutacion_categoria = Nothing) As List(Of FuncUtiles.datoCadena)
        Get
            Dim _lst As New List(Of FuncUtiles.datoCadena)
            _lst.Add(VARnombre)
            _lst.Add(VARapellido)
            _lst.Add(VARdni)
            _lst.Add(VARdomicilio_sucursal)
            _lst.Add(VARtelefono_sucursal)

            ' The three checks compare vTipoAdic with different literal values, so at most one of
            ' these blocks adds entries for a given category.
            If SalutacionCategoria IsNot Nothing AndAlso SalutacionCategoria.vTipoAdic = "ORDEN DE TRABAJO" Then
                _lst.Add(VARnro_orden)
                _lst.Add(VARsugerencias)
            End If

            If SalutacionCategoria IsNot Nothing AndAlso SalutacionCategoria.vTipoAdic = "MIS COMPROBANTES AFIP" Then
                _lst.Add(VARfacturas_proveedor)

            End If

            If SalutacionCategoria IsNot Nothing AndAlso SalutacionCategoria.vTipoAdic = "AVISO PRÓX. VENCIMIENTO" Then
                _lst.Add(VARvencimientoDeuda)
                _lst.Add(VARimporteDeuda)

            End If

            _lst.Add(VARprefijoURL)
            _lst.Add(VARtableTrDetalleFactura)
            _lst.Add(VARtotalFactLinea)
            _lst.Add(VARdetalleDireccEnvio)
            _lst.Add(VARdetalleLocalidadEnvio)
            _lst.Add(VARdetalleProvinciaEnvio)
            _lst.Add(VARdetallePaisEnvio)
            _lst.Add(VARdetalleFechaEnvio)
            _lst.Add(VARdetalleHoraEnvio)
            _lst.Add(VARdetalleMedioPago)
            _lst.Add(VARdireccionEmpresa)
            _lst.Add(VARlocalidadEmpresa)
            _lst.Add(VARtelefonoEmpresa)
            _lst.Add(VARmailEmpresa)
            _lst.Add(VARprefijoInstagram)
            _lst.Add(VARprefijoFacebook)
            _lst.Add(VARprefijoFacebook)
            _lst.Add(VARdetallePago)
            _lst.Add(VARtextoReemplazable)


            Return _lst
        End Get
    End Property

#End Region

    ''' <summary>
    ''' These adicional members only forward to the _adicional helper; nothing here parses or caches
    ''' the values.
    ''' </summary>
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(nombreAdicional As String, valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function

    ''' <summary>
    ''' Key shared by the getter and setter of vDatoAdic, so both read and write the same named
    ''' value.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicDato As String
        Get
            Return "dato"
        End Get
    End Property
    Public Property vDatoAdic As String
        Get
            Return getAdicional(vNombreAdicDato)
        End Get
        Set(value As String)
            setAdicional(vNombreAdicDato, value)
        End Set
    End Property
    Public Shared ReadOnly Property vNombreAdicSucursalId As String
        Get
            Return "sucursal_id"
        End Get
    End Property
    ''' <summary>
    ''' A missing or non-numeric stored value returns Nothing, which for an Integer is 0; for
    ''' example, "12" gives 12 and "" gives 0. The setter stores the number as text under the
    ''' sucursal_id key.
    ''' </summary>
    Public Property vSucursalIdAdic As Integer
        Get
            Dim s = getAdicional(vNombreAdicSucursalId)
            If IsNumeric(s) Then
                Return CInt(s)
            Else
                Return Nothing
            End If
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdicSucursalId, CStr(value))
        End Set
    End Property

#Region "Variables del cliente"
    ''' <summary>
    ''' A row counts as sent once fechahora_envio differs from the default value dbCOLUMNS reports
    ''' for its type; vMailsConfirmadosStr builds on this.
    ''' </summary>
    Public ReadOnly Property vEnviado As Boolean
        Get
            Return fechahora_envio <> dbCOLUMNS.getDefaultValue(fechahora_envio.GetType)
        End Get
    End Property

    Public ReadOnly Property v_fechaActualizacion As Date
        Get
            Return Me.Cliente.fecha_actualizacion
        End Get
    End Property

    ''' <summary>
    ''' Birth dates in or before 1900, including the unset default date, yield "NO". DateDiff with
    ''' DateInterval.Year counts the year boundaries crossed, not completed birthdays, so a December
    ''' birth checked in January of the next year gives 1.
    ''' </summary>
    Public ReadOnly Property v_edad As String
        Get
            Dim _edad = ""
            If v_fechanacimiento.Year > 1900 Then
                _edad = DateDiff(DateInterval.Year, v_fechanacimiento, Now())
            Else
                _edad = "NO"

            End If
            Return _edad
        End Get
    End Property



    Public ReadOnly Property AyN As String
        Get
            Return Cliente.vAyN
        End Get
    End Property

    ''' <summary>
    ''' Uses the cliente when its loaded id is positive, and otherwise the lazily loaded entidad.
    ''' vApellido, vNroDocumento, vMails and v_domicilio choose their source the same way.
    ''' </summary>
    Public ReadOnly Property vNombre As String
        Get
            If Cliente.id > 0 Then
                Return Cliente.nombre
            Else
                Return Entidad.nombre
            End If
        End Get
    End Property

    Public ReadOnly Property vApellido As String
        Get
            If Cliente.id > 0 Then
                Return Cliente.apellido
            Else
                Return Entidad.apellido
            End If
        End Get
    End Property

    Public ReadOnly Property vNroDocumento As UInteger
        Get
            If Cliente.id > 0 Then
                Return Cliente.nro_documento
            Else
                Return Entidad.nro_documento
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the lazily loaded orden; with orden_id 0 that is an orden object that was never
    ''' filled.
    ''' </summary>
    Public ReadOnly Property vNroOrden As String
        Get
            Return Orden.nro_orden
        End Get
    End Property


    ''' <summary>
    ''' Only runs when the row has an orden. It keeps the active suggestions whose
    ''' observacion_inicio is not blank and joins those texts with CRLF, so two suggestions become
    ''' two lines. Without an orden the result is an empty string.
    ''' </summary>
    Public ReadOnly Property vSugerencias As String
        Get

            If Me.orden_id > 0 Then
                Dim sugerencias = Me.Orden.vLstSugerenciasActivas.FindAll(Function(x) Not String.IsNullOrWhiteSpace(x.observacion_inicio))

                Return String.Join(vbCrLf, sugerencias.Select(Function(x) x.observacion_inicio))
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Comes from the sucursal held by the session instance, not from the factura;
    ''' vDireccionEmpresa and vTelefonoEmpresa read the factura's sucursal instead.
    ''' </summary>
    Public ReadOnly Property vDomicilioSucursal As String
        Get
            Return ClsVariablesSesion.Instancia.Sucursal.direccion
        End Get
    End Property

    Public ReadOnly Property vTelefonoSucursal As String
        Get
            Return ClsVariablesSesion.Instancia.Sucursal.telefono
        End Get
    End Property

    Public ReadOnly Property vGenerarContraseña As String
        Get
            Dim npGenerarContraseña As String
            Return npGenerarContraseña
        End Get
    End Property

    Public ReadOnly Property vMails As String
        Get
            If Cliente.id > 0 Then
                Return Cliente.vMails
            Else
                Return Entidad.vEmails
            End If
        End Get
    End Property

    Public ReadOnly Property v_Pareja As String
        Get
            Return Cliente.v_Pareja
        End Get
    End Property

    Public ReadOnly Property v_domicilio As String
        Get
            If Cliente.id > 0 Then
                Return Cliente.domicilio
            Else
                Return Entidad.domicilio
            End If
        End Get
    End Property

    ''' <summary>
    ''' An unset fecha_nacimiento (equal to the dbCOLUMNS default for its type) yields an empty
    ''' string. Otherwise the "M" format gives the culture's month-and-day pattern, with no year.
    ''' vStrAniversario does the same with fecha_casamiento.
    ''' </summary>
    Public ReadOnly Property vStrCumpleanios As String
        Get
            If Me.Cliente.fecha_nacimiento = dbCOLUMNS.getDefaultValue(Me.Cliente.fecha_nacimiento.GetType) Then
                Return ""
            Else
                Return Me.Cliente.fecha_nacimiento.ToString("M")
            End If
        End Get
    End Property

    Public ReadOnly Property vStrAniversario As String
        Get
            If Me.Cliente.fecha_casamiento = dbCOLUMNS.getDefaultValue(Me.Cliente.fecha_casamiento.GetType) Then
                Return ""
            Else
                Return Me.Cliente.fecha_casamiento.ToString("M")
            End If
        End Get
    End Property

    Public ReadOnly Property v_fechanacimiento As Date
        Get
            Return Me.Cliente.fecha_nacimiento
        End Get
    End Property

    Public ReadOnly Property v_fechacasamiento As Date
        Get
            Return Me.Cliente.fecha_casamiento
        End Get
    End Property

    ''' <summary>
    ''' Uses only the first telephone in the list, joining area code and number with a single space;
    ''' with no telephones the result is empty.
    ''' </summary>
    Public ReadOnly Property v_telefono As String
        Get
            If Cliente.lstTelefono.Count > 0 Then
                Return Cliente.lstTelefono.First.cod_area + " " + Cliente.lstTelefono.First.numero
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_localidad As String
        Get
            Return Cliente.Localidad.nombre
        End Get
    End Property

    Public ReadOnly Property v_cp As String
        Get
            Return Cliente.Localidad.cp
        End Get
    End Property

    Public ReadOnly Property v_codigo As String
        Get
            Return CerosAIzq(numero, 6, "0")
        End Get
    End Property

    Public ReadOnly Property vProfesionFecha As String
        Get
            Return Cliente.Profesion.vProfesionFecha
        End Get
    End Property

    Public ReadOnly Property vOcupacionFecha As String
        Get
            Return Cliente.Ocupacion.vOcupacionFecha
        End Get
    End Property

    ''' <summary>
    ''' Read straight from the row's facturas_proveedor adicional; lstVariables offers the matching
    ''' descriptor only for the "MIS COMPROBANTES AFIP" category.
    ''' </summary>
    Public ReadOnly Property vFacturasProveedor As String
        Get
            Return getAdicional("facturas_proveedor")
        End Get
    End Property


    ''' <summary>
    ''' Recomputed on every read by passing the parent salutacion's asunto and this row to
    ''' ReemplazarVariables; vMensajeSinVariables does the same with the mensaje.
    ''' </summary>
    Public ReadOnly Property vAsuntoSinVariables As String
        Get
            Return salutacion.ReemplazarVariables(Me.Salutacion.asunto, Me)
        End Get
    End Property

    ''' <summary>
    ''' Emits one HTML table row per factura line, holding description, quantity and subtotal, with
    ''' no surrounding table element, so the template must supply it. Numbers use the N2 format of
    ''' the current culture; for example, 1234.5 becomes 1,234.50 under en-US. A factura with no
    ''' lines gives an empty string.
    ''' </summary>
    Public ReadOnly Property vTableTrDetalleFactura As String
        Get
            Dim trTable = ""

            For Each fact_linea In Me.Factura.lst_FacturaLinea
                trTable += "<tr>" & vbCrLf
                trTable += "<td style='font-size: 13px; padding: 5px;'>" & fact_linea.descripcion & "</td>" & vbCrLf
                trTable += "<td style='text-align: center; font-size: 13px; padding: 5px;'>" & fact_linea.cantidad.ToString("N2") & "</td>" & vbCrLf
                trTable += "<td style='text-align: center; font-size: 13px; padding: 5px;'>" & fact_linea.v_Subtotal.ToString("N2") & "</td>" & vbCrLf
                trTable += "</tr>"
            Next

            Return trTable
        End Get
    End Property

    ''' <summary>
    ''' Sums v_Subtotal over all factura lines. An empty list sums to 0 and so renders as 0.00 under
    ''' the same N2 format.
    ''' </summary>
    Public ReadOnly Property vTotalFactLinea As String
        Get
            Return Me.Factura.lst_FacturaLinea.Sum(Function(x) x.v_Subtotal).ToString("N2")
        End Get
    End Property

    ''' <summary>
    ''' The shipping properties look only at the first factura line and its first delivery line. If
    ''' the first line has no delivery line they return an empty string, even when later lines have
    ''' one. The Any checks guard the First calls.
    ''' </summary>
    Public ReadOnly Property vDetalleDireccEnvio As String
        Get

            If Me.Factura.lst_FacturaLinea.Any AndAlso Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any() Then
                Return Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrDireccionLocalidadEntrega
            Else
                Return ""
            End If

        End Get
    End Property

    Public ReadOnly Property vDetalleLocalidadEnvio As String
        Get

            If Me.Factura.lst_FacturaLinea.Any AndAlso Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any() Then
                Return Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrLocalidadEntrega
            Else
                Return ""
            End If

        End Get
    End Property

    Public ReadOnly Property vDetalleProvinciaEnvio As String
        Get

            If Me.Factura.lst_FacturaLinea.Any AndAlso Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any() Then
                Return Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrProvinciaEntrega
            Else
                Return ""
            End If

        End Get
    End Property

    Public ReadOnly Property vDetallePaisEnvio As String
        Get

            If Me.Factura.lst_FacturaLinea.Any AndAlso Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any() Then
                Return Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrPaisEntrega
            Else
                Return ""
            End If

        End Get
    End Property

    Public ReadOnly Property vDetalleFechaEnvio As String
        Get

            If Me.Factura.lst_FacturaLinea.Any AndAlso Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any() Then
                Return Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrFechaHoraEntrega
            Else
                Return ""
            End If

        End Get
    End Property

    Public ReadOnly Property vDetalleHoraEnvio As String
        Get

            If Me.Factura.lst_FacturaLinea.Any AndAlso Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any() Then
                Return Me.Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrHoraEntrega
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' A non-blank web payment method is returned as is when the factura is paid, and prefixed with
    ''' "Pago en la entrega: " when it is not. A blank method falls back to vIdPagoWebAdic whatever
    ''' the paid state.
    ''' </summary>
    Public ReadOnly Property vDetalleMedioPago As String
        Get


            If Not String.IsNullOrWhiteSpace(Me.Factura.vMedioPagoWeb) Then
                If Me.Factura.pagado Then
                    Return Me.Factura.vMedioPagoWeb
                Else
                    Return "Pago en la entrega: " & Me.Factura.vMedioPagoWeb
                End If
            Else
                Return Me.Factura.vIdPagoWebAdic
            End If


        End Get
    End Property


    ''' <summary>
    ''' Builds "Province, Country" from the locality of the factura's sucursal, lowercasing and then
    ''' title-casing each part, so "SANTA FE" and "ARGENTINA" become "Santa Fe, Argentina". The
    ''' locality's own name is not included.
    ''' </summary>
    Public ReadOnly Property vLocalidadEmpresa As String
        Get
            Return StrConv(Me.Factura.Sucursal.Localidad.v_provincia.ToLower, VbStrConv.ProperCase) & ", " & StrConv(Me.Factura.Sucursal.Localidad.Provincia.Pais.nombre.ToLower, VbStrConv.ProperCase)
        End Get
    End Property

    Public ReadOnly Property vDireccionEmpresa As String
        Get
            Return Me.Factura.Sucursal.direccion
        End Get
    End Property

    Public ReadOnly Property vTelefonoEmpresa As String
        Get
            Return Me.Factura.Sucursal.telefono
        End Get
    End Property

    ''' <summary>
    ''' Plain values the caller sets before rendering; nothing in this class loads them from the
    ''' database.
    ''' </summary>
    Private Property npImporteDeuda As String

    Public Property vImporteDeuda As String
        Get
            Return npImporteDeuda
        End Get
        Set(value As String)
            npImporteDeuda = value
        End Set
    End Property

    Public ReadOnly Property vMailEmpresa As String
        Get
            Return Me.Factura.Sucursal.Entidad.v_FirstMail
        End Get
    End Property

    ''' <summary>
    ''' Reads the "PREFIJO URL" parameter through Parametro.GetValor, passing a default value and a
    ''' description as the other arguments. The Instagram and Facebook prefixes pass the same
    ''' default and description under their own parameter names.
    ''' </summary>
    Public ReadOnly Property vPrefijoURL As String
        Get
            Return Parametro.GetValor("PREFIJO URL", "https://www.tienda.example:9999/", "Prefijo de la direccion URL del servicio web.")
        End Get
    End Property

    Public ReadOnly Property vPrefijoInstagram As String
        Get
            Return Parametro.GetValor("PREFIJO URL INSTAGRAM", "https://www.tienda.example:9999/", "Prefijo de la direccion URL del servicio web.")
        End Get
    End Property

    Public ReadOnly Property vPrefijoFacebook As String
        Get
            Return Parametro.GetValor("PREFIJO URL FACEBOOK", "https://www.tienda.example:9999/", "Prefijo de la direccion URL del servicio web.")
        End Get
    End Property

    ''' <summary>
    ''' A paid factura with a positive vSaldoFCCtaCte gives a message quoting vIdPagoWebAdic. A paid
    ''' factura with a balance of zero or less gives "Pagado", and an unpaid one gives "Pago en la
    ''' entrega".
    ''' </summary>
    Public ReadOnly Property vDetallePago As String
        Get
            If Me.Factura.pagado Then
                If Me.Factura.vSaldoFCCtaCte > 0 Then
                    Return String.Format("El pago '{0}' aún no fue confirmado.", Me.Factura.vIdPagoWebAdic)
                Else
                    Return "Pagado"
                End If
            Else
                Return "Pago en la entrega"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stored by the vVencimientoDeuda setter and returned unchanged by its getter.
    ''' </summary>
    Private Property npVencimientoDeuda As Object
    Public Property vVencimientoDeuda As String
        Get
            Return npVencimientoDeuda
        End Get
        Set(value As String)
            npVencimientoDeuda = value
        End Set
    End Property

    ''' <summary>
    ''' Every row gets the same configured value, read through the shared cfg_Configuracion
    ''' parameter property.
    ''' </summary>
    Public ReadOnly Property vTextoReemplazable As String
        Get
            Return cfg_Configuracion.Param_MAIL_TEXTO_REEMPLAZABLE_DEFECTO
        End Get
    End Property

#End Region


    Public ReadOnly Property vMensajeSinVariables As String
        Get
            Return salutacion.ReemplazarVariables(Me.Salutacion.mensaje, Me)
        End Get
    End Property

    ''' <summary>
    ''' Default property, so row("vNombre") works: it looks up a public property by exact,
    ''' case-sensitive name and returns its value as a String, so a vNroDocumento of 123 becomes
    ''' "123". An unknown name or a Nothing value returns an empty string.
    ''' </summary>
    Default Public ReadOnly Property vPropiedad(nombre As String) As String
        Get
            Dim descriptor As Reflection.PropertyInfo
            descriptor = Me.GetType().GetProperty(nombre)

            If descriptor IsNot Nothing Then
                Dim value = descriptor.GetValue(Me, Nothing)
                If Not value Is Nothing Then
                    Return value
                End If
            End If

            Return ""

        End Get
    End Property

    ''' <summary>
    ''' Starts from all of the cliente's mails and, when permission control is on, narrows them to
    ''' those permitted for the salutacion's category. It then keeps the addresses that pass
    ''' ValidateEmail, orders them by vOrdenAdic and returns the first. When the cliente has no
    ''' mails or none survive the filters, mjeMail receives the explanatory message and the result
    ''' is an empty string. Only the cliente is consulted, never the entidad.
    ''' </summary>
    Public Function vMailEnviar(Optional PermitirSeleccionar As Boolean = False, Optional ByRef mjeMail As String = "") As String
        If Cliente.lstMail.Any Then
            Dim lstMails = Cliente.lstMail
            If salutacion.vControlarPermisos Then
                lstMails = Cliente.vMailsConPermisoSalutacion(Salutacion.salutacion_categoria_id)
            End If
            lstMails = lstMails.Where(Function(m) ValidateEmail(m.v_email)).OrderBy(Function(m) m.vOrdenAdic).ToList
            If lstMails.Count = 0 Then
                mjeMail = "El destinatario no tiene configurado un mail al cual enviar."
                Return String.Empty
            End If
            Return lstMails.First.v_email
        Else
            mjeMail = "El destinatario no tiene configurado un mail al cual enviar."
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Applies the same filtering as vMailEnviar. With enviarTodosMails, all surviving addresses
    ''' are returned in vOrdenAdic order; otherwise only the first is. When no address survives,
    ''' mjeMail receives the message.
    ''' </summary>
    <Obsolete("Utilizar el metodo de ClsCampaniaComunicacion")>
    Public Function vLstMailEnviar(Optional PermitirSeleccionar As Boolean = False, Optional ByRef mjeMail As String = "", Optional ByRef enviarTodosMails As Boolean = False) As List(Of String)
        Dim lstRetorno As New List(Of String)
        If Cliente.lstMail.Any Then
            Dim lstMails = Cliente.lstMail
            If salutacion.vControlarPermisos Then
                lstMails = Cliente.vMailsConPermisoSalutacion(Salutacion.salutacion_categoria_id)
            End If
            lstMails = lstMails.Where(Function(m) ValidateEmail(m.v_email)).OrderBy(Function(m) m.vOrdenAdic).ToList
            If lstMails.Count = 0 Then
                mjeMail = "El destinatario no tiene configurado un mail al cual enviar."
            Else
                If PermitirSeleccionar Then
                    Dim frm As New FrmIngresar("Seleccione el destinatario", "Destinatario", lstMails, "v_email", "v_email", "")
                Else
                    If Not enviarTodosMails Then
                        lstRetorno.Add(lstMails.First.v_email)
                    Else
                        For Each m In lstMails
                            lstRetorno.Add(m.v_email)
                        Next
                    End If
                End If
            End If
        Else
            mjeMail = "El destinatario no tiene configurado un mail al cual enviar."
        End If
        Return lstRetorno
    End Function

    ''' <summary>
    ''' Both strings delegate to the cliente, passing the parent salutacion's category id.
    ''' </summary>
    Public ReadOnly Property vStrMailsConPermiso As String
        Get
            Return Cliente.vStrMailsConPermiso(Salutacion.salutacion_categoria_id)
        End Get
    End Property

    Public ReadOnly Property vStrMailsSinPermiso As String
        Get
            Return Cliente.vStrMailsSinPermiso(Salutacion.salutacion_categoria_id)
        End Get
    End Property

    ''' <summary>
    ''' Returns "PENDIENTE" until the row is sent. Once sent, it returns "PARCIAL" if the
    ''' correo_no_enviado adicional holds any text and "TOTAL" otherwise. The Length check needs
    ''' getAdicional to return a string rather than Nothing.
    ''' </summary>
    Public ReadOnly Property vMailsConfirmadosStr As String
        Get
            Dim enviado = vEnviado
            Dim conNoEnviados = getAdicional("correo_no_enviado").Length > 0
            If enviado Then
                If conNoEnviados Then
                    Return "PARCIAL"
                Else
                    Return "TOTAL"
                End If
            Else
                Return "PENDIENTE"
            End If
        End Get
    End Property


#Region "Metodos"

    ''' <summary>
    ''' Swaps fecha_salutacion in the column list for MAX(...) and groups by vehiculo_estado_id, so
    ''' the returned row carries the latest date for that vehicle state. The other columns follow
    ''' MySQL's handling of non-aggregated columns in a GROUP BY. The swap only applies if CAMPOS
    ''' contains the exact text s.fecha_salutacion. Uses the session connection and returns Nothing
    ''' when no row matches.
    ''' </summary>
    Public Shared Function GetLastSalutacionVehiculo(vehiculo_estado_id As Integer) As salutacion_linea
        Using cm As New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            cm.CommandText = "SELECT " + CAMPOS.Replace("s.fecha_salutacion", "MAX(s.fecha_salutacion) AS fecha_salutacion") + "                 FROM " + tabla + " " + prefijo + vbCrLf
            cm.CommandText += "WHERE vehiculo_estado_id = ?vehiculo_estado_id GROUP BY vehiculo_estado_id LIMIT 1" & vbCrLf
            cm.Parameters.AddWithValue("?vehiculo_estado_id", vehiculo_estado_id)
            cm.Connection = ClsVariablesSesion.Instancia.getConn
            Dim da As New MySqlDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)

            If Lista IsNot Nothing And Lista.Count > 0 Then
                Return Lista.First
            Else
                Return Nothing
            End If

        End Using
    End Function

    ''' <summary>
    ''' An empty id list skips the query and returns an empty list. Otherwise the ids are joined
    ''' with commas into an IN clause, so {3, 7} gives IN (3,7). The alias s is written here rather
    ''' than taken from prefijo.
    ''' </summary>
    Public Shared Function FillListBySalutacionIds(SalutacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using cm As New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)

            If SalutacionIds.Count > 0 Then

                Dim strIds = String.Join(",", SalutacionIds)

                cm.CommandText = "SELECT " + CAMPOS + " FROM salutacion_linea s" & vbCrLf
                cm.CommandText += "WHERE s.salutacion_id IN (" & strIds & ") "
                cm.Connection = _Conexion
                Dim da As New MySqlDataAdapter(cm)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)

            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Starting with WHERE 1=1 lets each optional condition be appended with AND. A salutacion_id
    ''' of 0 or less means no salutacion filter. desde and hasta pass through FechaHoraDesdeInicio
    ''' and FechaHoraHastaFin before binding, and BETWEEN includes both ends.
    ''' </summary>
    Public Shared Function FillListByFecha(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, Optional salutacion_id As Integer = 0) As List(Of salutacion_linea)
        Using cm As New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            cm.CommandText = "SELECT " + CAMPOS + _
                " FROM " + tabla + " " + prefijo + vbCrLf
            cm.CommandText += "WHERE 1=1 "
            If salutacion_id > 0 Then
                cm.CommandText += " AND salutacion_id = ?salutacion_id "
                cm.Parameters.AddWithValue("?salutacion_id", salutacion_id)
            End If
            cm.CommandText += " AND fecha_salutacion BETWEEN ?desde AND ?hasta "
            cm.Parameters.AddWithValue("?desde", FechaHoraDesdeInicio(desde))
            cm.Parameters.AddWithValue("?hasta", FechaHoraHastaFin(hasta))
            cm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function


#End Region

#Region "Atributos"

    ''' <summary>
    ''' FillBysalutacion_linea matches a row on numero together with salutacion_id.
    ''' </summary>
    Private _numero As Integer
    Private _fecha_salutacion As DateTime
    Private _fechahora_envio As DateTime
    Private _adicionales As String
    Private _salutacion_id As Integer
    Private _cliente_id As Integer
    Private _entidad_id As Integer
    Private _equipo_estado_id As Integer
    Private _vehiculo_estado_id As Integer
    Private _comunicacion_linea_id As Integer
    Private _orden_id As Integer
    Private _factura_id As Integer

    Private _EstadoFila As Char
    ''' <summary>
    ''' Caches for related objects; each stays Nothing until its property is first read or assigned.
    ''' </summary>
    Private _Cliente As cliente
    Private _Entidad As entidad
    Private _Vehiculo_Estado As vehiculo_estado
    Private _Equipo_Estado As equipo_estado
    Private _Salutacion As salutacion
    Private _ComunicacionLinea As comunicacion_linea
    Private _Orden As orden
    Private _Factura As factura

#End Region

#Region "Propiedades"

    Public Property numero As Integer
        Get
            Return _numero
        End Get
        Set(value As Integer)
            _numero = value
        End Set
    End Property

    Public Property fecha_salutacion As DateTime
        Get
            Return _fecha_salutacion
        End Get
        Set(value As DateTime)
            _fecha_salutacion = value
        End Set
    End Property

    Public Property fechahora_envio As DateTime
        Get
            Return _fechahora_envio
        End Get
        Set(value As DateTime)
            _fechahora_envio = value
        End Set
    End Property

    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(value As String)
            _adicionales = value
        End Set
    End Property

    Public Property salutacion_id As Integer
        Get
            Return _salutacion_id
        End Get
        Set(value As Integer)
            _salutacion_id = value
        End Set
    End Property

    Public Property cliente_id As Integer
        Get
            Return _cliente_id
        End Get
        Set(value As Integer)
            _cliente_id = value
        End Set
    End Property

    Public Property entidad_id As Integer
        Get
            Return _entidad_id
        End Get
        Set(value As Integer)
            _entidad_id = value
        End Set
    End Property

    Public Property equipo_estado_id As Integer
        Get
            Return _equipo_estado_id
        End Get
        Set(value As Integer)
            _equipo_estado_id = value
        End Set
    End Property

    Public Property vehiculo_estado_id As Integer
        Get
            Return _vehiculo_estado_id
        End Get
        Set(value As Integer)
            _vehiculo_estado_id = value
        End Set
    End Property

    Public Property comunicacion_linea_id As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(value As Integer)
            _comunicacion_linea_id = value
        End Set
    End Property

    Public Property orden_id As Integer
        Get
            Return _orden_id
        End Get
        Set(value As Integer)
            _orden_id = value
        End Set
    End Property

    Public Property factura_id As Integer
        Get
            Return _factura_id
        End Get
        Set(value As Integer)
            _factura_id = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' The first read creates a cliente and fills it only when cliente_id is positive; otherwise it
    ''' stays unfilled, and vNombre and similar properties then see that through Cliente.id. The
    ''' object is cached from then on, so changing cliente_id later does not reload it unless the
    ''' property is first set to Nothing. The other related properties below follow the same pattern
    ''' with their own id.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If Me._cliente_id > 0 Then
                    _Cliente.FillBycliente(Me._cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    ''' <summary>
    ''' vNombre and the other cliente-or-entidad properties use this as their fallback source when
    ''' the cliente has no positive id.
    ''' </summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If Me._entidad_id > 0 Then
                    _Entidad.FillByEntidad(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    Public Property Equipo_Estado As equipo_estado
        Get
            If _Equipo_Estado Is Nothing Then
                _Equipo_Estado = New equipo_estado
                If Me._equipo_estado_id > 0 Then
                    _Equipo_Estado.FillByequipo_estado(Me._equipo_estado_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Equipo_Estado
        End Get
        Set(value As equipo_estado)
            _Equipo_Estado = value
        End Set
    End Property

    Public Property Vehiculo_Estado As vehiculo_estado
        Get
            If _Vehiculo_Estado Is Nothing Then
                _Vehiculo_Estado = New vehiculo_estado
                If Me._vehiculo_estado_id > 0 Then
                    _Vehiculo_Estado.FillByvehiculo_estado(Me._vehiculo_estado_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Vehiculo_Estado
        End Get
        Set(value As vehiculo_estado)
            _Vehiculo_Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the category for lstVariablesCategoria and the mail permission checks, and the
    ''' asunto and mensaje templates for variable replacement.
    ''' </summary>
    Public Property Salutacion As salutacion
        Get
            If _Salutacion Is Nothing Then
                _Salutacion = New salutacion
                If Me._salutacion_id > 0 Then
                    _Salutacion.FillBysalutacion(Me._salutacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Salutacion
        End Get
        Set(value As salutacion)
            _Salutacion = value
        End Set
    End Property

    Public Property ComunicacionLinea As comunicacion_linea
        Get
            If _ComunicacionLinea Is Nothing Then
                _ComunicacionLinea = New comunicacion_linea
                If Me.comunicacion_linea_id > 0 Then
                    _ComunicacionLinea.FillBycomunicacion_linea(Me.comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ComunicacionLinea
        End Get
        Set(value As comunicacion_linea)
            _ComunicacionLinea = value
        End Set
    End Property

    Public Property Orden As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                If Me.orden_id > 0 Then
                    _Orden.FillByorden(Me.orden_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property

    ''' <summary>
    ''' Most shipping, payment and company values read this object. With factura_id 0 they see an
    ''' unfilled factura, and only the first read goes to the session connection.
    ''' </summary>
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If Me.factura_id > 0 Then
                    _Factura.FillByfactura(Me.factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property


#End Region


#Region "dbMySql"

    ''' <summary>
    ''' Table name passed to every dbTABLAS call, so it selects the column list, alias and mapping
    ''' used by all queries and saves here.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "salutacion_linea"
        End Get
    End Property

    ''' <summary>
    ''' Alias from dbTABLAS, written after the table name in each FROM clause here except in
    ''' FillListBySalutacionIds, which writes s.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    ''' <summary>
    ''' Column list for the table as dbTABLAS renders it; every SELECT here joins it with tabla and
    ''' prefijo.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Loads every row of the table, with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using cm As New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            cm.CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
            cm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads every row for the given cliente through a bound parameter; FillListBySalutacion does
    ''' the same for a salutacion id.
    ''' </summary>
    Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using cm As New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            cm.CommandText = "SELECT " + CAMPOS + _
                " FROM " + tabla + " " + prefijo + vbCrLf
            cm.CommandText += "WHERE cliente_id = ?cliente_id"
            cm.Parameters.AddWithValue("?cliente_id", cliente_id)
            cm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListBySalutacion(salutacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using cm As New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            cm.CommandText = "SELECT " + CAMPOS + _
                " FROM " + tabla + " " + prefijo + vbCrLf
            cm.CommandText += "WHERE salutacion_id = ?salutacion_id"
            cm.Parameters.AddWithValue("?salutacion_id", salutacion_id)
            cm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Fills this instance only when a row matches both numero and salutacion_id; with no match the
    ''' instance is left as it was.
    ''' </summary>
    Public Sub FillBysalutacion_linea(Id As Integer, salutacion_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cm As New MySqlCommand
            cm.CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + " WHERE numero=?id AND salutacion_id=?salutacion_id"
            cm.Connection = _Conexion
            cm.Parameters.AddWithValue("?salutacion_id", salutacion_id)
            cm.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds one new instance per row, through the constructor and CargarFila, and appends it to
    ''' the caller's list; an empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of salutacion_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New salutacion_linea
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As salutacion_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Insert, Update, InsertUpdate and Delete hand this row and the table name to dbTABLAS and
    ''' pass the optional transaction through; their return values are whatever dbTABLAS reports.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Return dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Return dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)

    End Function


#End Region

End Class
