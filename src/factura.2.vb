' Shared query methods for the partial factura class, plus one instance loader. Each builds a
' MySQL SELECT over the factura table (alias f), with CAMPOS as the column list, and binds values
' as named parameters on one MySqlCommand. It points the command at the caller's connection and
' fills a DataTable through a MySqlDataAdapter. The rows then go to CargarLista with a fresh list,
' or to CargarFila with the current object. The connection is supplied and kept by the caller;
' each method disposes only its own command through Using. The SQL text and every parameter it
' names must be in place before Fill runs.
Imports MySql.Data.MySqlClient

Partial Public Class factura

    ''' <summary>
    ''' Returns invoices dated in either of two calendar months, those of anterior and actual,
    ''' narrowed by optional filters. A list that is Nothing or empty, an id of zero or less, a
    ''' Boolean? of Nothing, nro_cuotas of zero or less, and a vencimiento of Nothing each leave
    ''' their filter out. The result is a new list, empty when nothing matches.
    ''' </summary>
    Public Shared Function FillListByParametersMes(ByRef _Conexion As MySqlConnection, anterior As DateTime, actual As DateTime, lstTipo As List(Of String), lstTipo_factura As List(Of String), entidad_id As Integer, sucursal_id As Integer, pto_vta_id As Integer, anulado As Boolean?, marcado As Boolean?, conciliado As Boolean?, pagado As Boolean?, operadorNroCuotas As String, nro_cuotas As Integer, operadorVencimiento As String, vencimiento As DateTime?, lstIdsUsuarios As List(Of Integer)) As List(Of factura)
        Using comm As New MySqlCommand
            Dim lstResultados As New List(Of factura)
            ' Only month and year are kept, so day and time in anterior and actual play no part.
            ' If anterior is in month 1 and actual in month 3 of the same year, month 2 is not
            ' returned. If both fall in the same month, only that month is read.
            Dim anteriorMes As Integer = anterior.Month
            Dim anteriorAnio As Integer = anterior.Year
            Dim actualMes As Integer = actual.Month
            Dim actualAnio As Integer = actual.Year

            With comm
                .CommandText = "
