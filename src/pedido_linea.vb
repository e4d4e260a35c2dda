Imports MySql.Data.MySqlClient

''' <summary>
''' A line of a customer's order (pedido): the quantity ordered and the invoice line that bills it.
''' </summary>
Public Class pedido_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _pedido_id As Integer
    Public Property pedido_id() As Integer
        Get
            Return Me._pedido_id
        End Get
        Set(ByVal Value As Integer)
            Me._pedido_id = Value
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

    Private _Pedido As pedido
    Public ReadOnly Property Pedido() As pedido
        Get
            ' Loaded once on first read and cached. With pedido_id 0 an empty pedido is cached,
            ' and it is not reloaded if pedido_id changes later.
            If _Pedido Is Nothing Then
                _Pedido = New pedido
                If pedido_id > 0 Then _Pedido.FillBypedido(pedido_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pedido
        End Get
    End Property

    ''' <summary>The quantity ordered that no delivery-note line (remito_linea.pedido_linea_id) has delivered yet.</summary>
    Public ReadOnly Property v_PendienteEntrega() As Decimal
        Get
            ' A line not saved yet (id 0) cannot have delivery lines, so the whole quantity is
            ' pending and no query is run.
            If id = 0 Then Return cantidad
            ' Example: cantidad 10 with delivery lines of 4 and 3 gives 3; with no delivery lines
            ' Sum is 0 and the whole quantity stays pending. Each read queries again.
            Return cantidad - remito_linea.FillListByPedidoLineaIds(New List(Of Integer) From {id}).Sum(Function(x) x.cantidad)
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "pedido_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The alias is "p", the same letter that pedido uses.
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

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of pedido_linea)
        ' The where text carries the ?valor placeholder, and dbTABLAS.ListarDonde fills it with
        ' valor.
        Return dbTABLAS.ListarDonde(Of pedido_linea)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillBypedido_linea(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        ' The first row's values are copied into this object; with no row of that id it keeps its
        ' current values.
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    ''' <summary>The order line that the invoice line bills, or Nothing when there is none.</summary>
    Public Function FillByFacturaLinea(ByVal factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As pedido_linea
        ' It uses none of this object's state. FirstOrDefault gives Nothing when no line matches,
        ' and only the first line when several match.
        Return FillListWhere("factura_linea_id = ?valor", factura_linea_id, _Conexion).FirstOrDefault
    End Function
End Class
