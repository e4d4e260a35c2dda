' Holds the column values of one acceso row plus cached related entities. Estado_enlace, Nodo and
' Producto load themselves on first access through the session connection when their id is above
' 0. ContratoServicio and Punto only create empty instances.
Partial Public Class acceso
    ''' <summary>
    ''' Auto-properties get backing fields named with a leading underscore; the lazy getters below
    ''' read _nodo_id, _estado_enlace_id and _producto_id directly.
    ''' </summary>
    Public Property id() As Int32
    Public Property usuario() As String
    Public Property clave() As String
    Public Property senal() As Int32
    Public Property ruido() As Int32
    Public Property transferencia() As String
    Public Property observacion() As String
    Public Property nodo_id() As Int32
    Public Property estado_enlace_id() As Int32
    Public Property punto_id() As Int32
    Public Property producto_id() As Int32
    Public Property contrato_servicio_id() As Int32


    Private _EstadoFila As Char
    ''' <summary>
    ''' Carried along by Clone and not read anywhere in this class.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property


    Private _Contrato_servicio As contrato_servicio
    ''' <summary>
    ''' contrato_servicio del acceso
    ''' </summary>
    ''' <value>Entidad contrato_servicio</value>
    ''' <returns>Retorna Entidad contrato_servicio</returns>
    Public Property ContratoServicio() As contrato_servicio
        Get
            ' Never loaded from the database here, so callers must assign it to get real data.
            If _Contrato_servicio Is Nothing Then
                _Contrato_servicio = New contrato_servicio
            End If
            Return _Contrato_servicio
        End Get
        Set(ByVal value As contrato_servicio)
            _Contrato_servicio = value
        End Set
    End Property

    Private _Estado_enlace As estado_enlace
    ''' <summary>
    ''' estado_enlace del acceso
    ''' </summary>
    ''' <value>Entidad estado_enlace</value>
    ''' <returns>Retorna Entidad estado_enlace</returns>
    Public Property Estado_enlace() As estado_enlace
        Get
            ' Loaded once and cached: changing estado_enlace_id afterwards does not refresh it
            ' unless the property is first set to Nothing.
            If _Estado_enlace Is Nothing Then
                _Estado_enlace = New estado_enlace
                If _estado_enlace_id > 0 Then
                    _Estado_enlace.FillByestado_enlace(_estado_enlace_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Estado_enlace
        End Get
        Set(ByVal value As estado_enlace)
            _Estado_enlace = value
        End Set
    End Property

    Private _Nodo As nodo
    ''' <summary>
    ''' nodo del acceso
    ''' </summary>
    ''' <value>Entidad nodo</value>
    ''' <returns>Retorna Entidad nodo</returns>
    Public Property Nodo() As nodo
        Get
            If _Nodo Is Nothing Then
                _Nodo = New nodo
                ' With nodo_id 0 the result is an empty nodo, and no query is made.
                If _nodo_id > 0 Then
                    _Nodo.FillBynodo(_nodo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Nodo
        End Get
        Set(ByVal value As nodo)
            _Nodo = value
        End Set
    End Property

    Private _Producto As producto
    ''' <summary>
    ''' producto del acceso
    ''' </summary>
    ''' <value>Entidad producto</value>
    ''' <returns>Retorna Entidad producto</returns>
    Public Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                ' With producto_id 0 the result is an empty producto, and no query is made; the
                ' loaded entity stays cached even if producto_id changes later.
                If _producto_id > 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property

    Private _Punto As punto
    ''' <summary>
    ''' punto del acceso
    ''' </summary>
    ''' <value>Entidad punto</value>
    ''' <returns>Retorna Entidad punto</returns>
    Public Property Punto() As punto
        Get
            ' Like ContratoServicio, it is never filled from the database, so latitud and longitud
            ' depend on an assigned punto.
            If _Punto Is Nothing Then
                _Punto = New punto
            End If
            Return _Punto
        End Get
        Set(ByVal value As punto)
            _Punto = value
        End Set
    End Property

End Class
