Imports MySql.Data.MySqlClient

''' <summary>
''' A product that a contract's calendar delivers, tied to the production line that makes it.
''' </summary>
Public Class contrato_calendario_producto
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
            Return "contrato_calendario_producto"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' "c", the first letter of the table name.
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
    ''' The where fragment names its value ?valor; the table and connection are added here before
    ''' the call to dbTABLAS.ListarDonde.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of contrato_calendario_producto)
        Return dbTABLAS.ListarDonde(Of contrato_calendario_producto)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByOrden_produccion_linea(ByVal orden_produccion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_calendario_producto)
        ' Selects the rows whose orden_produccion_linea_id equals the argument, tested with an
        ' unqualified column and the ?valor placeholder.
        Return FillListWhere("orden_produccion_linea_id = ?valor", orden_produccion_linea_id, _Conexion)
    End Function
End Class
