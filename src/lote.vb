Imports MySql.Data.MySqlClient

''' <summary>
''' Batch of card coupons closed on one posnet. fecha_cierre holds 1900-01-01 while the batch is
''' open, and pago_tarjeta then dates its collection from the coupon itself.
''' </summary>
Public Class lote

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "lote"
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
    ''' <summary>
    ''' The open-batch value 1900-01-01 is the same date that FuncUtiles.cDefaultDateTime returns.
    ''' </summary>
    Public Property fecha_cierre As Date
    Public Property posnet_id As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Relaciones"
    Private _Posnet As posnet
    Public Property Posnet As posnet
        Get
            ' The posnet is loaded on first read through the session connection and then cached,
            ' so a later change to posnet_id does not reload it. With posnet_id 0 the cache holds
            ' an empty posnet.
            If _Posnet Is Nothing Then
                _Posnet = New posnet
                If posnet_id > 0 Then
                    _Posnet.FillByposnet(posnet_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Posnet
        End Get
        Set(value As posnet)
            ' Assigning a posnet here replaces the cache but leaves posnet_id as it was.
            _Posnet = value
        End Set
    End Property
#End Region

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As lote)
        ' Column mapping, NULL handling included, is left to dbTABLAS.CargarFila.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBylote(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When no row matches, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first returned row is read.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
