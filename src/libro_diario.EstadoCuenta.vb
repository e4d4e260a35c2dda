' Builds account-statement, balance and cash-flow queries over the libro_diario ledger table for
' the shared libro_diario partial class. Every function starts from the class's CAMPOS column list
' and may rewrite some of its columns by string replacement, for example into sums or derived
' dates. It then appends filters and grouping, fills a DataTable through a MySqlDataAdapter, and
' hands the table to CargarLista to build the returned list. All functions except FillListGenerico
' run on ClsVariablesSesion.Instancia.getConn, so a session with a company must exist before they
' are called. Most functions default their branch filter to the session company's
' StringIdsSucursales. Dates and entity IDs are sent as parameters, while ID lists are pasted
' straight into IN clauses.
Imports modFunciones.FuncUtiles
Imports MySql.Data.MySqlClient

Partial Public Class libro_diario

    ''' <summary>
    ''' Returns one row per account with a nonzero supplier balance. cuentaIDs is pasted unquoted
    ''' into the IN list, so it must hold at least one comma-separated ID.
    ''' </summary>
    Public Shared Function FillSaldosProvEnFechaCuentas(Prov As proveedor, cuentaIDs As String) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of libro_diario)

            With _Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMPOS As String = libro_diario.CAMPOS
                ' Only the exact text l.debe in CAMPOS is rewritten, and the alias keeps the name
                ' debe, so CargarLista reads the total under the usual column name.
                CAMPOS = CAMPOS.Replace("l.debe", "SUM(debe) as debe")
                CAMPOS = CAMPOS.Replace("l.haber", "SUM(haber) as haber")

                ' The join with proveedor only admits entities that exist as suppliers. HAVING
                ' drops accounts whose totals cancel: debe 500 and haber 500 gives no row, while
                ' debe 500 and haber 300 gives a row with those totals.
                .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l
 JOIN proveedor p on p.entidad_id=l.entidad_id
 WHERE l.entidad_id=?entidad_id AND cuenta_id in (" & cuentaIDs & ")" & " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
 GROUP BY l.cuenta_id
 HAVING sum(debe)-sum(haber)<>0
