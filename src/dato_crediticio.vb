' Gives a credit record access to numbered credit entries kept in a private adicional helper, and
' to the client that shares its entidad_id. Four shared base names (casa, domicilio, tel and
' contacto crediticio) get an index appended to form keys, and the indexed properties read through
' getAdicional with those keys. vTieneDatosCrediticiosAdic searches the helper's list for any id
' starting with one of those base names. The Cliente property loads the client lazily on first
' read, and vAntiguedadLaboral reads through it.
Partial Public Class dato_crediticio

    ''' <summary>
    ''' Built with a reference to this instance; every adicional member of the class forwards to
    ''' this one helper.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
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


    Public ReadOnly Property vTieneDatosCrediticiosAdic As Boolean
        Get
            ' Both the id and the base name are lowercased and compared by prefix, so an id such
            ' as "TEL_CREDITICIO3" counts, while an empty list gives False.
            Return _adicional.lstAdicionales.Exists(Function(x) _
                                                        x.id.ToLower.StartsWith(vNombreAdicCasaCrediticio.ToLower) OrElse _
                                                        x.id.ToLower.StartsWith(vNombreAdicDomicilioCrediticio.ToLower) OrElse _
                                                        x.id.ToLower.StartsWith(vNombreAdicTelCrediticio.ToLower) OrElse _
                                                        x.id.ToLower.StartsWith(vNombreAdicContactoCrediticio.ToLower) _
                                                    )

        End Get

    End Property

    Public Shared ReadOnly Property vNombreAdicCasaCrediticio() As String
        Get
            Return "casa_crediticio"
        End Get
    End Property

    Public Shared ReadOnly Property vNombreAdicDomicilioCrediticio() As String
        Get
            Return "domicilio_crediticio"
        End Get
    End Property

    Public Shared ReadOnly Property vNombreAdicTelCrediticio() As String
        Get
            Return "tel_crediticio"
        End Get
    End Property
    Public Shared ReadOnly Property vNombreAdicContactoCrediticio() As String
        Get
            Return "contacto_crediticio"
        End Get
    End Property
    ''' <summary>
    ''' Casa Crediticio (adicional) iterable
    ''' </summary>
    ''' <param name="i">nro N</param>
    Default Public ReadOnly Property vCasaCrediticio(i As Integer) As String
        Get
            ' The key is the base name followed by the number's text, e.g. i = 2 reads
            ' "casa_crediticio2"; as the Default property, record(2) makes the same call.
            Return getAdicional(vNombreAdicCasaCrediticio & i)
        End Get
    End Property


    Public ReadOnly Property vDomicilioCrediticio(i As Integer) As String
        Get
            Return getAdicional(vNombreAdicDomicilioCrediticio & i)
        End Get
    End Property

    Public ReadOnly Property vTelCrediticio(i As Integer) As String
        Get
            Return getAdicional(vNombreAdicTelCrediticio & i)
        End Get
    End Property

    Public ReadOnly Property vContactoCrediticio(i As Integer) As String
        Get
            Return getAdicional(vNombreAdicContactoCrediticio & i)
        End Get
    End Property

    ''' <summary>
    ''' Devuelve la antiguedad laboral (en meses) de cliente
    ''' </summary>
    Public ReadOnly Property vAntiguedadLaboral() As Integer
        Get
            Return Cliente.vAntiguedadLaboral()
        End Get
    End Property

    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            ' The first read builds the client and caches it even when nothing is loaded, so
            ' changing entidad_id later does not reload it unless Cliente is first set to Nothing.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                ' With entidad_id 0 or negative the client stays a new empty instance; the load
                ' uses the session's connection, not one passed by the caller.
                If entidad_id > 0 Then
                    _Cliente.FillBycliente(entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(ByVal Value As cliente)
            _Cliente = Value
        End Set
    End Property

    Private m_EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return m_EstadoFila
        End Get
        Set(ByVal Value As Char)
            m_EstadoFila = Value
        End Set
    End Property

End Class
