Imports MySql.Data.MySqlClient

''' <summary>
''' A category of customers.
''' </summary>
Public Class cliente_categoria

    Public Property id As Integer
    Public Property categoria As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "cliente_categoria"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of cliente_categoria)
        Return dbTABLAS.Listar(Of cliente_categoria)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>Adds every row to the list that is handed in.</summary>
    Public Shared Sub FillList(ByRef Lista As List(Of cliente_categoria), ByRef _Conexion As MySqlConnection)
        Lista.AddRange(Listar(_Conexion, ""))
    End Sub

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBycliente_categoria(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

End Class
