Imports MySql.Data.MySqlClient

''' <summary>
''' A task category. Categories hang from a parent (tarea_categoria_padre_id) whose proceso
''' names the process that its tasks follow (tarea.FillListByProcesos).
''' </summary>
Public Class tarea_categoria
    Public Property id As Integer
    Public Property descripcion As String
    Public Property proceso As String
    Public Property tarea_categoria_padre_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "tarea_categoria"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarea_categoria)
        Return FillListBy("", Nothing, _Conexion)
    End Function

    ''' <summary>
    ''' Every row, or the rows whose column equals valor when a column is named.
    ''' </summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of tarea_categoria)
        Return dbTABLAS.Listar(Of tarea_categoria)(tabla, If(columna = "", "", prefijo & "." & columna & "=?valor"), _Conexion, New MySqlParameter("?valor", valor))
    End Function

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarea_categoria)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' With no row of that id this object keeps its values.
    ''' </summary>
    Public Sub FillBytarea_categoria(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
                .Parameters.AddWithValue("?id", id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

End Class
