' Holds one report parameter's row data and the code strings for its type and default mode. It
' links the parameter to in-memory caches on ClsEnumerados.Instancia: the parent listado is found
' through listado_id, and the conditions through id. Both links are looked up lazily on first read
' and then cached, so the ids must be set before either property is first read. Assigning either
' property directly replaces the lookup.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports Newtonsoft
Imports Newtonsoft.Json

Partial Public Class listado_parametro
    ''' <summary>
    ''' Parameter type codes, each a plain upper-case string.
    ''' </summary>
    Public Const TIPO_NUMERO As String = "NUMERO"
    Public Const TIPO_TEXTO As String = "TEXTO"
    Public Const TIPO_FECHA As String = "FECHA"
    Public Const TIPO_SUCURSAL As String = "SUCURSAL"
    Public Const TIPO_USUARIO As String = "USUARIO"
    Public Const TIPO_USUARIO_MULTI As String = "USUARIO_MULTI"
    Public Const TIPO_USUARIO_SUCURSAL As String = "USUARIO_SUCURSAL"
    Public Const TIPO_LOGICO As String = "LOGICO"
    Public Const TIPO_CLIENTE_CATEGORIA As String = "CLIENTE_CATEGORIA"
    Public Const TIPO_LOCALIDAD As String = "LOCALIDAD"
    Public Const TIPO_PROVINCIA As String = "PROVINCIA"
    Public Const TIPO_COMBO_ENUMERADOS As String = "COMBO_ENUMERADOS"
    Public Const TIPO_RUBRO = "RUBRO"

    ''' <summary>
    ''' Default-mode codes. DEFECTO_TRUE and DEFECTO_FALSE use the strings SI and NO rather than
    ''' Boolean values.
    ''' </summary>
    Public Const DEFECTO_NINGUNO As String = "NINGUNO"
    Public Const DEFECTO_INICIO_MES As String = "INICIO_MES"
    Public Const DEFECTO_FECHA_HOY As String = "FECHA_HOY"
    Public Const DEFECTO_USUARIO_ACTUAL As String = "USUARIO_ACTUAL"
    Public Const DEFECTO_SUCURSAL_ACTUAL As String = "SUCURSAL_ACTUAL"
    Public Const DEFECTO_TRUE As String = "SI"
    Public Const DEFECTO_FALSE As String = "NO"
    Public Const DEFECTO_OTRO As String = "OTRO"
    Public Const DEFECTO_LOCALIDAD_ACTUAL As String = "LOCALIDAD_ACTUAL"
    Public Const DEFECTO_PROVINCIA_ACTUAL As String = "PROVINCIA_ACTUAL"

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _listado_id As Integer
    Public Property listado_id() As Integer
        Get
            Return _listado_id
        End Get
        Set(ByVal Value As Integer)
            _listado_id = Value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property

    Private _nombre_alias As String
    Public Property nombre_alias() As String
        Get
            Return _nombre_alias
        End Get
        Set(ByVal Value As String)
            _nombre_alias = Value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal Value As String)
            _tipo = Value
        End Set
    End Property

    Private _defecto As String
    Public Property defecto() As String
        Get
            Return _defecto
        End Get
        Set(ByVal Value As String)
            _defecto = Value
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

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Private _Listado As listado
    Public Property Listado() As listado
        Get
            ' Once read, the cached value is kept. If listado_id is 0 or no cache entry matches,
            ' an empty new listado is stored, and later changes to listado_id are not picked up
            ' until the setter replaces it.
            If _Listado Is Nothing Then
                _Listado = New listado
                If listado_id > 0 Then
                    ' Find returns the first cached listado with a matching id, or Nothing, in
                    ' which case the empty placeholder stays.
                    Dim itm As listado = ClsEnumerados.Instancia.lstListado.Find(Function(x) x.id = listado_id)
                    If itm IsNot Nothing Then
                        _Listado = itm
                    End If
                End If
            End If
            Return _Listado
        End Get
        Set(ByVal value As listado)
            _Listado = value
        End Set
    End Property

    Private _lstListadoCondicion As List(Of listado_condicion)
    Public Property lstListadoCondicion() As List(Of listado_condicion)
        Get
            ' The list is built only once. With id of 0 or less, an empty list is cached and kept
            ' even if id is set later, so set id first or assign this property.
            If _lstListadoCondicion Is Nothing Then
                _lstListadoCondicion = New List(Of listado_condicion)

                If id > 0 Then
                    ' FindAll returns a new List, so adding or removing items changes only this
                    ' parameter's list, not the shared cache. The listado_condicion objects
                    ' themselves are still shared with the cache.
                    _lstListadoCondicion = ClsEnumerados.Instancia.lstListadoCondicion.FindAll(Function(x) x.listado_parametro_id = id)
                End If
            End If
            Return _lstListadoCondicion
        End Get
        Set(ByVal value As List(Of listado_condicion))
            _lstListadoCondicion = value
        End Set
    End Property

End Class
