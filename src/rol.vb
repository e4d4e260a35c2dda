Imports MySql.Data.MySqlClient

''' <summary>
''' A user role. A web role (web set) is one that web users take.
''' </summary>
Public Class rol
    Public Property id As Integer
    Public Property nombre As String
    Public Property web As Boolean
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "rol"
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of rol)
        Return FillListBy("", Nothing, _Conexion)
    End Function

    ''' <summary>
    ''' Every row, or the rows whose column equals valor when a column is named.
    ''' </summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of rol)
        Return dbTABLAS.Listar(Of rol)(tabla, If(columna = "", "", prefijo & "." & columna & "=?valor"), _Conexion, New MySqlParameter("?valor", valor))
    End Function

    Public ReadOnly Property v_esWeb As Boolean
        Get
            Return web
        End Get
    End Property

End Class
