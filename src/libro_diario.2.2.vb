' Reads and writes the libro_diario journal table. The query functions build a MySQL SELECT from
' the CAMPOS column list, fill a DataTable and turn each row into a libro_diario object through
' CargarLista or CargarListaGestion. For grouped balances they first rewrite l.debe and l.haber
' into SUMs. AsientoContableTodo checks an entry, may add a rounding line, and writes the lines
' only once DiferenciaDebeHaber reports zero. Several methods read session state from
' ClsVariablesSesion (current branch, company, date, connection), so that session must be set
' before they run.
Imports modFunciones
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient
Imports MySql.Data

Partial Public Class libro_diario
#Region "Funciones de Cargas Proceso"

#End Region
#Region "Generacion de asientos facturar a medio año"
    ''' <summary>
    ''' Returns one summed row per entity per calendar month of vencimiento, for accounts whose
    ''' madre_id is 11410100 and entities in the given locality. The desde and hasta bounds are
    ''' inclusive on vencimiento.
    ''' </summary>
    Public Shared Function FillListDevengamientosAFacturar(ByRef _Conexion As MySqlClient.MySqlConnection, desde As Date, hasta As Date, LocalidadID As Integer) As List(Of libro_diario)
        Using Cmd As New MySqlClient.MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With Cmd
                ' CAMPOS is copied and only the debe and haber columns are wrapped in SUM, so the
                ' other selected columns keep their names and aliases for the row mapping.
                Dim camposAgrupados As String = CAMPOS ' mas adelante modifico el query y pongo como aliases los campos agrupados
                camposAgrupados = camposAgrupados.Replace("l.debe", "SUM(l.debe) as debe")
                camposAgrupados = camposAgrupados.Replace("l.haber", "SUM(l.haber) as haber")
                .CommandText = "SELECT " & camposAgrupados & " FROM libro_diario l
 JOIN cuenta c ON l.cuenta_id=c.id
 JOIN entidad e ON e.id=l.entidad_id
 WHERE (vencimiento BETWEEN ?desde AND ?hasta) AND madre_id=11410100 AND e.localidad_id=?localidad_id
 GROUP BY YEAR(vencimiento),month(vencimiento),l.entidad_id
"
                .Parameters.AddWithValue("?localidad_id", LocalidadID)
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Rows are mapped through CargarListaGestion rather than CargarLista.
            CargarListaGestion(Dt, Lista)

            Return Lista
        End Using
    End Function
#End Region
#Region "Revertices asientos de pagos y cobros"

    ''' <summary>
    ''' Searches for the journal line of the given entity, account and voucher that was recorded by
    ''' a process of the given category within the date range. LIMIT 1 means the list holds at most
    ''' one element, and it is empty when nothing matches. cuentaId is passed ByRef but is only
    ''' read.
    ''' </summary>
    Public Shared Function GetAsientoPagoParaProcesoRevercion(ByRef _Conexion As MySqlClient.MySqlConnection, entidad_id As Integer, procesoCatId As Integer, ByRef cuentaId As Integer, comprobante As String, desde As Date, hasta As Date) As List(Of libro_diario)
        Using Cmd As New MySqlClient.MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l 
 JOIN proceso p on p.id=l.proceso_id 
                       WHERE l.entidad_id=?entidad_id and p.proceso_cat_id=?proceso_cat_id and l.cuenta_id=?cuenta_id AND l.comprobante=?comprobante
                       AND p.fechahora BETWEEN ?desde AND ?hasta LIMIT 1
"
                .Parameters.AddWithValue("?cuenta_id", cuentaId)
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Parameters.AddWithValue("?comprobante", comprobante)
                ' Both range ends go through the FuncUtiles helpers before binding, and the range
                ' is then applied to the process timestamp p.fechahora, not to vencimiento.
                .Parameters.AddWithValue("?desde", FuncUtiles.FechaHoraDesdeInicio(desde))
                .Parameters.AddWithValue("?hasta", FuncUtiles.FechaHoraHastaFin(hasta))
                .Parameters.AddWithValue("?proceso_cat_id", procesoCatId)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Appends one libro_diario per row, filled by CargarFila, to the list the caller passes in.
    ''' Existing items stay in place, and an empty table adds nothing.
    ''' </summary>
    Protected Shared Sub CargarListaGestion(ByRef Dt As DataTable, ByRef Lista As List(Of libro_diario))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim c As New libro_diario
                CargarFila(Fila, c)
                Lista.Add(c)
            Next
        End If
    End Sub
#End Region

#Region "Obtener Vencimiento más cercano"
    ''' <summary>
    ''' Looks for lines of the entity whose vencimiento falls in the same month as Vto, limited to
    ''' process categories 3 and 8. It returns the last row read, or Nothing when none match. It
    ''' uses the session connection instead of taking one as a parameter.
    ''' </summary>
    Public Shared Function FillListByEntidadVto(entidadId As Integer, Vto As Date) As libro_diario
        Using Cmd As New MySqlClient.MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & "
 FROM libro_diario l
 JOIN proceso p on p.id = l.proceso_id 
 WHERE l.entidad_id=?entidadId AND vencimiento BETWEEN ?vencimiento1 AND ?vencimiento2  AND p.proceso_cat_id IN (3,8)"
                .Parameters.AddWithValue("?entidadId", entidadId)
                .Parameters.AddWithValue("?vencimiento1", DateSerial(Vto.Year, Vto.Month, 1))
                ' Day 0 of the following month resolves to the last day of Vto's month. For Vto =
                ' 15 Feb 2024 this gives 29 Feb 2024, and for December, month 13 rolls into the
                ' next year so the result is 31 Dec.
                .Parameters.AddWithValue("?vencimiento2", DateSerial(Vto.Year, Vto.Month + 1, 0))
                .Connection = ClsVariablesSesion.Instancia.getConn
            End With
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            If Lista.Count > 0 Then
                Return Lista.Last
            Else
                Return Nothing
            End If
        End Using
    End Function
