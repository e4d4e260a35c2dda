Imports MySql.Data.MySqlClient

''' <summary>
''' Economic aid: the process that grants it, the process that cancels it and the quota history
''' entry it was granted under.
''' </summary>
Public Class ayuda_economica
    Public Property id As Integer
    Public Property cupo_historico_id As Integer
    Public Property proceso_id As Integer
    Public Property proceso_anula_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "ayuda_economica"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' Unlike asiento, the alias comes from dbTABLAS.prefijo instead of the table name's
            ' first letter.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Sub FillByayuda_economica(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                ' Filters by the aid's own id; only the first returned row is loaded, and with no
                ' match the object keeps its constructed values.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE id=?id"
                .Parameters.AddWithValue("?id", Id)
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then dbTABLAS.CargarFila(Me, tabla, Dt.Rows(0))
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Takes a quota history id and returns its aids; the command is disposed after the list is
    ''' built.
    ''' </summary>
    Public Shared Function FillListByCupo_historico(ByVal cupo_historico_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ayuda_economica)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of ayuda_economica)
            With Cmd
                ' vbCrLf only separates the alias from the WHERE clause; all aid rows under the
                ' given quota history entry are selected.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & "WHERE cupo_historico_id=?cupo_historico_id"
                .Parameters.AddWithValue("?cupo_historico_id", cupo_historico_id)
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                ' With no matching rows the table is empty and an empty list is returned.
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Each row becomes a fresh ayuda_economica, built by the constructor then filled by
    ''' dbTABLAS.CargarFila, appended in the order the query returned, which has no ORDER BY.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ayuda_economica))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New ayuda_economica
            dbTABLAS.CargarFila(O, tabla, Fila)
            Lista.Add(O)
        Next
    End Sub
End Class
