Imports MySql.Data.MySqlClient

''' <summary>
''' Header of a currency exchange; its lines (operacion_moneda_linea) carry the amounts, rates and
''' payments.
''' </summary>
Public Class operacion_moneda

#Region "Propiedades"
    ''' <summary>
    ''' The single table name passed to every dbTABLAS helper, so the alias from prefijo and the
    ''' column list in CAMPOS both come from it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "operacion_moneda"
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
#End Region

#Region "Campos"
    Public Property id As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As operacion_moneda)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByoperacion_moneda(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When no row matches, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            ' The id travels as a bound parameter; only the table name, the alias and the column
            ' list are concatenated into the text.
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            ' Fill opens the connection itself if it is closed and closes it again afterwards, so
            ' the caller may pass the connection in either state.
            da.Fill(Dt)
            ' Only the first row is copied, through CargarFila, into this same object, which is
            ' filled in place rather than replaced by a new one.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
