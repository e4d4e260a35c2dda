Imports MySql.Data.MySqlClient

''' <summary>
''' A tax of an invoice.
''' </summary>
Public Class factura_impuesto
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "factura_impuesto"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' Takes the first character of tabla, so the prefix is "f".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Built from tabla by get_CAMPOS on every read; nothing is cached here.
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of factura_impuesto)
        Return dbTABLAS.ListarDonde(Of factura_impuesto)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_impuesto)
        ' The filter text carries the ?valor placeholder and factura_id is passed separately as
        ' valor, so the id is never spliced into the text here.
        Return FillListWhere("factura_id = ?valor", factura_id, _Conexion)
    End Function
End Class
