Imports modFunciones
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

''' <summary>
''' Clase que representa una línea a un cliente de envio de salutaciones masivas.
''' </summary>
Public Class salutacion_linea
    ''' <summary>
    ''' Key names under which vDatoAdic and vSucursalIdAdic are stored. Changing one makes those
    ''' properties read and write a different key.
    ''' </summary>
    Private Shared _vNombreAdicDato As String = "dato"
    Private Shared _vNombreAdicSucursalId As String = "sucursal_id"

    ''' <summary>
    ''' Store for the named extra values of this line. The accessors below and the v*Adic properties
    ''' all read and write through it.
    ''' </summary>
    Private _adicional As adicional = New adicional(Me)

#Region "PROPIEDADES CALCULADAS"
    ''' <summary>
    ''' The first value matches the name of a property of this class that supplies the value
    ''' (vNombre here), and the second is the variable name used in templates. Renaming either side
    ''' means updating this string too. Every access returns a new datoCadena instance.
    ''' </summary>
    Public Shared ReadOnly Property VARnombre As datoCadena
        Get
            Return New datoCadena("vNombre", "nombre")
        End Get
    End Property
    Public Shared ReadOnly Property VARapellido As datoCadena
        Get
            Return New datoCadena("vApellido", "apellido")
        End Get
    End Property
    Public Shared ReadOnly Property VARdni As datoCadena
        Get
            Return New datoCadena("vNroDocumento", "dni")
        End Get
    End Property
    Public Shared ReadOnly Property VARnro_orden As datoCadena
        Get
            Return New datoCadena("vNroOrden", "nro_orden")
        End Get
    End Property
    Public Shared ReadOnly Property VARsugerencias As datoCadena
        Get
            Return New datoCadena("vSugerencias", "sugerencias")
        End Get
    End Property
    Public Shared ReadOnly Property VARdomicilio_sucursal As datoCadena
        Get
            Return New datoCadena("vDomicilioSucursal", "domicilio_sucursal")
        End Get
    End Property
    Public Shared ReadOnly Property VARtelefono_sucursal As datoCadena
        Get
            Return New datoCadena("vTelefonoSucursal", "telefono_sucursal")
        End Get
    End Property
    Public Shared ReadOnly Property VARnueva_contrasenia As datoCadena
        Get
            ' The template name keeps the ñ. This variable is not included in lstVariables.
            Return New datoCadena("vGenerarContraseña", "nueva_contraseña")
        End Get
    End Property
    Public Shared ReadOnly Property VARfacturas_proveedor As datoCadena
        Get
            Return New datoCadena("vFacturasProveedor", "facturas_proveedor")
        End Get
    End Property
    Public Shared ReadOnly Property VARprefijoURL As datoCadena
        Get
            Return New datoCadena("vPrefijoURL", "prefijoURL")
        End Get
    End Property
    Public Shared ReadOnly Property VARtableTrDetalleFactura As datoCadena
        Get
            Return New datoCadena("vTableTrDetalleFactura", "tableTrDetalleFactura")
        End Get
    End Property
    Public Shared ReadOnly Property VARtotalFactLinea As datoCadena
        Get
            Return New datoCadena("vTotalFactLinea", "totalFactLinea")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetalleDireccEnvio As datoCadena
        Get
            Return New datoCadena("vDetalleDireccEnvio", "detalleDireccEnvio")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetalleLocalidadEnvio As datoCadena
        Get
            Return New datoCadena("vDetalleLocalidadEnvio", "detalleLocalidadEnvio")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetalleProvinciaEnvio As datoCadena
        Get
            Return New datoCadena("vDetalleProvinciaEnvio", "detalleProvinciaEnvio")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetallePaisEnvio As datoCadena
        Get
            Return New datoCadena("vDetallePaisEnvio", "detallePaisEnvio")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetalleFechaEnvio As datoCadena
        Get
            Return New datoCadena("vDetalleFechaEnvio", "detalleFechaEnvio")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetalleHoraEnvio As datoCadena
        Get
            Return New datoCadena("vDetalleHoraEnvio", "detalleHoraEnvio")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetalleMedioPago As datoCadena
        Get
            Return New datoCadena("vDetalleMedioPago", "detalleMedioPago")
        End Get
    End Property
    Public Shared ReadOnly Property VARlocalidadEmpresa As datoCadena
        Get
            Return New datoCadena("vLocalidadEmpresa", "localidadEmpresa")
        End Get
    End Property
    Public Shared ReadOnly Property VARdireccionEmpresa As datoCadena
        Get
            Return New datoCadena("vDireccionEmpresa", "direccionEmpresa")
        End Get
    End Property
    Public Shared ReadOnly Property VARtelefonoEmpresa As datoCadena
        Get
            Return New datoCadena("vTelefonoEmpresa", "telefonoEmpresa")
        End Get
    End Property
    Public Shared ReadOnly Property VARmailEmpresa As datoCadena
        Get
            Return New datoCadena("vMailEmpresa", "mailEmpresa")
        End Get
    End Property
    Public Shared ReadOnly Property VARprefijoInstagram As datoCadena
        Get
            Return New datoCadena("vPrefijoInstagram", "prefijoInstagram")
        End Get
    End Property
    Public Shared ReadOnly Property VARprefijoFacebook As datoCadena
        Get
            Return New datoCadena("vPrefijoFacebook", "prefijoFacebook")
        End Get
    End Property
    Public Shared ReadOnly Property VARdetallePago As datoCadena
        Get
            Return New datoCadena("vDetallePago", "detallePago")
        End Get
    End Property
    Public Shared ReadOnly Property VARtextoReemplazable As datoCadena
        Get
            Return New datoCadena("vTextoReemplazable", "texto_reemplazable")
        End Get
    End Property
    Public Shared ReadOnly Property VARvencimientoDeuda As datoCadena
        Get
            Return New datoCadena("vVencimientoDeuda", "vencimientoDeuda")
        End Get
    End Property
    Public Shared ReadOnly Property VARimporteDeuda As datoCadena
        Get
            Return New datoCadena("vImporteDeuda", "importeDeuda")
        End Get
    End Property
    ''' <summary>
    ''' Depends on the category of Salutacion, which is loaded from the database on first access if
    ''' not already set.
    ''' </summary>
    Public ReadOnly Property lstVariablesCategoria() As List(Of datoCadena)
        Get
            Return lstVariables(Salutacion.Salutacion_categoria)
        End Get
    End Property
    ''' <summary>
    ''' The list order is the base customer and branch variables, then the extras for the category,
    ''' then the invoice, shipping, company and link variables. With no category only the shared
    ''' variables are returned. Category checks compare vTipoAdic against exact literals, accents
    ''' included, so at most one of the blocks below adds anything.
    ''' </summary>
    Public Shared ReadOnly Property lstVariables(Optional SalutacionCategoria As salutacion_categoria = Nothing) As List(Of datoCadena)
        Get
            Dim res As List(Of datoCadena) = New List(Of datoCadena)
            res.Add(VARnombre)
            res.Add(VARapellido)
            res.Add(VARdni)

            'Por ahora se dejaran como estaticos ya que necesita cargarse manualmente en el terminal
            res.Add(VARdomicilio_sucursal)
            res.Add(VARtelefono_sucursal)

            'Si es repatrimentación, se debe agregar las sugerecias. La categoria de salutaciones ya está definida previamente por codigo.
            If SalutacionCategoria IsNot Nothing AndAlso SalutacionCategoria.vTipoAdic = "ORDEN DE TRABAJO" Then
                res.Add(VARnro_orden)
                res.Add(VARsugerencias)
            End If

            If SalutacionCategoria IsNot Nothing AndAlso SalutacionCategoria.vTipoAdic = "MIS COMPROBANTES AFIP" Then
                res.Add(VARfacturas_proveedor)
            End If
            If SalutacionCategoria IsNot Nothing AndAlso SalutacionCategoria.vTipoAdic = "AVISO PRÓX. VENCIMIENTO" Then
                res.Add(VARvencimientoDeuda)
                res.Add(VARimporteDeuda)
            End If

            ' Everything from here on is added for every category, whether or not the line has an
            ' invoice attached.
            res.Add(VARprefijoURL)
            res.Add(VARtableTrDetalleFactura)
            res.Add(VARtotalFactLinea)
            res.Add(VARdetalleDireccEnvio)
            res.Add(VARdetalleLocalidadEnvio)
            res.Add(VARdetalleProvinciaEnvio)
            res.Add(VARdetallePaisEnvio)
            res.Add(VARdetalleFechaEnvio)
            res.Add(VARdetalleHoraEnvio)
            res.Add(VARdetalleMedioPago)
            res.Add(VARdireccionEmpresa)
            res.Add(VARlocalidadEmpresa)
            res.Add(VARtelefonoEmpresa)
            res.Add(VARmailEmpresa)
            res.Add(VARprefijoInstagram)
            res.Add(VARprefijoFacebook)
            res.Add(VARdetallePago)
            res.Add(VARtextoReemplazable)

            Return res
        End Get
    End Property

    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function
    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    ''' <summary>
    ''' Stores several values under one name. getAdicionales reads them back as a list.
    ''' </summary>
    Public Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function

#Region "ADICIONALES"
    Public Shared ReadOnly Property vNombreAdicDato() As String
        Get
            Return salutacion_linea._vNombreAdicDato
        End Get
    End Property
    '''' <summary>
    '''' Datos del reemplazo... El valor que se quiere enviar de acuerdo con las variables que posea el Mensaje/Asunto.
    '''' </summary>
    '''' <value></value>
    Public Property vDatoAdic() As String
        Get
            Return getAdicional(vNombreAdicDato)
        End Get
        Set(value As String)
            setAdicional(vNombreAdicDato, value)
        End Set
    End Property
    Public Shared ReadOnly Property vNombreAdicSucursalId() As String
        Get
            Return salutacion_linea._vNombreAdicSucursalId
        End Get
    End Property
    Public Property vSucursalIdAdic() As Integer
        Get
            ' Empty or non-numeric stored text reads as 0. "12" reads as 12.
            Dim adicValor As String = getAdicional(vNombreAdicSucursalId)
            Return If(IsNumeric(adicValor), CInt(adicValor), 0)
        End Get
        Set(value As Integer)
            ' The integer is stored as its text, so 7 is stored as "7".
            setAdicional(vNombreAdicSucursalId, value)
        End Set
    End Property

#End Region

    Public ReadOnly Property vEnviado() As Boolean
        Get
            ' A line counts as sent as soon as fechahora_envio differs from the column default
            ' reported by dbCOLUMNS. An unsent line keeps that default value.
            Return fechahora_envio <> dbCOLUMNS.getDefaultValue(fechahora_envio.GetType)
        End Get
    End Property
    Public ReadOnly Property v_fechaActualizacion() As DateTime
        Get
            Return Cliente.fecha_actualizacion
        End Get
    End Property
    Public ReadOnly Property v_edad() As String
        Get
            Dim edadString As String = ""
            ' Birth dates in year 1900 or earlier are treated as unknown and give "NO". DateDiff
            ' by year counts calendar year changes, not birthdays. Born 2000-12-31 and evaluated
            ' on 2001-01-01 gives "1".
            If v_fechanacimiento.Year > 1900 Then
                edadString = DateDiff(DateInterval.Year, v_fechanacimiento, Date.Now)
            Else
                edadString = "NO"
            End If
            Return edadString
        End Get
    End Property
    Public ReadOnly Property AyN() As String
        Get
            Return Cliente.vAyN
        End Get
    End Property
    Public ReadOnly Property vNombre() As String
        Get
            ' A loaded customer (id above zero) takes precedence. Otherwise the value comes from
            ' Entidad, which stays blank when entidad_id is 0. The same precedence applies to the
            ' document number, e-mails and address.
            Return If(Cliente.id > 0, Cliente.nombre, Entidad.nombre)
        End Get
    End Property
    Public ReadOnly Property vApellido() As String
        Get
            Return If(Cliente.id > 0, Cliente.apellido, Entidad.apellido)
        End Get
    End Property
    Public ReadOnly Property vNroDocumento() As UInteger
        Get
            Return If(Cliente.id > 0, Cliente.nro_documento, Entidad.nro_documento)
        End Get
    End Property

    Public ReadOnly Property vNroOrden() As String
        Get
            Return Orden.nro_orden
        End Get
    End Property
    ''' <summary>
    ''' Obtiene las sugerencias de la orden activas 
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vSugerencias() As String
        Get
            ' One suggestion per line, taken from observacion_inicio of the active suggestions,
            ' skipping blank ones. With no order attached the result is "".
            Return If(orden_id > 0,
                String.Join(ControlChars.NewLine, Orden.vLstSugerenciasActivas.FindAll(Function(x As orden_caracteristica) Not String.IsNullOrWhiteSpace(x.observacion_inicio)).Select(Of String)(Function(x As orden_caracteristica) x.observacion_inicio)),
                "")
        End Get
    End Property
    Public ReadOnly Property vDomicilioSucursal() As String
        Get
            ' Uses the branch of the current session, not the invoice branch that
            ' vDireccionEmpresa and vTelefonoEmpresa read.
            Return ClsVariablesSesion.Instancia.Sucursal.direccion
        End Get
    End Property
    Public ReadOnly Property vTelefonoSucursal() As String
        Get
            Return ClsVariablesSesion.Instancia.Sucursal.telefono
        End Get
    End Property
    Public ReadOnly Property vGenerarContraseña() As String
        Get
            Dim listado As String
            Return listado
        End Get
    End Property
    Public ReadOnly Property vMails() As String
        Get
            Return If(Cliente.id > 0, Cliente.vMails, Entidad.vEmails)
        End Get
    End Property
    Public ReadOnly Property v_Pareja() As String
        Get
            Return Cliente.v_Pareja
        End Get
    End Property
    Public ReadOnly Property v_domicilio() As String
        Get
            Return If(Cliente.id > 0, Cliente.domicilio, Entidad.domicilio)
        End Get
    End Property
    Public ReadOnly Property vStrCumpleanios() As String
        Get
            ' "M" gives month and day without the year, in the current culture. An unset date,
            ' equal to the column default, gives "".
            Return If(Cliente.fecha_nacimiento = dbCOLUMNS.getDefaultValue(Cliente.fecha_nacimiento.GetType), "", Cliente.fecha_nacimiento.ToString("M"))
        End Get
    End Property
    Public ReadOnly Property vStrAniversario() As String
        Get
            Return If(Cliente.fecha_casamiento = dbCOLUMNS.getDefaultValue(Cliente.fecha_casamiento.GetType), "", Cliente.fecha_casamiento.ToString("M"))
        End Get
    End Property
    Public ReadOnly Property v_fechanacimiento() As DateTime
        Get
            Return Cliente.fecha_nacimiento
        End Get
    End Property
    Public ReadOnly Property v_fechacasamiento() As Date
        Get
            Return Cliente.fecha_casamiento
        End Get
    End Property
    Public ReadOnly Property v_telefono() As String
        Get
            ' Only the first phone is used, as area code and number separated by a space. With no
            ' phones the result is "".
            Return If(Cliente.lstTelefono.Count > 0, Cliente.lstTelefono.First.cod_area & " " & Cliente.lstTelefono.First.numero, "")
        End Get
    End Property
    Public ReadOnly Property v_localidad() As String
        Get
            Return Cliente.Localidad.nombre
        End Get
    End Property
    Public ReadOnly Property v_cp() As String
        Get
            Return Cliente.Localidad.cp
        End Get
    End Property
    Public ReadOnly Property v_codigo() As String
        Get
            Return CerosAIzq(numero, 6, "0", True)
        End Get
    End Property
    Public ReadOnly Property vProfesionFecha() As String
        Get
            Return Cliente.Profesion.vProfesionFecha
        End Get
    End Property
    Public ReadOnly Property vOcupacionFecha() As String
        Get
            Return Cliente.Ocupacion.vOcupacionFecha
        End Get
    End Property
    Public ReadOnly Property vFacturasProveedor() As String
        Get
            Return getAdicional("facturas_proveedor")
        End Get
    End Property
    Public ReadOnly Property vAsuntoSinVariables() As String
        Get
            ' Replaces the template variables in the salutation subject with this line's values.
            ' vMensajeSinVariables does the same for the message body.
            Return salutacion.ReemplazarVariables(Salutacion.asunto, Me)
        End Get
    End Property

    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[tableTrDetalleFactura]" dentro de una plantilla 
    ''' de correo o mensajes de WhatsApp. La intención de este texto es generar las para con el detalle de
    ''' la factura asociada a la salutación. El formato del texto sera similar al siguiente:
    '''        <tr> 
    '''             <td style='font-size: 13px; padding: 5px;'>Amoldantes para Poncho Dookie Professional Cerdas Semi Duras Nro:12 Azul</td>
    '''             <td style='text-align: center; font-size: 13px; padding: 5px;'>1,00</td>
    '''             <td style='text-align: center; font-size: 13px; padding: 5px;'>15223,14</td>
    '''         </tr>
    '''    <tr> 
    '''             <td style='font-size: 13px; padding: 5px;'>Amoldantes para Poncho Dookie Professional Cerdas Semi Duras Nro:12 Azul</td>
    '''             <td style='text-align: center; font-size: 13px; padding: 5px;'>1,00</td>
    '''             <td style='text-align: center; font-size: 13px; padding: 5px;'>15223,14</td>
    '''      </tr>
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vTableTrDetalleFactura() As String
        Get
            Dim strReturn As String = ""

            ' Builds one <tr> with three cells per invoice line, in list order. An invoice with no
            ' lines gives "". N2 uses the current culture with group separators, so 15223.14
            ' becomes "15.223,14" under es-AR and "15,223.14" under en-US.
            For Each facturaLinea In Factura.lst_FacturaLinea
                strReturn = strReturn & "<tr>" & vbCrLf
                strReturn = strReturn & "<td style='font-size: 13px; padding: 5px;'>" & facturaLinea.descripcion & "</td>" & vbCrLf
                strReturn = strReturn & "<td style='text-align: center; font-size: 13px; padding: 5px;'>" & facturaLinea.cantidad.ToString("N2") & "</td>" & vbCrLf
                strReturn = strReturn & "<td style='text-align: center; font-size: 13px; padding: 5px;'>" & facturaLinea.v_Subtotal.ToString("N2") & "</td>" & vbCrLf
                strReturn = strReturn & "</tr>"
            Next
            Return strReturn
        End Get
    End Property

    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[totalFactLinea]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el total de las lineas de la factura 
    ''' asociada a la salutación. El formato del texto sera similar al siguiente: "29667.79" 
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vTotalFactLinea() As String
        Get
            ' Sums v_Subtotal over every invoice line and formats it the same way as the table
            ' cells. With lines of 15223.14 and 14444.65 this gives 29667.79, shown as "29.667,79"
            ' under es-AR. With no lines it gives zero formatted as N2.
            Return Factura.lst_FacturaLinea.Sum(Function(x) x.v_Subtotal).ToString("N2")
        End Get
    End Property


    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[detalleDireccEnvio]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto de la direccion de salida de la factura 
    ''' asociada a la salutación.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDetalleDireccEnvio() As String
        Get
            ' Only the first invoice line and its first delivery line are consulted, and
            ' deliveries on other lines are ignored. If there are no invoice lines, or the first
            ' one has no delivery line, the result is "". The other shipping fields below use the
            ' same lookup.
            If Factura.lst_FacturaLinea.Any AndAlso Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any Then
                Return Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrDireccionLocalidadEntrega
            Else
                Return "" 'Hay algo mal
            End If

        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[detalleLocalidadEnvio]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto de la localidad de salida de la factura 
    ''' asociada a la salutación. El formato del texto sera similar al siguiente: 
    ''' "Córdoba"
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDetalleLocalidadEnvio() As String
        Get
            If Factura.lst_FacturaLinea.Any AndAlso Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any Then
                Return Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrLocalidadEntrega
            Else
                Return "" 'Hay algo mal
            End If

        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[detalleProvinciaEnvio]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto de la provincia de salida de la factura 
    ''' asociada a la salutación. El formato del texto sera similar al siguiente: 
    ''' "Buenos Aires"
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDetalleProvinciaEnvio() As String
        Get
            If Factura.lst_FacturaLinea.Any AndAlso Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any Then
                Return Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrProvinciaEntrega
            Else
                Return "" 'Hay algo mal
            End If

        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[detallePaisEnvio]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto del pais de salida de la factura 
    ''' asociada a la salutación. El formato del texto sera similar al siguiente: 
    ''' "Argentina"
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDetallePaisEnvio() As String
        Get
            If Factura.lst_FacturaLinea.Any AndAlso Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any Then
                Return Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrPaisEntrega
            Else
                Return "" 'Hay algo mal
            End If

        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[detalleFechaEnvio]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto de fecha estimada de llegada de la factura 
    ''' asociada a la salutación. El formato del texto sera similar al siguiente: 
    ''' "25-01-2023"
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDetalleFechaEnvio() As String
        Get
            If Factura.lst_FacturaLinea.Any AndAlso Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any Then
                Return Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrFechaHoraEntrega
            Else
                Return "" 'Hay algo mal
            End If

        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[detalleHoraEnvio]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica la hora estimada de llegada de la factura 
    ''' asociada a la salutación. El formato del texto sera similar al siguiente: 
    ''' "09:00 a 12:00"
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDetalleHoraEnvio() As String
        Get
            If Factura.lst_FacturaLinea.Any AndAlso Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.Any Then
                Return Factura.lst_FacturaLinea.First.lst_OrdenEntregaLinea.First.Orden_entrega.vStrHoraEntrega
            Else
                Return "" 'Hay algo mal
            End If

        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[detalleMedioPago]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica el medio de pago de la factura 
    ''' asociada a la salutación. El formato del texto sera similar al siguiente: 
    ''' "Pago en la entrega" 
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDetalleMedioPago() As String
        Get
            Dim medioPagoFactura As String
            ' When a web payment method is known, a paid invoice shows it as is and an unpaid one
            ' gets the "Pago en la entrega: " prefix. Without a method the payment id is returned,
            ' whether or not the invoice is paid.
            If Not String.IsNullOrWhiteSpace(Factura.vMedioPagoWeb) Then
                If Factura.pagado Then
                    medioPagoFactura = Factura.vMedioPagoWeb
                Else
                    medioPagoFactura = "Pago en la entrega: " & Factura.vMedioPagoWeb
                End If
            Else
                medioPagoFactura = Factura.vIdPagoWebAdic
            End If

            Return medioPagoFactura
        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[localidadEmpresa]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica la localidad de la sucursal
    ''' del cual parte el envio de la mercaderia. El formato del texto sera similar al siguiente: 
    ''' "San Juan, Argentina" 
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vLocalidadEmpresa() As String
        Get
            ' Built from the province and the country of the branch locality, not from the
            ' locality name. Lowercasing before ProperCase turns "SAN JUAN" into "San Juan".
            Return StrConv(Factura.Sucursal.Localidad.v_provincia.ToLower, VbStrConv.ProperCase) & ", " & StrConv(Factura.Sucursal.Localidad.Provincia.Pais.nombre.ToLower, VbStrConv.ProperCase)
        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[direccionEmpresa]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica la dirección de la sucursal
    ''' del cual parte el envio de la mercaderia.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vDireccionEmpresa() As String
        Get
            Return Factura.Sucursal.direccion
        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[telefonoEmpresa]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica el numero de telefono de la sucursal
    ''' del cual parte el envio de la mercaderia.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vTelefonoEmpresa() As String
        Get
            Return Factura.Sucursal.telefono
        End Get
    End Property
    Private Property npImporteDeuda As String
    ''' <summary>
    ''' Not derived from the invoice. The caller has to set it before variables are replaced,
    ''' otherwise it is Nothing and vPropiedad yields "".
    ''' </summary>
    Public Property vImporteDeuda As String
        Get
            Return npImporteDeuda
        End Get
        Set(value As String)
            npImporteDeuda = value
        End Set
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[mailEmpresa]" dentro de una plantilla de correo
    ''' La intención de este texto es generar el texto que indica el mail de la sucursal
    ''' del cual parte el envio de la mercaderia.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vMailEmpresa() As String
        Get
            Return Factura.Sucursal.Entidad.v_FirstMail
        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[prefijoURL]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica la prefijo de las direcciones 
    ''' URL que se manejaran en este tipo de plantillas.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vPrefijoURL() As String
        Get
            ' The key is read together with a default and a description. The Instagram and
            ' Facebook prefixes below pass the same default and description and differ only in the
            ' key.
            Return parametro.GetValor("PREFIJO URL", "https://www.tienda.example:9999/", "Prefijo de la direccion URL del servicio web.")
        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[prefijoInstagram]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica la prefijo de las direcciones 
    ''' URL que se manejaran en este tipo de plantillas.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vPrefijoInstagram() As String
        Get
            Return parametro.GetValor("PREFIJO URL INSTAGRAM", "https://www.tienda.example:9999/", "Prefijo de la direccion URL del servicio web.")
        End Get
    End Property
    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[prefijoFacebook]" dentro de una plantilla de correo o 
    ''' mensajes de WhatsApp. La intención de este texto es generar el texto que indica la prefijo de las direcciones 
    ''' URL que se manejaran en este tipo de plantillas.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vPrefijoFacebook() As String
        Get
            Return parametro.GetValor("PREFIJO URL FACEBOOK", "https://www.tienda.example:9999/", "Prefijo de la direccion URL del servicio web.")
        End Get
    End Property

    Public ReadOnly Property vDetallePago() As String
        Get
            ' Paid with a positive vSaldoFCCtaCte means the payment is still pending confirmation.
            ' A zero or negative balance shows "Pagado". Unpaid invoices always show "Pago en la
            ' entrega".
            If Factura.pagado Then
                If Factura.vSaldoFCCtaCte > 0 Then
                    Return String.Format("El pago '{0}' aún no fue confirmado.", Factura.vIdPagoWebAdic)
                Else
                    Return "Pagado"
                End If
            Else
                Return "Pago en la entrega"
            End If
        End Get
    End Property


    Private Property npVencimientoDeuda As Object
    ''' <summary>
    ''' Set by the caller like vImporteDeuda. It is kept in an Object field and returned as String.
    ''' </summary>
    Public Property vVencimientoDeuda As String
        Get
            Return npVencimientoDeuda
        End Get
        Set(value As String)
            npVencimientoDeuda = value
        End Set
    End Property

    ''' <summary>
    ''' Devuelve un string que se usara para reemplazar el texto "[texto_reemplazable]" dentro de los correos de promocion generados por Instagram o Facebook
    ''' La intención de este texto es generar el mensaje que indica la accion a realizar dentro de la plantilla para redireccionar al sitio web.
    ''' El formato del texto sera similar al siguiente: 
    ''' "Cargar Ya!"  
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property vTextoReemplazable() As String
        Get
            ' Comes from configuration, not from this line, so it is the same for every recipient.
            Return cfg_Configuracion.Param_MAIL_TEXTO_REEMPLAZABLE_DEFECTO
        End Get
    End Property

    Public ReadOnly Property vMensajeSinVariables() As String
        Get
            Return salutacion.ReemplazarVariables(Salutacion.mensaje, Me)
        End Get
    End Property

    ''' <summary>
    ''' Default indexer that resolves a property of this line by its exact, case-sensitive name
    ''' through reflection. An unknown name and a property that returns Nothing both give "".
    ''' Non-string values go through CStr, so dates and numbers follow the current culture. Each
    ''' call runs the getter again, so names that reach Cliente, Factura or Orden can trigger a
    ''' database load.
    ''' </summary>
    Default Public ReadOnly Property vPropiedad(nombre As String) As String
        Get
            Dim propInfo As System.Reflection.PropertyInfo = Me.GetType().GetProperty(nombre)
            If propInfo IsNot Nothing Then
                Dim valor As Object = propInfo.GetValue(Me, Nothing)
                If valor IsNot Nothing Then
                    Return CStr(valor)
                End If
            End If
            Return ""
        End Get
    End Property

    Public Function vMailEnviar(Optional PermitirSeleccionar As Boolean = False, Optional ByRef mjeMail As String = "") As String
        If Cliente.lstMail.Any Then
            Dim lstMails As List(Of mail) = Cliente.lstMail
            ' With permission control on, only addresses permitted for this salutation category
            ' are kept, replacing the full list.
            If salutacion.vControlarPermisos Then
                lstMails = Cliente.vMailsConPermisoSalutacion(Salutacion.salutacion_categoria_id)
            End If
            ' Invalid addresses are dropped and the rest are ordered by vOrdenAdic, so the first
            ' one has the lowest order.
            lstMails = lstMails.Where(Function(m As mail) ValidateEmail(m.v_email)).OrderBy(Function(m As mail) m.vOrdenAdic).ToList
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

    <Obsolete("Utilizar el metodo de ClsCampaniaComunicacion")>
    Public Function vLstMailEnviar(Optional PermitirSeleccionar As Boolean = False, Optional ByRef mjeMail As String = "", Optional ByRef enviarTodosMails As Boolean = False) As List(Of String)
        Dim lstRes As New List(Of String)
        Dim lstMails As List(Of mail)
        If Cliente.lstMail.Any Then
            lstMails = Cliente.lstMail
            If salutacion.vControlarPermisos Then
                lstMails = Cliente.vMailsConPermisoSalutacion(Salutacion.salutacion_categoria_id)
            End If
            lstMails = lstMails.Where(Function(m As mail) ValidateEmail(m.v_email)).OrderBy(Function(m As mail) m.vOrdenAdic).ToList
            If lstMails.Count = 0 Then
                mjeMail = "El destinatario no tiene configurado un mail al cual enviar."
            ElseIf PermitirSeleccionar Then
                Dim frm As New FrmIngresar("Seleccione el destinatario", "Destinatario", lstMails, "v_email", "v_email", "")
                If frm.ShowDialog() = DialogResult.OK Then lstRes.Add(frm.Valor)
            ElseIf Not enviarTodosMails Then
                lstRes.Add(lstMails.First.v_email)
            Else
                For Each unMail As mail In lstMails
                    lstRes.Add(unMail.v_email)
                Next
            End If
        Else
            mjeMail = "El destinatario no tiene configurado un mail al cual enviar."
        End If
        Return lstRes
    End Function

    Public ReadOnly Property vStrMailsConPermiso() As String
        Get
            Return Cliente.vStrMailsConPermiso(Salutacion.salutacion_categoria_id)
        End Get
    End Property
    Public ReadOnly Property vStrMailsSinPermiso() As String
        Get
            Return Cliente.vStrMailsSinPermiso(Salutacion.salutacion_categoria_id)
        End Get
    End Property

    Public ReadOnly Property vMailsConfirmadosStr() As String
        Get
            Dim enviado As Boolean = vEnviado
            ' Any text stored under "correo_no_enviado" turns a sent line into PARCIAL. Unsent
            ' lines report PENDIENTE whatever that value holds. Sent with nothing recorded gives
            ' TOTAL.
            Dim tieneNoEnviados As Boolean = getAdicional("correo_no_enviado").Length > 0
            If enviado Then
                If tieneNoEnviados Then
                    Return "PARCIAL"
                Else
                    Return "TOTAL"
                End If
            Else
                Return "PENDIENTE"
            End If
        End Get
    End Property