"

                .Parameters.AddWithValue("?entidad_id", Prov.entidad_id)

                Dim adapter As New MySqlDataAdapter(_Cmd)
                Dim datos As New DataTable
                adapter.Fill(datos)
                CargarLista(datos, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Client balances as of Vencimiento, one row per comprobante, cuota and account. Entries that
    ''' share the same voucher and installment net against each other, and entries due after
    ''' Vencimiento are left out before grouping.
    ''' </summary>
    Public Shared Function FillSaldosClienteAlFechaCuentas(Cli As cliente, Vencimiento As Date, cuentaIDs As String, Optional CuentaOrden As String = "") As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of libro_diario)

            With _Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMPOS As String = libro_diario.CAMPOS
                CAMPOS = CAMPOS.Replace("l.debe", "SUM(debe) as debe")
                CAMPOS = CAMPOS.Replace("l.haber", "SUM(haber) as haber")

                .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l
 JOIN cliente c on c.entidad_id=l.entidad_id
 WHERE l.vencimiento<=?vencimiento AND l.entidad_id=?entidad_id AND cuenta_id in (" & cuentaIDs & ")" & " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
 GROUP BY l.comprobante,l.cuota, l.cuenta_id
 HAVING sum(debe)-sum(haber)<>0
"
                ' CuentaOrden is appended raw as the ORDER BY expression, after the newline that
                ' ends the HAVING line.
                If CuentaOrden.Length > 0 Then .CommandText += "ORDER BY " & CuentaOrden & "
"

                ' Unlike the other functions, Vencimiento is sent with its time part rather than
                ' truncated with .Date.
                .Parameters.AddWithValue("?vencimiento", Vencimiento)
                .Parameters.AddWithValue("?entidad_id", Cli.entidad_id)

                Dim adapter As New MySqlDataAdapter(_Cmd)
                Dim datos As New DataTable
                adapter.Fill(datos)
                CargarLista(datos, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Lists the client's individual, ungrouped entries due between desde and hasta. Only accounts
    ''' whose parent is also the parent of a forma_pago account of tipo 'CTA CTE' are included.
    ''' madre_id is added as an extra column, and the join with proceso admits only entries that
    ''' have a process row.
    ''' </summary>
    Public Shared Function FillEstadoCuentaCli(desde As Date, hasta As Date, cliente_id As Integer) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of libro_diario)

            With _Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMPOS As String = libro_diario.CAMPOS
                .CommandText = "SELECT " & CAMPOS & ",madre_id FROM libro_diario l 
 JOIN proceso as p ON p.id=l.proceso_id
 JOIN cuenta ON l.cuenta_id= cuenta.id
 WHERE vencimiento BETWEEN ?desde AND ?hasta AND cuenta.madre_id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE tipo LIKE 'CTA CTE')
 AND l.entidad_id=?cliente_id" & " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
"

                ' Both bounds are truncated to midnight before being sent.
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Parameters.AddWithValue("?cliente_id", cliente_id)

                Dim adapter As New MySqlDataAdapter(_Cmd)
                Dim datos As New DataTable
                adapter.Fill(datos)
                CargarLista(datos, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Same query as FillEstadoCuentaCli, but the branch list comes from the given empresa instead
    ''' of the session.
    ''' </summary>
    Public Shared Function FillEstadoCuentaClienteByEmpresa(desde As Date, hasta As Date, cliente_id As Integer, Empresa As empresa) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of libro_diario)

            With _Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMPOS As String = libro_diario.CAMPOS
                .CommandText = "SELECT " & CAMPOS & ",madre_id FROM libro_diario l 
 JOIN proceso as p ON p.id=l.proceso_id
 JOIN cuenta ON l.cuenta_id= cuenta.id
 WHERE vencimiento BETWEEN ?desde AND ?hasta AND cuenta.madre_id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE tipo LIKE 'CTA CTE')
 AND l.entidad_id=?cliente_id " & vbCrLf
                ' An empresa id of zero or less skips the branch filter entirely, so entries from
                ' every branch are returned.
                If Empresa.id > 0 Then
                    .CommandText &= String.Format(" AND l.sucursal_id IN ({0})", Empresa.StringIdsSucursales)
                End If

                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Parameters.AddWithValue("?cliente_id", cliente_id)

                Dim adapter As New MySqlDataAdapter(_Cmd)
                Dim datos As New DataTable
                adapter.Fill(datos)
                CargarLista(datos, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Client statement dated by the document that produced each entry. Each entry is matched to a
    ''' factura, recibo or ayuda_economica either through its proceso_id (the document that created
    ''' it) or through the document's annulment process (anulado / proceso_anula_id).
    ''' </summary>
    Public Shared Function FillEstCtaCliFechaOperacion(ByVal cliente_id As Integer, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional ByVal agruparParaSaldo As Boolean = False, Optional ByVal cambiarVencimiento As Boolean = True, Optional ByVal lstSucursalesIds As List(Of Integer) = Nothing, Optional ByVal lstCuentaIds As List(Of Integer) = Nothing, Optional ByVal conciliado As Boolean? = Nothing, Optional RegReal As Boolean = True) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of libro_diario)

            With _Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMPOS = libro_diario.CAMPOS

                ' The returned id is the first non-null of: factura, annulled factura, recibo,
                ' annulled recibo, ayuda, annulled ayuda, then process id. An entry created by
                ' recibo 57 with no factura therefore comes back with id 57, not its ledger row
                ' id.
                CAMPOS = CAMPOS.Replace("l.id", "IFNULL(f.id, IFNULL(fa.id, IFNULL(r.id, IFNULL(ra.id, IFNULL(a.id, IFNULL(aa.id, p.id)))))) as id")

                Dim DS As DataTable
                Dim CampoVtoIf, CampoVtoIfa As String
                ' When true, the vencimiento column itself is replaced by the operation date. When
                ' false, vencimiento is kept and an extra fecha_operacion column is added.
                If cambiarVencimiento Then
                    CampoVtoIf = "r.fechahora"
                    CampoVtoIfa = "ra.fechahora"
                    ' When the setting reads "1", receipt lines use the later of the entry's due
                    ' date and the receipt time. A receipt on the 10th paying an installment due
                    ' the 20th shows on the 20th. One paying an installment due the 5th shows on
                    ' the 10th.
                    If parametro.GetValor("ESTADO CUENTA RECIBOS FECHA CUOTA", "0", "1=El Estado de Cuenta de Cliente va a mostrar los valores abonados en un recibo según la fecha de la cuota, acumulando en caso de ser cuotas vencidas. 0=Muestra el total en la fecha del recibo.", ClsEnumerados.Acceso.TOTAL, "SISTEMA") = "1" Then
                        CampoVtoIf = "IF(l.vencimiento<r.fechahora, r.fechahora, l.vencimiento)"
                        CampoVtoIfa = "IF(l.vencimiento<ra.fechahora, ra.fechahora, l.vencimiento)"
                    End If
                    ' Date precedence: factura date, annulled factura date, receipt expression,
                    ' annulled receipt expression, ledger vencimiento for ayuda entries, and
                    ' otherwise the process fechahora.
                    CAMPOS = CAMPOS.Replace("l.vencimiento", "IFNULL(f.fecha, IFNULL(fa.fecha, IF(NOT ISNULL(r.id), " & CampoVtoIf & ", IF(NOT ISNULL(ra.id), " & " " & CampoVtoIfa & " , IF(NOT ISNULL(a.id) OR NOT ISNULL(aa.id),l.vencimiento, p.fechahora))))) as vencimiento")
                Else
                    ' This branch always uses the receipt's own fechahora; the parameter setting
                    ' is not consulted.
                    CAMPOS &= ",IFNULL(f.fecha, IFNULL(fa.fecha, IFNULL(r.fechahora, IF(NOT ISNULL(ra.id), " & " " & "ra.fechahora" & ", IF(NOT ISNULL(a.id) OR NOT ISNULL(aa.id),l.vencimiento, p.fechahora))))) as fecha_operacion"
                End If

                'RecuperarAnulados 25/02/2020
                .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l 
 JOIN proceso p ON p.id=l.proceso_id
 JOIN proceso_cat pc on pc.id=p.proceso_cat_id 
 JOIN cuenta c ON l.cuenta_id=c.id
 JOIN moneda m ON m.id=l.moneda_id
 LEFT JOIN ayuda_economica a ON a.proceso_id=l.proceso_id
 LEFT JOIN ayuda_economica aa ON aa.proceso_anula_id=l.proceso_id
 LEFT JOIN factura f ON f.proceso_id=l.proceso_id
 LEFT JOIN factura fa ON fa.anulado=l.proceso_id
 LEFT JOIN recibo r ON r.proceso_id=l.proceso_id
 LEFT JOIN recibo ra ON ra.anulado=l.proceso_id
 WHERE (c.moneda_id=l.moneda_id OR m.moneda_base_id=c.moneda_id) AND l.entidad_id=?cliente_id
"
                ' An explicit account list matches c.id directly. Without one, the filter falls
                ' back to the parent accounts of cached client current-account payment methods,
                ' and that fallback needs at least one such payment method to exist.
                If lstCuentaIds IsNot Nothing AndAlso lstCuentaIds.Count > 0 Then
                    .CommandText &= " AND c.id IN (" & ListaToString(lstCuentaIds) & ")
"
                Else
                    Dim lstFpIds As List(Of Integer) = ClsEnumerados.Instancia.Formas_Pago.Where(Function(f) f.tipo.Contains("CTA CTE") And f.aplicable.Contains("CLIENTE")).Select(Function(f) f.Cuenta.madre_id).Distinct.ToList

                    .CommandText &= String.Format(" AND c.madre_id IN ({0})", String.Join(",", lstFpIds.ToArray)) & vbCrLf
                End If
                ' reg_real is always filtered and defaults to True, unlike the optional reg_real
                ' filters elsewhere.
                .CommandText &= " AND l.reg_real=?reg_real"
                .Parameters.AddWithValue("?reg_real", RegReal)

                If lstSucursalesIds IsNot Nothing AndAlso lstSucursalesIds.Count > 0 Then
                    Dim StrSucursalesIds As String = ListaToString(lstSucursalesIds)
                    .CommandText += " AND l.sucursal_id IN (" & StrSucursalesIds & ")"
                Else
                    .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                ' The date range is applied in HAVING because it refers to the computed alias,
                ' which WHERE cannot see. With no GROUP BY, it filters individual rows on the
                ' derived date rather than on the raw ledger date.
                If cambiarVencimiento Then
                    .CommandText &= " HAVING vencimiento BETWEEN ?desde AND ?hasta
"
                Else
                    .CommandText &= " HAVING fecha_operacion BETWEEN ?desde AND ?hasta
"
                End If
                ' Appended after the HAVING date range, so the conciliado test becomes part of the
                ' HAVING condition.
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                ' Text used only to label the summary row. A Nothing hasta is shown as
                ' Date.MaxValue in the current culture's short date format.
                Dim hastaStr = If(hasta = Nothing, Date.MaxValue, hasta).ToShortDateString

                ' The filtered query becomes derived table l1 and is summed per entity and
                ' account. For example, inner rows of debe 300, haber 100 and debe 50 on one
                ' account give a single row with debe 350, haber 100 and comprobante "Saldo al
                ' <hasta>".
                If agruparParaSaldo Then
                    Dim sqlAuxDesdeHasta As String = .CommandText

                    'agrupo todo y solo traigo el saldo q diferencia la resta del debe menos el haber, a modo de saldo final del rango vis a vis de la fecha hast vble m
                    Dim CamposGroup = libro_diario.CAMPOS.Replace("l.", "l1.").Replace("l1.debe", "SUM(l1.debe) as debe").Replace("l1.haber", "SUM(l1.haber) as haber") _
                    .Replace("l1.comprobante", "'Saldo al " & hastaStr & "' as comprobante").Replace("l1.id", "0 as id").Replace("l1.vencimiento", "'" & hastaStr & "' as vencimiento").Replace("l1.cuota", "0 as cuota")
                    .CommandText = "SELECT " & CamposGroup & "
 FROM (" & sqlAuxDesdeHasta & ") as l1
 GROUP BY l1.entidad_id,l1.cuenta_id
 HAVING SUM(debe-haber)<>0"
                ElseIf cambiarVencimiento Then
                    .CommandText &= " ORDER BY vencimiento"
                Else
                    .CommandText &= " ORDER BY fecha_operacion"
                End If
                ' A Nothing desde is the earliest Date value, which leaves the lower bound
                ' effectively open.
                .Parameters.AddWithValue("?desde", desde.Date)
                ' A Nothing hasta becomes Date.MaxValue; otherwise the bound is whatever
                ' FechaHoraHastaFin returns for hasta's date.
                .Parameters.AddWithValue("?hasta", IIf(hasta = Nothing, Date.MaxValue, FechaHoraHastaFin(hasta.Date)))
                .Parameters.AddWithValue("?cliente_id", cliente_id)

                Dim adapter As New MySqlDataAdapter(_Cmd)
                DS = New DataTable
                adapter.Fill(DS)
                CargarLista(DS, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Cash-flow totals from two grouped halves joined by UNION. One half covers cash and
    ''' third-party cheque accounts; the other covers bank accounts, limited to entries that have a
    ''' banco_conciliacion row. Both halves only take entries in the account's own currency, and
    ''' UNION merges rows that are identical across the halves.
    ''' </summary>
    Public Shared Function FillListFlujoFondos(ByVal desde As Date, ByVal hasta As Date, Optional ByVal sucursal_id As Integer = 0, Optional ByVal conciliado As Boolean? = Nothing, Optional ByVal reg_real As Boolean? = Nothing) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of libro_diario)

            With _Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMPOS As String = libro_diario.CAMPOS
                CAMPOS = CAMPOS.Replace("l.debe", "SUM(debe) as debe")
                CAMPOS = CAMPOS.Replace("l.haber", "SUM(haber) as haber")

                '------------------------------------------------ Union de Efectivo y Cheques de Terceros ------------------------------------------------

                .CommandText = "(SELECT " & CAMPOS & " FROM libro_diario l 
 JOIN proceso p ON p.id=l.proceso_id
 JOIN cuenta c ON l.cuenta_id= c.id
 WHERE l.moneda_id=c.moneda_id AND l.vencimiento BETWEEN ?desde AND ?hasta AND cuenta_id in (select cuenta_id from forma_pago where tipo in('EFECTIVO','CHEQUE TERCERO', 'E-CHEQ TERCERO'))
"
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)

                ' The filter text is built once and appended to both halves, so both share the
                ' same filters. Each parameter is added once and serves both halves because the
                ' names match.
                Dim str As String = ""
                If sucursal_id <> 0 Then
                    str &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    str &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")" & vbCrLf
                End If
                If conciliado IsNot Nothing Then
                    str &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                If reg_real IsNot Nothing Then
                    str &= " AND l.reg_real=?reg_real"
                    .Parameters.AddWithValue("?reg_real", reg_real)
                End If
                ' Groups by process category, account, voucher and date, so each row is a
                ' voucher's total for one day.
                str &= vbCrLf & " GROUP BY p.proceso_cat_id, l.cuenta_id, l.comprobante, l.vencimiento"

                .CommandText &= str

                '------------------------------------------------ Union de Efectivo y Cheques de Terceros ------------------------------------------------

                .CommandText &= ") UNION (SELECT " & CAMPOS & " FROM libro_diario l 
 JOIN proceso p ON p.id=l.proceso_id
 JOIN cuenta c ON l.cuenta_id= c.id
 JOIN banco_conciliacion b ON b.libro_diario_id=l.id
 WHERE l.moneda_id=c.moneda_id AND l.vencimiento BETWEEN ?desde AND ?hasta AND cuenta_id in (select cuenta_id FROM banco_sucursal_cuenta)
