Imports MySql.Data.MySqlClient

''' <summary>
''' The settlement (rendicion) that a proceso of an invoice records.
''' </summary>
Public Class rendicion_proceso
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
            Return "rendicion_proceso"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The query alias is the table name's first letter, so "rendicion_proceso" gives "r".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Each instance is passed to Nuevo with its table name as soon as it is built, before the
        ' caller sets id.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of rendicion_proceso)
        ' The filter and its value go to ListarDonde separately, so callers write ?valor in the
        ' clause and never put the value into the SQL text.
        Return dbTABLAS.ListarDonde(Of rendicion_proceso)(tabla, where, valor, _Conexion)
    End Function

    ''' <summary>The caller passes no connection: the session's is used.</summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer) As List(Of rendicion_proceso)
        ' The column being matched is factura_id, which is not a property of this class. The
        ' invoice key is used only as the value bound to ?valor.
        Return FillListWhere("factura_id = ?valor", factura_id, ClsVariablesSesion.Instancia.getConn)
    End Function
End Class