#End Region

    ''' <summary>
    ''' With asentarTodo False, only lines that carry a debe or haber amount are inserted, and zero
    ''' lines are dropped.
    ''' </summary>
    Public Shared Sub AsientoContable(Lst As List(Of libro_diario), _Conn As MySqlConnection, _Trn As MySqlTransaction)
        AsientoContableTodo(Lst, False, False, _Conn, _Trn)
    End Sub
    ''' <summary>
    ''' With asentarTodo True, zero-amount lines that have an account are inserted too.
    ''' hacerInsertUpdate stays False, so each line goes through Insert.
    ''' </summary>
    Public Shared Sub AsientoContableTodo(Lst As List(Of libro_diario), _Conn As MySqlConnection, _Trn As MySqlTransaction)
        AsientoContableTodo(Lst, True, False, _Conn, _Trn)
    End Sub
    ''' <summary>
    ''' Checks and then writes an accounting entry inside the caller's transaction. The entry is
    ''' rejected if any line uses a non-imputable account, or if a line has an amount but no
    ''' account. A small imbalance within the tolerance parameter gets an adjustment line; any other
    ''' imbalance throws before anything is written.
    ''' </summary>
    Public Shared Sub AsientoContableTodo(Lst As List(Of libro_diario), asentarTodo As Boolean, hacerInsertUpdate As Boolean, _Conn As MySqlConnection, _Trn As MySqlTransaction)
        ' Only the first non-imputable account found is named in the message.
        If Lst.Where(Function(l) l.Cuenta.imputable = "N").Count > 0 Then
            Dim Cta As cuenta = Lst.Where(Function(l) l.Cuenta.imputable = "N").First.Cuenta
            Throw New Exception("ATENCIÓN: Se esta intentando registrar en una cuenta NO IMPUTABLE: " & Cta.descripcion)
        Else
            ' A line with cuenta_id 0 is allowed only when its v_Importe is zero.
            Dim libSinCuenta As libro_diario = Lst.Find(Function(l) l.cuenta_id = 0 And l.v_Importe <> 0)
            If libSinCuenta IsNot Nothing Then Throw New Exception("ATENCIÓN: Se esta intentando registrar una línea sin cuenta contable: " & Math.Round(libSinCuenta.v_Importe, 2, MidpointRounding.AwayFromZero) & libSinCuenta.cuota_cuotas)
            Dim dif As Decimal = DiferenciaDebeHaber(Lst)
            ' GetValor returns the stored tolerance, with "0.99" as the default.
            Dim margenTolerancia As String = parametro.GetValor("TOLERANCIA AJUSTE CONTABLE", "0.99", "Margen de tolerancia aceptada como diferencia en un asiento contable. Se registrará una ajuste por el valor.", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            ' The dot is swapped for a comma before CDec. Example: with a tolerance of 0.99, a
            ' difference of 0.50 gets an adjustment line, while a difference of 1.20 skips this
            ' block and reaches the throw below.
            If dif <> 0 AndAlso IsNumeric(margenTolerancia) AndAlso Math.Abs(dif) <= CDec(margenTolerancia.Replace(".", ",")) Then
                Dim ict As String = parametro.GetValor("cuenta_ajuste_redondeo", "", "Cuenta para ajustes por redondeo en diferencias menores a 0.03", ClsEnumerados.Acceso.ALTO)
                If Not IsNumeric(ict) Then Throw New Exception("No se puede convertir a número el parámetro: cuenta_ajuste_redondeo")
                ' The adjustment account must be a numeric id that exists in the cached Cuentas
                ' list; otherwise the entry is rejected.
                Dim c As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(cu) cu.id = ict)
                If c Is Nothing Then Throw New Exception("No se encontró la cuenta del parámetro: 'cuenta_ajuste_redondeo'")
                Dim l As New libro_diario
                With l
                    .cuenta_id = ict
                    .vencimiento = ClsVariablesSesion.Instancia.FechaHoy
                    .entidad_id = ClsVariablesSesion.Instancia.Sucursal.entidad_id
                    ' The adjustment line borrows its process, currency, conciliado and reg_real
                    ' values from the first line and its voucher from the last line. Its date,
                    ' entity and branch come from the session.
                    .proceso_id = Lst.First.proceso_id
                    .comprobante = Lst.Last.comprobante
                    .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                    .moneda_id = Lst.First.moneda_id
                    .conciliado = Lst.First.conciliado
                    .reg_real = Lst.First.reg_real
                    ' A positive difference means debe exceeds haber, so the adjustment goes on
                    ' the haber side. Example: debe 100.00 and haber 99.50 give dif 0.50, so a
                    ' haber of 0.50 is added; a dif of -0.50 would add a debe of 0.50.
                    If dif > 0 Then
                        .haber = dif
                    Else
                        .debe = dif * -1
                    End If
                End With
                Lst.Add(l)
            End If

            'el asiento está bien
            If DiferenciaDebeHaber(Lst) = 0 Then
                For Each Lin As libro_diario In Lst
                    ' VB gives And higher precedence than OrElse, so a line is written either when
                    ' asentarTodo is set and it has an account, or whenever its debe or haber is
                    ' nonzero.
                    If asentarTodo And Lin.cuenta_id > 0 OrElse Lin.debe <> 0 Or Lin.haber <> 0 Then
                        If hacerInsertUpdate Then
                            Lin.InsertUpdate(_Conn, _Trn)
                        Else
                            Lin.Insert(_Conn, _Trn)
                        End If
                    End If

                Next
            Else
                ' The reported difference is the one computed before any adjustment line was
                ' added.
                Throw New Exception("Existe un error en el asiento contable." & vbNewLine & "Diferencia: " & Math.Round(dif, 2, MidpointRounding.AwayFromZero))
            End If

        End If
    End Sub
    ''' <summary>
    ''' Each column total is rounded to cents (midpoint away from zero) before subtracting. Example:
    ''' debe totals 10.005 and haber totals 10.00 give 10.01 - 10.00 = 0.01. A positive result means
    ''' debe exceeds haber.
    ''' </summary>
    Public Shared Function DiferenciaDebeHaber(lstLD As List(Of libro_diario)) As Decimal
        Dim sumDebe As Decimal = lstLD.Sum(Function(l1) l1.debe)
        Dim sumHaber As Decimal = lstLD.Sum(Function(l1) l1.haber)

        Return Math.Round(sumDebe, 2, MidpointRounding.AwayFromZero) - Math.Round(sumHaber, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Writes one line per journal row: currency symbol and id, then debe and haber rounded to
    ''' cents and passed to CerosAIzq with width 16 and a space filler, then the account
    ''' description, with fields separated by " ; ". The file goes to the desktop under
    ''' "libro_diario" plus a random number.
    ''' </summary>
    Public Shared Sub ExportarATxt(lst As List(Of libro_diario))
        Dim separador As String = vbCrLf
        Dim ldsText As String = String.Join(separador, lst.Select(Function(x) $"{x.Moneda.simbolo} ({x.moneda_id}) ; {CerosAIzq(Math.Round(x.debe, 2, MidpointRounding.AwayFromZero), 16, " ", True)} ; {CerosAIzq(Math.Round(x.haber, 2, MidpointRounding.AwayFromZero), 16, " ", True)} ; {x.Cuenta.v_IdDescripcion}"))
        Dim r As New Random
        CrearArchivoTxt(False, "", My.Computer.FileSystem.SpecialDirectories.Desktop, ldsText, "libro_diario" & r.Next, ".txt", Nothing, False)
    End Sub

    ''' <summary>
    ''' Returns the cash balance of the current branch, one row per account, covering accounts that
    ''' are, or hang from, the ledger accounts of client payment methods of type EFECTIVO or METAL.
    ''' Only real records count, and only in the account's currency or its base currency. Accounts
    ''' whose debe minus haber is zero are left out.
    ''' </summary>
    Public Shared Function FillListSaldosEfectivo(ByRef _Conexion As MySqlClient.MySqlConnection, Optional desde As Date = Nothing, Optional caja_id As Integer? = Nothing) As List(Of libro_diario)
        Using Cmd As New MySqlClient.MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With Cmd
                Dim camposAgrupados As String = CAMPOS ' mas adelante modifico el query y pongo como aliases los campos agrupados
                camposAgrupados = camposAgrupados.Replace("l.debe", "sum(debe) as debe")
                camposAgrupados = camposAgrupados.Replace("l.haber", "sum(haber) as haber")
                ' The account ids are joined into a comma list and placed straight into both IN
                ' clauses.
                Dim lstIdsCta As String = String.Join(",", ClsEnumerados.Instancia.Formas_Pago.Where(Function(f) f.aplicable.Contains("CLIENTE") And {"EFECTIVO", "METAL"}.Contains(f.tipo)).Select(Function(f) f.cuenta_id).ToList)
                .CommandText = "SELECT " & camposAgrupados & " FROM libro_diario as l 
 JOIN cuenta c on l.cuenta_id=c.id
 JOIN moneda m on l.moneda_id=m.id
 JOIN proceso p on l.proceso_id=p.id
 LEFT JOIN caja_operacion co ON co.id=p.caja_operacion_id
 WHERE l.reg_real AND (madre_id IN (" & lstIdsCta & ") OR  c.id IN (" & lstIdsCta & "))  AND l.sucursal_id=?sucursal_id AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) 
"
                ' An omitted desde is Nothing, which is Date.MinValue, so by default no date
                ' filter applies.
                If desde <> Nothing Then
                    .CommandText &= " AND DATE(p.fechahora) >= ?desde"
                    .Parameters.AddWithValue("?desde", desde)
                End If
                ' Nothing applies no cash-register filter. A value of 0 keeps only processes
                ' without a cash operation, and any other value keeps operations of that register.
                If caja_id IsNot Nothing Then
                    If caja_id <> 0 Then
                        .CommandText &= " AND co.caja_id = ?caja_id
"
                        .Parameters.AddWithValue("?caja_id", caja_id)
                    Else
                        .CommandText &= " AND ISNULL(p.caja_operacion_id)
"
                    End If
                End If
                .CommandText &= " GROUP BY cuenta_id 
"
                .CommandText &= " HAVING (debe-haber) <> 0
"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns open client current-account balances for clients in categories whose padre_id is in
    ''' the given list. Rows are grouped by due date, entity and company, and only groups with a
    ''' nonzero balance are kept. An empty list returns an empty result without querying.
    ''' </summary>
    Public Shared Function FillListDeudasCtaCte(ByRef _Conexion As MySqlClient.MySqlConnection, lstCuentMayor As List(Of Integer)) As List(Of libro_diario)
        Using Cmd As New MySqlClient.MySqlCommand
            Dim Lista As New List(Of libro_diario)
            If lstCuentMayor.Count = 0 Then Return Lista
            With Cmd
                Dim camposAgrupados As String = CAMPOS ' mas adelante modifico el query y pongo como aliases los campos agrupados
                camposAgrupados = camposAgrupados.Replace("l.debe", "sum(debe) as debe")
                camposAgrupados = camposAgrupados.Replace("l.haber", "sum(haber) as haber")
                Dim strCuentMayor As String = String.Join(",", lstCuentMayor)
                .CommandText = "SELECT " & camposAgrupados & " FROM libro_diario as l 
 JOIN moneda m ON l.moneda_id = m.id
 JOIN sucursal s ON s.id = l.sucursal_id
 JOIN cuenta cu ON l.cuenta_id = cu.id
 JOIN cliente c ON l.entidad_id = c.entidad_id
 JOIN cliente_cliente_cat ccc ON ccc.entidad_id = c.entidad_id
 JOIN cliente_categoria cc ON cc.id = ccc.cliente_categoria_id
 LEFT JOIN usuario u ON u.entidad_id = c.usuario_id
 WHERE cc.padre_id IN (" & strCuentMayor & ")