SELECT " & CAMPOS & "
FROM factura f 
"
                ' Each side of the OR pairs a month with its own year. This stops month 4 of one
                ' year from matching month 4 of another year.
                .CommandText &= " WHERE ((month(f.fecha) = ?anteriorMes and year(f.fecha) = ?anteriorAnio)  or (month(f.fecha) = ?actualMes and year(f.fecha) = ?actualAnio))"

                .Parameters.AddWithValue("?anteriorMes", anteriorMes)
                .Parameters.AddWithValue("?anteriorAnio", anteriorAnio)
                .Parameters.AddWithValue("?actualMes", actualMes)
                .Parameters.AddWithValue("?actualAnio", actualAnio)

                'Si existen filtros por tipo se hace un where in
                If lstTipo IsNot Nothing AndAlso lstTipo.Count > 0 Then
                    ' Builds one placeholder per item, numbered from zero, and adds a parameter
                    ' with the same name for each. Two items give "?tipo0,?tipo1,", bound to the
                    ' first and second values.
                    Dim strTipo As String = ""
                    Dim iTipo As Integer = 0
                    For Each item In lstTipo
                        strTipo &= "?tipo" & iTipo & ","
                        .Parameters.AddWithValue("?tipo" & iTipo, item)
                        iTipo += 1
                    Next
                    ' Drops the trailing comma, so "?tipo0,?tipo1," becomes "?tipo0,?tipo1". The
                    ' Count > 0 guard above ensures the string is never empty here.
                    strTipo = strTipo.Remove(strTipo.Length - 1)
                    .CommandText &= "    AND f.tipo IN (" & strTipo & ") " & vbNewLine
                End If

                'Si existen filtros por tipos_factura se hace un where in
                If lstTipo_factura IsNot Nothing AndAlso lstTipo_factura.Count > 0 Then
                    ' Same placeholder scheme as the tipo filter, with names ?tipo_factura0,
                    ' ?tipo_factura1 and so on. The names differ from ?tipoN, so both lists can be
                    ' bound on the same command.
                    Dim strTipo_factura As String = ""
                    Dim iTipo_factura As Integer = 0
                    For Each item In lstTipo_factura
                        strTipo_factura &= "?tipo_factura" & iTipo_factura & ","
                        .Parameters.AddWithValue("?tipo_factura" & iTipo_factura, item)
                        iTipo_factura += 1
                    Next
                    strTipo_factura = strTipo_factura.Remove(strTipo_factura.Length - 1)
                    .CommandText &= "    AND f.tipo_factura IN (" & strTipo_factura & ") " & vbNewLine
                End If

                ' Zero or a negative id means no filter for entidad, sucursal and pto_vta alike.
                If entidad_id > 0 Then
                    .CommandText &= "     AND f.entidad_id = ?entidad_id " & vbNewLine
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If sucursal_id > 0 Then
                    .CommandText &= "     AND f.sucursal_id = ?sucursal_id " & vbNewLine
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                End If
                If pto_vta_id > 0 Then
                    .CommandText &= "     AND f.pto_vta_id = ?pto_vta_id " & vbNewLine
                    .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                End If
                ' True matches any positive anulado and False matches only NULL. A row whose
                ' anulado is 0 therefore matches neither choice.
                If anulado IsNot Nothing Then
                    .CommandText &= IIf(anulado.Value, "     AND f.anulado > 0", "     AND (f.anulado IS NULL) ") & vbNewLine
                End If
                ' For marcado, False accepts both 0 and NULL, while True needs exactly 1.
                If marcado IsNot Nothing Then
                    .CommandText &= IIf(marcado.Value, "     AND f.marcado = 1", "     AND (f.marcado = 0 OR ISNULL(f.marcado)) ") & vbNewLine
                End If
                ' Unlike marcado and pagado, False here matches only 0. Rows with a NULL
                ' conciliado are excluded by both choices.
                If conciliado IsNot Nothing Then
                    .CommandText &= IIf(conciliado.Value, "     AND f.conciliado = 1", "     AND (f.conciliado = 0) ") & vbNewLine
                End If
                If pagado IsNot Nothing Then
                    .CommandText &= IIf(pagado.Value, "     AND f.pagado = 1", "     AND (f.pagado = 0 OR ISNULL(f.pagado)) ") & vbNewLine
                End If
                ' User ids are joined straight into the SQL as integers, not bound as parameters.
                ' For example, 3, 8 gives "IN (3,8)".
                If lstIdsUsuarios IsNot Nothing AndAlso lstIdsUsuarios.Count > 0 Then
                    Dim strIdsUsuarios = String.Join(",", lstIdsUsuarios)
                    .CommandText &= " AND f.usuario_id IN (" & strIdsUsuarios & ")"
                End If
                ' The operator string only picks one of five fixed SQL fragments. Any other text,
                ' such as "<>" or Nothing, falls back to equality, and the count is always bound
                ' as ?nro_cuotas.
                If nro_cuotas > 0 Then
                    Select Case operadorNroCuotas
                        Case "<"
                            .CommandText &= "     AND f.nro_cuotas < ?nro_cuotas "
                        Case "<="
                            .CommandText &= "     AND f.nro_cuotas <= ?nro_cuotas "
                        Case "="
                            .CommandText &= "     AND f.nro_cuotas = ?nro_cuotas "
                        Case ">="
                            .CommandText &= "     AND f.nro_cuotas >= ?nro_cuotas "
                        Case ">"
                            .CommandText &= "     AND f.nro_cuotas > ?nro_cuotas "
                        Case Else
                            .CommandText &= "     AND f.nro_cuotas = ?nro_cuotas "
                    End Select
                    .Parameters.AddWithValue("?nro_cuotas", nro_cuotas)
                End If
                ' Both sides go through Date(), so only the calendar day is compared and the time
                ' of day is ignored. Unknown operators fall back to "=", as with nro_cuotas.
                If vencimiento.HasValue Then
                    Select Case operadorVencimiento
                        Case "<"
                            .CommandText &= "     AND Date(f.vencimiento) < Date(?vencimiento) "
                        Case "<="
                            .CommandText &= "     AND Date(f.vencimiento) <= Date(?vencimiento) "
                        Case "="
                            .CommandText &= "     AND Date(f.vencimiento) = Date(?vencimiento) "
                        Case ">="
                            .CommandText &= "     AND Date(f.vencimiento) >= Date(?vencimiento) "
                        Case ">"
                            .CommandText &= "     AND Date(f.vencimiento) > Date(?vencimiento) "
                        Case Else
                            .CommandText &= "     AND Date(f.vencimiento) = Date(?vencimiento) "
                    End Select
                    .Parameters.AddWithValue("?vencimiento", vencimiento)
                End If

                ' The adapter runs the command on this connection. A closed connection is opened
                ' and closed again by Fill, following standard DbDataAdapter behaviour.
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable

                da.Fill(dt)

                ' The filled table and the empty result list are handed to CargarLista. The list
                ' is returned as that call leaves it.
                Call CargarLista(dt, lstResultados)
            End With

            Return lstResultados
        End Using
    End Function
    ''' <summary>
    ''' Takes the same filters and rules as FillListByParametersMes, but over one continuous desde
    ''' to hasta range instead of two calendar months.
    ''' </summary>
    Public Shared Function FillListByParametersListaUsuarios(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, lstTipo As List(Of String), lstTipo_factura As List(Of String), entidad_id As Integer, sucursal_id As Integer, pto_vta_id As Integer, anulado As Boolean?, marcado As Boolean?, conciliado As Boolean?, pagado As Boolean?, operadorNroCuotas As String, nro_cuotas As Integer, operadorVencimiento As String, vencimiento As DateTime?, lstIdsUsuarios As List(Of Integer)) As List(Of factura)
        Using comm As New MySqlCommand
            Dim lstResultados As New List(Of factura)

            With comm
                ' The WHERE clause and every AND condition collect in filtro, which is added to
                ' the SELECT only after all filters are decided. Parameters bind by name, so
                ' adding them before the text is joined does no harm.
                Dim filtro As String
                .CommandText &= "SELECT " & CAMPOS & " FROM factura f " & vbNewLine
                ' BETWEEN includes both ends and compares full date-time values. If fecha carries
                ' a time, a hasta at midnight leaves out rows later that same day.
                filtro = " WHERE (f.fecha BETWEEN ?desde AND ?hasta) "
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)

                'Si existen filtros por tipo se hace un where in
                If lstTipo IsNot Nothing AndAlso lstTipo.Count > 0 Then
                    Dim strTipo As String = ""
                    Dim iTipo As Integer = 0
                    For Each item In lstTipo
                        strTipo &= "?tipo" & iTipo & ","
                        .Parameters.AddWithValue("?tipo" & iTipo, item)
                        iTipo += 1
                    Next
                    strTipo = strTipo.Remove(strTipo.Length - 1)
                    filtro &= "    AND f.tipo IN (" & strTipo & ") " & vbNewLine
                End If

                'Si existen filtros por tipos_factura se hace un where in
                If lstTipo_factura IsNot Nothing AndAlso lstTipo_factura.Count > 0 Then
                    Dim strTipo_factura As String = ""
                    Dim iTipo_factura As Integer = 0
                    For Each item In lstTipo_factura
                        strTipo_factura &= "?tipo_factura" & iTipo_factura & ","
                        .Parameters.AddWithValue("?tipo_factura" & iTipo_factura, item)
                        iTipo_factura += 1
                    Next
                    strTipo_factura = strTipo_factura.Remove(strTipo_factura.Length - 1)
                    filtro &= "    AND f.tipo_factura IN (" & strTipo_factura & ") " & vbNewLine
                End If

                If entidad_id > 0 Then
                    filtro &= "     AND f.entidad_id = ?entidad_id " & vbNewLine
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If sucursal_id > 0 Then
                    filtro &= "     AND f.sucursal_id = ?sucursal_id " & vbNewLine
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                End If
                If pto_vta_id > 0 Then
                    filtro &= "     AND f.pto_vta_id = ?pto_vta_id " & vbNewLine
                    .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                End If
                ' The anulado, marcado, conciliado and pagado choices match those in
                ' FillListByParametersMes, including NULL handling.
                If anulado IsNot Nothing Then
                    filtro &= IIf(anulado.Value, "     AND f.anulado > 0", "     AND (f.anulado IS NULL) ") & vbNewLine
                End If
                If marcado IsNot Nothing Then
                    filtro &= IIf(marcado.Value, "     AND f.marcado = 1", "     AND (f.marcado = 0 OR ISNULL(f.marcado)) ") & vbNewLine
                End If
                If conciliado IsNot Nothing Then
                    filtro &= IIf(conciliado.Value, "     AND f.conciliado = 1", "     AND (f.conciliado = 0) ") & vbNewLine
                End If
                If pagado IsNot Nothing Then
                    filtro &= IIf(pagado.Value, "     AND f.pagado = 1", "     AND (f.pagado = 0 OR ISNULL(f.pagado)) ") & vbNewLine
                End If
                If lstIdsUsuarios IsNot Nothing AndAlso lstIdsUsuarios.Count > 0 Then
                    Dim strIdsUsuarios = String.Join(",", lstIdsUsuarios)
                    filtro &= " AND f.usuario_id IN (" & strIdsUsuarios & ")"
                End If
                If nro_cuotas > 0 Then
                    Select Case operadorNroCuotas
                        Case "<"
                            filtro &= "     AND f.nro_cuotas < ?nro_cuotas "
                        Case "<="
                            filtro &= "     AND f.nro_cuotas <= ?nro_cuotas "
                        Case "="
                            filtro &= "     AND f.nro_cuotas = ?nro_cuotas "
                        Case ">="
                            filtro &= "     AND f.nro_cuotas >= ?nro_cuotas "
                        Case ">"
                            filtro &= "     AND f.nro_cuotas > ?nro_cuotas "
                        Case Else
                            filtro &= "     AND f.nro_cuotas = ?nro_cuotas "
                    End Select
                    .Parameters.AddWithValue("?nro_cuotas", nro_cuotas)
                End If
                If vencimiento.HasValue Then
                    Select Case operadorVencimiento
                        Case "<"
                            filtro &= "     AND Date(f.vencimiento) < Date(?vencimiento) "
                        Case "<="
                            filtro &= "     AND Date(f.vencimiento) <= Date(?vencimiento) "
                        Case "="
                            filtro &= "     AND Date(f.vencimiento) = Date(?vencimiento) "
                        Case ">="
                            filtro &= "     AND Date(f.vencimiento) >= Date(?vencimiento) "
                        Case ">"
                            filtro &= "     AND Date(f.vencimiento) > Date(?vencimiento) "
                        Case Else
                            filtro &= "     AND Date(f.vencimiento) = Date(?vencimiento) "
                    End Select
                    .Parameters.AddWithValue("?vencimiento", vencimiento)
                End If

                ' Joining happens here, once, so the WHERE always follows the FROM line, however
                ' many filters were added.
                .CommandText &= filtro
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable

                da.Fill(dt)

                Call CargarLista(dt, lstResultados)
            End With

            Return lstResultados
        End Using
    End Function

    ''' <summary>
    ''' Returns invoices with at least one line tied to any of the given promotion line ids, within
    ''' whole days from desde to hasta. Optional seller ids, branch ids and reconciliation state can
    ''' narrow the result.
    ''' </summary>
    Public Shared Function FillListByPromocionLineas(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, lstPromocionLineaIds As List(Of Integer), Optional ByVal lstVendedorIds As List(Of Integer) = Nothing, Optional ByVal lstSucIds As List(Of Integer) = Nothing, Optional ByVal conciliados As Boolean? = Nothing) As List(Of factura)
        Using comm As New MySqlCommand
            Dim lstResultados As New List(Of factura)

            ' lstPromocionLineaIds must not be Nothing, because Count is read directly. An empty
            ' list skips the query and returns an empty list.
            If lstPromocionLineaIds.Count > 0 Then
                With comm
                    ' Date() on fecha, together with .Date on both parameters, makes the range
                    ' cover whole days inclusive. A hasta of any time still includes every invoice
                    ' from that day.
                    .CommandText = "Select " & CAMPOS & "
 FROM factura f 
 JOIN factura_linea fl On fl.factura_id=f.id
 WHERE Date(f.fecha) BETWEEN ?desde And ?hasta And fl.promocion_linea_id In (" & String.Join(",", lstPromocionLineaIds) & ")"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                    ' Nothing or an empty list skips the seller filter; ids are inlined as integers.
                    If lstVendedorIds IsNot Nothing AndAlso lstVendedorIds.Count > 0 Then
                        .CommandText &= " And f.usuario_id In (" & String.Join(",", lstVendedorIds) & ")"
                    End If
                    If lstSucIds IsNot Nothing AndAlso lstSucIds.Count > 0 Then
                        .CommandText &= " And f.sucursal_id In (" & String.Join(",", lstSucIds) & ")"
                    End If
                    ' The nullable value is bound only when set. False then matches conciliado =
                    ' 0, and rows with a NULL conciliado match neither True nor False.
                    If conciliados.HasValue Then
                        .CommandText &= " And f.conciliado=?conciliados"
                        .Parameters.AddWithValue("?conciliados", conciliados)
                    End If
                    ' The join yields one row per matching line. An invoice with three qualifying
                    ' lines gives three rows, and grouping on f.id collapses them back to one
                    ' invoice.
                    .CommandText &= "
 GROUP BY f.id"

                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(comm)
                    Dim dt As New DataTable

                    da.Fill(dt)

                    Call CargarLista(dt, lstResultados)
                End With
            End If

            Return lstResultados
        End Using
    End Function


    ''' <summary>
    ''' Loads into the current instance the first invoice whose proceso_id matches. When no row
    ''' matches, the object's fields are left as they were.
    ''' </summary>
    Public Sub FillFacturaByProceso(ProcesoId As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            With comm
                ' LIMIT 1 has no ORDER BY. If several invoices share the process id, which one is
                ' loaded is not fixed.
                .CommandText = "Select " & CAMPOS & " FROM factura f" _
                & " WHERE f.proceso_id=?proceso_id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", ProcesoId)
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ' CargarFila receives the single row and Me, so this fills the existing object
                    ' instead of creating a new one.
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Returns invoices whose proceso_id is in the given list. ProcesoIDs must not be Nothing, and
    ''' an empty list returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura)
        Using comm As New MySqlCommand
            Dim strIDs As String
            Dim lstResultados As New List(Of factura)
            If ProcesoIDs.Count > 0 Then

                With comm
                    For Each id As Integer In ProcesoIDs
                        ' strIDs starts as Nothing. VB string concatenation treats that as empty,
                        ' so ids 5 and 9 build "5,9,", and the trailing comma is removed next.
                        strIDs &= id & ","
                    Next
                    strIDs = strIDs.Remove(strIDs.Length - 1)
                    .CommandText = "Select " & CAMPOS & "
 FROM factura f 
 WHERE proceso_id In (" & strIDs & ")"
                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(comm)
                    Dim dt As New DataTable

                    da.Fill(dt)

                    Call CargarLista(dt, lstResultados)
                End With
            End If
            Return lstResultados
        End Using
    End Function
    ''' <summary>
    ''' Builds the id list the same way as FillListByProcesoIds, but matches the ids against the
    ''' anulado column, not proceso_id.
    ''' </summary>
    Public Shared Function FillListByProcesoAnuladoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura)
        Using comm As New MySqlCommand
            Dim strIDs As String
            Dim lstResultados As New List(Of factura)
            If ProcesoIDs.Count > 0 Then

                With comm
                    For Each id As Integer In ProcesoIDs
                        strIDs &= id & ","
                    Next
                    strIDs = strIDs.Remove(strIDs.Length - 1)
                    ' The ids are inlined as integers and no parameters are bound, so the command
                    ' text is complete on its own.
                    .CommandText = "Select " & CAMPOS & " FROM factura f 
 WHERE anulado In (" & strIDs & ")"
                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(comm)
                    Dim dt As New DataTable

                    da.Fill(dt)

                    Call CargarLista(dt, lstResultados)
                End With
            End If
            Return lstResultados
        End Using
    End Function
    ''' <summary>
    ''' Returns VENTA invoices in the desde to hasta range that are not annulled and have
    ''' entrega_local = 0. They must also not be referenced by any hoja_ruta_comprobante row.
    ''' </summary>
    Public Shared Function FillListByNotHojaRuta(Desde As DateTime, Hasta As DateTime, ByRef _Conexion As MySqlConnection) As List(Of factura)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim lst = New List(Of factura)()

            ' entrega_local = 0 leaves out rows where the column is NULL. NOT EXISTS drops an
            ' invoice as soon as any route entry names it, whatever that entry's estado.
            cmd.CommandText = "Select " & CAMPOS & " FROM factura f 
 WHERE f.fecha BETWEEN ?desde AND ?hasta 
   AND f.tipo_factura = 'VENTA' AND f.anulado IS NULL AND f.entrega_local = 0 
   AND NOT EXISTS (SELECT 1 FROM hoja_ruta_comprobante hrc WHERE hrc.factura_id = f.id)"

            cmd.Connection = _Conexion

            With cmd
                .Parameters.AddWithValue("desde", Desde)
                .Parameters.AddWithValue("hasta", Hasta)

                Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                Dim dt As DataTable = New DataTable()
                da.Fill(dt)
                Call CargarLista(dt, lst)
            End With

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns invoices still waiting for delivery. They are not annulled, have entrega_local = 0,
    ''' and have at least one line on a non-annulled orden_entrega. They also either never appear on
    ''' a route or their latest route entry is 'NO ENTREGADO'. There is no date or type filter.
    ''' </summary>
    Public Shared Function FillListByPendienteHojaRuta(ByRef _Conexion As MySqlConnection) As List(Of factura)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim lst = New List(Of factura)()

            ' The inner MAX(id) keeps only the newest hoja_ruta_comprobante row per invoice, so
            ' the LEFT JOIN adds at most one row per invoice. If entries 10 ('NO ENTREGADO') and
            ' 14 (another estado) exist, entry 14 wins and the invoice is left out. EXISTS checks
            ' the delivery-order link without multiplying rows.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura f 
 LEFT JOIN ( 
    SELECT h.factura_id, h.estado 
    FROM hoja_ruta_comprobante h 
    JOIN (SELECT factura_id, MAX(id) AS max_id FROM hoja_ruta_comprobante WHERE factura_id IS NOT NULL GROUP BY factura_id) m 
      ON m.max_id = h.id 
 ) hrc ON hrc.factura_id = f.id 
 WHERE f.anulado IS NULL AND f.entrega_local = 0 
   AND (hrc.factura_id IS NULL OR hrc.estado = 'NO ENTREGADO') 
   AND EXISTS ( 
        SELECT 1 FROM factura_linea l 
        JOIN orden_entrega_linea oel ON oel.factura_linea_id = l.id 
        JOIN orden_entrega o ON o.id = oel.orden_entrega_id 
        WHERE l.factura_id = f.id AND o.anulada IS NULL 
   )"

            cmd.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
            Dim dt As DataTable = New DataTable()
            ' There are no parameters to bind, so the command is ready as soon as its connection
            ' is set.
            da.Fill(dt)
            Call CargarLista(dt, lst)
            Return lst
        End Using
    End Function


End Class