"
                ' The closing parenthesis ends the second half of the union.
                .CommandText &= str & ")"

                Dim adapter As New MySqlDataAdapter(_Cmd)
                Dim datos As New DataTable
                adapter.Fill(datos)
                CargarLista(datos, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' General ledger filter on the caller's connection. It sums debe and haber per account,
    ''' branch, conciliado and reg_real, and each agruparPor flag adds another grouping key.
    ''' </summary>
    Public Shared Function FillListGenerico(ByRef _Conexion As MySqlConnection, Optional lst_cuenta_id As List(Of Integer) = Nothing, Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional entidad_id As Integer = 0, Optional sucursal_id As Integer = 0, Optional conciliado As Boolean? = Nothing, Optional reg_real As Boolean? = Nothing, Optional restringirSaldoCero As Boolean = False, Optional agruparPorComprobante As Boolean = False, Optional agruparPorProceso As Boolean = False, Optional agruparPorVencimCuota As Boolean = False, Optional lstBlackListIds As List(Of Integer) = Nothing, Optional comprobante As String = "", Optional sinAgrupar As Boolean = False, Optional grupoIds As Boolean = False, Optional agruparPorEntidad As Boolean = False, Optional ByVal lstSucursalIds As List(Of Integer) = Nothing) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of libro_diario)

            With _Cmd
                Dim CAMPOS As String = libro_diario.CAMPOS
                ' With sinAgrupar, plain rows are returned and grupoIds has no effect. Otherwise
                ' grupoIds adds group_concat_id, the comma-separated ledger ids in each group,
                ' cast to text.
                If Not sinAgrupar Then
                    CAMPOS = libro_diario.CAMPOS
                    CAMPOS = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe")
                    CAMPOS = CAMPOS.Replace("l.haber", "SUM(l.haber) as haber")
                    If grupoIds Then
                        CAMPOS &= ",CAST(GROUP_CONCAT(l.id) AS CHAR) as group_concat_id "
                    End If
                End If
                .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l 
 JOIN cuenta c ON c.id=l.cuenta_id
 JOIN moneda m ON m.id=l.moneda_id
 WHERE (c.moneda_id=l.moneda_id OR m.moneda_base_id=c.moneda_id)"
                ' Each ID matches either the account itself or its parent, so passing a parent
                ' account pulls in all of its children.
                If Not lst_cuenta_id Is Nothing AndAlso Not lst_cuenta_id.Count = 0 Then
                    Dim listaStr As String = String.Join(",", lst_cuenta_id)
                    .CommandText &= " AND (l.cuenta_id IN (" & listaStr & ") OR c.madre_id IN (" & listaStr & "))"
                End If
                ' Comparing with Nothing tests against the default Date, so an omitted date adds
                ' no bound.
                If desde <> Nothing Then
                    .CommandText &= " AND l.vencimiento>=?desde"
                    .Parameters.AddWithValue("?desde", desde.Date)
                End If
                If hasta <> Nothing Then
                    .CommandText &= " AND l.vencimiento<=?hasta"
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                ' Nothing for an Integer is 0, so entidad_id 0 means any entity.
                If entidad_id <> Nothing Then
                    .CommandText &= " AND l.entidad_id = ?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                ' Branch precedence is a single sucursal_id, then lstSucursalIds, then the session
                ' company's branches.
                If sucursal_id <> 0 Then
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    If lstSucursalIds IsNot Nothing AndAlso lstSucursalIds.Count > 0 Then
                        .CommandText &= " AND l.sucursal_id IN (" & ListaToString(lstSucursalIds) & ")"
                    Else
                        .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                    End If

                End If
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                If reg_real IsNot Nothing Then
                    .CommandText &= " AND l.reg_real=?reg_real"
                    .Parameters.AddWithValue("?reg_real", reg_real)
                End If
                ' LIKE lets the caller pass % wildcards; without them the comparison matches the
                ' whole voucher text.
                If comprobante <> "" Then
                    .CommandText &= " AND l.comprobante LIKE ?comprobante"
                    .Parameters.AddWithValue("?comprobante", comprobante)
                End If
                If Not lstBlackListIds Is Nothing AndAlso lstBlackListIds.Count > 0 Then
                    Dim blackList As String = ""
                    For Each id As Integer In lstBlackListIds
                        blackList &= id & ","
                    Next
                    ' The Count check guarantees at least one trailing comma to drop, turning
                    ' "4,9," into "4,9".
                    blackList = blackList.Remove(blackList.Length - 1)
                    .CommandText &= " AND l.id NOT IN (" & blackList & ")"
                End If

                If Not sinAgrupar Then
                    .CommandText &= vbCrLf & " GROUP BY l.cuenta_id,l.sucursal_id, l.conciliado, l.reg_real"

                    If agruparPorComprobante Then .CommandText &= ", l.comprobante"
                    If agruparPorProceso Then .CommandText &= ", l.proceso_id"
                    If agruparPorVencimCuota Then .CommandText &= ", l.vencimiento, l.cuota"
                    If agruparPorEntidad Then .CommandText &= ", l.entidad_id"
                    ' Here debe and haber are the group sums. Rounding to two decimals drops
                    ' near-zero groups: a difference of 0.004 rounds to 0 and the group is
                    ' excluded.
                    If restringirSaldoCero Then .CommandText &= vbCrLf & " HAVING ROUND(debe-haber, 2)<>0 "
                End If

                .CommandText &= vbCrLf & " ORDER BY l.vencimiento"

                ' The connection can be set at any point before Fill.
                .Connection = _Conexion

                Dim adapter As New MySqlDataAdapter(_Cmd)
                Dim datos As New DataTable
                adapter.Fill(datos)
                CargarLista(datos, lista)
            End With
            Return lista
        End Using
    End Function

End Class
