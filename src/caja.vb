Imports MySql.Data.MySqlClient

''' <summary>
''' A cash register of a branch.
''' </summary>
Public Class caja

    Public Property id As Integer
    Public Property nro As Integer
    Public Property nombre As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "caja"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of caja)
        Return dbTABLAS.Listar(Of caja)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of caja)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBycaja(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>"nro - nombre".</summary>
    Public ReadOnly Property vNroNombre As String
        Get
            Return nro & " - " & nombre
        End Get
    End Property

End Class
