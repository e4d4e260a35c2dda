Imports MySql.Data.MySqlClient

''' <summary>
''' A line of a booking (reserva): what is charged, its quantity and price, and the invoice line
''' that bills it.
''' </summary>
Public Class reserva_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _factura_linea_id As Integer
    Public Property factura_linea_id() As Integer
        Get
            Return Me._factura_linea_id
        End Get
        Set(ByVal Value As Integer)
            Me._factura_linea_id = Value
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

    Private _precio As Decimal
    Public Property precio() As Decimal
        Get
            Return Me._precio
        End Get
        Set(ByVal Value As Decimal)
            Me._precio = Value
        End Set
    End Property

    ''' <summary>
    ''' Cache for FacturaLinea. It is filled on the first read and kept, so changing
    ''' factura_linea_id afterwards does not reload it.
    ''' </summary>
    Private _FacturaLinea As factura_linea
    Private ReadOnly Property FacturaLinea() As factura_linea
        Get
            If _FacturaLinea Is Nothing Then
                ' An empty factura_linea is created first, so the property never returns Nothing.
                ' When factura_linea_id is 0 or less, the object stays empty.
                _FacturaLinea = New factura_linea
                ' The row is read through the session's connection, not one the caller supplies.
                If factura_linea_id > 0 Then _FacturaLinea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _FacturaLinea
        End Get
    End Property

    Public ReadOnly Property vSubTotal() As Decimal
        Get
            ' This is computed on every read and never stored. For example, cantidad 2.5 and
            ' precio 40 give 100.0, with both values kept as Decimal.
            Return cantidad * precio
        End Get
    End Property
    ''' <summary>The invoice that bills the line (an empty one when none does).</summary>
    Public ReadOnly Property vFactura() As factura
        Get
            ' The invoice is reached through the cached FacturaLinea, so the first read of either
            ' property may query the database.
            Return FacturaLinea.Factura
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "reserva_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The query alias is the first letter of "reserva_linea", which is "r".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Each instance is handed to Nuevo with the table name before any caller sets its
        ' properties.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of reserva_linea)
        Return dbTABLAS.ListarDonde(Of reserva_linea)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByReserva(ByVal reserva_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of reserva_linea)
        ' reserva_id is not one of this class's properties. Lines are chosen by that table column,
        ' and the booking key is bound to ?valor.
        Return FillListWhere("reserva_id = ?valor", reserva_id, _Conexion)
    End Function
End Class
