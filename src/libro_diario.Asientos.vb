' Queries and posts accounting journal lines for this class. Each query builds SQL from CAMPOS,
' sometimes swapping l.debe and l.haber for SUM aggregates, fills a DataTable and maps its rows to
' libro_diario objects through CargarLista or CargarListaGestion. AsientoContableTodo checks a
' list of lines and, when the debe/haber gap is within a tolerance parameter, adds an adjusting
' line. It then writes the lines one by one, or collects them for a multi-row insert when the
' per-thread AsentarEnLote flag is set. DiferenciaDebeHaber gives the rounded balance that decides
' both the adjustment and whether posting goes ahead.
Imports MySql.Data.MySqlClient
Imports modFunciones

Partial Public Class libro_diario

    ''' <summary>
    ''' ThreadStatic gives each thread its own copy, starting False on every thread, so turning on
    ''' batch posting on one thread does not change how other threads post.
    ''' </summary>
    <ThreadStatic>
    Public Shared AsentarEnLote As Boolean

#Region "Gestión"

    ''' <summary>
    ''' Returns one row per year and month of vencimiento and entity, with debe and haber summed. It
    ''' only includes lines whose account has madre_id 11410100 and whose entity is in the given
    ''' locality.
    ''' </summary>
    Public Shared Function FillListDevengamientosAFacturar(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, LocalidadID As Integer) As List(Of libro_diario)
        Using Cmd As New MySqlCommand
            Dim Lst As New List(Of libro_diario)

            ' The aggregates are swapped in as text, so this only works while CAMPOS contains the
            ' exact substrings "l.debe" and "l.haber"; otherwise the plain columns are selected.
            Dim CamposSelect = CAMPOS
            CamposSelect = CamposSelect.Replace("l.debe", "SUM(l.debe) as debe")
            CamposSelect = CamposSelect.Replace("l.haber", "SUM(l.haber) as haber")

            Cmd.CommandText = "SELECT " & CamposSelect & " FROM libro_diario l
 JOIN cuenta c ON l.cuenta_id=c.id
 JOIN entidad e ON e.id=l.entidad_id
 WHERE (vencimiento BETWEEN ?desde AND ?hasta) AND madre_id=11410100 AND e.localidad_id=?localidad_id
 GROUP BY YEAR(vencimiento),month(vencimiento),l.entidad_id
"
            ' The connector binds parameters by name, so the order they are added in does not have
            ' to match their order in the SQL.
            Cmd.Parameters.AddWithValue("?localidad_id", LocalidadID)
            Cmd.Parameters.AddWithValue("?desde", desde)
            Cmd.Parameters.AddWithValue("?hasta", hasta)

            Cmd.Connection = _Conexion
            Dim dt As New DataTable
            Dim da As New MySqlDataAdapter(Cmd)
            da.Fill(dt)
            CargarListaGestion(dt, Lst)
            Return Lst
        End Using
    End Function
    ''' <summary>
    ''' Returns at most one line (LIMIT 1) for this entity, account and voucher whose process has
    ''' the given category and falls in the date range. cuentaId is ByRef but is only read here.
    ''' </summary>
    Public Shared Function GetAsientoPagoParaProcesoRevercion(ByRef _Conexion As MySqlConnection, entidad_id As Integer, procesoCatId As Integer, ByRef cuentaId As Integer, comprobante As String, desde As Date, hasta As Date) As List(Of libro_diario)
        Using Cmd As New MySqlCommand
            Dim Lst As New List(Of libro_diario)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM libro_diario l 
 JOIN proceso p on p.id=l.proceso_id 
                       WHERE l.entidad_id=?entidad_id and p.proceso_cat_id=?proceso_cat_id and l.cuenta_id=?cuenta_id AND l.comprobante=?comprobante
                       AND p.fechahora BETWEEN ?desde AND ?hasta LIMIT 1
"
            With Cmd.Parameters
                .AddWithValue("?cuenta_id", cuentaId)
                .AddWithValue("?entidad_id", entidad_id)
                .AddWithValue("?comprobante", comprobante)
                ' The bounds pass through FechaHoraDesdeInicio and FechaHoraHastaFin before
                ' binding, because p.fechahora is compared as a date-time.
                .AddWithValue("?desde", FechaHoraDesdeInicio(desde))
                .AddWithValue("?hasta", FechaHoraHastaFin(hasta))
                .AddWithValue("?proceso_cat_id", procesoCatId)
            End With
            Cmd.Connection = _Conexion
            Dim dt As New DataTable
            Dim da As New MySqlDataAdapter(Cmd)
            da.Fill(dt)
            CargarLista(dt, Lst)
            Return Lst
        End Using
    End Function
    ''' <summary>
    ''' Adds one new libro_diario per row, filled by CargarFila, to the end of Lista without
    ''' clearing it first. An empty table leaves the list unchanged.
    ''' </summary>
    Protected Shared Sub CargarListaGestion(ByRef Dt As DataTable, ByRef Lista As List(Of libro_diario))
        If Dt.Rows.Count > 0 Then
            For Each dr As DataRow In Dt.Rows
                Dim libro As New libro_diario
                CargarFila(dr, libro)
                Lista.Add(libro)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Uses the session connection instead of a parameter. It returns the last line read for the
    ''' entity whose vencimiento falls in Vto's calendar month and whose process category is 3 or 8,
    ''' or Nothing when no line matches.
    ''' </summary>
    Public Shared Function FillListByEntidadVto(entidadId As Integer, Vto As Date) As libro_diario
        Using Cmd As New MySqlCommand
            Dim Lst As New List(Of libro_diario)
            Cmd.CommandText = "SELECT " & CAMPOS & "
 FROM libro_diario l
 JOIN proceso p on p.id = l.proceso_id 
 WHERE l.entidad_id=?entidadId AND vencimiento BETWEEN ?vencimiento1 AND ?vencimiento2  AND p.proceso_cat_id IN (3,8)"

            With Cmd.Parameters
                .AddWithValue("?entidadId", entidadId)
                .AddWithValue("?vencimiento1", DateSerial(Vto.Year, Vto.Month, 1))
                ' Day 0 of the following month is the last day of Vto's month. For December, Month
                ' + 1 is 13, which DateSerial rolls into January of the next year, so the bound is
                ' the last day of December.
                .AddWithValue("?vencimiento2", DateSerial(Vto.Year, Vto.Month + 1, 0))
            End With
            Cmd.Connection = ClsVariablesSesion.Instancia.getConn
            Dim Dt As New DataTable
            Dim Da As New MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            CargarLista(Dt, Lst)
            If Lst.Count > 0 Then
                Return Lst.Last
            End If
        End Using
        Return Nothing
    End Function
