Imports MySql.Data.MySqlClient

''' <summary>
''' VAT book of a company for one period; its lines are libro_iva_linea.
''' </summary>
Public Class libro_iva
    ''' <summary>
    ''' Key that FillBylibro_iva looks up; nothing in this class sets it except the row loaded there
    ''' and dbTABLAS.Nuevo.
    ''' </summary>
    Public Property id As Integer
    Public Property empresa_id As Integer
    Public Property periodo As Date
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "libro_iva"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo, and FillBylibro_iva puts it straight after
            ' the table name in FROM.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' The initial field values come from dbTABLAS.Nuevo for the libro_iva table, not from
        ' initializers here.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Sub FillBylibro_iva(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                ' The WHERE names id without the alias, which works because the query reads a
                ' single table.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE id=?id"
                .Parameters.AddWithValue("?id", Id)
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                ' Only the first row is loaded, and with no match the object keeps the values it
                ' already had.
                If Dt.Rows.Count > 0 Then dbTABLAS.CargarFila(Me, tabla, Dt.Rows(0))
            End With
        End Using
    End Sub
End Class
