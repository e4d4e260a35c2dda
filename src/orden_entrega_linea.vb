Imports MySql.Data.MySqlClient

''' <summary>
''' One row of orden_entrega_linea. Written from its callers: the columns and loaders they use.
''' </summary>
Public Class orden_entrega_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _orden_entrega_id As Integer
    Public Property orden_entrega_id() As Integer
        Get
            Return Me._orden_entrega_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_entrega_id = Value
        End Set
    End Property

    Private _producto_id As Integer
    Public Property producto_id() As Integer
        Get
            Return Me._producto_id
        End Get
        Set(ByVal Value As Integer)
            Me._producto_id = Value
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

    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return Me._descripcion
        End Get
        Set(ByVal Value As String)
            Me._descripcion = Value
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

    Private _Orden_entrega As orden_entrega
    Public ReadOnly Property Orden_entrega() As orden_entrega
        Get
            If _Orden_entrega Is Nothing Then
                _Orden_entrega = New orden_entrega
                If orden_entrega_id > 0 Then _Orden_entrega.FillByorden_entrega(orden_entrega_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_entrega
        End Get
    End Property

    Private _Producto As producto
    Public ReadOnly Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If producto_id > 0 Then _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
    End Property

    Private _Trabajo_Precio As trabajo_precio
    Public ReadOnly Property Trabajo_Precio() As trabajo_precio
        Get
            If _Trabajo_Precio Is Nothing Then
                _Trabajo_Precio = New trabajo_precio
                If trabajo_precio_id > 0 Then _Trabajo_Precio.FillBytrabajo_precio(trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Trabajo_Precio
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_entrega_linea"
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
    Public Function Clone() As orden_entrega_linea
        Dim T As New orden_entrega_linea
        dbTABLAS.Clone(Me, tabla, T)
        Return T
    End Function

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of orden_entrega_linea)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE " & where
            If valor IsNot Nothing Then cmd.Parameters.AddWithValue("?valor", valor)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            For Each Fila As DataRow In Dt.Rows
                Dim O As New orden_entrega_linea
                dbTABLAS.CargarFila(O, tabla, Fila)
                lst.Add(O)
            Next
            Return lst
        End Using
    End Function

    Public Sub FillByorden_entrega_linea(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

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
