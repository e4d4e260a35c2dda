Imports MySql.Data.MySqlClient

''' <summary>
''' The discount of a promotion (promocion) on a product: a percentage when tipo is PORCENTAJE,
''' else an amount. A line with no product is generic: it applies to any product sold to the
''' promotion's customer category.
''' </summary>
Public Class promocion_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _promocion_id As Integer
    Public Property promocion_id() As Integer
        Get
            Return Me._promocion_id
        End Get
        Set(ByVal Value As Integer)
            Me._promocion_id = Value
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

    Private _descuento As Decimal
    Public Property descuento() As Decimal
        Get
            Return Me._descuento
        End Get
        Set(ByVal Value As Decimal)
            Me._descuento = Value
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

    Private _aplicable_a As String
    Public Property aplicable_a() As String
        Get
            Return Me._aplicable_a
        End Get
        Set(ByVal Value As String)
            Me._aplicable_a = Value
        End Set
    End Property

    Private _Promocion As promocion
    Public ReadOnly Property Promocion() As promocion
        Get
            If _Promocion Is Nothing Then
                _Promocion = New promocion
                If promocion_id > 0 Then _Promocion.FillBypromocion(promocion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Promocion
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "promocion_linea"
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
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of promocion_linea)
        Return dbTABLAS.ListarDonde(Of promocion_linea)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of promocion_linea)
        Return FillListWhere("1 = 1", Nothing, _Conexion)
    End Function
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of promocion_linea)
        Return FillListWhere("producto_id = ?valor", producto_id, _Conexion)
    End Function
    ''' <summary>
    ''' The generic lines (no product) of the promotions in force for the customer categories, from
    ''' the session's connection.
    ''' </summary>
    Public Shared Function FindPromoGenerica(ByVal cliente_categoria_ids As List(Of Integer)) As List(Of promocion_linea)
        Return FillListWhere("IFNULL(producto_id, 0) = 0 AND promocion_id IN (SELECT id FROM promocion WHERE cliente_categoria_id IN (?valor))",
                             cliente_categoria_ids, ClsVariablesSesion.Instancia.getConn).FindAll(Function(x) x.Promocion.vPromocionActiva)
    End Function
End Class
