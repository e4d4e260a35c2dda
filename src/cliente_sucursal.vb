Imports MySql.Data.MySqlClient

''' <summary>
''' One row of cliente_sucursal. Written from its callers: the columns and loaders they use.
''' </summary>
Public Class cliente_sucursal
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _direccion As String
    Public Property direccion() As String
        Get
            Return Me._direccion
        End Get
        Set(ByVal Value As String)
            Me._direccion = Value
        End Set
    End Property

    Private _punto As String
    Public Property punto() As String
        Get
            Return Me._punto
        End Get
        Set(ByVal Value As String)
            Me._punto = Value
        End Set
    End Property

    Private _zona_id As Integer
    Public Property zona_id() As Integer
        Get
            Return Me._zona_id
        End Get
        Set(ByVal Value As Integer)
            Me._zona_id = Value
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
            Return "cliente_sucursal"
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
    Public Function Clone() As cliente_sucursal
        Dim T As New cliente_sucursal
        dbTABLAS.Clone(Me, tabla, T)
        Return T
    End Function

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of cliente_sucursal)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of cliente_sucursal)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE " & where
            If valor IsNot Nothing Then cmd.Parameters.AddWithValue("?valor", valor)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            For Each Fila As DataRow In Dt.Rows
                Dim O As New cliente_sucursal
                dbTABLAS.CargarFila(O, tabla, Fila)
                lst.Add(O)
            Next
            Return lst
        End Using
    End Function

    Public Sub FillBycliente_sucursal(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_sucursal)
        Return FillListWhere("proveedor_id = ?valor", proveedor_id, _Conexion)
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
