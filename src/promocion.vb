Imports MySql.Data.MySqlClient

''' <summary>
''' A promotion: its kind (tipo, e.g. NORMAL), the customer category it is for (0 for any) and the
''' days it is in force. Its discounts per product are promocion_linea.
''' </summary>
Public Class promocion
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return Me._descripcion
        End Get
        Set(ByVal Value As String)
            Me._descripcion = Value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo() As String
        Get
            Return Me._tipo
        End Get
        Set(ByVal Value As String)
            Me._tipo = Value
        End Set
    End Property

    Private _cliente_categoria_id As Integer
    Public Property cliente_categoria_id() As Integer
        Get
            Return Me._cliente_categoria_id
        End Get
        Set(ByVal Value As Integer)
            Me._cliente_categoria_id = Value
        End Set
    End Property

    Private _desde As Date
    Public Property desde() As Date
        Get
            Return Me._desde
        End Get
        Set(ByVal Value As Date)
            Me._desde = Value
        End Set
    End Property

    Private _hasta As Date
    Public Property hasta() As Date
        Get
            Return Me._hasta
        End Get
        Set(ByVal Value As Date)
            Me._hasta = Value
        End Set
    End Property

    ''' <summary>
    ''' In force at the session's date: from desde to hasta, both days included; an empty date
    ''' leaves that end open.
    ''' </summary>
    Public ReadOnly Property vPromocionActiva() As Boolean
        Get
            ' Only the day part of the session date is kept, so a promotion stays in force for the
            ' whole of its last day whatever the session's time of day.
            Dim hoy = ClsVariablesSesion.Instancia.FechaHoy.Date
            ' The default Date value from dbCOLUMNS marks an unset end; a desde or hasta equal to
            ' it counts as open rather than as a real date.
            Dim sinFecha As Date = dbCOLUMNS.getDefaultValue(GetType(Date))
            ' Each end passes when it is unset or when its day reaches today. With desde 1 March
            ' and hasta 31 March, today 31 March gives True, while 1 April fails hasta.Date >= hoy
            ' and gives False. The unset test compares the full value, so a date with a time part
            ' never counts as unset.
            Return (desde = sinFecha OrElse desde.Date <= hoy) AndAlso (hasta = sinFecha OrElse hasta.Date >= hoy)
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "promocion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' Gives "p", the first letter of the table name.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' The field list for the promocion table, built by get_CAMPOS.
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Nuevo prepares the new instance for the promocion table before any fill.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of promocion)
        ' The where text binds its ?valor placeholder to valor; FillBypromocion passes the id this
        ' way.
        Return dbTABLAS.ListarDonde(Of promocion)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillBypromocion(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        ' Only the first matching row is copied into this instance. When no row has the id, the
        ' instance keeps the state left by New, so callers such as promocion_linea.Promocion get
        ' an empty promocion rather than Nothing.
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
End Class
