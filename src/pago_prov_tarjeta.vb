Imports MySql.Data.MySqlClient

''' <summary>
''' Supplier payment made with one of the company cards (tarjeta_plastico): coupon number and
''' instalments.
''' </summary>
Public Class pago_prov_tarjeta

#Region "Propiedades"
    ''' <summary>
    ''' The table name that the other members pass to dbTABLAS to build and read queries for this
    ''' class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "pago_prov_tarjeta"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' Unlike classes that take the first letter of the table name, the alias comes from
            ' dbTABLAS.prefijo; it names the table in FROM and qualifies the column in WHERE.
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
    Public Property pago_prov_id As Integer
    Public Property tarjeta_plastico_id As Integer
    Public Property cupon As String
    Public Property cuotas As Integer
    Public Property EstadoFila As Char
#End Region

    Public ReadOnly Property vDetalle As String
        Get
            ' Example: cupon "123" and cuotas 3 give "Cupón 123 en 3 cuotas"; a Nothing cupon
            ' joins as empty text under VB's & operator.
            Return "Cupón " & cupon & " en " & cuotas & " cuotas"
        End Get
    End Property
    Public Sub FillByPagoProv(pago_prov_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When the supplier payment has no card row, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".pago_prov_id=?pago_prov_id"
            cmd.Parameters.AddWithValue("?pago_prov_id", pago_prov_id)
            cmd.Connection = _Conexion
            ' Fill opens the connection itself when it is closed and leaves it as it found it.
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first matching row is loaded, so any further card rows for the same payment
            ' are left out.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_prov_tarjeta)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
#End Region
End Class
