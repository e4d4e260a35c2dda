Imports MySql.Data.MySqlClient

''' <summary>
''' A line of a quote (presupuesto): its product, quantity and price, and the invoice lines and
''' work orders that come from it.
''' </summary>
Public Class presupuesto_linea
    ''' <summary>
    ''' Key of the line; while it is 0, the three lazy lists below come back empty without touching
    ''' the database.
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

    Private _presupuesto_id As Integer
    Public Property presupuesto_id() As Integer
        Get
            Return Me._presupuesto_id
        End Get
        Set(ByVal Value As Integer)
            Me._presupuesto_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Quantity quoted; presupuesto.vPrecioTotal adds cantidad times precio over its lines, so 3 at
    ''' 12.50 adds 37.50 to the quote total.
    ''' </summary>
    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return Me._cantidad
        End Get
        Set(ByVal Value As Decimal)
            Me._cantidad = Value
        End Set
    End Property

    ''' <summary>
    ''' Unit price, multiplied by cantidad for the quote total.
    ''' </summary>
    Private _precio As Decimal
    Public Property precio() As Decimal
        Get
            Return Me._precio
        End Get
        Set(ByVal Value As Decimal)
            Me._precio = Value
        End Set
    End Property

    Private _lstFacturaLinea As List(Of factura_linea)
    ''' <summary>The invoice lines that bill this line.</summary>
    Public Property lstFacturaLinea() As List(Of factura_linea)
        Get
            ' Loaded once on first read, then the same list is returned until the setter replaces
            ' it; setting Nothing makes the next read query again.
            If _lstFacturaLinea Is Nothing Then
                ' The empty list is kept when id is 0, so an unsaved line runs no query.
                _lstFacturaLinea = New List(Of factura_linea)
                If id > 0 Then _lstFacturaLinea = factura_linea.FillListByPresupuestoLinea(id)
            End If
            Return _lstFacturaLinea
        End Get
        Set(ByVal value As List(Of factura_linea))
            _lstFacturaLinea = value
        End Set
    End Property
    Private _lstOrdenProducto As List(Of orden_producto_stk)
    ''' <summary>The stock items of work orders that come from this line.</summary>
    Public Property lstOrdenProducto() As List(Of orden_producto_stk)
        Get
            If _lstOrdenProducto Is Nothing Then
                _lstOrdenProducto = New List(Of orden_producto_stk)
                ' A single id is wrapped in a list to reuse the query that takes many line ids; it
                ' goes through the session connection.
                If id > 0 Then _lstOrdenProducto = orden_producto_stk.FillListByPresupuestoLineaIds(New List(Of Integer) From {id}, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstOrdenProducto
        End Get
        Set(ByVal value As List(Of orden_producto_stk))
            _lstOrdenProducto = value
        End Set
    End Property
    Private _lstOrdenTrabajo As List(Of orden_trabajo)
    ''' <summary>The jobs of work orders that come from this line.</summary>
    Public Property lstOrdenTrabajo() As List(Of orden_trabajo)
        Get
            If _lstOrdenTrabajo Is Nothing Then
                _lstOrdenTrabajo = New List(Of orden_trabajo)
                ' Same pattern as the stock items; once loaded, the list is not refreshed if id
                ' changes afterwards.
                If id > 0 Then _lstOrdenTrabajo = orden_trabajo.FillListByPresupuestoLineaIds(New List(Of Integer) From {id}, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstOrdenTrabajo
        End Get
        Set(ByVal value As List(Of orden_trabajo))
            _lstOrdenTrabajo = value
        End Set
    End Property

    ''' <summary>
    ''' Table name shared by the queries, Nuevo and Clone; changing it points every read at another
    ''' table.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "presupuesto_linea"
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
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of presupuesto_linea)
        ' Every finder in this class passes its condition through here with the table name.
        Return dbTABLAS.ListarDonde(Of presupuesto_linea)(tabla, where, valor, _Conexion)
    End Function

    ''' <summary>
    ''' Copies the first row with that id into this object; with no such row the object keeps its
    ''' current values.
    ''' </summary>
    Public Sub FillBypresupuesto_linea(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByIds(ByVal ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of presupuesto_linea)
        Return FillListWhere("id IN (?valor)", ids, _Conexion)
    End Function
    ''' <summary>
    ''' Loads the lines of several quotes in one query; presupuesto.lstPresupuestoLinea passes a
    ''' one-element list with its own id.
    ''' </summary>
    Public Shared Function FillListByPresupuestoIds(ByVal presupuesto_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of presupuesto_linea)
        Return FillListWhere("presupuesto_id IN (?valor)", presupuesto_ids, _Conexion)
    End Function
    ''' <summary>
    ''' Every line, of any quote, that quotes this product.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of presupuesto_linea)
        Return FillListWhere("producto_id = ?valor", producto_id, _Conexion)
    End Function
End Class
