Imports MySql.Data.MySqlClient

''' <summary>
''' One row of orden_pago_retencion. Written from its callers: the columns and loaders they use.
''' </summary>
Public Class orden_pago_retencion
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _fecha As DateTime
    Public Property fecha() As DateTime
        Get
            Return Me._fecha
        End Get
        Set(ByVal Value As DateTime)
            Me._fecha = Value
        End Set
    End Property

    Private _importe_retenido As Decimal
    Public Property importe_retenido() As Decimal
        Get
            Return Me._importe_retenido
        End Get
        Set(ByVal Value As Decimal)
            Me._importe_retenido = Value
        End Set
    End Property

    Private _orden_pago_id As Integer
    Public Property orden_pago_id() As Integer
        Get
            Return Me._orden_pago_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_pago_id = Value
        End Set
    End Property

    Private _retencion_id As Integer
    Public Property retencion_id() As Integer
        Get
            Return Me._retencion_id
        End Get
        Set(ByVal Value As Integer)
            Me._retencion_id = Value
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
            Return "orden_pago_retencion"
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
    Public Function Clone() As orden_pago_retencion
        Dim T As New orden_pago_retencion
        dbTABLAS.Clone(Me, tabla, T)
        Return T
    End Function

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_retencion)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of orden_pago_retencion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE " & where
            If valor IsNot Nothing Then cmd.Parameters.AddWithValue("?valor", valor)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            For Each Fila As DataRow In Dt.Rows
                Dim O As New orden_pago_retencion
                dbTABLAS.CargarFila(O, tabla, Fila)
                lst.Add(O)
            Next
            Return lst
        End Using
    End Function

    Public Shared Function FillListByOrden_pago(ByVal orden_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_retencion)
        Return FillListWhere("orden_pago_id = ?valor", orden_pago_id, _Conexion)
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
