Imports MySql.Data.MySqlClient

''' <summary>
''' Section of the program that a role restriction line refers to.
''' </summary>
Public Class rol_restriccion_seccion
    Public Property id As Integer
    Public Property seccion As String

    Private Shared ReadOnly Property tabla As String
        Get
            ' The table name also sets the query alias through prefijo, and it tells dbTABLAS
            ' which columns CAMPOS lists.
            Return "rol_restriccion_seccion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the first letter of "rol_restriccion_seccion", which is "r".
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of rol_restriccion_seccion)
        ' Every section is selected without a filter. Leer returns a finished List, so the command
        ' can be disposed when the Using block ends.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Public Sub FillByrol_restriccion_seccion(id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id", _Conexion)
            ' The key is bound as ?id instead of being concatenated into the SQL text.
            cmd.Parameters.AddWithValue("?id", id)
            Dim Dt As New DataTable
            ' The adapter is released right after filling, and the rows stay in Dt.
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(Dt)
            End Using
            ' Only the first matching row is loaded. When there is none, this object keeps what it
            ' had.
            If Dt.Rows.Count > 0 Then dbTABLAS.CargarFila(Me, tabla, Dt.Rows(0))
        End Using
    End Sub

    Public ReadOnly Property v_nombreSeccion As String
        Get
            ' This is a read-only view of seccion with no fallback, so it returns Nothing whenever
            ' seccion is Nothing.
            Return seccion
        End Get
    End Property

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of rol_restriccion_seccion)
        Return dbTABLAS.Leer(Of rol_restriccion_seccion)(tabla, cmd)
    End Function

End Class