#End Region

#Region "Métodos"
    'Grabar: Llama desde todos los procesos
    Public Shared Sub AsientoContable(Lst As List(Of libro_diario), _Conn As MySqlConnection, _Trn As MySqlTransaction)
        ' Calls the full version with asentarTodo False, so only lines with a nonzero debe or
        ' haber are written, and they are written through Insert.
        AsientoContableTodo(Lst, False, False, _Conn, _Trn)
    End Sub

    ''' <summary>
    ''' With asentarTodo True, lines that have an account but zero amounts are written too.
    ''' </summary>
    Public Shared Sub AsientoContableTodo(Lst As List(Of libro_diario), _Conn As MySqlConnection, _Trn As MySqlTransaction)
        AsientoContableTodo(Lst, True, False, _Conn, _Trn)
    End Sub
    ''' <summary>
    ''' The checks run before anything is written, so a rejected list leaves the database untouched.
    ''' The list itself may gain an adjusting line, and its entries get ids after a batch insert.
    ''' </summary>
    Public Shared Sub AsientoContableTodo(Lst As List(Of libro_diario), asentarTodo As Boolean, hacerInsertUpdate As Boolean, _Conn As MySqlConnection, _Trn As MySqlTransaction)
        ' Every line needs a non-null Cuenta here. If any account is not imputable the whole entry
        ' is refused, and the message names the first such account.
        If Lst.Where(Function(l) (l.Cuenta.imputable = "N")).Count > 0 Then
            Dim ctaNoImputable As cuenta = Lst.Where(Function(l) (l.Cuenta.imputable = "N")).First().Cuenta
            Throw New Exception("ATENCIÓN: Se esta intentando registrar en una cuenta NO IMPUTABLE: " & ctaNoImputable.descripcion)
        End If
        ' A line with no account is tolerated only when v_Importe is zero. Otherwise the message
        ' shows the rounded amount followed by cuota_cuotas.
        Dim linea As libro_diario = Lst.Find(Function(l) (l.cuenta_id = 0) And (l.v_Importe <> 0))
        If Not linea Is Nothing Then
            Throw New Exception("ATENCIÓN: Se esta intentando registrar una línea sin cuenta contable: " & Math.Round(linea.v_Importe, 2, MidpointRounding.AwayFromZero) & linea.cuota_cuotas)
        End If
        Dim Dif As Decimal = DiferenciaDebeHaber(Lst)
        ' GetValor supplies "0.99" and a description as the defaults for this system parameter.
        Dim TOLERANCIA As String = parametro.GetValor("TOLERANCIA AJUSTE CONTABLE", "0.99", "Margen de tolerancia aceptada como diferencia en un asiento contable. Se registrará una ajuste por el valor.", ClsEnumerados.Acceso.ALTO, "SISTEMA")

        ' Tolerance is stored with a dot; a comma is read as the decimal mark too, so "0.99" and
        ' "0,99" are both 0.99 whatever the culture. A nonzero gap within it is balanced by an
        ' extra line instead of failing.
        If Dif <> 0 AndAlso IsNumeric(TOLERANCIA) AndAlso Math.Abs(Dif) <= Decimal.Parse(TOLERANCIA.Replace(",", "."), Globalization.CultureInfo.InvariantCulture) Then
            ' The adjusting account must be numeric and must exist in the cached account list;
            ' otherwise the entry fails before anything is written.
            Dim cntAjuste = parametro.GetValor("cuenta_ajuste_redondeo", "", "Cuenta para ajustes por redondeo en diferencias menores a 0.03", ClsEnumerados.Acceso.ALTO)
            If Not IsNumeric(cntAjuste) Then Throw New Exception("No se puede convertir a número el parámetro: cuenta_ajuste_redondeo")
            If ClsEnumerados.Instancia.Cuentas.Find(Function(c) (c.id) = CInt(cntAjuste)) Is Nothing Then Throw New Exception("No se encontró la cuenta del parámetro: 'cuenta_ajuste_redondeo'")
            ' The adjusting line takes its process, currency, conciliado and reg_real from the
            ' first line and its voucher from the last. Its due date, entity and branch come from
            ' the session.
            Dim LD_ajuste As New libro_diario
            With LD_ajuste
                .cuenta_id = CInt(cntAjuste)
                .vencimiento = ClsVariablesSesion.Instancia.FechaHoy
                .entidad_id = ClsVariablesSesion.Instancia.Sucursal.entidad_id
                .proceso_id = Lst.First.proceso_id
                .comprobante = Lst.Last.comprobante
                .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                .moneda_id = Lst.First().moneda_id
                .conciliado = Lst.First().conciliado
                .reg_real = Lst.First().reg_real
                ' A positive Dif means debe exceeds haber, so the gap goes to haber. Example: debe
                ' 100.00, haber 99.98 gives Dif 0.02, so haber is 0.02 and the recheck below gives
                ' zero. Dif -0.05 gives debe 0.05.
                If Dif > 0 Then
                    .haber = Dif
                Else
                    .debe = Dif * -1
                End If
            End With
            Lst.Add(LD_ajuste)
        End If

        'Registro el asiento sólo si la diferencia es cero
        If DiferenciaDebeHaber(Lst) = 0 Then
            ' Collects the lines for the batch insert when AsentarEnLote is set, and stays empty
            ' otherwise.
            Dim ldNegativos = New List(Of libro_diario)
            For Each ld As libro_diario In Lst
                ' And binds tighter than OrElse, so this reads as (asentarTodo And cuenta_id > 0)
                ' OrElse (an amount is nonzero). A line with an amount is written even if
                ' asentarTodo is False.
                If asentarTodo And ld.cuenta_id > 0 OrElse (ld.debe <> 0 Or ld.haber <> 0) Then
                    If hacerInsertUpdate Then
                        ' Writes go through the connection and transaction passed in.
                        ld.InsertUpdate(_Conn, _Trn)
                    Else
                        ' In batch mode nothing is written inside the loop; lines are only queued.
                        If AsentarEnLote Then
                            ldNegativos.Add(ld)
                        Else
                            ld.Insert(_Conn, _Trn)
                        End If
                    End If
                End If
            Next
            ' Batch mode stores amounts as positives: a negative debe moves to haber, and a
            ' negative haber moves to debe. Example: debe -5, haber 0 becomes debe 0, haber 5.
            ' This does not change the debe-minus-haber balance.
            If ldNegativos.Count > 0 Then
                For Each ld In ldNegativos
                    If ld.debe < 0 Then
                        ld.haber = Math.Abs(ld.debe)
                        ld.debe = 0
                    End If
                    If ld.haber < 0 Then
                        ld.debe = Math.Abs(ld.haber)
                        ld.haber = 0
                    End If

                Next
                Dim ids As List(Of Long)
                Dim todaLaFechaMismoProceso = ldNegativos.First().proceso_id
                ' When every queued line shares the same positive proceso_id, a multi-row insert
                ' is used, with "proceso_id=N" passed along and a size of 100. Otherwise
                ' individual insert statements are run in batches of 100.
                If todaLaFechaMismoProceso > 0 AndAlso ldNegativos.All(Function(ld) (ld.proceso_id = todaLaFechaMismoProceso)) Then
                    ids = dbTABLAS.InsertarMultiFila(ldNegativos, tabla, dbTABLAS.EncabezadoInsert(tabla), Function(l As libro_diario, suf As String, cmd As MySqlCommand) dbTABLAS.ArmarValoresInsert(l, tabla, suf, cmd), _Conn, _Trn, "proceso_id=" & todaLaFechaMismoProceso, 100)
                Else
                    Dim bulkInsert = True
                    ids = dbTABLAS.EjecutarEnLote(ldNegativos, Function(l As libro_diario, suf As String, cmd As MySqlCommand) dbTABLAS.ArmarInsert(l, tabla, suf, cmd), bulkInsert, _Conn, _Trn, 100)
                End If
                'Actualizo los ID 
                For i = 0 To ldNegativos.Count - 1
                    ' The returned ids are matched to ldNegativos by position. CInt throws
                    ' OverflowException if an id exceeds the Integer range.
                    ldNegativos(i).id = CInt(ids(i))
                Next
                Return
            End If
        Else
            ' Reached when the gap was too large to adjust, or the tolerance was not numeric. The
            ' message shows the gap measured before any adjustment.
            Throw New Exception("Existe un error en el asiento contable." & vbNewLine & "Diferencia: " & Math.Round(Dif, 2, MidpointRounding.AwayFromZero))
        End If
    End Sub

    ''' <summary>
    ''' Each total is rounded to two decimals before subtracting, so sub-cent leftovers from summing
    ''' do not count. Example: debe 100.004 and haber 100.001 both round to 100.00, giving 0. An
    ''' empty list gives 0.
    ''' </summary>
    Public Shared Function DiferenciaDebeHaber(lstLD As List(Of libro_diario)) As Decimal
        Dim DebeT As Decimal = lstLD.Sum(Function(l1) (l1.debe))
        Dim HaberT As Decimal = lstLD.Sum(Function(l1) (l1.haber))
        Return (Math.Round(DebeT, 2, MidpointRounding.AwayFromZero) - Math.Round(HaberT, 2, MidpointRounding.AwayFromZero))
    End Function

