Partial Public Class propiedad_producto_stk

    ''' <summary>
    ''' The key that the Producto_stk getter uses to load its producto_stk.
    ''' </summary>
    Private _producto_stk_id As Integer
    Public Property producto_stk_id() As Integer
        Get
            Return _producto_stk_id
        End Get
        Set(ByVal Value As Integer)
            _producto_stk_id = Value
        End Set
    End Property

    Private _propiedad_id As Integer
    Public Property propiedad_id() As Integer
        Get
            Return _propiedad_id
        End Get
        Set(ByVal Value As Integer)
            _propiedad_id = Value
        End Set
    End Property

    Private _fecha_hora As Date
    Public Property fecha_hora() As Date
        Get
            Return _fecha_hora
        End Get
        Set(ByVal Value As Date)
            _fecha_hora = Value
        End Set
    End Property
    Private _valor As String
    Public Property valor() As String
        Get
            Return _valor
        End Get
        Set(ByVal Value As String)
            _valor = Value
        End Set
    End Property
    Private _observaciones As String
    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal Value As String)
            _observaciones = Value
        End Set
    End Property


    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property


    Private _Producto_stk As producto_stk
    Public Property Producto_stk() As producto_stk
        Get
            ' On first access this loads through the session connection and caches the result.
            ' Changing producto_stk_id afterwards does not reload it.
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk()
                ' Unlike Propiedad, this fills even when the id is zero or less, and
                ' FillByproducto_stk is called with it as it is.
                _Producto_stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto_stk
        End Get
        Set(ByVal Value As producto_stk)
            ' Assigning Nothing makes the next read load again from producto_stk_id.
            _Producto_stk = Value
        End Set
    End Property

    Private _Propiedad As propiedad
    Public Property Propiedad() As propiedad
        Get
            If _Propiedad Is Nothing Then
                _Propiedad = New propiedad()
                ' When propiedad_id is zero or less, this returns an empty propiedad. So does an
                ' id missing from lst_Propiedad, and the result stays cached.
                If propiedad_id > 0 Then _Propiedad = If(ClsEnumerados.Instancia.lst_Propiedad.FirstOrDefault(Function(p) p.id = propiedad_id), _Propiedad)

            End If
            ' Only ClsEnumerados.lst_Propiedad is searched, with no database fallback, unlike
            ' propiedad_producto.Propiedad.
            Return _Propiedad
        End Get
        Set(ByVal Value As propiedad)
            ' Assigning Nothing makes the next read look the property up again by propiedad_id.
            _Propiedad = Value
        End Set
    End Property
End Class
