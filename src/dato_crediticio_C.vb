' Holds the record's stored columns as properties over private backing fields. Most String getters
' return the stored text trimmed while their setters keep the raw value, so the field can hold
' spaces that the getter hides; referenciascomerciales and adicionales return their text as
' stored. Number, date and Boolean properties pass values through untouched. entidad_id is the
' value the rest of the class relies on: Cliente loads by it, FillBydato_crediticio filters on it,
' and Insert and InsertUpdate return it.
Imports modFunciones.FuncUtiles
Partial Public Class dato_crediticio
#Region "Propiedades"
    ''' <summary>
    ''' An unassigned DateTime keeps the type's default, DateTime.MinValue, which reads like any
    ''' other date here.
    ''' </summary>
    Public Property habita_desde() As DateTime
        Get
            Return _habita_desde
        End Get
        Set(ByVal Value As DateTime)
            _habita_desde = Value

        End Set
    End Property
    Private _habita_desde As DateTime
    ''' <summary>
    ''' Setting " A " stores the spaces, while reading gives "A".
    ''' </summary>
    Public Property estado_propiedad() As String
        Get
            Return _estado_propiedad.Trim()
        End Get
        Set(ByVal Value As String)
            _estado_propiedad = Value

        End Set
    End Property
    Private _estado_propiedad As String
    Public Property propietario() As String
        Get
            Return _propietario.Trim()
        End Get
        Set(ByVal Value As String)
            _propietario = Value

        End Set
    End Property
    Private _propietario As String
    Public Property pago_propiedad() As String
        Get
            Return _pago_propiedad.Trim()
        End Get
        Set(ByVal Value As String)
            _pago_propiedad = Value

        End Set
    End Property
    Private _pago_propiedad As String
    ''' <summary>
    ''' Related to habita_desde only by name; nothing here keeps fecha_fin after it.
    ''' </summary>
    Public Property fecha_fin() As DateTime
        Get
            Return _fecha_fin
        End Get
        Set(ByVal Value As DateTime)
            _fecha_fin = Value

        End Set
    End Property
    Private _fecha_fin As DateTime
    Public Property relacion_laboral() As String
        Get
            Return _relacion_laboral.Trim()
        End Get
        Set(ByVal Value As String)
            _relacion_laboral = Value

        End Set
    End Property
    Private _relacion_laboral As String
    ''' <summary>
    ''' Because of Trim on read, a value made only of spaces reads as an empty string.
    ''' </summary>
    Public Property jubilado_caja() As String
        Get
            Return _jubilado_caja.Trim()
        End Get
        Set(ByVal Value As String)
            _jubilado_caja = Value

        End Set
    End Property
    Private _jubilado_caja As String
    ''' <summary>
    ''' Plain Integer, so zero is both the default and a storable value and cannot by itself mark an
    ''' absent number.
    ''' </summary>
    Public Property nro_beneficiario() As Integer
        Get
            Return _nro_beneficiario
        End Get
        Set(ByVal Value As Integer)
            _nro_beneficiario = Value

        End Set
    End Property
    Private _nro_beneficiario As Integer
    ''' <summary>
    ''' ingresos, ingresos_demostrables and otros_ingresos are separate Decimal amounts; nothing in
    ''' this class sums or compares them.
    ''' </summary>
    Public Property ingresos() As Decimal
        Get
            Return _ingresos
        End Get
        Set(ByVal Value As Decimal)
            _ingresos = Value

        End Set
    End Property
    Private _ingresos As Decimal
    Public Property ingresos_demostrables() As Decimal
        Get
            Return _ingresos_demostrables
        End Get
        Set(ByVal Value As Decimal)
            _ingresos_demostrables = Value

        End Set
    End Property
    Private _ingresos_demostrables As Decimal
    Public Property otros_ingresos() As Decimal
        Get
            Return _otros_ingresos
        End Get
        Set(ByVal Value As Decimal)
            _otros_ingresos = Value

        End Set
    End Property
    Private _otros_ingresos As Decimal
    Public Property tipopropiedad() As String
        Get
            Return _tipopropiedad.Trim()
        End Get
        Set(ByVal Value As String)
            _tipopropiedad = Value

        End Set
    End Property
    Private _tipopropiedad As String
    Public Property tipo_propietario() As String
        Get
            Return _tipo_propietario.Trim()
        End Get
        Set(ByVal Value As String)
            _tipo_propietario = Value

        End Set
    End Property
    Private _tipo_propietario As String
    ''' <summary>
    ''' Describes the first property; the second has its own domicilio_propiedad2.
    ''' </summary>
    Public Property domicilio_propiedad() As String
        Get
            Return _domicilio_propiedad.Trim()
        End Get
        Set(ByVal Value As String)
            _domicilio_propiedad = Value

        End Set
    End Property
    Private _domicilio_propiedad As String
    ''' <summary>
    ''' Fields ending in 2 form a second set beside domicilio_propiedad, valor_propiedad,
    ''' renta_mensual and gravamen, and each is read and written on its own.
    ''' </summary>
    Public Property domicilio_propiedad2() As String
        Get
            Return _domicilio_propiedad2.Trim()
        End Get
        Set(ByVal Value As String)
            _domicilio_propiedad2 = Value

        End Set
    End Property
    Private _domicilio_propiedad2 As String
    ''' <summary>
    ''' Decimal keeps currency amounts exact, unlike Double; the value is 0 when never assigned.
    ''' </summary>
    Public Property valor_propiedad() As Decimal
        Get
            Return _valor_propiedad
        End Get
        Set(ByVal Value As Decimal)
            _valor_propiedad = Value

        End Set
    End Property
    Private _valor_propiedad As Decimal
    Public Property valor_propiedad2() As Decimal
        Get
            Return _valor_propiedad2
        End Get
        Set(ByVal Value As Decimal)
            _valor_propiedad2 = Value

        End Set
    End Property
    Private _valor_propiedad2 As Decimal
    Public Property renta_mensual() As Decimal
        Get
            Return _renta_mensual
        End Get
        Set(ByVal Value As Decimal)
            _renta_mensual = Value

        End Set
    End Property
    Private _renta_mensual As Decimal
    Public Property renta_mensual2() As Decimal
        Get
            Return _renta_mensual2
        End Get
        Set(ByVal Value As Decimal)
            _renta_mensual2 = Value

        End Set
    End Property
    Private _renta_mensual2 As Decimal
    ''' <summary>
    ''' Stored as given with no range check, so negative amounts are accepted.
    ''' </summary>
    Public Property gravamen() As Decimal
        Get
            Return _gravamen
        End Get
        Set(ByVal Value As Decimal)
            _gravamen = Value

        End Set
    End Property
    Private _gravamen As Decimal
    Public Property gravamen2() As Decimal
        Get
            Return _gravamen2
        End Get
        Set(ByVal Value As Decimal)
            _gravamen2 = Value

        End Set
    End Property
    Private _gravamen2 As Decimal
    Public Property ayn_acreedor_hipotecario() As String
        Get
            Return _ayn_acreedor_hipotecario.Trim()
        End Get
        Set(ByVal Value As String)
            _ayn_acreedor_hipotecario = Value

        End Set
    End Property
    Private _ayn_acreedor_hipotecario As String
    ''' <summary>
    ''' The rodado fields (marca, modelo, patente, valor, tipo_propietario_rodado) are independent
    ''' of the property fields above.
    ''' </summary>
    Public Property rodado_marca() As String
        Get
            Return _rodado_marca.Trim()
        End Get
        Set(ByVal Value As String)
            _rodado_marca = Value

        End Set
    End Property
    Private _rodado_marca As String
    Public Property rodado_modelo() As String
        Get
            Return _rodado_modelo.Trim()
        End Get
        Set(ByVal Value As String)
            _rodado_modelo = Value

        End Set
    End Property
    Private _rodado_modelo As String
    ''' <summary>
    ''' Trimmed on read like the other text fields, with letter case left as entered.
    ''' </summary>
    Public Property patente() As String
        Get
            Return _patente.Trim()
        End Get
        Set(ByVal Value As String)
            _patente = Value

        End Set
    End Property
    Private _patente As String
    ''' <summary>
    ''' valor holds an amount separate from valor_propiedad and valor_propiedad2.
    ''' </summary>
    Public Property valor() As Decimal
        Get
            Return _valor
        End Get
        Set(ByVal Value As Decimal)
            _valor = Value

        End Set
    End Property
    Private _valor As Decimal
    Public Property tipo_propietario_rodado() As String
        Get
            Return _tipo_propietario_rodado.Trim()
        End Get
        Set(ByVal Value As String)
            _tipo_propietario_rodado = Value

        End Set
    End Property
    Private _tipo_propietario_rodado As String
    ''' <summary>
    ''' Unlike most text properties this one is returned without Trim, so leading or trailing spaces
    ''' reach callers.
    ''' </summary>
    Public Property referenciascomerciales() As String
        Get
            Return _referenciascomerciales
        End Get
        Set(ByVal Value As String)
            _referenciascomerciales = Value

        End Set
    End Property
    Private _referenciascomerciales As String
    ''' <summary>
    ''' False when never assigned.
    ''' </summary>
    Public Property autoriza_referencia() As Boolean
        Get
            Return _autoriza_referencia
        End Get
        Set(ByVal Value As Boolean)
            _autoriza_referencia = Value

        End Set
    End Property
    Private _autoriza_referencia As Boolean
    ''' <summary>
    ''' Key of the record: Cliente loads only when it is above 0, FillBydato_crediticio selects by
    ''' it, and Insert and InsertUpdate return its value after the database call.
    ''' </summary>
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal Value As Integer)
            _entidad_id = Value

        End Set
    End Property
    Private _entidad_id As Integer
    Public Property lugar_trabajo() As String
        Get
            Return _lugar_trabajo.Trim()
        End Get
        Set(ByVal Value As String)
            _lugar_trabajo = Value

        End Set
    End Property
    Private _lugar_trabajo As String
    ''' <summary>
    ''' This date is stored on the record itself, unlike vAntiguedadLaboral, which reads from the
    ''' client.
    ''' </summary>
    Public Property fecha_ingreso() As DateTime
        Get
            Return _fecha_ingreso
        End Get
        Set(ByVal Value As DateTime)
            _fecha_ingreso = Value

        End Set
    End Property
    Private _fecha_ingreso As DateTime
    ''' <summary>
    ''' Trim on read also drops leading and trailing line breaks, since it removes all white space
    ''' at both ends.
    ''' </summary>
    Public Property observaciones() As String
        Get
            Return _observaciones.Trim()
        End Get
        Set(ByVal Value As String)
            _observaciones = Value

        End Set
    End Property
    Private _observaciones As String
    ''' <summary>
    ''' Returned as stored, without Trim.
    ''' </summary>
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal Value As String)
            _adicionales = Value

        End Set
    End Property
    Private _adicionales As String
#End Region

End Class
