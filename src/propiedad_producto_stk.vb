' Reads and deletes the property values recorded for stock products, where each row links a
' producto_stk_id to a propiedad_id and carries a fecha_hora stamp. Each reader builds a SELECT
' over the shared CAMPOS column list, fills a DataTable through a MySqlDataAdapter and passes it
' to CargarLista to build the result objects. The display properties format a loaded row against
' its Propiedad. Deletion works on one instance's own id pair and either joins a caller's
' transaction or runs its own.
Imports MySql.Data.MySqlClient
Partial Public Class propiedad_producto_stk

    Public ReadOnly Property vPropriedadNombre As String
        Get
            ' A blank or whitespace-only valor is shown as "SIN ESPECIFICAR", so nombre "Color"
            ' with valor "  " yields "Color: SIN ESPECIFICAR".
            Return String.Format("{0}: {1}", Propiedad.nombre, IIf(valor.Trim() = "", "SIN ESPECIFICAR", valor))
        End Get
    End Property

    Public ReadOnly Property vPropriedadNombreObservacion As String
        Get
            ' Same as vPropriedadNombre, but observaciones are appended in parentheses only when
            ' they are not blank. For example, "Color: Rojo (desteñido)".
            Return String.Format("{0}: {1}{2}", Propiedad.nombre, IIf(valor.Trim() = "", "SIN ESPECIFICAR", valor), IIf(Not String.IsNullOrWhiteSpace(observaciones), " (" & observaciones & ")", ""))
        End Get
    End Property

    Public ReadOnly Property vPropiedadOrden As Integer
        Get
            Return Propiedad.orden
        End Get
    End Property

    ''' <summary>
    ''' An empty lst_ProductoStkId gives no rows. A Nothing or empty lst_PropiedadId skips the
    ''' property filter.
    ''' </summary>
    Public Overloads Shared Function FillListByProdStk_Ultima(ByRef _Conexion As MySqlConnection, lst_ProductoStkId As List(Of Integer), Optional lst_PropiedadId As List(Of Integer) = Nothing) As List(Of propiedad_producto_stk)
        Using cmd = New MySqlCommand()
            Dim Lista = New List(Of propiedad_producto_stk)
            ' The early return avoids sending an empty IN () clause.
            If lst_ProductoStkId.Count = 0 Then Return Lista
            Dim lce_ProductoStkId As String = ""
            For Each id In lst_ProductoStkId
                lce_ProductoStkId &= id & ","
            Next
            ' This drops the trailing comma, so the list [3, 7] becomes "3,7," and then "3,7".
            lce_ProductoStkId = lce_ProductoStkId.Remove(lce_ProductoStkId.Length - 1)

            Dim lce_PropiedadId As String = ""
            If lst_PropiedadId IsNot Nothing AndAlso lst_PropiedadId.Count > 0 Then
                For Each id In lst_PropiedadId
                    lce_PropiedadId &= id & ","
                Next
                lce_PropiedadId = lce_PropiedadId.Remove(lce_PropiedadId.Length - 1)
            End If

            With cmd
                ' For each row, the correlated subquery finds the latest fecha_hora for that row's
                ' own product and property pair, so only the newest value per pair is kept. If
                ' several rows tie at that time, all of them are returned.
                .CommandText = "SELECT " & CAMPOS & " FROM propiedad_producto_stk p 
WHERE p.producto_stk_id IN (" & lce_ProductoStkId & ") AND p.fecha_hora = (select MAX(fecha_hora) FROM propiedad_producto_stk WHERE propiedad_id=p.propiedad_id AND producto_stk_id=p.producto_stk_id)"
                ' The property filter is appended only when ids were given. Otherwise every
                ' property of the listed products comes back.
                If lce_PropiedadId <> "" Then .CommandText &= " AND p.propiedad_id IN (" & lce_PropiedadId & ")"

                .Connection = _Conexion

                Dim Da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Overloads Shared Function FillListByProdStkFechas(ByRef _Conexion As MySqlConnection, psId As Integer, desde As Date, hasta As Date) As List(Of propiedad_producto_stk)
        Using cmd = New MySqlCommand()
            Dim Lista = New List(Of propiedad_producto_stk)
            With cmd
                ' BETWEEN includes both ends, so rows stamped exactly at desde or hasta are
                ' returned.
                .CommandText = "SELECT " & CAMPOS & " FROM propiedad_producto_stk p 
WHERE p.producto_stk_id = ?producto_stk_id AND p.fecha_hora BETWEEN ?desde AND ?hasta"

                With .Parameters
                    .AddWithValue("?producto_stk_id", psId)
                    .AddWithValue("?desde", desde)
                    .AddWithValue("?hasta", hasta)
                End With

                .Connection = _Conexion

                Dim Da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProdStkIds(ProductoStkIds As List(Of Integer)) As List(Of propiedad_producto_stk)
        Using cmd = New MySqlCommand()
            Dim Lista = New List(Of propiedad_producto_stk)
            Dim WHERE As String = ""
            For Each id As Integer In ProductoStkIds
                WHERE &= id & ","
            Next
            ' An empty id list skips the query and returns an empty list. Unlike
            ' FillListByProdStk_Ultima, every stored row is returned, not just the latest per
            ' property.
            If WHERE.Length > 0 Then
                WHERE = WHERE.Remove(WHERE.Length - 1)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM propiedad_producto_stk p
"
                    .CommandText &= " WHERE p.producto_stk_id IN(" & WHERE & ") "
                    ' This method uses the session-wide connection rather than one passed in by
                    ' the caller.
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim Da = New MySqlDataAdapter(cmd)
                    Dim Dt = New DataTable()
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Function DeleteProdProp(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim ObjParam As New MySqlParameter
        Dim cmd As New MySqlCommand()
        Try
            ' A closed connection is opened here and is not closed by this method.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            ' With no transaction from the caller, the method owns its own transaction and commits
            ' or rolls it back itself. A transaction passed in is left for the caller to finish.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "DELETE FROM propiedad_producto_stk WHERE producto_stk_id=?producto_stk_id AND propiedad_id=?propiedad_id"
                    .Parameters.Add("?producto_stk_id", MySqlDbType.UInt32, 10).Value = producto_stk_id
                    .Parameters.Add("?propiedad_id", MySqlDbType.UInt32, 10).Value = propiedad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' The rethrown exception carries only the original message, not the original
                ' exception type.
                Throw New System.Exception(ex.Message)
            End Try
            ' Failures surface as exceptions, so a completed call always returns True, even when
            ' no row matched.
            Return True
        Finally
            If cmd IsNot Nothing Then
                CType(cmd, IDisposable).Dispose()
            End If
        End Try
    End Function

End Class
