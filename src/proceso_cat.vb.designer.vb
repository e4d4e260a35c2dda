Imports MySql.Data.MySqlClient

Public Class proceso_cat
#Region "Atributos"
Public Const LIQUIDACION_BANCARIA As String = "LIQUIDACION BANCARIA"

Dim _id As Integer
Dim _descripcion As String
#End Region
#Region "Propiedades"
Public Property id() As Integer
	Get
		Return _id
	End Get
	Set(value As Integer)
        _id = value
    End Set
End Property
Public Property descripcion() As String
	Get
		Return _descripcion
	End Get
	Set(value As String)
        _descripcion = value
    End Set
End Property
#End Region

#Region "campos para acceder a objetos relacionados"
    Dim _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

#End Region

#Region "Metodos"
    Public Sub New()
        id = 0
        descripcion = ""
    End Sub

    Shared Function FillListByIds(ByVal ProcesoCatIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of proceso_cat)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of proceso_cat)
            If ProcesoCatIds.Count > 0 Then
                With Comm
                    Dim strIds As String = ""
                    For Each i As Integer In ProcesoCatIds
                        strIds &= i & ","
                    Next
                    strIds = strIds.Remove(strIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM proceso_cat p " & vbCrLf _
                        & " WHERE id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of proceso_cat)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of proceso_cat)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM proceso_cat p"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Dim myCampos As String
            myCampos = "p.id,p.descripcion"
            Return myCampos
        End Get
    End Property
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of proceso_cat))
        If Dt.Rows.Count > 0 Then
            For Each miDR As DataRow In Dt.Rows
                Dim o As New proceso_cat
                o.CargarFila(miDR, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    Private Sub CargarFila(ByRef Fila As DataRow, ByRef O As proceso_cat)
        If Fila.Item("id") IsNot DBNull.Value Then O.id = Fila.Item("id")
        If Fila.Item("descripcion") IsNot DBNull.Value Then O.descripcion = Fila.Item("descripcion")
    End Sub

    Public Sub FillByproceso_cat(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM proceso_cat p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim miDR As DataRow
                    miDR = Dt.Rows(0)
                    CargarFila(miDR, Me)
                End If
            End With
        End Using
    End Sub

    Public Function Clone() As proceso_cat
        Dim nuevo As New proceso_cat
        With Me
            nuevo.id = .id
            nuevo.descripcion = .descripcion
        End With
        Return nuevo
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim DesdeTransaccion As Boolean
        Dim iParam As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "INSERT INTO proceso_cat (descripcion) VALUES (?descripcion)"
                    .Parameters.Add("?descripcion", MySqlDbType.VarChar, 80).Value = Me.descripcion
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Me.id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim DesdeTransaccion As Boolean
        Dim iParam As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "UPDATE proceso_cat SET descripcion=?descripcion WHERE id=?id"
                    .Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                    .Parameters.Add("?descripcion", MySqlDbType.VarChar, 80).Value = Me.descripcion
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Public Shadows Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim DesdeTransaccion As Boolean
        Dim iParam As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "DELETE FROM proceso_cat WHERE id=?id"
                    .Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region
End Class