#End Region

    ''' <summary>
    ''' Writes one line per entry: currency symbol and id, then debe and haber rounded and padded to
    ''' 16 characters with spaces, then the account description. Moneda and Cuenta must be non-null.
    ''' The file goes to the desktop with a random number in its name.
    ''' </summary>
    Public Shared Sub ExportarATxt(lst As List(Of libro_diario))
        Dim msg = vbNewLine
        Dim t = String.Join(msg, lst.Select(Function(x) ($"{x.Moneda.simbolo} ({x.moneda_id}) ; {modFunciones.CerosAIzq(Math.Round(x.debe, 2, MidpointRounding.AwayFromZero), 16, " ", True)} ; {modFunciones.CerosAIzq(Math.Round(x.haber, 2, MidpointRounding.AwayFromZero), 16, " ", True)} ; {x.Cuenta.v_IdDescripcion}")))
        Dim r = New Random()
        CrearArchivoTxt(False, "", My.Computer.FileSystem.SpecialDirectories.Desktop, t, "libro_diario" & r.Next(), ".txt", Nothing, False)
    End Sub

#Region "Saldos para Caja"

    ''' <summary>
    ''' Sums debe and haber per account for real lines in the session branch. It keeps only
    ''' cash-type client accounts, or accounts under them, and only lines whose currency is the
    ''' account's currency or has it as its base.
    ''' </summary>
    Public Shared Function FillListSaldosEfectivo(ByRef _Conexion As MySqlConnection, Optional desde As Date = #12:00:00 AM#, Optional caja_id As Integer? = Nothing) As List(Of libro_diario)
        Using Cmd As New MySqlCommand
            Dim Lst As New List(Of libro_diario)
            Dim CamposSelect = CAMPOS
            CamposSelect = CamposSelect.Replace("l.debe", "sum(debe) as debe")
            CamposSelect = CamposSelect.Replace("l.haber", "sum(haber) as haber")

            ' The accounts come from the cached payment forms that apply to CLIENTE, have type
            ' EFECTIVO or METAL, and have planilla_caja other than "NO". Their cuenta_id values
            ' are inlined as a comma list.
            Dim lstCuentas = String.Join(",", ClsEnumerados.Instancia.Formas_Pago.Where(Function(f) (f.aplicable.Contains("CLIENTE")) And ({"EFECTIVO", "METAL"}.Contains(f.tipo)) AndAlso f.planilla_caja <> "NO").Select(Function(f) (f.cuenta_id)).ToList())
            Cmd.CommandText = "SELECT " & CamposSelect & " FROM libro_diario as l 
 JOIN cuenta c on l.cuenta_id=c.id
 JOIN moneda m on l.moneda_id=m.id
 JOIN proceso p on l.proceso_id=p.id
 LEFT JOIN caja_operacion co ON co.id=p.caja_operacion_id
 WHERE l.reg_real AND (madre_id IN (" & lstCuentas & ") OR  c.id IN (" & lstCuentas & "))  AND l.sucursal_id=?sucursal_id AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) 
