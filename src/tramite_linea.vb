' Extends tramite_linea with read-only views of its linked Presupuesto and Usuario, and with two
' loaders that read rows from MySQL over the session connection. Both loaders build the same
' SELECT from CAMPOS, tabla and prefijo and add their own WHERE clause. FillByPresupuesto fills
' the current instance through CargarFila, and FillListByTramiteIds builds a new list through
' CargarLista.
Partial Public Class tramite_linea

    Public ReadOnly Property v_Presupuesto As String
        Get
            Return Presupuesto.nro_presupuesto
        End Get
    End Property

    Public ReadOnly Property v_PresupuestoPrecioTotal As Decimal
        Get
            Return Presupuesto.vPrecioTotal
        End Get
    End Property

    Public ReadOnly Property v_Usuario As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_ClientePresupuesto As String
        Get
            Return Presupuesto.vCliente
        End Get
    End Property

    Public ReadOnly Property v_PresupuestoConfirmado As String
        Get
            Return Presupuesto.v_TramiteClienteConfirmado
        End Get
    End Property

    Public ReadOnly Property v_FacturasNro As String
        Get
            Return Presupuesto.v_FacturasNro
        End Get
    End Property

    Public ReadOnly Property v_OrdenesTrabajoNro As String
        Get
            Return Presupuesto.vOrdenesTrabajoNro
        End Get
    End Property

    Public ReadOnly Property vTieneFacturaAsociada As Boolean
        Get
            ' True as soon as one budget line has at least one invoice line. It is false when the
            ' budget has no lines.
            Return Presupuesto.lstPresupuestoLinea.Exists(Function(x) x.lstFacturaLinea.Any())
        End Get
    End Property

    Public Sub FillByPresupuesto(ByVal presupuesto_id As Integer)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                ' The budget id is bound as a parameter rather than written into the SQL text.
                .CommandText &= "WHERE presupuesto_id = ?presupuesto_id"
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("?presupuesto_id", presupuesto_id)

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' Only the first matching row is loaded. If nothing matches, the instance keeps
                ' its current values.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Shared Function FillListByTramiteIds(ByVal tramiteIds As List(Of Integer)) As List(Of tramite_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tramite_linea)
            Dim tramiteIdsString As String = ""

            ' For ids {3, 7} this builds "3,7,", and the trailing comma is removed below, giving
            ' "3,7".
            For Each itemTramiteId As Integer In tramiteIds
                tramiteIdsString &= itemTramiteId & ","
            Next

            ' An empty id list skips the query and returns an empty list, so an empty "IN()" is
            ' never sent.
            If (tramiteIdsString.Length > 0) Then
                tramiteIdsString = tramiteIdsString.Remove(tramiteIdsString.Length - 1)
                With Comm
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                    .CommandText &= "WHERE tl.tramite_id IN(" & tramiteIdsString & ") "
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, lst)
                End With
            End If

            Return lst
        End Using
    End Function

End Class
