Imports MySql.Data.MySqlClient

''' <summary>
''' A price list. A list may be derived from another (lista_precio_depende_id): its prices are the
''' parent's, raised by its percentages.
''' </summary>
Public Class lista_precio
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return Me._nombre
        End Get
        Set(ByVal Value As String)
            Me._nombre = Value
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
    ''' ListaPrecioDepende looks this id up in the cached ClsEnumerados list, not in the database,
    ''' so 0 or an unknown id gives the empty list.
    ''' </summary>
    Private _lista_precio_depende_id As Integer
    Public Property lista_precio_depende_id() As Integer
        Get
            Return Me._lista_precio_depende_id
        End Get
        Set(ByVal Value As Integer)
            Me._lista_precio_depende_id = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the fallback markup that vPorcentajeDependeProducto returns when no
    ''' lista_precio_marca row matches the brand or category.
    ''' </summary>
    Private _porcentaje_depende_producto As Decimal
    Public Property porcentaje_depende_producto() As Decimal
        Get
            Return Me._porcentaje_depende_producto
        End Get
        Set(ByVal Value As Decimal)
            Me._porcentaje_depende_producto = Value
        End Set
    End Property

    Private _porcentaje_depende_trabajo As Decimal
    Public Property porcentaje_depende_trabajo() As Decimal
        Get
            Return Me._porcentaje_depende_trabajo
        End Get
        Set(ByVal Value As Decimal)
            Me._porcentaje_depende_trabajo = Value
        End Set
    End Property

    Private _ListaPrecioDepende As lista_precio
    ''' <summary>The list this one is derived from (an empty list when none).</summary>
    Public ReadOnly Property ListaPrecioDepende() As lista_precio
        Get
            ' The parent is resolved once and kept, so a later change to lista_precio_depende_id
            ' does not refresh it.
            If _ListaPrecioDepende Is Nothing Then
                _ListaPrecioDepende = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(x) x.id = lista_precio_depende_id)
                ' Find returns Nothing when no list has that id, and an empty lista_precio then
                ' stands in so callers never get Nothing.
                If _ListaPrecioDepende Is Nothing Then _ListaPrecioDepende = New lista_precio
            End If
            Return _ListaPrecioDepende
        End Get
    End Property
    Private _lst_ListaPrecioMarca As List(Of lista_precio_marca)
    Private ReadOnly Property lst_ListaPrecioMarca() As List(Of lista_precio_marca)
        Get
            ' The rows are read once, through the session connection, and kept for this object.
            If _lst_ListaPrecioMarca Is Nothing Then
                _lst_ListaPrecioMarca = New List(Of lista_precio_marca)
                ' This is read only when id is positive, so a list cached while id was 0 stays
                ' empty after an id is assigned.
                If id > 0 Then _lst_ListaPrecioMarca = lista_precio_marca.FillListByLista_precio(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ListaPrecioMarca
        End Get
    End Property
    ''' <summary>
    ''' The markup over the parent list for a product of the brand and category: the list's row in
    ''' lista_precio_marca for both, else for the brand alone (rubro 0), else for the category alone
    ''' (marca 0); with none, the list's porcentaje_depende_producto.
    ''' </summary>
    Public ReadOnly Property vPorcentajeDependeProducto(ByVal marca_id As Integer, ByVal rubro_id As Integer) As Decimal
        Get
            ' The exact brand-and-category row wins. Example rows: (marca 5, rubro 0, 10) and
            ' (marca 0, rubro 2, 7). Then marca 5, rubro 2 gives 10 from the brand row. Marca 9,
            ' rubro 2 gives 7 from the category row. Marca 9, rubro 3 falls through to
            ' porcentaje_depende_producto.
            Dim lpm = lst_ListaPrecioMarca.Find(Function(x) x.marca_id = marca_id AndAlso x.rubro_id = rubro_id)
            If lpm Is Nothing Then lpm = lst_ListaPrecioMarca.Find(Function(x) x.marca_id = marca_id AndAlso x.rubro_id = 0)
            ' The brand row is tried before this one, so a brand row outranks a category row when
            ' both match.
            If lpm Is Nothing Then lpm = lst_ListaPrecioMarca.Find(Function(x) x.marca_id = 0 AndAlso x.rubro_id = rubro_id)
            If lpm IsNot Nothing Then Return lpm.porcentaje
            Return porcentaje_depende_producto
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "lista_precio"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The alias is the table name's first letter, "l".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Initial field values are set by Nuevo for the lista_precio table.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of lista_precio)
        ' The filter and its single value go to dbTABLAS.ListarDonde, which builds and runs the
        ' query for this table.
        Return dbTABLAS.ListarDonde(Of lista_precio)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of lista_precio)
        ' "1 = 1" matches every row, so the full list takes the same path as a filtered one. The
        ' text holds no placeholder, so valor can be Nothing.
        Return FillListWhere("1 = 1", Nothing, _Conexion)
    End Function
End Class