"
            ' The default #12:00:00 AM# equals Nothing for a Date, so leaving desde out applies no
            ' date filter.
            If desde <> Nothing Then
                Cmd.CommandText &= " AND DATE(p.fechahora) >= ?desde"
                Cmd.Parameters.AddWithValue("?desde", desde.Date)
            End If

            ' If caja_id is Nothing, no cash-register filter applies. A nonzero value limits
            ' results to operations of that register. Zero converts to False and keeps only
            ' processes with no cash operation.
            If caja_id.HasValue Then
                If caja_id Then
                    Cmd.CommandText &= " AND co.caja_id = ?caja_id
"
                    Cmd.Parameters.AddWithValue("?caja_id", caja_id)
                Else
                    Cmd.CommandText &= " AND ISNULL(p.caja_operacion_id)
"
                End If
            End If

            ' HAVING uses the summed debe and haber aliases, so accounts whose balance nets to
            ' zero are dropped.
            Cmd.CommandText &= " GROUP BY cuenta_id 
"
            Cmd.CommandText &= " HAVING (debe-haber) <> 0
"
            Cmd.Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lst)
            Return Lst
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty list at once when no categories are given. The integers are matched against
    ''' cliente_categoria.padre_id, and the results are client current-account balances grouped by
    ''' due date, entity and company.
    ''' </summary>
    Public Shared Function FillListDeudasCtaCte(ByRef _Conexion As MySqlConnection, lstCuentMayor As List(Of Integer)) As List(Of libro_diario)
        Using Cmd As New MySqlCommand
            Dim Lst As New List(Of libro_diario)
            If lstCuentMayor.Count = 0 Then Return Lst
            Dim CamposSelect = CAMPOS
            CamposSelect = CamposSelect.Replace("l.debe", "sum(debe) as debe")
            CamposSelect = CamposSelect.Replace("l.haber", "sum(haber) as haber")
            Dim lstCuentas = String.Join(",", lstCuentMayor)

            Cmd.CommandText = "SELECT " & CamposSelect & " FROM libro_diario as l 
 JOIN moneda m ON l.moneda_id = m.id
 JOIN sucursal s ON s.id = l.sucursal_id
 JOIN cuenta cu ON l.cuenta_id = cu.id
 JOIN cliente c ON l.entidad_id = c.entidad_id
 JOIN cliente_cliente_cat ccc ON ccc.entidad_id = c.entidad_id
 JOIN cliente_categoria cc ON cc.id = ccc.cliente_categoria_id
 LEFT JOIN usuario u ON u.entidad_id = c.usuario_id
 WHERE cc.padre_id IN (" & lstCuentas & ")
"

            ' Accounts qualify when their madre_id or their own id is a madre_id of an account
            ' tied to a client current-account payment form. Entity 10000 is excluded.
            Cmd.CommandText &= " AND (cu.madre_id IN (SELECT madre_id FROM forma_pago fp JOIN cuenta cu ON cu.id = fp.cuenta_id
 WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE')
 OR cu.id IN (SELECT madre_id FROM forma_pago fp JOIN cuenta cu ON cu.id = fp.cuenta_id
 WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE'))
 AND (l.moneda_id = cu.moneda_id OR m.moneda_base_id = cu.moneda_id) AND l.entidad_id <> 10000
 GROUP BY l.vencimiento, l.entidad_id, s.empresa_id 
"
            Cmd.CommandText &= " HAVING debe -haber <> 0"
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lst)
            Return Lst
        End Using
    End Function
#End Region

#Region "Saldos Conciliados"
    ''' <summary>
    ''' Sums per account for reconciled bank lines, meaning those with banco_conciliado set. It
    ''' covers accounts, or accounts under them, that belong to the session company's bank accounts
    ''' with no baja date or a future one.
    ''' </summary>
    Public Shared Function FillListSaldosConciliadoBancos(ByRef _Conexion As MySqlConnection, Optional desde As Date = #12:00:00 AM#) As List(Of libro_diario)
        Using Cmd As New MySqlCommand
            Dim Lst As New List(Of libro_diario)

            Dim CamposSelect = CAMPOS
            CamposSelect = CamposSelect.Replace("l.debe", "sum(debe) as debe")
            CamposSelect = CamposSelect.Replace("l.haber", "sum(haber) as haber")

            Cmd.CommandText = "SELECT " & CamposSelect & " FROM libro_diario as l 
JOIN banco_conciliacion b ON b.libro_diario_id=l.id
JOIN cuenta c on l.cuenta_id=c.id
JOIN proceso p on l.proceso_id=p.id
 WHERE l.reg_real AND l.moneda_id=c.moneda_id AND NOT ISNULL(b.banco_conciliado) AND (madre_id IN (SELECT cuenta_id FROM banco_sucursal_cuenta WHERE (ISNULL(baja) OR baja>NOW()) AND empresa_id=?empresa_id) OR c.id IN (SELECT cuenta_id FROM banco_sucursal_cuenta WHERE (ISNULL(baja) OR baja>NOW()) AND empresa_id=?empresa_id)) AND l.moneda_id=c.moneda_id 
"
            ' ?desde is bound below in every case, but it only takes effect when this clause is
            ' appended.
            If desde <> Nothing Then
                Cmd.CommandText &= " AND DATE(p.fechahora) >= ?desde"
            End If
            Cmd.CommandText &= " GROUP BY cuenta_id 
 HAVING (debe-haber) <> 0
"
            Cmd.Parameters.AddWithValue("?desde", desde.Date)
            ' ?empresa_id appears twice in the SQL, and this one parameter supplies both.
            Cmd.Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lst)
            Return Lst
        End Using
    End Function

#End Region

End Class
