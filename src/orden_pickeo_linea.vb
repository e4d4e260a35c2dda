Imports MySql.Data.MySqlClient

''' <summary>
''' A line to pick. orden_pickeo_id is 0 (NULL) while no picking order has taken it yet.
''' </summary>
Public Class orden_pickeo_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _orden_pickeo_id As Integer
    Public Property orden_pickeo_id() As Integer
        Get
            Return Me._orden_pickeo_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_pickeo_id = Value
        End Set
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_pickeo_linea"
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

    ''' <summary>
    ''' The rows under the condition, its ?valor bound to the value; a list of ids stands for
    ''' "IN (?valor)" one parameter each, and an empty list gives no rows.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo_linea)
        Return dbTABLAS.ListarDonde(Of orden_pickeo_linea)(tabla, where, valor, _Conexion)
    End Function

    ''' <summary>The lines of the picking orders; an id 0 among them brings the lines no order has taken yet.</summary>
    Public Shared Function FillListByOrdenPickeoIds(ByVal orden_pickeo_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo_linea)
        Return FillListWhere("IFNULL(orden_pickeo_id, 0) IN (?valor)", orden_pickeo_ids, _Conexion)
    End Function
End Class
