' Builds and runs filtered SELECT queries over the factura table and returns the matching rows as
' a List(Of factura). Each query starts from a date condition on f.fecha. It then appends one AND
' clause for each filter argument that is supplied, adding a named MySQL parameter for each value
' so that the SQL text and the parameter collection stay in step. FillListByParameters filters by
' an inclusive range of days, while FillListByParametersMes keeps rows from two specific calendar
' months. Both run the finished command on the caller's connection through a MySqlDataAdapter and
' pass the resulting DataTable to CargarLista.
Imports MySql.Data.MySqlClient
Imports modFunciones

Partial Public Class factura

    ''' <summary>
    ''' Integer ids of 0 or less, Nothing or empty lists, and Nothing booleans each mean "no
    ''' filter", so a call with only desde and hasta returns every row in that day range. usuario_id
    ''' and lstIdsUsuarios are independent: when both are given, a row must satisfy both conditions.
    ''' _Conexion is passed ByRef but is only read here.
    ''' </summary>
    Public Shared Function FillListByParameters( _
                    ByRef _Conexion As MySqlConnection, _
                    ByVal desde As DateTime, _
                    ByVal hasta As Date, _
                    lstTipo As List(Of String), _
                    lstTipo_factura As List(Of String), _
                    entidad_id As Integer, _
                    sucursal_id As Integer, _
                    usuario_id As Integer, _
                    pto_vta_id As Integer, _
                    anulado As Boolean?, _
                    marcado As Boolean?, _
                    conciliado As Boolean?, _
                    pagado As Boolean?, _
                    operadorNroCuotas As String, _
                    nro_cuotas As Integer,
                    operadorVencimiento As String, _
                    vencimiento As Date?,
                    lstIdsUsuarios As List(Of Integer)) As List(Of factura)
        ' The Using block disposes the command when the function returns, including on the Return
        ' inside it.
        Using olddatc As New MySqlCommand
            Dim returnList As New List(Of factura)

            ' The column list comes from CAMPOS. It is shared by both query builders, so
            ' CargarLista receives the same columns whichever method runs.
            olddatc.CommandText = _
            vbNewLine & _
            "SELECT " & CAMPOS & vbNewLine & _
            "FROM factura f " & vbNewLine
            ' DATE() on both sides drops the time of day and BETWEEN is inclusive at both ends. A
            ' desde at 15:00 on one day and a hasta at 08:00 nine days later therefore match all
            ' ten whole days.
            olddatc.CommandText +=
                " WHERE (DATE(f.fecha) BETWEEN DATE(?desde) AND DATE(?hasta)) "
            olddatc.Parameters.AddWithValue("?desde", desde)
            olddatc.Parameters.AddWithValue("?hasta", hasta)

            ' Each list element gets its own numbered placeholder rather than one parameter
            ' holding the whole list. For {"A","B","C"} the loop builds "?tipo0,?tipo1,?tipo2,"
            ' and binds three parameters.
            If Not lstTipo Is Nothing AndAlso lstTipo.Count > 0 Then
                Dim strTipos As String = ""
                Dim nroTipo As Integer = 0
                For Each each_tipo As String In lstTipo
                    strTipos += "?tipo" & nroTipo & ","
                    olddatc.Parameters.AddWithValue("?tipo" & nroTipo, each_tipo)
                    nroTipo += 1
                Next
                ' Removes the trailing comma left by the loop. The list is known to be non-empty
                ' here, so Length - 1 is never negative.
                strTipos = strTipos.Remove(strTipos.Length - 1)
                olddatc.CommandText +=
                "    AND f.tipo IN (" & strTipos & ") " & vbNewLine
            End If

            ' The prefix "?tipo_factura" keeps these parameter names distinct from the "?tipo"
            ' ones above, so both lists can be used in the same query.
            If Not lstTipo_factura Is Nothing AndAlso lstTipo_factura.Count > 0 Then
                Dim strTipos_factura As String = ""
                Dim nroTipo_factura As Integer = 0
                For Each each_tipo_factura As String In lstTipo_factura
                    strTipos_factura += "?tipo_factura" & nroTipo_factura & ","
                    olddatc.Parameters.AddWithValue("?tipo_factura" & nroTipo_factura, each_tipo_factura)
                    nroTipo_factura += 1
                Next
                strTipos_factura = strTipos_factura.Remove(strTipos_factura.Length - 1)
                olddatc.CommandText +=
                "    AND f.tipo_factura IN (" & strTipos_factura & ") " & vbNewLine
            End If

            ' Values of 0 or less skip the clause, so 0 can be passed as "any".
            If entidad_id > 0 Then
                olddatc.CommandText +=
                    "     AND f.entidad_id = ?entidad_id " & vbNewLine
                olddatc.Parameters.AddWithValue("?entidad_id", entidad_id)
            End If

            If sucursal_id > 0 Then
                olddatc.CommandText +=
                    "     AND f.sucursal_id = ?sucursal_id " & vbNewLine
                olddatc.Parameters.AddWithValue("?sucursal_id", sucursal_id)
            End If

            If usuario_id > 0 Then
                olddatc.CommandText +=
                   "     AND f.usuario_id = ?usuario_id " & vbNewLine
                olddatc.Parameters.AddWithValue("?usuario_id", usuario_id)
            End If

            If pto_vta_id > 0 Then
                olddatc.CommandText +=
                   "     AND f.pto_vta_id = ?pto_vta_id " & vbNewLine
                olddatc.Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
            End If

            ' The two branches are not complements. True keeps rows with anulado greater than 0,
            ' and False keeps only rows where anulado is NULL, so a row holding 0 matches neither.
            If anulado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(anulado,
                            "     AND f.anulado > 0",
                            "     AND (f.anulado IS NULL) ") & vbNewLine
            End If

            ' False treats NULL the same as 0, so unset rows count as not marked.
            If marcado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(marcado,
                            "     AND f.marcado = 1",
                            "     AND (f.marcado = 0 OR ISNULL(f.marcado)) ") & vbNewLine
            End If

            ' Unlike marcado and pagado, False here matches only an explicit 0, so rows with a
            ' NULL conciliado are left out of both the True and the False result.
            If conciliado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(conciliado,
                            "     AND f.conciliado = 1",
                            "     AND (f.conciliado = 0) ") & vbNewLine
            End If

            If pagado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(pagado,
                            "     AND f.pagado = 1",
                            "     AND (f.pagado = 0 OR ISNULL(f.pagado)) ") & vbNewLine
            End If

            ' The ids are integers, so String.Join yields plain digits (for example {3,7} becomes
            ' "3,7"). They are written into the SQL text directly instead of being bound as
            ' parameters.
            If Not lstIdsUsuarios Is Nothing AndAlso lstIdsUsuarios.Count > 0 Then
                Dim ids As String = String.Join(",", lstIdsUsuarios)
                olddatc.CommandText += " AND f.usuario_id IN (" & ids & ")"
            End If

            ' The operator is only consulted when nro_cuotas is positive, so a count of 0 can
            ' never be filtered on.
            If nro_cuotas > 0 Then
                Select Case operadorNroCuotas
                    Case "<"
                        olddatc.CommandText += "     AND f.nro_cuotas < ?nro_cuotas "
                    Case "<="
                        olddatc.CommandText += "     AND f.nro_cuotas <= ?nro_cuotas "
                    Case "="
                        olddatc.CommandText += "     AND f.nro_cuotas = ?nro_cuotas "
                    Case ">="
                        olddatc.CommandText += "     AND f.nro_cuotas >= ?nro_cuotas "
                    Case ">"
                        olddatc.CommandText += "     AND f.nro_cuotas > ?nro_cuotas "
                    ' Any other operator text, including Nothing or an empty string, falls back to
                    ' equality.
                    Case Else
                        olddatc.CommandText += "     AND f.nro_cuotas = ?nro_cuotas "
                End Select
                olddatc.Parameters.AddWithValue("?nro_cuotas", nro_cuotas)
            End If

            ' Both sides are cut to the date, so the comparison ignores the time held in
            ' vencimiento. Unrecognised operators again default to "=".
            If vencimiento IsNot Nothing Then
                Select Case operadorVencimiento
                    Case "<"
                        olddatc.CommandText += "     AND Date(f.vencimiento) < Date(?vencimiento) "
                    Case "<="
                        olddatc.CommandText += "     AND Date(f.vencimiento) <= Date(?vencimiento) "
                    Case "="
                        olddatc.CommandText += "     AND Date(f.vencimiento) = Date(?vencimiento) "
                    Case ">="
                        olddatc.CommandText += "     AND Date(f.vencimiento) >= Date(?vencimiento) "
                    Case ">"
                        olddatc.CommandText += "     AND Date(f.vencimiento) > Date(?vencimiento) "
                    Case Else
                        olddatc.CommandText += "     AND Date(f.vencimiento) = Date(?vencimiento) "
                End Select
                olddatc.Parameters.AddWithValue("?vencimiento", vencimiento)
            End If

            ' The connection is attached only after the text and parameters are complete. Fill
            ' opens a closed connection for the duration of the query and leaves an already open
            ' one open.
            olddatc.Connection = _Conexion
            Dim da As New MySqlDataAdapter(olddatc)
            Dim dtResultados As New DataTable
            ' Fill runs the query and loads every returned row into dtResultados. CargarLista then
            ' receives the table together with returnList, and returnList is what the caller gets
            ' back.
            da.Fill(dtResultados)
            CargarLista(dtResultados, returnList)
            Return returnList

        End Using
    End Function

    ''' <summary>
    ''' This overload has no user id list. It forwards every argument unchanged and passes Nothing
    ''' for lstIdsUsuarios, so no usuario_id IN clause is added.
    ''' </summary>
    Public Shared Function FillListByParametersMes( _
                    ByRef _Conexion As MySqlConnection, _
                    ByVal anterior As DateTime, _
                    ByVal actual As DateTime, _
                    lstTipo As List(Of String), _
                    lstTipo_factura As List(Of String), _
                    entidad_id As Integer, _
                    sucursal_id As Integer, _
                    pto_vta_id As Integer, _
                    anulado As Boolean?, _
                    marcado As Boolean?, _
                    conciliado As Boolean?, _
                    pagado As Boolean?, _
                    operadorNroCuotas As String, _
                    nro_cuotas As Integer,
                    operadorVencimiento As String, _
                    vencimiento As Date?) As List(Of factura)

        Return FillListByParametersMes(_Conexion, _
                                       anterior, _
                                       actual, _
                                       lstTipo, _
                                       lstTipo_factura, _
                                       entidad_id, _
                                       sucursal_id, _
                                       pto_vta_id, _
                                       anulado, _
                                       marcado, _
                                       conciliado, _
                                       pagado, _
                                       operadorNroCuotas, _
                                       nro_cuotas, _
                                       operadorVencimiento, _
                                       vencimiento, _
                                       Nothing)

    End Function

    ''' <summary>
    ''' Selects by month rather than by day range. Unlike FillListByParameters, it has no single
    ''' usuario_id argument, so users can only be restricted through lstIdsUsuarios.
    ''' </summary>
    Public Shared Function FillListByParametersMes( _
                    ByRef _Conexion As MySqlConnection, _
                    ByVal anterior As DateTime, _
                    ByVal actual As DateTime, _
                    lstTipo As List(Of String), _
                    lstTipo_factura As List(Of String), _
                    entidad_id As Integer, _
                    sucursal_id As Integer, _
                    pto_vta_id As Integer, _
                    anulado As Boolean?, _
                    marcado As Boolean?, _
                    conciliado As Boolean?, _
                    pagado As Boolean?, _
                    operadorNroCuotas As String, _
                    nro_cuotas As Integer,
                    operadorVencimiento As String, _
                    vencimiento As Date?,
                    lstIdsUsuarios As List(Of Integer)) As List(Of factura)
        Using olddatc As New MySqlCommand
            Dim returnList As New List(Of factura)

            ' Only the month and year of each argument are used. The day and time in anterior and
            ' actual have no effect on the result.
            Dim anteriorMes As Integer = anterior.Month
            Dim anteriorAnio As Integer = anterior.Year
            Dim actualMes As Integer = actual.Month
            Dim actualAnio As Integer = actual.Year


            olddatc.CommandText = _
            vbNewLine & _
            "SELECT " & CAMPOS & vbNewLine & _
            "FROM factura f " & vbNewLine
            ' Matches exactly two months and not the span between them. With anterior in January
            ' and actual in March of the same year, February rows are excluded. If both fall in
            ' the same month and year, the two halves coincide and only one month is returned. The
            ' year is compared too, so the same month in different years counts as two different
            ' months.
            olddatc.CommandText +=
                " WHERE ((month(f.fecha) = ?anteriorMes and year(f.fecha) = ?anteriorAnio)  or (month(f.fecha) = ?actualMes and year(f.fecha) = ?actualAnio))"
            olddatc.Parameters.AddWithValue("?anteriorMes", anteriorMes)
            olddatc.Parameters.AddWithValue("?anteriorAnio", anteriorAnio)
            olddatc.Parameters.AddWithValue("?actualMes", actualMes)
            olddatc.Parameters.AddWithValue("?actualAnio", actualAnio)

            ' Builds the numbered "?tipoN" placeholders exactly as in FillListByParameters, then
            ' trims the last comma.
            If Not lstTipo Is Nothing AndAlso lstTipo.Count > 0 Then
                Dim strTipos As String = ""
                Dim nroTipo As Integer = 0
                For Each each_tipo As String In lstTipo
                    strTipos += "?tipo" & nroTipo & ","
                    olddatc.Parameters.AddWithValue("?tipo" & nroTipo, each_tipo)
                    nroTipo += 1
                Next
                strTipos = strTipos.Remove(strTipos.Length - 1)
                olddatc.CommandText +=
                "    AND f.tipo IN (" & strTipos & ") " & vbNewLine
            End If

            ' Uses the separate "?tipo_factura" prefix so its names cannot collide with the tipo
            ' parameters.
            If Not lstTipo_factura Is Nothing AndAlso lstTipo_factura.Count > 0 Then
                Dim strTipos_factura As String = ""
                Dim nroTipo_factura As Integer = 0
                For Each each_tipo_factura As String In lstTipo_factura
                    strTipos_factura += "?tipo_factura" & nroTipo_factura & ","
                    olddatc.Parameters.AddWithValue("?tipo_factura" & nroTipo_factura, each_tipo_factura)
                    nroTipo_factura += 1
                Next
                strTipos_factura = strTipos_factura.Remove(strTipos_factura.Length - 1)
                olddatc.CommandText +=
                "    AND f.tipo_factura IN (" & strTipos_factura & ") " & vbNewLine
            End If

            ' The id filters apply only to positive values, as in FillListByParameters.
            If entidad_id > 0 Then
                olddatc.CommandText +=
                    "     AND f.entidad_id = ?entidad_id " & vbNewLine
                olddatc.Parameters.AddWithValue("?entidad_id", entidad_id)
            End If

            If sucursal_id > 0 Then
                olddatc.CommandText +=
                    "     AND f.sucursal_id = ?sucursal_id " & vbNewLine
                olddatc.Parameters.AddWithValue("?sucursal_id", sucursal_id)
            End If

            If pto_vta_id > 0 Then
                olddatc.CommandText +=
                    "     AND f.pto_vta_id = ?pto_vta_id " & vbNewLine
                olddatc.Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
            End If

            ' Uses the same asymmetric anulado test: greater than 0 for True and IS NULL for
            ' False.
            If anulado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(anulado,
                            "     AND f.anulado > 0",
                            "     AND (f.anulado IS NULL) ") & vbNewLine
            End If

            If marcado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(marcado,
                            "     AND f.marcado = 1",
                            "     AND (f.marcado = 0 OR ISNULL(f.marcado)) ") & vbNewLine
            End If

            ' As above, False matches only 0 and leaves out NULL conciliado rows.
            If conciliado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(conciliado,
                            "     AND f.conciliado = 1",
                            "     AND (f.conciliado = 0) ") & vbNewLine
            End If

            If pagado IsNot Nothing Then
                olddatc.CommandText += _
                        IIf(pagado,
                            "     AND f.pagado = 1",
                            "     AND (f.pagado = 0 OR ISNULL(f.pagado)) ") & vbNewLine
            End If

            ' This is the only user restriction in this method. The integer ids are joined
            ' straight into the IN list.
            If Not lstIdsUsuarios Is Nothing AndAlso lstIdsUsuarios.Count > 0 Then
                Dim ids As String = String.Join(",", lstIdsUsuarios)
                olddatc.CommandText += " AND f.usuario_id IN (" & ids & ")"
            End If

            ' Ignored unless nro_cuotas is positive. An unknown operator compares with "=".
            If nro_cuotas > 0 Then
                Select Case operadorNroCuotas
                    Case "<"
                        olddatc.CommandText += "     AND f.nro_cuotas < ?nro_cuotas "
                    Case "<="
                        olddatc.CommandText += "     AND f.nro_cuotas <= ?nro_cuotas "
                    Case "="
                        olddatc.CommandText += "     AND f.nro_cuotas = ?nro_cuotas "
                    Case ">="
                        olddatc.CommandText += "     AND f.nro_cuotas >= ?nro_cuotas "
                    Case ">"
                        olddatc.CommandText += "     AND f.nro_cuotas > ?nro_cuotas "
                    Case Else
                        olddatc.CommandText += "     AND f.nro_cuotas = ?nro_cuotas "
                End Select
                olddatc.Parameters.AddWithValue("?nro_cuotas", nro_cuotas)
            End If

            ' Compares dates only, with "=" as the default for an unknown operator.
            If vencimiento IsNot Nothing Then
                Select Case operadorVencimiento
                    Case "<"
                        olddatc.CommandText += "     AND Date(f.vencimiento) < Date(?vencimiento) "
                    Case "<="
                        olddatc.CommandText += "     AND Date(f.vencimiento) <= Date(?vencimiento) "
                    Case "="
                        olddatc.CommandText += "     AND Date(f.vencimiento) = Date(?vencimiento) "
                    Case ">="
                        olddatc.CommandText += "     AND Date(f.vencimiento) >= Date(?vencimiento) "
                    Case ">"
                        olddatc.CommandText += "     AND Date(f.vencimiento) > Date(?vencimiento) "
                    Case Else
                        olddatc.CommandText += "     AND Date(f.vencimiento) = Date(?vencimiento) "
                End Select
                olddatc.Parameters.AddWithValue("?vencimiento", vencimiento)
            End If

            ' The command is executed on the caller's connection, and the table is loaded and
            ' converted exactly as in FillListByParameters.
            olddatc.Connection = _Conexion
            Dim da As New MySqlDataAdapter(olddatc)
            Dim dtResultados As New DataTable
            da.Fill(dtResultados)
            CargarLista(dtResultados, returnList)
            Return returnList

        End Using
    End Function

End Class
