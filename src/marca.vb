Imports MySql.Data.MySqlClient

''' <summary>
''' A brand of products.
''' </summary>
Public Class marca

    Public Property id As Integer
    Public Property descripcion As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "marca"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of marca)
        Return dbTABLAS.Listar(Of marca)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of marca)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

End Class