"
                ' An account qualifies when it, or its madre account, is the madre of an account
                ' used by a client CTA CTE payment method. Entity 10000 is excluded.
                .CommandText &= " AND (cu.madre_id IN (SELECT madre_id FROM forma_pago fp JOIN cuenta cu ON cu.id = fp.cuenta_id
 WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE')
 OR cu.id IN (SELECT madre_id FROM forma_pago fp JOIN cuenta cu ON cu.id = fp.cuenta_id
 WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE'))
 AND (l.moneda_id = cu.moneda_id OR m.moneda_base_id = cu.moneda_id) AND l.entidad_id <> 10000
 GROUP BY l.vencimiento, l.entidad_id, s.empresa_id 
"
                .CommandText &= " HAVING debe -haber <> 0"
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns per-account balances of real records in the account's own currency, limited to lines
    ''' that have a non-null banco_conciliado mark. Accounts must belong to bank accounts of the
    ''' session company that are not retired, meaning baja is null or later than now.
    ''' </summary>
    Public Shared Function FillListSaldosConciliadoBancos(ByRef _Conexion As MySqlClient.MySqlConnection, Optional desde As Date = Nothing) As List(Of libro_diario)
        Using Cmd As New MySqlClient.MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With Cmd
                Dim camposAgrupados As String = CAMPOS ' mas adelante modifico el query y pongo como aliases los campos agrupados
                camposAgrupados = camposAgrupados.Replace("l.debe", "sum(debe) as debe")
                camposAgrupados = camposAgrupados.Replace("l.haber", "sum(haber) as haber")
                .CommandText = "SELECT " & camposAgrupados & " FROM libro_diario as l 
JOIN banco_conciliacion b ON b.libro_diario_id=l.id
JOIN cuenta c on l.cuenta_id=c.id
JOIN proceso p on l.proceso_id=p.id
 WHERE l.reg_real AND l.moneda_id=c.moneda_id AND NOT ISNULL(b.banco_conciliado) AND (madre_id IN (SELECT cuenta_id FROM banco_sucursal_cuenta WHERE (ISNULL(baja) OR baja>NOW()) AND empresa_id=?empresa_id) OR c.id IN (SELECT cuenta_id FROM banco_sucursal_cuenta WHERE (ISNULL(baja) OR baja>NOW()) AND empresa_id=?empresa_id)) AND l.moneda_id=c.moneda_id 
"
                If desde <> Nothing Then .CommandText &= " AND DATE(p.fechahora) >= ?desde"
                .CommandText &= " GROUP BY cuenta_id 
 HAVING (debe-haber) <> 0
"

                ' ?desde is always bound, but it only affects the query when the filter text above
                ' was appended.
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns debe minus haber for one account in its own currency, counting real records only.
    ''' With no matching rows, IFNULL makes the result 0. The scope is either the session branch or
    ''' every branch of the company.
    ''' </summary>
    Public Shared Function getSaldoAFechaProceso(ByRef _Conexion As MySqlClient.MySqlConnection, cuenta_id As Integer, Optional hasta As Date = Nothing, Optional todaLaEmpresa As Boolean = False, Optional entidad_id As Integer = Nothing, Optional conciliado As Boolean? = Nothing, Optional caja_id As Integer = 0) As Decimal
        Using Cmd As New MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT IFNULL(SUM(debe)-SUM(haber), 0) AS saldo 
FROM libro_diario l
JOIN proceso p on p.id=l.proceso_id
JOIN cuenta c on l.cuenta_id=c.id
"
                If caja_id > 0 Then
                    ' When given a register, the inner join drops any line whose process has no
                    ' cash operation in that register.
                    .CommandText &= " JOIN caja_operacion co ON co.id=p.caja_operacion_id AND co.caja_id=?caja_id"
                    .Parameters.AddWithValue("?caja_id", caja_id)
                End If

                .CommandText &= " WHERE cuenta_id=?cuenta_id AND l.moneda_id=c.moneda_id 
"
                .CommandText &= " AND l.reg_real"
                If todaLaEmpresa Then
                    .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                Else
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If
                If hasta <> Nothing Then
                    ' The cutoff is exclusive: lines whose process time equals hasta are not
                    ' counted.
                    .CommandText &= " AND p.fechahora<?hasta"
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                ' entidad_id defaults to Nothing, which is 0 for Integer, so passing 0 also means
                ' no entity filter.
                If entidad_id <> Nothing Then
                    .CommandText &= " AND l.entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
            End With
            Dim saldo As Decimal = Cmd.ExecuteScalar
            Return saldo
        End Using
    End Function

End Class
