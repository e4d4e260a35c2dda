Imports MySql.Data.MySqlClient

''' <summary>
''' A delivery order: the goods of invoice lines that the customer takes away or that are carried
''' to an address, either all from the issuing branch (tipo COMPLETA) or in parts. Its lines are
''' orden_entrega_linea.
''' </summary>
Public Class orden_entrega
    ''' <summary>
    ''' Row key. It stays 0 until the order is saved or loaded, and both FillByorden_entrega and the
    ''' line list depend on that.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _nro_orden As String
    Public Property nro_orden() As String
        Get
            Return Me._nro_orden
        End Get
        Set(ByVal Value As String)
            Me._nro_orden = Value
        End Set
    End Property

    ''' <summary>
    ''' Compared with TIPO_COMPLETA in v_EsCompletaDeSucursalSesion; any other text counts as a
    ''' delivery in parts.
    ''' </summary>
    Private _tipo As String
    Public Property tipo() As String
        Get
            Return Me._tipo
        End Get
        Set(ByVal Value As String)
            Me._tipo = Value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return Me._sucursal_id
        End Get
        Set(ByVal Value As Integer)
            Me._sucursal_id = Value
        End Set
    End Property

    Private _fecha_entrega As Date
    Public Property fecha_entrega() As Date
        Get
            Return Me._fecha_entrega
        End Get
        Set(ByVal Value As Date)
            Me._fecha_entrega = Value
        End Set
    End Property

    Private _horario As String
    Public Property horario() As String
        Get
            Return Me._horario
        End Get
        Set(ByVal Value As String)
            Me._horario = Value
        End Set
    End Property

    Private _direccion As String
    Public Property direccion() As String
        Get
            Return Me._direccion
        End Get
        Set(ByVal Value As String)
            Me._direccion = Value
        End Set
    End Property

    Private _localidad_id As Integer
    Public Property localidad_id() As Integer
        Get
            Return Me._localidad_id
        End Get
        Set(ByVal Value As Integer)
            Me._localidad_id = Value
        End Set
    End Property

    Public Const TIPO_COMPLETA As String = "COMPLETA"

    ''' <summary>
    ''' Cached after the first read, so lines added or cancelled in the database later are not seen
    ''' by this instance.
    ''' </summary>
    Private _lstOrdenEntregaLinea As List(Of orden_entrega_linea)
    Public ReadOnly Property lstOrdenEntregaLinea() As List(Of orden_entrega_linea)
        Get
            ' On an unsaved order (id 0) this leaves an empty list that callers can fill. If id is
            ' set afterwards, the cached list is not reloaded.
            If _lstOrdenEntregaLinea Is Nothing Then
                _lstOrdenEntregaLinea = New List(Of orden_entrega_linea)
                ' Loads only lines whose anulada is NULL, because FillListByOrden_entrega filters
                ' on that.
                If id > 0 Then _lstOrdenEntregaLinea = orden_entrega_linea.FillListByOrden_entrega(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstOrdenEntregaLinea
        End Get
    End Property
    Private _Localidad As localidad
    Private ReadOnly Property Localidad() As localidad
        Get
            ' Loaded once and then cached. With localidad_id 0 a blank localidad is kept, so the
            ' vStr*Entrega properties read its unloaded fields instead of failing on Nothing.
            If _Localidad Is Nothing Then
                _Localidad = New localidad
                If localidad_id > 0 Then _Localidad.FillBylocalidad(localidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Localidad
        End Get
    End Property

    ''' <summary>
    ''' A complete order (the customer takes everything from the stock of the branch that issued
    ''' it) issued by the session's branch.
    ''' </summary>
    Public ReadOnly Property v_EsCompletaDeSucursalSesion() As Boolean
        Get
            ' Both conditions must hold. A COMPLETA order issued by another branch returns False,
            ' just as an order in parts from this branch does.
            Return tipo = TIPO_COMPLETA AndAlso sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
        End Get
    End Property
    ''' <summary>"street 123, town"; an empty part is left out.</summary>
    Public ReadOnly Property vStrDireccionLocalidadEntrega() As String
        Get
            ' Blank or whitespace parts are filtered before joining. For example, direccion "San
            ' Martin 123" with town "Rosario" gives "San Martin 123, Rosario", a blank direccion
            ' gives "Rosario", and if both are blank the result is "".
            Return String.Join(", ", {direccion, Localidad.nombre}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End Get
    End Property
    Public ReadOnly Property vStrLocalidadEntrega() As String
        Get
            Return Localidad.nombre
        End Get
    End Property
    Public ReadOnly Property vStrProvinciaEntrega() As String
        Get
            ' Goes through the cached localidad to its Provincia, so a localidad_id of 0 yields
            ' the name held by a blank province.
            Return Localidad.Provincia.nombre
        End Get
    End Property
    Public ReadOnly Property vStrPaisEntrega() As String
        Get
            Return Localidad.Provincia.Pais.nombre
        End Get
    End Property
    ''' <summary>The delivery date, e.g. "25-01-2023"; "" when there is none.</summary>
    Public ReadOnly Property vStrFechaHoraEntrega() As String
        Get
            ' A date never set still holds the data layer's default Date value, and comparing with
            ' dbCOLUMNS.getDefaultValue keeps it from printing as a real date.
            If fecha_entrega = dbCOLUMNS.getDefaultValue(GetType(Date)) Then Return ""
            ' Day and month are zero-padded to two digits and the year has four digits, joined by
            ' hyphens.
            Return fecha_entrega.ToString("dd-MM-yyyy")
        End Get
    End Property
    ''' <summary>The delivery time window, e.g. "09:00 a 12:00".</summary>
    Public ReadOnly Property vStrHoraEntrega() As String
        Get
            Return horario
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_entrega"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The first letter of the table name.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Runs on every construction, including the blank placeholders the lazy properties create.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega)
        ' The where text binds ?valor to valor as a query parameter, so the value is not pasted
        ' into the SQL.
        Return dbTABLAS.ListarDonde(Of orden_entrega)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillByorden_entrega(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        ' When no row matches, this instance keeps the state Nuevo gave it and no error is raised.
        ' Otherwise the first row's values are copied into Me.
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
End Class
