Imports MySql.Data.MySqlClient

''' <summary>
''' The part of a supplier payment (pago_prov), or of a withholding of a payment order
''' (orden_pago_id and retencion_id), assigned to a proceso. conciliado and reg_real mark the
''' assignments that count as reconciled and as real.
''' </summary>
Public Class pago_prov_proceso
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return Me._importe
        End Get
        Set(ByVal Value As Decimal)
            Me._importe = Value
        End Set
    End Property

    Private _conciliado As Boolean
    Public Property conciliado() As Boolean
        Get
            Return Me._conciliado
        End Get
        Set(ByVal Value As Boolean)
            Me._conciliado = Value
        End Set
    End Property

    Private _reg_real As Boolean
    Public Property reg_real() As Boolean
        Get
            Return Me._reg_real
        End Get
        Set(ByVal Value As Boolean)
            Me._reg_real = Value
        End Set
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "pago_prov_proceso"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The rows under the condition, its ?valor bound to the value; a list of ids stands for
    ''' "IN (?valor)" one parameter each, and an empty list gives no rows.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        Return dbTABLAS.ListarDonde(Of pago_prov_proceso)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByPago_prov(ByVal pago_prov_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        Return FillListWhere("pago_prov_id = ?valor", pago_prov_id, _Conexion)
    End Function
    Public Shared Function FillListByPagoProvIds(ByVal pago_prov_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        Return FillListWhere("pago_prov_id IN (?valor)", pago_prov_ids, _Conexion)
    End Function
    ''' <summary>
    ''' The assignments of withholdings: the rows whose orden_pago_id and retencion_id are the
    ''' pair at the same place of the two lists.
    ''' </summary>
    Public Shared Function FillListByRetencionIds(ByVal orden_pago_ids As List(Of Integer), ByVal retencion_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        Dim lst As New List(Of pago_prov_proceso)
        Dim n = Math.Min(orden_pago_ids.Count, retencion_ids.Count)
        If n = 0 Then Return lst
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                " WHERE (orden_pago_id, retencion_id) IN (" & String.Join(",", Enumerable.Range(0, n).Select(Function(i) "(?op" & i & ",?r" & i & ")")) & ")"
            For i = 0 To n - 1
                cmd.Parameters.AddWithValue("?op" & i, orden_pago_ids(i))
                cmd.Parameters.AddWithValue("?r" & i, retencion_ids(i))
            Next
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pago_prov_proceso
                dbTABLAS.CargarFila(O, tabla, Fila)
                lst.Add(O)
            Next
        End Using
        Return lst
    End Function
End Class
