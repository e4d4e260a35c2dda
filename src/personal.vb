Imports MySql.Data.MySqlClient

''' <summary>
''' A member of staff, in one personal_categoria.
''' </summary>
Public Class personal
    Public Property id As Integer
    Public Property personal_categoria_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "personal"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is "p", the first letter of the table name.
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

    Public Shared Function FillListByPersonal_categoria(ByVal personal_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of personal)
        ' Every staff member whose personal_categoria_id equals the given id; rows where it is
        ' NULL never match.
        Return FillListBy("personal_categoria_id", personal_categoria_id, _Conexion)
    End Function

    ''' <summary>
    ''' Every row, or the rows whose column equals valor when a column is named.
    ''' </summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of personal)
        ' Example: columna "personal_categoria_id" gives "p.personal_categoria_id=?valor". With
        ' columna "" the WHERE is empty while the ?valor parameter is still passed. columna is
        ' spliced into the SQL text, so it must be a column name.
        Return dbTABLAS.Listar(Of personal)(tabla, If(columna = "", "", prefijo & "." & columna & "=?valor"), _Conexion, New MySqlParameter("?valor", valor))
    End Function

End Class
