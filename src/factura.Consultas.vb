' Builds and runs MySQL SELECT queries over the factura table and turns the rows they return into
' factura objects. Each shared function builds its SQL starting from CAMPOS and binds dates and
' flags as MySqlCommand parameters. It fills a DataTable through a MySqlDataAdapter and hands that
' table to CargarLista together with the list it returns; the instance Sub FillFacturaByProceso
' instead loads one row into the current object through CargarFila. Integer id lists are written
' straight into IN clauses as comma-joined text, and most functions that take such a list return
' an empty list without querying when the list is empty. Callers supply the connection, except
' that cantidadProductosMarcados and FillListComprasVencimiento also read the session singleton
' ClsVariablesSesion.Instancia.
Imports MySql.Data.MySqlClient
Partial Public Class factura




    ''' <summary>
    ''' Returns invoices whose fecha lies between desde and hasta, narrowed by each optional filter.
    ''' A filter is left out when its list is Nothing or empty, its id is zero or negative, its flag
    ''' is Nothing, nro_cuotas is zero or less, or vencimiento is Nothing. The WHERE text is
    ''' gathered in a separate string and appended to the SELECT only after every filter has been
    ''' decided.
    ''' </summary>
    Public Shared Function FillListByParametersListaUsuarios(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, desde As Date, hasta As Date, lstTipo As List(Of String), lstTipo_factura As List(Of String), entidad_id As Integer, sucursal_id As Integer, pto_vta_id As Integer, anulado As Boolean?, marcado As Boolean?, conciliado As Boolean?, pagado As Boolean?, operadorNroCuotas As String, nro_cuotas As Integer, operadorVencimiento As String, vencimiento As Date?, lstIdsUsuarios As List(Of Integer)) As List(Of factura)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            With cmd
                .CommandText += "SELECT " & CAMPOS & " FROM factura f " + vbCrLf
                ' The date range is the one condition always present, so every later filter can
                ' simply be appended starting with AND.
                Dim Where As String = " WHERE (f.fecha BETWEEN ?desde AND ?hasta) "
                cmd.Parameters.AddWithValue("?desde", desde)
                cmd.Parameters.AddWithValue("?hasta", hasta)
                If lstTipo IsNot Nothing AndAlso lstTipo.Count > 0 Then
                    Dim tipos As String = ""
                    Dim nTipo As Integer = 0
                    For Each t In lstTipo
                        ' Each string gets its own numbered placeholder so values are bound rather
                        ' than written into the SQL; for example {"X","Y"} gives "?tipo0,?tipo1,"
                        ' with ?tipo0="X" and ?tipo1="Y".
                        tipos += "?tipo" & nTipo & ","
                        .Parameters.AddWithValue("?tipo" & nTipo, t)
                        nTipo += 1
                    Next
                    ' Drops the trailing comma, turning "?tipo0,?tipo1," into "?tipo0,?tipo1"; the
                    ' Count > 0 guard means the string always has at least one placeholder here.
                    tipos = tipos.Remove(tipos.Length - 1)
                    Where += "    AND f.tipo IN (" & tipos & ") " + vbCrLf
                End If
                If lstTipo_factura IsNot Nothing AndAlso lstTipo_factura.Count > 0 Then
                    Dim tipo_facturas As String = ""
                    Dim nTipoFactura As Integer = 0
                    For Each tf In lstTipo_factura
                        ' Same numbered scheme with the prefix ?tipo_factura, so these names stay
                        ' distinct from the ?tipo placeholders added above.
                        tipo_facturas += "?tipo_factura" & nTipoFactura & ","
                        .Parameters.AddWithValue("?tipo_factura" & nTipoFactura, tf)
                        nTipoFactura += 1
                    Next
                    tipo_facturas = tipo_facturas.Remove(tipo_facturas.Length - 1)
                    Where += "    AND f.tipo_factura IN (" & tipo_facturas & ") " + vbCrLf
                End If
                ' A zero or negative id means no filter for entity, branch and point of sale
                ' alike.
                If entidad_id > 0 Then
                    Where += "     AND f.entidad_id = ?entidad_id " + vbCrLf
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If sucursal_id > 0 Then
                    Where += "     AND f.sucursal_id = ?sucursal_id " + vbCrLf
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                End If
                If pto_vta_id > 0 Then
                    Where += "     AND f.pto_vta_id = ?pto_vta_id " + vbCrLf
                    .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                End If
                ' True keeps rows whose anulado is greater than zero and False keeps rows where it
                ' is NULL, so a row with anulado = 0 matches neither choice.
                If anulado IsNot Nothing Then
                    Where &= IIf(anulado, "     AND f.anulado > 0", "     AND (f.anulado IS NULL) ") & vbCrLf
                End If
                ' For marcado and pagado, False accepts either 0 or NULL, whereas conciliado False
                ' below accepts only 0, so rows with NULL conciliado are dropped whichever value
                ' is given.
                If marcado IsNot Nothing Then
                    Where &= IIf(marcado, "     AND f.marcado = 1", "     AND (f.marcado = 0 OR ISNULL(f.marcado)) ") & vbCrLf
                End If
                If conciliado IsNot Nothing Then
                    Where &= IIf(conciliado, "     AND f.conciliado = 1", "     AND (f.conciliado = 0) ") & vbCrLf
                End If
                If pagado IsNot Nothing Then
                    Where &= IIf(pagado, "     AND f.pagado = 1", "     AND (f.pagado = 0 OR ISNULL(f.pagado)) ") & vbCrLf
                End If
                ' The ids are integers joined as decimal text, e.g. {3,7} becomes "IN (3,7)", so
                ' no parameters are added for this filter.
                If lstIdsUsuarios IsNot Nothing AndAlso lstIdsUsuarios.Count > 0 Then
                    Dim usuarios As String = String.Join(",", lstIdsUsuarios)
                    Where += " AND f.usuario_id IN (" & usuarios & ")"
                End If
                If nro_cuotas > 0 Then
                    ' operadorNroCuotas picks the comparison; any other text, including Nothing,
                    ' falls back to equality. Example: nro_cuotas 3 with ">=" adds "f.nro_cuotas
                    ' >= ?nro_cuotas" bound to 3.
                    Select Case operadorNroCuotas
                        Case "<"
                            Where += "     AND f.nro_cuotas < ?nro_cuotas "
                        Case "<="
                            Where += "     AND f.nro_cuotas <= ?nro_cuotas "
                        Case "="
                            Where += "     AND f.nro_cuotas = ?nro_cuotas "
                        Case ">="
                            Where += "     AND f.nro_cuotas >= ?nro_cuotas "
                        Case ">"
                            Where += "     AND f.nro_cuotas > ?nro_cuotas "
                        Case Else
                            Where += "     AND f.nro_cuotas = ?nro_cuotas "
                    End Select
                    ' Added once after the Select because every branch uses the same ?nro_cuotas
                    ' placeholder.
                    .Parameters.AddWithValue("?nro_cuotas", nro_cuotas)
                End If
                If vencimiento IsNot Nothing Then
                    ' Both sides are wrapped in Date(), so only the day counts; with "<=" and a
                    ' vencimiento of noon on a given day, invoices due late that same day still
                    ' match.
                    Select Case operadorVencimiento
                        Case "<"
                            Where += "     AND Date(f.vencimiento) < Date(?vencimiento) "
                        Case "<="
                            Where += "     AND Date(f.vencimiento) <= Date(?vencimiento) "
                        Case "="
                            Where += "     AND Date(f.vencimiento) = Date(?vencimiento) "
                        Case ">="
                            Where += "     AND Date(f.vencimiento) >= Date(?vencimiento) "
                        Case ">"
                            Where += "     AND Date(f.vencimiento) > Date(?vencimiento) "
                        Case Else
                            Where += "     AND Date(f.vencimiento) = Date(?vencimiento) "
                    End Select
                    .Parameters.AddWithValue("?vencimiento", vencimiento)
                End If
                ' The accumulated filters are appended only here, after the SELECT text; the
                ' connection is attached last.
                .CommandText += Where
                .Connection = _Conexion
            End With
            ' DataAdapter.Fill opens a closed connection for the fill and closes it again, and
            ' leaves an already open one open.
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' The rows are handed to CargarLista together with lst, which is then returned; with
            ' no matching rows lst stays empty.
            CargarLista(dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns invoices dated between desde and hasta that have at least one line tied to one of
    ''' the given promocion_linea ids. Seller ids (matched on usuario_id), branch ids and conciliado
    ''' state can narrow the result further. An empty promotion id list returns an empty list
    ''' without touching the database.
    ''' </summary>
    Public Shared Function FillListByPromocionLineas(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                          desde As Date, hasta As Date, lstPromocionLineaIds As List(Of Integer), Optional lstVendedorIds As List(Of Integer) = Nothing, Optional lstSucIds As List(Of Integer) = Nothing, Optional conciliados As Boolean? = Nothing) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            If lstPromocionLineaIds.Count > 0 Then
                With cmd
                    Dim posibles_id As String = String.Join(",", lstPromocionLineaIds)
                    ' Date(f.fecha) is compared against desde.Date and hasta.Date, so whole days
                    ' count and an invoice at 18:00 on the hasta day is included.
                    .CommandText = "Select " & CAMPOS & vbCrLf &
                                    " FROM factura f " + vbCrLf +
                                    " JOIN factura_linea fl On fl.factura_id=f.id" + vbCrLf +
                                    " WHERE Date(f.fecha) BETWEEN ?desde And ?hasta" +
                                    " And fl.promocion_linea_id In (" & posibles_id & ")"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                    If lstVendedorIds IsNot Nothing AndAlso lstVendedorIds.Count > 0 Then
                        Dim vendedores As String = String.Join(",", lstVendedorIds)
                        ' Seller and branch filters are added only for non-empty lists, as integer
                        ' text like the promotion ids.
                        .CommandText += " And f.usuario_id In (" & vendedores & ")"
                    End If
                    If lstSucIds IsNot Nothing AndAlso lstSucIds.Count > 0 Then
                        Dim sucursales As String = String.Join(",", lstSucIds)
                        .CommandText += " And f.sucursal_id In (" & sucursales & ")"
                    End If
                    If conciliados IsNot Nothing Then
                        ' Equality against a bound Boolean, so invoices whose conciliado is NULL
                        ' match neither True nor False.
                        .CommandText += " And f.conciliado=?conciliados"
                        .Parameters.AddWithValue("?conciliados", conciliados)
                    End If
                    ' The join to factura_linea yields one row per qualifying line, so GROUP BY
                    ' f.id collapses them; an invoice with two matching lines is returned once.
                    .CommandText += vbCrLf +
                                    " GROUP BY f.id"
                    .Connection = _Conexion
                End With

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End If
            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Loads into the current object the invoice whose proceso_id equals ProcesoId; when nothing
    ''' matches, the object is left as it was. LIMIT 1 has no ORDER BY, so when several invoices
    ''' share the process, the query does not fix which one is read.
    ''' </summary>
    Sub FillFacturaByProceso(ProcesoId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM factura f WHERE f.proceso_id=?proceso_id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", ProcesoId)
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            ' Only the first row is used, and CargarFila receives Me as the target.
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Returns invoices whose proceso_id is in ProcesoIDs; an empty list returns an empty list with
    ''' no query.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim procesoValores As String = ""
                    For Each procID In ProcesoIDs
                        ' Builds the IN text by appending each id and a comma, e.g. {10,11} gives
                        ' "10,11," and the Remove below trims it to "10,11".
                        procesoValores += procID & ","
                    Next
                    procesoValores = procesoValores.Remove(procesoValores.Length - 1)

                    .CommandText = "Select " & CAMPOS & vbCrLf &
                                    " FROM factura f " + vbCrLf +
                                    " WHERE proceso_id In (" & procesoValores & ")"
                    .Connection = _Conexion
                End With

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End If
            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Same list-to-IN construction as FillListByProcesoIds, but the given ids are matched against
    ''' the anulado column rather than proceso_id.
    ''' </summary>
    Public Shared Function FillListByProcesoAnuladoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim procesoValores As String = ""
                    For Each procID In ProcesoIDs
                        procesoValores += procID & ","
                    Next
                    procesoValores = procesoValores.Remove(procesoValores.Length - 1)

                    .CommandText = "Select " & CAMPOS & " FROM factura f " + vbCrLf +
                                    " WHERE anulado In (" & procesoValores & ")"
                    .Connection = _Conexion
                End With

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End If
            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Returns non-cancelled VENTA invoices in the date range with entrega_local = 0 that have no
    ''' hoja_ruta_comprobante row at all. NOT EXISTS excludes an invoice whenever any such row
    ''' exists, whatever its state.
    ''' </summary>
    Public Shared Function FillListByNotHojaRuta(Desde As Date, Hasta As Date, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM factura f " + vbCrLf +
                                " WHERE f.fecha BETWEEN ?desde AND ?hasta " + vbCrLf +
                                "   AND f.tipo_factura = 'VENTA' AND f.anulado IS NULL AND f.entrega_local = 0 " + vbCrLf +
                                "   AND NOT EXISTS (SELECT 1 FROM hoja_ruta_comprobante hrc WHERE hrc.factura_id = f.id)"
                .Connection = _Conexion
                .Parameters.AddWithValue("desde", Desde)
                .Parameters.AddWithValue("hasta", Hasta)
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns non-cancelled invoices with entrega_local = 0, with no date limit and no
    ''' tipo_factura filter. An invoice qualifies if its latest hoja_ruta_comprobante row is missing
    ''' or has estado 'NO ENTREGADO', and if at least one of its lines belongs to an orden_entrega
    ''' whose anulada is NULL.
    ''' </summary>
    Public Shared Function FillListByPendienteHojaRuta(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            With cmd
                ' The derived table keeps, per factura_id, only the row with the highest id as the
                ' latest one. For example, if an invoice has rows 5 ('NO ENTREGADO') and 9
                ' (another estado), only row 9 is compared and the invoice is excluded.
                .CommandText = "SELECT " & CAMPOS & " FROM factura f " + vbCrLf +
                                " LEFT JOIN ( " + vbCrLf +
                                "    SELECT h.factura_id, h.estado " + vbCrLf +
                                "    FROM hoja_ruta_comprobante h " + vbCrLf +
                                "    JOIN (SELECT factura_id, MAX(id) AS max_id FROM hoja_ruta_comprobante WHERE factura_id IS NOT NULL GROUP BY factura_id) m " + vbCrLf +
                                "      ON m.max_id = h.id " + vbCrLf +
                                " ) hrc ON hrc.factura_id = f.id " + vbCrLf +
                                " WHERE f.anulado IS NULL AND f.entrega_local = 0 " + vbCrLf +
                                "   AND (hrc.factura_id IS NULL OR hrc.estado = 'NO ENTREGADO') " + vbCrLf +
                                "   AND EXISTS ( " + vbCrLf +
                                "        SELECT 1 FROM factura_linea l " + vbCrLf +
                                "        JOIN orden_entrega_linea oel ON oel.factura_linea_id = l.id " + vbCrLf +
                                "        JOIN orden_entrega o ON o.id = oel.orden_entrega_id " + vbCrLf +
                                "        WHERE l.factura_id = f.id AND o.anulada IS NULL " + vbCrLf +
                                "   )"
                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns non-cancelled VENTA invoices in the date range that still have at least one
    ''' delivery-order line not fully collected.
    ''' </summary>
    Public Shared Function FillListByOEPendientes(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Desde As Date, Hasta As Date)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            With cmd
                ' The subquery keeps order lines whose cantidad exceeds the sum of delivered
                ' quantities, with a missing retiro counted as 0. For example, cantidad 10 with
                ' retiros 4 and 3 is pending (10 > 7), while retiros 4 and 6 are not (10 > 10 is
                ' false). The INNER JOIN on fl.id drops invoices with no such line, and GROUP BY
                ' f.id returns each remaining invoice once.
                .CommandText = "SELECT " & CAMPOS & " FROM factura f" + vbCrLf +
                                " LEFT JOIN factura_linea fl ON fl.factura_id = f.id " + vbCrLf +
                                " INNER JOIN " + vbCrLf +
                                "     (SELECT DISTINCT oel.* FROM orden_entrega_linea oel " + vbCrLf +
                                "     LEFT JOIN orden_entrega oe On oe.id = oel.orden_entrega_id " + vbCrLf +
                                "     LEFT JOIN orden_entrega_retiro_linea oerl ON oerl.orden_entrega_linea_id = oel.id " + vbCrLf +
                                "     WHERE ISNULL(oe.anulada) And ISNULL(oel.anulada) " + vbCrLf +
                                "     GROUP BY oel.id " + vbCrLf +
                                "     HAVING oel.cantidad > SUM(IFNULL(oerl.cantidad_entregada,0))) oel ON oel.factura_linea_id = fl.id " + vbCrLf +
                                " WHERE f.tipo_factura = ""VENTA"" AND f.anulado IS NULL " + vbCrLf +
                                " AND (f.fecha BETWEEN ?desde AND ?hasta)" + vbCrLf +
                                " GROUP BY f.id"
                .Connection = _Conexion
                .Parameters.AddWithValue("desde", Desde)
                .Parameters.AddWithValue("hasta", Hasta)
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns invoices in the date range that have at least one orden_entrega_linea with no linked
    ''' remito_linea. That covers a line with no retiro, or with a retiro whose remito_linea_id is
    ''' NULL or finds no remito_linea row.
    ''' </summary>
    Public Shared Function FillListByPendienteRemitoCliente(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Desde As Date, Hasta As Date) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            With cmd
                ' Inside the subquery, the alias f names a separate factura reference used only to
                ' collect ids; the date range applies to the outer f.
                .CommandText = "SELECT " & CAMPOS & " FROM factura f WHERE f.id IN" + vbCrLf +
                                "(SELECT f.id FROM orden_entrega_linea oel " + vbCrLf +
                                "LEFT JOIN orden_entrega_retiro_linea oerl ON oerl.orden_entrega_linea_id=oel.id" + vbCrLf +
                                "LEFT JOIN remito_linea rl ON rl.id=oerl.remito_linea_id" + vbCrLf +
                                "LEFT JOIN factura_linea fl ON fl.id=oel.factura_linea_id" + vbCrLf +
                                "LEFT JOIN factura f ON f.id = fl.factura_id" + vbCrLf +
                                "WHERE ISNULL(rl.id) GROUP BY f.id)" + vbCrLf +
                                "AND (f.fecha BETWEEN ?desde AND ?hasta)"
                .Connection = _Conexion
                .Parameters.AddWithValue("desde", Desde)
                .Parameters.AddWithValue("hasta", Hasta)
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' For each given cliente_sucursal_id, returns the most recent non-cancelled VENTA invoice
    ''' reached through its pedido lines, newest first. An empty list returns an empty list with no
    ''' query.
    ''' </summary>
    Public Shared Function getLastByClienteSucursalIds(ClienteSucursalIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            If ClienteSucursalIds.Count > 0 Then
                With cmd
                    Dim _list As String = ""
                    For Each cs As Integer In ClienteSucursalIds
                        _list += cs & ","
                    Next
                    _list = _list.Remove(_list.Length - 1)

                    ' The correlated subquery picks, per client branch, the invoice with the
                    ' latest fecha, and GROUP BY p.cliente_sucursal_id leaves one row per branch.
                    ' LIKE "VENTA" has no wildcards, so it matches like equality under the
                    ' column's collation.
                    .CommandText = vbCrLf &
                        "SELECT DISTINCT " & CAMPOS & vbCrLf &
                        "FROM factura f INNER JOIN factura_linea fl ON fl.factura_id = f.id " + vbCrLf +
                        "               INNER JOIN pedido_linea pl ON pl.factura_linea_id = fl.id " + vbCrLf +
                        "               INNER JOIN pedido p ON p.id = pl.pedido_id " + vbCrLf +
                        "WHERE p.cliente_sucursal_id IN (" & _list & ") " + vbCrLf +
                        "       AND f.tipo_factura LIKE ""VENTA"" AND f.anulado IS NULL " + vbCrLf +
                        "       AND f.id = (SELECT f1.id " + vbCrLf +
                        "                   FROM factura f1 INNER JOIN factura_linea fl1 ON fl1.factura_id = f1.id " + vbCrLf +
                        "                                  INNER JOIN pedido_linea pl1 ON pl1.factura_linea_id = fl1.id " + vbCrLf +
                        "                                  INNER JOIN pedido p1 ON p1.id = pl1.pedido_id " + vbCrLf +
                        "                   WHERE p1.cliente_sucursal_id = p.cliente_sucursal_id" + vbCrLf +
                        "                           AND f1.tipo_factura LIKE ""VENTA"" AND f1.anulado IS NULL " + vbCrLf +
                        "                   ORDER BY f1.fecha DESC " + vbCrLf +
                        "                   LIMIT 1)" + vbCrLf +
                        "GROUP BY p.cliente_sucursal_id " + vbCrLf +
                        "ORDER BY fecha DESC " + vbCrLf
                    .Connection = _Conexion

                End With

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' CargarLista is called only when rows came back; otherwise lst is returned empty.
                If dt.Rows.Count > 0 Then
                    CargarLista(dt, lst)
                End If
            End If

            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Returns the invoices whose id is in FacturaIDs, built as integer IN text; an empty list
    ''' returns an empty list with no query.
    ''' </summary>
    Public Shared Function FillListByIds(FacturaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            If FacturaIDs.Count > 0 Then
                With cmd
                    Dim procesoValores As String = ""
                    For Each procID In FacturaIDs
                        procesoValores += procID & ","
                    Next
                    procesoValores = procesoValores.Remove(procesoValores.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                                    " FROM factura f " + vbCrLf +
                                    " WHERE id IN (" & procesoValores & ")"
                    .Connection = _Conexion
                End With

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End If
            Return lst
        End Using

    End Function

    Public Shared Function FillListUltimaFacturaByEntidadIds(entidadIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            If entidadIds.Count > 0 Then
                With cmd
                    Dim ids As String = ""
                    For Each id As Integer In entidadIds
                        ids += id & ","
                    Next
                    ' Trims the trailing comma left by the loop. HAVING MAX(f.fecha) keeps a group
                    ' only when that value evaluates as true in MySQL, so a group whose fecha is
                    ' NULL is dropped.
                    ids = ids.Remove(ids.Length - 1)

                    ' The ids are matched against f.entidad_id, the correlated subquery keeps the most
                    ' recent non-cancelled invoice of each entity, and the rows are grouped by f.entidad_id.
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                                    "FROM factura f " + vbCrLf +
                                    "WHERE f.anulado IS NULL AND " + vbCrLf +
                                    "            f.entidad_id IN (" & ids & ")" + vbCrLf +
                                    "       AND f.id = (SELECT f1.id FROM factura f1 " + vbCrLf +
                                    "                   WHERE f1.entidad_id = f.entidad_id AND f1.anulado IS NULL " + vbCrLf +
                                    "                   ORDER BY f1.fecha DESC " + vbCrLf +
                                    "                   LIMIT 1)" + vbCrLf +
                                    "GROUP BY f.entidad_id " + vbCrLf +
                                    "HAVING MAX(f.fecha) " + vbCrLf
                    .Connection = _Conexion
                End With

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End If
            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Counts the producto_stk rows linked to any line of this invoice, using the object's own id.
    ''' It uses the session connection rather than a passed one, and ExecuteScalar needs that
    ''' connection already open. The COUNT result is converted implicitly to Integer on return.
    ''' </summary>
    Function cantidadProductosMarcados() As Integer
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT COUNT(*) AS cantidadProductosMarcados FROM producto_stk  ps " + vbCrLf +
                                "JOIN factura_linea fl ON fl.id=ps.factura_linea_id AND fl.factura_id=?id"
                .Parameters.AddWithValue("?id", id)
                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns the purchase invoices (COMPRA, NC COMPRA, ND COMPRA) of the session's current
    ''' sucursal that are due within desde..hasta by calendar day. They must not be cancelled and
    ''' must not appear in any orden_pago_linea, and the list is ordered by vencimiento, earliest
    ''' first.
    ''' </summary>
    Public Shared Function FillListComprasVencimiento(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, desde As Date, hasta As Date) As List(Of factura)
        ' Crea el Command
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of factura)
            With cmd
                .CommandText = "SELECT " & CAMPOS
                ' The subquery filters out NULL factura_id values because NOT IN against a list
                ' containing NULL never evaluates true, which would return no rows at all.
                .CommandText += " FROM factura f" + vbCrLf +
                                " WHERE f.sucursal_id = ?sucursal_id AND DATE(f.vencimiento) BETWEEN ?desde AND ?hasta" +
                                " AND f.tipo_factura IN ('COMPRA', 'NC COMPRA', 'ND COMPRA') AND f.anulado IS NULL AND f.id NOT IN " +
                                "(SELECT factura_id FROM orden_pago_linea WHERE NOT ISNULL(factura_id))"
                ' The branch comes from ClsVariablesSesion.Instancia.Sucursal, so results depend
                ' on the session's current branch, not on a parameter.
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)

                ' ORDER BY must be appended after the full WHERE text, which is why it is added
                ' only once the filters and parameters are in place.
                .CommandText += vbCrLf +
                                        "ORDER BY f.vencimiento "
                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)
            Return lst
        End Using

    End Function


End Class
