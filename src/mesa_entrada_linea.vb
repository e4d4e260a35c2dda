Imports MySql.Data.MySqlClient

''' <summary>
''' A line of the incoming documents desk (mesa de entrada).
''' </summary>
Public Class mesa_entrada_linea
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
            Return "mesa_entrada_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The alias is the table name's first letter, "m".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Initial field values are set by Nuevo for the mesa_entrada_linea table.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of mesa_entrada_linea)
        ' The filter text and its single value go to dbTABLAS.ListarDonde, which runs the query
        ' for this table.
        Return dbTABLAS.ListarDonde(Of mesa_entrada_linea)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillBymesa_entrada_linea(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        ' The placeholder ?valor carries the single value passed to FillListWhere, and id is
        ' written without the alias.
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        ' The first matching row is copied into this object through dbTABLAS.Clone. With no match,
        ' the object keeps its current values.
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
End Class
