Imports MySql.Data.MySqlClient

''' <summary>
''' The quantity of a product kept by quantity (not by stock item) in a depot.
''' </summary>
Public Class producto_cantidad
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return Me._cantidad
        End Get
        Set(ByVal Value As Decimal)
            Me._cantidad = Value
        End Set
    End Property

    Private _deposito_id As Integer
    Public Property deposito_id() As Integer
        Get
            Return Me._deposito_id
        End Get
        Set(ByVal Value As Integer)
            Me._deposito_id = Value
        End Set
    End Property

    Private _producto_id As Integer
    Public Property producto_id() As Integer
        Get
            Return Me._producto_id
        End Get
        Set(ByVal Value As Integer)
            Me._producto_id = Value
        End Set
    End Property

    ''' <summary>
    ''' The product is read on first use with the session connection, not a caller's one, and then
    ''' cached. Changing producto_id afterwards does not reload it. With producto_id at zero or
    ''' below, an empty producto is kept.
    ''' </summary>
    Private _Producto As producto
    Private ReadOnly Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If producto_id > 0 Then _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
    End Property
    ''' <summary>The unit the product is counted in, shortened as the product shows it.</summary>
    Public ReadOnly Property vMagnitudAbreviada() As String
        Get
            ' The first read may query the database through Producto; later reads use the cached
            ' product.
            Return Producto.vMagnitudAbreviada
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "producto_cantidad"
        End Get
    End Property
    ''' <summary>
    ''' Takes just the first letter of the table name, e.g. "producto_cantidad" gives "p", unlike
    ''' the classes that ask dbTABLAS for their prefix.
    ''' </summary>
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
    ''' Callers write the filter with the placeholder ?valor, as FillListByProducto does, and valor
    ''' is handed with it to dbTABLAS.ListarDonde.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of producto_cantidad)
        Return dbTABLAS.ListarDonde(Of producto_cantidad)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_cantidad)
        ' The filter is on producto_id alone, so the rows of every depot holding the product come
        ' back.
        Return FillListWhere("producto_id = ?valor", producto_id, _Conexion)
    End Function
End Class
