Imports MySql.Data.MySqlClient

''' <summary>
''' A delivery note or an invoice carried on a route sheet, with the state of its delivery (e.g. NO
''' ENTREGADO).
''' </summary>
Public Class hoja_ruta_comprobante
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _estado As String
    Public Property estado() As String
        Get
            Return Me._estado
        End Get
        Set(ByVal Value As String)
            Me._estado = Value
        End Set
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "hoja_ruta_comprobante"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The alias is the first letter of the table name, "h" here.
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
    ''' The single value is bound as ?valor, so every condition passed in must use that name, as
    ''' FillListByRemito does.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of hoja_ruta_comprobante)
        Return dbTABLAS.ListarDonde(Of hoja_ruta_comprobante)(tabla, where, valor, _Conexion)
    End Function

    ''' <summary>The entries of the delivery note, oldest first.</summary>
    Public Shared Function FillListByRemito(ByVal remito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of hoja_ruta_comprobante)
        ' ORDER BY travels inside the where text, so it lands after the condition in the final
        ' query.
        Return FillListWhere("remito_id = ?valor ORDER BY id", remito_id, _Conexion)
    End Function
End Class
