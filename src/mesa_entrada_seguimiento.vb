Imports MySql.Data.MySqlClient

''' <summary>
''' The follow-up of an invoice or a delivery note (remito_id) at the incoming documents desk.
''' </summary>
Public Class mesa_entrada_seguimiento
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
            Return "mesa_entrada_seguimiento"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The alias is "m", the same one that mesa_entrada_linea uses, which is harmless
            ' because each query names a single table.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Initial field values are set by Nuevo for the mesa_entrada_seguimiento table.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of mesa_entrada_seguimiento)
        ' The filter text and its one value go to dbTABLAS.ListarDonde, which builds and runs the
        ' query.
        Return dbTABLAS.ListarDonde(Of mesa_entrada_seguimiento)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of mesa_entrada_seguimiento)
        ' Only factura_id is compared, so follow-ups that are tied to a remito_id are selected
        ' only if their factura_id also matches.
        Return FillListWhere("factura_id = ?valor", factura_id, _Conexion)
    End Function
End Class
