Imports MySql.Data.MySqlClient

''' <summary>
''' One row of pago_prov_proceso. Written from its callers: the columns and loaders they use.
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

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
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
    Public Function Clone() As pago_prov_proceso
        Dim T As New pago_prov_proceso
        dbTABLAS.Clone(Me, tabla, T)
        Return T
    End Function

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of pago_prov_proceso)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE " & where
            If valor IsNot Nothing Then cmd.Parameters.AddWithValue("?valor", valor)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pago_prov_proceso
                dbTABLAS.CargarFila(O, tabla, Fila)
                lst.Add(O)
            Next
            Return lst
        End Using
    End Function

    Public Shared Function FillListByPagoProvIds(ByVal Ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        If Ids.Count = 0 Then Return New List(Of pago_prov_proceso)
        Return FillListWhere("pago_prov_id IN (" & String.Join(",", Ids) & ")", Nothing, _Conexion)
    End Function
    Public Shared Function FillListByPago_prov(ByVal pago_prov_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        Return FillListWhere("pago_prov_id = ?valor", pago_prov_id, _Conexion)
    End Function
    Public Shared Function FillListByRetencionIds(ByVal Ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov_proceso)
        If Ids.Count = 0 Then Return New List(Of pago_prov_proceso)
        Return FillListWhere("retencion_id IN (" & String.Join(",", Ids) & ")", Nothing, _Conexion)
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
