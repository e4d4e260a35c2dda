Imports MySql.Data.MySqlClient

''' <summary>
''' One row of orden_trabajo. Written from its callers: the columns and loaders they use.
''' </summary>
Public Class orden_trabajo
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _trabajo_precio_id As Integer
    Public Property trabajo_precio_id() As Integer
        Get
            Return Me._trabajo_precio_id
        End Get
        Set(ByVal Value As Integer)
            Me._trabajo_precio_id = Value
        End Set
    End Property

    Private _anulado As Boolean
    Public Property anulado() As Boolean
        Get
            Return Me._anulado
        End Get
        Set(ByVal Value As Boolean)
            Me._anulado = Value
        End Set
    End Property

    Private _bonificacion_cliente As Decimal
    Public Property bonificacion_cliente() As Decimal
        Get
            Return Me._bonificacion_cliente
        End Get
        Set(ByVal Value As Decimal)
            Me._bonificacion_cliente = Value
        End Set
    End Property

    Private _costo_pactado As Decimal
    Public Property costo_pactado() As Decimal
        Get
            Return Me._costo_pactado
        End Get
        Set(ByVal Value As Decimal)
            Me._costo_pactado = Value
        End Set
    End Property

    Private _orden_id As Integer
    Public Property orden_id() As Integer
        Get
            Return Me._orden_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_id = Value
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

    Private _Trabajo_precio As trabajo_precio
    Public ReadOnly Property Trabajo_precio() As trabajo_precio
        Get
            If _Trabajo_precio Is Nothing Then
                _Trabajo_precio = New trabajo_precio
                If trabajo_precio_id > 0 Then _Trabajo_precio.FillBytrabajo_precio(trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Trabajo_precio
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_trabajo"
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
    Public Function Clone() As orden_trabajo
        Dim T As New orden_trabajo
        dbTABLAS.Clone(Me, tabla, T)
        Return T
    End Function

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of orden_trabajo)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE " & where
            If valor IsNot Nothing Then cmd.Parameters.AddWithValue("?valor", valor)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            For Each Fila As DataRow In Dt.Rows
                Dim O As New orden_trabajo
                dbTABLAS.CargarFila(O, tabla, Fila)
                lst.Add(O)
            Next
            Return lst
        End Using
    End Function

    Public Sub FillByOrden_trabajo(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        Return FillListWhere("orden_id = ?valor", orden_id, _Conexion)
    End Function
    Public Shared Function FillListByOrdenIds(ByVal Ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        If Ids.Count = 0 Then Return New List(Of orden_trabajo)
        Return FillListWhere("orden_id IN (" & String.Join(",", Ids) & ")", Nothing, _Conexion)
    End Function
    Public Shared Function FillListByPresupuestoLineaIds(ByVal Ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        If Ids.Count = 0 Then Return New List(Of orden_trabajo)
        Return FillListWhere("presupuesto_linea_id IN (" & String.Join(",", Ids) & ")", Nothing, _Conexion)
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
