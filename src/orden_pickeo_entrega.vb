Imports MySql.Data.MySqlClient

''' <summary>
''' A delivery order (orden_entrega) that a picking order (orden_pickeo) gathers.
''' </summary>
Public Class orden_pickeo_entrega
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _orden_entrega_id As Integer
    Public Property orden_entrega_id() As Integer
        Get
            Return Me._orden_entrega_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_entrega_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached after the first read, so a later change to orden_entrega_id does not reload
    ''' OrdenEntrega.
    ''' </summary>
    Private _OrdenEntrega As orden_entrega
    Public ReadOnly Property OrdenEntrega() As orden_entrega
        Get
            ' On first read an empty orden_entrega is created, and it is filled through the
            ' session connection only when orden_entrega_id is above 0; an id of 0 therefore gives
            ' the empty object rather than Nothing.
            If _OrdenEntrega Is Nothing Then
                _OrdenEntrega = New orden_entrega
                If orden_entrega_id > 0 Then _OrdenEntrega.FillByorden_entrega(orden_entrega_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _OrdenEntrega
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_pickeo_entrega"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' Takes the first character of the table name, so the prefix here is "o".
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

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo_entrega)
        Return dbTABLAS.ListarDonde(Of orden_pickeo_entrega)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByOrdenPickeo(ByVal orden_pickeo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo_entrega)
        ' A plain equality on orden_pickeo_id: unlike the IFNULL filter on orden_pickeo_linea, an
        ' id of 0 matches only rows that store 0, since in SQL a NULL column never equals 0.
        Return FillListWhere("orden_pickeo_id = ?valor", orden_pickeo_id, _Conexion)
    End Function
End Class
