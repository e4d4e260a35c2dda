Imports MySql.Data.MySqlClient

''' <summary>
''' A menu of the dining service; menu_plato lists its dishes.
''' </summary>
Public Class menu
    Public Property id As Integer
    Public Property descripcion As String
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "menu"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of menu)
        Return FillListBy("", Nothing, _Conexion)
    End Function

    ''' <summary>
    ''' Every row, or the rows whose column equals valor when a column is named.
    ''' </summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of menu)
        Return dbTABLAS.Listar(Of menu)(tabla, If(columna = "", "", prefijo & "." & columna & "=?valor"), _Conexion, New MySqlParameter("?valor", valor))
    End Function

End Class
