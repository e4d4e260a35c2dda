' Maps one prefactura_pago row onto an object: New sets its starting values through
' dbTABLAS.Nuevo, and FillByprefactura_pago reads the row by id and copies its columns in through
' CargarFila.
Imports MySql.Data.MySqlClient

''' <summary>
''' Payment announced on a pre-invoice; each kind of pre-payment (prepago_cuenta, prepago_retencion,
''' prepago_tarjeta, prepago_vale, prepago_ctacte, precheque) hangs from one of these rows.
''' </summary>
Public Class prefactura_pago

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "prefactura_pago"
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

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prefactura_pago)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByprefactura_pago(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' The table takes the alias prefijo, the same alias the WHERE clause uses; the id goes
            ' in as a bound parameter, not in the text.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' With no row for that id, the object keeps the values it already had, such as those
            ' New set.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
