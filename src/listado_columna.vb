Imports MySql.Data.MySqlClient

''' <summary>
''' A column of a listing (listado).
''' </summary>
Public Class listado_columna
    Public Property id As Integer
    Public Property listado_id As Integer
    Public Property nombre As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "listado_columna"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the table name's first letter, "l", and it follows the table name in
            ' FROM.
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of listado_columna)
        ' With no WHERE, every column row of every listing is returned. The Using block disposes
        ' the command only after Leer has run it and returned.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of listado_columna)
        ' Mapping rows to objects is left to dbTABLAS.Leer for this table.
        Return dbTABLAS.Leer(Of listado_columna)(tabla, cmd)
    End Function

End Class
