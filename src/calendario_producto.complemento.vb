' Adds bulk loaders that fetch calendario_producto rows for a list of row ids or calendar ids,
' using one IN query for each call and reusing CAMPOS and CargarLista from the rest of the class.
Partial Public Class calendario_producto

    Public Shared Function FillListByIds(calendarioProductoIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of calendario_producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of calendario_producto)
            With cmd
                ' An empty list returns an empty result without touching the database, which also
                ' avoids building the invalid clause "IN ()".
                If calendarioProductoIds.Count > 0 Then
                    Dim strIds = ""
                    For Each CpId In calendarioProductoIds
                        strIds += CpId & ","
                    Next
                    ' Each id is followed by a comma and the last comma is then cut off, so {3, 7,
                    ' 9} becomes "3,7,9". Repeated ids still return each matching row only once,
                    ' because IN tests membership.
                    strIds = strIds.Remove(strIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM calendario_producto c " & vbCrLf
                    .CommandText += "WHERE c.id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End If

            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByCalendarioIds(calendarioIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of calendario_producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of calendario_producto)
            With cmd
                ' Works the same way for calendar ids. Each calendar can contribute many rows, and
                ' all of them come back in one list.
                If calendarioIds.Count > 0 Then
                    Dim strIds = ""
                    For Each CalendarioId In calendarioIds
                        strIds += CalendarioId & ","
                    Next
                    strIds = strIds.Remove(strIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM calendario_producto c " & vbCrLf
                    .CommandText += "WHERE c.calendario_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End If

            End With
            Return Lista
        End Using
    End Function

End Class
