Imports MySql.Data.MySqlClient

''' <summary>
''' A characteristic of a kind (tipo, e.g. PRESUPUESTO.SITUACION or ORDEN RETRASO.TALLER) that
''' invoices, orders, quotes, receipts and entities are given; recordatorio is the number of days
''' after which an order delay takes it.
''' </summary>
Public Class caracteristica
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

    Private _recordatorio As Integer
    Public Property recordatorio() As Integer
        Get
            Return Me._recordatorio
        End Get
        Set(ByVal Value As Integer)
            Me._recordatorio = Value
        End Set
    End Property

    Private _baja As Boolean
    Public Property baja() As Boolean
        Get
            Return Me._baja
        End Get
        Set(ByVal Value As Boolean)
            Me._baja = Value
        End Set
    End Property

    ''' <summary>
    ''' The characteristics of the kind, from the session's list, without those removed (baja)
    ''' unless incluirBajas, ordered by description when ordenar; incluirTodas puts first an
    ''' entry "TODAS" with id 0, as the situation lists do.
    ''' </summary>
    Public Shared Function getCaracteristicas(ByVal tipo As String, Optional ByVal incluirTodas As Boolean = False, Optional ByVal incluirBajas As Boolean = False, Optional ByVal ordenar As Boolean = False) As List(Of caracteristica)
        Dim lst = ClsEnumerados.Instancia.lstCaracteristica.FindAll(Function(x) x.tipo = tipo AndAlso (incluirBajas OrElse Not x.baja))
        If ordenar Then lst = lst.OrderBy(Function(x) x.descripcion).ToList
        If incluirTodas Then lst.Insert(0, New caracteristica With {.id = 0, .descripcion = "TODAS"})
        Return lst
    End Function

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "caracteristica"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of caracteristica)
        Return dbTABLAS.ListarDonde(Of caracteristica)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of caracteristica)
        Return FillListWhere("1 = 1", Nothing, _Conexion)
    End Function
    Public Sub FillBycaracteristica(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
End Class