#End Region

    Private Shared ReadOnly Property tabla As String
        Get
            Return "salutacion_linea"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Property numero() As Integer

    Public Property fecha_salutacion() As Date

    Public Property fechahora_envio() As Date

    Public Property adicionales() As String

    Public Property salutacion_id() As Integer

    Public Property cliente_id() As Integer

    Public Property entidad_id() As Integer

    Public Property equipo_estado_id() As Integer

    Public Property vehiculo_estado_id() As Integer

    Public Property comunicacion_linea_id() As Integer

    Public Property orden_id() As Integer

    Public Property factura_id() As Integer

    Public Property EstadoFila() As Char


#Region "FK"

    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            ' Lazy load: on first access an empty cliente is created, and it is only filled when
            ' cliente_id is above zero. The object is then cached, so changing cliente_id
            ' afterwards does not reload it until the property is set again. The same pattern
            ' applies to every FK property below.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _cliente_id > 0 Then _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _Equipo_Estado As equipo_estado
    Public Property Equipo_Estado() As equipo_estado
        Get
            If _Equipo_Estado Is Nothing Then
                _Equipo_Estado = New equipo_estado
                If _equipo_estado_id > 0 Then _Equipo_Estado.FillByequipo_estado(_equipo_estado_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Equipo_Estado
        End Get
        Set(value As equipo_estado)
            _Equipo_Estado = value
        End Set
    End Property

    Private _Vehiculo_Estado As vehiculo_estado
    Public Property Vehiculo_Estado() As vehiculo_estado
        Get
            If _Vehiculo_Estado Is Nothing Then
                _Vehiculo_Estado = New vehiculo_estado
                If _vehiculo_estado_id > 0 Then _Vehiculo_Estado.FillByvehiculo_estado(_vehiculo_estado_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Vehiculo_Estado
        End Get
        Set(value As vehiculo_estado)
            _Vehiculo_Estado = value
        End Set
    End Property


    Private _Salutacion As salutacion
    Public Property Salutacion() As salutacion
        Get
            If _Salutacion Is Nothing Then
                _Salutacion = New salutacion
                If _salutacion_id > 0 Then _Salutacion.FillBysalutacion(_salutacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Salutacion
        End Get
        Set(value As salutacion)
            _Salutacion = value
        End Set
    End Property

    Private _ComunicacionLinea As comunicacion_linea
    Public Property ComunicacionLinea() As comunicacion_linea
        Get
            If _ComunicacionLinea Is Nothing Then
                _ComunicacionLinea = New comunicacion_linea
                If comunicacion_linea_id > 0 Then _ComunicacionLinea.FillBycomunicacion_linea(comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ComunicacionLinea
        End Get
        Set(value As comunicacion_linea)
            _ComunicacionLinea = value
        End Set
    End Property

    Private _Orden As orden
    Public Property Orden() As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                If orden_id > 0 Then _Orden.FillByorden(orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property

    Private _Factura As factura
    Public Property Factura() As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If factura_id > 0 Then _Factura.FillByfactura(factura_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property
#End Region

#Region "NEW"
    Public Sub New()
        ' Column defaults are set through dbTABLAS for this table.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As salutacion_linea
        Dim O As salutacion_linea = New salutacion_linea
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function
#End Region

#Region "FILL"

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using dbcmd As MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            With dbcmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(dbcmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using dbcmd As MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            With dbcmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText = .CommandText & "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(dbcmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListBySalutacion(salutacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using dbcmd As MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            With dbcmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText = .CommandText & "WHERE salutacion_id = ?salutacion_id"
                .Parameters.AddWithValue("?salutacion_id", salutacion_id)
                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(dbcmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
#Region "ENTITIES"
    ''' <summary>
    ''' A row is identified by numero together with salutacion_id. If no row matches, this object is
    ''' left unchanged.
    ''' </summary>
    Public Sub FillBysalutacion_linea(Id As Integer, salutacion_id As Integer, ByRef _Conexion As MySqlConnection)
        Using dbcmd As MySqlCommand = New MySqlCommand
            With dbcmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE numero=?id AND salutacion_id=?salutacion_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?salutacion_id", salutacion_id)
                .Parameters.AddWithValue("id", Id)
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(dbcmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
#End Region
#Region "AUX & LIST"

    ''' <summary>
    ''' The latest greeting line of a status: a vehicle's by default, an equipment's with columna
    ''' "equipo_estado_id".
    ''' </summary>
    Public Shared Function GetLastSalutacionVehiculo(vehiculo_estado_id As Integer, Optional columna As String = "vehiculo_estado_id") As salutacion_linea
        Using dbcmd As MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            With dbcmd
                ' The MAX wrapper is applied by text replacement on CAMPOS. If the column list
                ' stops containing exactly "s.fecha_salutacion", the Replace changes nothing and
                ' the query loses the aggregate without any error.
                .CommandText = "SELECT " & CAMPOS.Replace("s.fecha_salutacion", "MAX(s.fecha_salutacion) AS fecha_salutacion") &
                                "                 FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText += "WHERE " & columna & " = ?vehiculo_estado_id GROUP BY " & columna & " LIMIT 1" & vbCrLf

                .Parameters.AddWithValue("?vehiculo_estado_id", vehiculo_estado_id)

                ' Uses the session connection, unlike the other Fill methods, which take one as a
                ' parameter.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(dbcmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            If Lista IsNot Nothing And Lista.Count > 0 Then
                Return Lista.First
            Else
                Return Nothing
            End If

        End Using
    End Function

    ''' <summary>
    ''' Obtiene los objetos salutacion_linea a partir de la lista de ids infresado como parametro.
    ''' </summary>
    ''' <param name="SalutacionIds">Identificadores de las salutaciones a cargar.</param>
    ''' <param name="_Conexion">conexión a la db</param>
    ''' <returns>Lista de salutacion_linea</returns>
    Public Shared Function FillListBySalutacionIds(SalutacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of salutacion_linea)
        Using dbcmd As MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            ' An empty id list skips the query and returns an empty list. The ids are integers
            ' joined as "1,2,3" inside IN.
            If SalutacionIds.Count > 0 Then
                Dim vListaIdsSalutaciones As String = String.Join(",", SalutacionIds)
                With dbcmd
                    ' The alias is written as "s" here instead of using prefijo. It has to match
                    ' the alias that CAMPOS uses to qualify its columns.
                    .CommandText = "SELECT " & CAMPOS & " FROM salutacion_linea s" & vbCrLf

                    .CommandText += "WHERE s.salutacion_id IN (" & vListaIdsSalutaciones & ") "

                    .Connection = _Conexion
                    Dim da As MySqlDataAdapter = New MySqlDataAdapter(dbcmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByFecha(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional salutacion_id As Integer = 0) As List(Of salutacion_linea)
        Using dbcmd As MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of salutacion_linea)
            With dbcmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                ' The always-true condition lets each optional filter below start with AND.
                .CommandText += "WHERE 1=1 "

                ' A salutacion_id of zero or less means no filter on the salutation.
                If salutacion_id > 0 Then
                    .CommandText += " AND salutacion_id = ?salutacion_id "
                    .Parameters.AddWithValue("?salutacion_id", salutacion_id)
                End If


                ' BETWEEN includes both bounds. The bounds pass through FuncUtiles before they are
                ' bound.
                .CommandText += " AND fecha_salutacion BETWEEN ?desde AND ?hasta "
                .Parameters.AddWithValue("?desde", FuncUtiles.FechaHoraDesdeInicio(desde))
                .Parameters.AddWithValue("?hasta", FuncUtiles.FechaHoraHastaFin(hasta))

                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(dbcmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Appends to the given list without clearing it. An empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of salutacion_linea))
        If Dt.Rows.Count > 0 Then
            For Each dr As DataRow In Dt.Rows
                Dim O As New salutacion_linea
                CargarFila(dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub


    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As salutacion_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

#End Region

    ''' <summary>
    ''' Persistence goes through dbTABLAS. Pass _tran to run inside an existing transaction.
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


End Class
