' Shared query functions over the libro_diario table plus the instance properties of one row. Each
' function starts from the CAMPOS column list, often rewriting debe and haber into sums. It then
' appends joins, filters and a GROUP BY/HAVING to the command text. It fills a DataTable through a
' MySqlDataAdapter and hands the rows to CargarLista before returning the list. Branch filters
' fall back to the session company's StringIdsSucursales when no single branch is given. The
' related Cuenta, Entidad, Moneda and Proceso objects are loaded lazily on first read and then
' kept.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports Newtonsoft.Json

Partial Public Class libro_diario


    ''' <summary>
    ''' Returns one row per open installment of customer current-account entries, with debe and
    ''' haber summed per group. Optional filters narrow the rows by entity ids, one branch or a
    ''' comprobante pattern.
    ''' </summary>
    Public Shared Function FillListAyudasEconomicas(ByRef _Conexion As MySqlConnection, _
                                                    Optional lstEntidadId As List(Of Integer) = Nothing, _
                                                    Optional sucursal_id As Integer = 0, _
                                                    Optional ByVal comprobante As String = "") As List(Of libro_diario)

        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of libro_diario)
            With _Comando
                Dim lstCtasAux As New List(Of Integer)
                ' Collects the accounts behind payment forms of type CTA CTE whose aplicable text
                ' contains CLIENTE in any letter case. For an imputable account ("S") its parent
                ' is taken, so the later madre_id test reaches all sibling sub-accounts.
                For Each f In ClsEnumerados.Instancia.Formas_Pago.Where(Function(fp) fp.tipo = "CTA CTE" And fp.aplicable.ToUpper.Contains("CLIENTE")).ToList()
                    If f.Cuenta.imputable = "S" Then
                        lstCtasAux.Add(f.Cuenta.madre_id)
                    Else
                        lstCtasAux.Add(f.Cuenta.id)
                    End If
                Next

                Dim select_fields = libro_diario.CAMPOS
                ' The sums take the aliases debe and haber, which the HAVING clause below refers
                ' to by name.
                select_fields = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
                ' Each grouped row also carries the ids of the entries it merged as text, e.g.
                ' "12,15,18", so callers can trace the group back to its rows.
                select_fields += ",CAST(GROUP_CONCAT(l.id) AS CHAR) as group_concat_id "
                .CommandText = "SELECT " & select_fields & " FROM libro_diario l " & vbCrLf &
                    " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf &
                    " JOIN moneda m ON m.id=l.moneda_id" & vbCrLf
                ' Keeps entries whose currency is the account's currency, or whose currency has
                ' the account's currency as its base.
                .CommandText &= " WHERE (c.moneda_id=l.moneda_id OR m.moneda_base_id=c.moneda_id)"

                ' With no matching payment forms no account filter is added, and every account
                ' passing the currency test is read.
                If lstCtasAux.Count > 0 Then
                    Dim strIdsFormas As String = ""
                    For Each id As Integer In lstCtasAux
                        strIdsFormas &= id & ","
                    Next
                    ' Drops the trailing comma, e.g. "4,9," becomes "4,9". The list is non-empty
                    ' here, so the string has at least one character to remove.
                    strIdsFormas = strIdsFormas.Remove(strIdsFormas.Length - 1)
                    ' Matches entries posted directly to a listed account as well as those posted
                    ' to any child account of one.
                    .CommandText &= " AND (l.cuenta_id IN (" & strIdsFormas & ") OR c.madre_id IN (" & strIdsFormas & "))"
                End If

                If lstEntidadId IsNot Nothing AndAlso lstEntidadId.Count > 0 Then
                    Dim strentidades As String = ""
                    For Each id As Integer In lstEntidadId
                        strentidades &= id & ","
                    Next
                    strentidades = strentidades.Remove(strentidades.Length - 1)
                    .CommandText &= " AND l.entidad_id IN (" & strentidades & ")"
                End If

                ' An empty comprobante adds no filter. Because LIKE is used, the caller may pass %
                ' or _ wildcards.
                If comprobante <> "" Then
                    .CommandText &= " AND l.comprobante LIKE ?comprobante"
                    .Parameters.AddWithValue("?comprobante", comprobante)
                End If

                ' A sucursal_id of 0 means all branches of the session company.
                If sucursal_id <> 0 Then
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText &= " AND l.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ")"
                End If

                ' Grouping by account, branch, comprobante, due date, installment and entity makes
                ' each row one installment balance.
                .CommandText &= vbCrLf & " GROUP BY l.cuenta_id,l.sucursal_id, l.comprobante, l.vencimiento, l.cuota, l.entidad_id" & vbCrLf
                ' Drops settled groups: debe 1000 and haber 400 gives 600 and the row is kept;
                ' debe 500 and haber 500 gives 0 and the row is dropped.
                .CommandText &= vbCrLf & " HAVING debe-haber<>0 " & vbCrLf
                .CommandText &= vbCrLf & " ORDER BY l.vencimiento" & vbCrLf

                .Connection = _Conexion

                Dim _Dt As New DataTable
                _Dt = New DataTable
                Dim _Da As New MySqlDataAdapter(_Comando)
                ' Fill opens the connection itself if it is closed and returns it to that state
                ' afterwards.
                _Da.Fill(_Dt)

                ' CargarLista receives both the table and _Lista, and _Lista is returned once that
                ' call finishes.
                CargarLista(_Dt, _Lista)

            End With

            Return _Lista
        End Using


    End Function
    ''' <summary>
    ''' Reads cash-sheet movements joined to their proceso. Rows come either per process and account
    ''' in time order, or, with agruparSaldos, as one nonzero balance per account.
    ''' </summary>
    Public Shared Function FillListPlanillaCaja(ByRef _Conexion As MySqlConnection,
                                                Optional lst_cuenta_id As List(Of Integer) = Nothing,
                                                Optional desde As Date = Nothing,
                                                Optional hasta As Date = Nothing,
                                                Optional ByVal sucursal_id As Integer = 0,
                                                Optional ByVal conciliado As Boolean? = Nothing,
                                                Optional ByVal agruparSaldos As Boolean = False,
                                                Optional filtrarPorHora As Boolean = False,
                                                Optional caja_id As Integer = 0) As List(Of libro_diario)

        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of libro_diario)
            With _Comando
                Dim select_fields = libro_diario.CAMPOS
                select_fields = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
                ' The process timestamp is returned in the vencimiento column, so callers see the
                ' movement time there rather than a due date.
                select_fields = select_fields.Replace("l.vencimiento", "p.fechahora as vencimiento")
                .CommandText = "SELECT " & select_fields & " FROM libro_diario l " & vbCrLf &
                    " JOIN moneda m on m.id=l.moneda_id" & vbCrLf &
                    " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf &
                    " JOIN proceso p ON p.id=l.proceso_id" & vbCrLf
                ' The inner join keeps only processes whose caja_operacion belongs to the given
                ' caja. A caja_id of 0 or less leaves all cash boxes.
                If caja_id > 0 Then
                    .CommandText &= String.Format(" JOIN caja_operacion co ON co.id=p.caja_operacion_id AND co.caja_id=?caja_id {0}", vbCrLf)
                    .Parameters.AddWithValue("?caja_id", caja_id)
                End If
                ' Besides the currency test used elsewhere in this class, only entries with
                ' reg_real set are read.
                .CommandText &= " WHERE (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) AND l.reg_real "

                If lst_cuenta_id IsNot Nothing AndAlso lst_cuenta_id.Count > 0 Then
                    Dim strCuentas As String = ""
                    For Each id As Integer In lst_cuenta_id
                        strCuentas &= id & ","
                    Next
                    strCuentas = strCuentas.Remove(strCuentas.Length - 1)
                    .CommandText &= " AND l.cuenta_id IN (" & strCuentas & ")"
                End If

                ' A Date parameter left out arrives as Nothing, which is Date.MinValue. The second
                ' test also skips whatever dbCOLUMNS reports as the default for Date.
                If desde <> Nothing AndAlso desde <> dbCOLUMNS.getDefaultValue(desde.GetType()) Then
                    If filtrarPorHora Then
                        .CommandText &= " AND p.fechahora>=?desde"
                        ' With filtrarPorHora the start is cut to the minute, e.g. 08:15:42
                        ' becomes 08:15:00.
                        Dim aux As New Date(desde.Year, desde.Month, desde.Day, desde.Hour, desde.Minute, 0)
                        .Parameters.AddWithValue("?desde", aux)
                    Else
                        .CommandText &= " AND p.fechahora>=?desde"
                        ' Without filtrarPorHora the start is moved to midnight of that day.
                        Dim aux As New Date(desde.Year, desde.Month, desde.Day, 0, 0, 0)
                        .Parameters.AddWithValue("?desde", aux)
                    End If
                End If
                If hasta <> Nothing AndAlso hasta <> dbCOLUMNS.getDefaultValue(hasta.GetType()) Then
                    If filtrarPorHora Then
                        .CommandText &= " AND p.fechahora<=?hasta"
                        ' The end keeps its minute and gets second 59, e.g. 14:30:20 becomes
                        ' 14:30:59, so the whole final minute is included.
                        Dim aux As New Date(hasta.Year, hasta.Month, hasta.Day, hasta.Hour, hasta.Minute, 59)
                        .Parameters.AddWithValue("?hasta", aux)
                    Else
                        .CommandText &= " AND p.fechahora<=?hasta"
                        ' Without filtrarPorHora the end becomes 23:59:59 of that day, so the
                        ' whole day is included.
                        Dim aux As New Date(hasta.Year, hasta.Month, hasta.Day, 23, 59, 59)
                        .Parameters.AddWithValue("?hasta", aux)
                    End If
                End If

                If sucursal_id <> 0 Then
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText &= " AND l.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ")"
                End If

                ' Nothing leaves both reconciled and unreconciled entries. True or False restricts
                ' the rows to that state.
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If

                ' The saldo mode has no ORDER BY and drops zero balances. The detail mode sums per
                ' process and account and keeps zero totals.
                If agruparSaldos Then
                    .CommandText &= vbCrLf & " GROUP BY l.cuenta_id" & vbCrLf
                    .CommandText &= " HAVING debe-haber<>0 "
                Else
                    .CommandText &= vbCrLf & " GROUP BY l.proceso_id,l.cuenta_id" & vbCrLf
                    .CommandText &= vbCrLf & " ORDER BY p.fechahora"
                End If

                .Connection = _Conexion

                Dim _Dt As New DataTable
                _Dt = New DataTable
                Dim _Da As New MySqlDataAdapter(_Comando)
                _Da.Fill(_Dt)

                CargarLista(_Dt, _Lista)

            End With

            Return _Lista
        End Using

    End Function
    ''' <summary>
    ''' Reads entries on the bank accounts registered for the session company. Optional filters
    ''' narrow them by due-date range and by bank reconciliation state, and agruparParaSaldo turns
    ''' them into per-account totals.
    ''' </summary>
    Public Shared Function FillListBancos(ByRef _Conexion As MySqlConnection,
                                          Optional desde As Date = Nothing,
                                          Optional hasta As Date = Nothing,
                                          Optional conciliadoBanco As Boolean? = Nothing,
                                          Optional agruparParaSaldo As Boolean = False) As List(Of libro_diario)

        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of libro_diario)
            With _Comando
                Dim select_fields = libro_diario.CAMPOS
                ' The amounts are summed only in saldo mode. Otherwise each entry is returned as
                ' its own row.
                If agruparParaSaldo Then
                    select_fields = select_fields.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
                End If
                .CommandText = "SELECT " & select_fields & " FROM libro_diario l " & vbCrLf &
                    " JOIN moneda m ON m.id=l.moneda_id" & vbCrLf &
                    " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf &
                    " LEFT JOIN banco_conciliacion bc on bc.libro_diario_id=l.id" & vbCrLf &
                    " WHERE (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) AND l.reg_real " &
                    " AND l.cuenta_id IN (SELECT cuenta_id FROM banco_sucursal_cuenta WHERE empresa_id=?empresa_id)"

                ' The account list comes from banco_sucursal_cuenta for the session company. No
                ' branch filter is applied in this function.
                .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

                If desde <> Nothing Then
                    ' Only the date parts are compared, so both bounds include their whole day.
                    .CommandText &= " AND DATE(l.vencimiento)>=?desde"
                    .Parameters.AddWithValue("?desde", desde.Date)
                End If
                If hasta <> Nothing Then
                    .CommandText &= " AND DATE(l.vencimiento)<=?hasta"
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If

                ' For a Boolean? value, Nothing fails both tests: the If treats Nothing as False,
                ' and Nothing = False yields Nothing. True keeps reconciled entries and False
                ' keeps unreconciled ones.
                If conciliadoBanco Then
                    .CommandText &= " AND NOT ISNULL(bc.banco_conciliado)"
                ElseIf conciliadoBanco = False Then
                    .CommandText &= " AND ISNULL(bc.banco_conciliado)"
                End If

                If agruparParaSaldo Then
                    .CommandText &= vbCrLf & " GROUP BY l.cuenta_id"
                End If


                .Connection = _Conexion

                Dim _Dt As New DataTable
                _Dt = New DataTable
                Dim _Da As New MySqlDataAdapter(_Comando)
                _Da.Fill(_Dt)

                CargarLista(_Dt, _Lista)

            End With

            Return _Lista
        End Using

    End Function
    ''' <summary>
    ''' Finds entity and comprobante balances on the capital, interest and IVA accounts of the
    ''' economic-aid types that are due by Hasta. It keeps only those with no punitorio entry yet
    ''' for the same comprobante, entity and due month.
    ''' </summary>
    Public Shared Function FillListPunitoriosPendientes(Hasta As Date, Optional agruparCuota As Boolean = True) As List(Of libro_diario)

        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of libro_diario)
            With _Comando
                ' The session connection is used and Fill opens it if needed. No connection
                ' parameter is taken.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim lstCtaId As New List(Of Integer)
                Dim lstPunitoriosIds As New List(Of Integer)
                For Each ay In ClsEnumerados.Instancia.lstAyudaEconomicaTipo
                    ' Each account id is added once even when several aid types share it.
                    If Not lstCtaId.Contains(ay.cuenta_capital_id) Then lstCtaId.Add(ay.cuenta_capital_id)
                    If Not lstCtaId.Contains(ay.cuenta_interes_id) Then lstCtaId.Add(ay.cuenta_interes_id)
                    If Not lstCtaId.Contains(ay.cuenta_iva_id) Then lstCtaId.Add(ay.cuenta_iva_id)
                    If Not lstPunitoriosIds.Contains(ay.cuenta_punitorio_id) Then lstPunitoriosIds.Add(ay.cuenta_punitorio_id)
                Next

                ' An empty list becomes "0", so the IN clause stays valid SQL and simply matches
                ' no account id of 0.
                Dim strCtaIds As String = If(lstCtaId.Count > 0, String.Join(",", lstCtaId), "0")
                Dim strPunitoriosIds As String = If(lstPunitoriosIds.Count > 0, String.Join(",", lstPunitoriosIds), "0")

                Dim select_fields = libro_diario.CAMPOS
                select_fields = select_fields.Replace("l.debe", "SUM(l.debe) as debe")
                select_fields = select_fields.Replace("l.haber", "SUM(l.haber) as haber")
                If Not agruparCuota Then
                    ' The trailing comma keeps the replacement from also hitting l.cuotas, which
                    ' starts with l.cuota. Per comprobante, the latest installment number and due
                    ' date are reported.
                    select_fields = select_fields.Replace("l.cuota,", "MAX(l.cuota) as cuota,")
                    select_fields = select_fields.Replace("l.vencimiento", "MAX(l.vencimiento) as vencimiento")
                End If
                ' The self-join looks for a punitorio row with the same comprobante and entity,
                ' due in the same year and month as the debt row, within the company's branches.
                ' ISNULL(ldp.id) then keeps only debt rows where none exists.
                .CommandText = "SELECT " & select_fields & " FROM libro_diario l" & vbCrLf &
                    " LEFT JOIN libro_diario ldp on ldp.comprobante=l.comprobante and ldp.entidad_id=l.entidad_id and ldp.cuenta_id IN (" & strPunitoriosIds & ") and year(ldp.vencimiento)=year(l.vencimiento) and month(ldp.vencimiento)=month(l.vencimiento) AND ldp.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ")" & vbCrLf &
                    " WHERE l.vencimiento <= ?hasta AND l.cuenta_id in (" & strCtaIds & ") AND l.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ")  AND ISNULL(ldp.id)" & vbCrLf &
                    " GROUP BY l.entidad_id,l.comprobante"
                If agruparCuota Then
                    .CommandText &= ",l.cuota"
                End If
                ' Only positive outstanding amounts are returned, e.g. debe 300 and haber 100 is
                ' kept; overpaid or settled groups are dropped.
                .CommandText &= vbCrLf & " HAVING sum(l.debe)-sum(l.haber)>0" & vbCrLf
                .Parameters.AddWithValue("?hasta", Hasta)

                Dim _Dt As New DataTable
                Dim _Da As New MySqlDataAdapter(_Comando)
                _Da.Fill(_Dt)

                CargarLista(_Dt, _Lista)

            End With

            Return _Lista
        End Using

    End Function

    ''' <summary>
    ''' Returns customer current-account balances accumulated before Desde, one row per entity,
    ''' comprobante, installment and due date. Each amount is passed through spCotizar with its
    ''' currency id before summing.
    ''' </summary>
    Public Shared Function FillSaldosCtaCtexVendedor(Desde As Date, Optional conciliados As Boolean? = Nothing) As List(Of libro_diario)

        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of libro_diario)
            With _Comando

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim select_fields = libro_diario.CAMPOS
                select_fields = select_fields.Replace("l.debe", "SUM(spCotizar(l.moneda_id,l.debe)) as debe")
                select_fields = select_fields.Replace("l.haber", "SUM(spCotizar(l.moneda_id,l.haber)) as haber")

                ' Accounts qualify when they, or their parent, are the parent account of a
                ' forma_pago with aplicable starting with CLIENTE and tipo CTA CTE.
                Dim where = "(cu.madre_id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE') OR cu.id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE')) AND (l.moneda_id=cu.moneda_id OR m.moneda_base_id=cu.moneda_id)"
                .CommandText = "SELECT " & select_fields & " FROM libro_diario l" & vbCrLf &
                    " JOIN moneda m ON m.id=l.moneda_id" & vbCrLf &
                    " JOIN cuenta cu ON cu.id=l.cuenta_id" & vbCrLf &
                    " JOIN proceso p ON p.id=l.proceso_id" & vbCrLf &
                    "-- LEFT JOIN factura f on f.proceso_id=l.proceso_id" & vbCrLf &
                    "-- LEFT JOIN usuario u on u.entidad_id=f.usuario_id" & vbCrLf &
                    " WHERE l.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ") AND " & where & vbCrLf
                ' Strictly before Desde, so activity on Desde itself is left to the period query.
                .CommandText &= "AND DATE(p.fechahora) < ?desde " & vbCrLf
                .Parameters.AddWithValue("?desde", Desde.Date)

                If conciliados Then
                    .CommandText &= " AND l.conciliado" & vbCrLf
                ElseIf conciliados = False Then
                    .CommandText &= " AND NOT l.conciliado" & vbCrLf
                End If


                .CommandText &= "GROUP BY l.entidad_id,l.comprobante,l.cuota,l.vencimiento" & vbCrLf
                ' Rounding to two decimals drops residues from the conversion, e.g. 100.004 minus
                ' 100.000 rounds to 0.00 and the row is omitted. Both positive and negative
                ' balances are kept.
                .CommandText &= "HAVING ROUND(SUM(spCotizar(l.moneda_id,l.debe))-SUM(spCotizar(l.moneda_id,l.haber)),2)<>0 " & vbCrLf

                Dim _Dt As New DataTable
                Dim _Da As New MySqlDataAdapter(_Comando)
                _Da.Fill(_Dt)

                CargarLista(_Dt, _Lista)

            End With

            Return _Lista
        End Using

    End Function
    ''' <summary>
    ''' Same grouping and conversion as FillSaldosCtaCtexVendedor, but for process dates from Desde
    ''' to Hasta inclusive. Only entries whose process has a factura linked to a usuario are read.
    ''' </summary>
    Public Shared Function FillCtaCtexVendedor(Desde As Date, Hasta As Date, Optional conciliados As Boolean? = Nothing) As List(Of libro_diario)

        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of libro_diario)
            With _Comando

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim select_fields = libro_diario.CAMPOS
                select_fields = select_fields.Replace("l.debe", "SUM(spCotizar(l.moneda_id,l.debe)) as debe")
                select_fields = select_fields.Replace("l.haber", "SUM(spCotizar(l.moneda_id,l.haber)) as haber")

                Dim where = "(cu.madre_id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE') OR cu.id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE')) AND (l.moneda_id=cu.moneda_id OR m.moneda_base_id=cu.moneda_id)"
                .CommandText = "SELECT " & select_fields & " FROM libro_diario l" & vbCrLf &
                    " JOIN moneda m ON m.id=l.moneda_id" & vbCrLf &
                    " JOIN cuenta cu ON cu.id=l.cuenta_id" & vbCrLf &
                    " JOIN proceso p ON p.id=l.proceso_id" & vbCrLf &
                    " JOIN factura f on f.proceso_id=l.proceso_id" & vbCrLf &
                    " JOIN usuario u on u.entidad_id=f.usuario_id" & vbCrLf &
                    " WHERE l.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ") AND " & where & vbCrLf
                .CommandText &= "AND DATE(p.fechahora) BETWEEN ?desde AND ?hasta" & vbCrLf
                .Parameters.AddWithValue("?desde", Desde.Date)
                .Parameters.AddWithValue("?hasta", Hasta.Date)

                If conciliados Then
                    .CommandText &= " AND l.conciliado" & vbCrLf
                ElseIf conciliados = False Then
                    .CommandText &= " AND NOT l.conciliado" & vbCrLf
                End If


                .CommandText &= "GROUP BY l.entidad_id,l.comprobante,l.cuota,l.vencimiento" & vbCrLf
                ' Unlike the opening-balance query, only positive balances are returned here.
                .CommandText &= "HAVING ROUND(SUM(spCotizar(l.moneda_id,l.debe))-SUM(spCotizar(l.moneda_id,l.haber)),2)>0 " & vbCrLf

                Dim _Dt As New DataTable
                Dim _Da As New MySqlDataAdapter(_Comando)
                _Da.Fill(_Dt)

                CargarLista(_Dt, _Lista)

            End With

            Return _Lista
        End Using

    End Function

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property cuota() As Integer
        Get
            Return _cuota
        End Get
        Set(ByVal value As Integer)
            _cuota = value
        End Set
    End Property

    Public Property cuotas() As Integer
        Get
            Return _cuotas
        End Get
        Set(ByVal value As Integer)
            _cuotas = value
        End Set
    End Property

    Public Property debe() As Decimal
        Get
            Return _debe
        End Get
        Set(ByVal value As Decimal)
            _debe = value
        End Set
    End Property

    Public Property haber() As Decimal
        Get
            Return _haber
        End Get
        Set(ByVal value As Decimal)
            _haber = value
        End Set
    End Property

    Public Property conciliado() As Boolean
        Get
            Return _conciliado
        End Get
        Set(ByVal value As Boolean)
            _conciliado = value
        End Set
    End Property

    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal value As Date)
            _vencimiento = value
        End Set
    End Property

    Public Property reg_real() As Boolean
        Get
            Return _reg_real
        End Get
        Set(ByVal value As Boolean)
            _reg_real = value
        End Set
    End Property

    Public Property comprobante() As String
        Get
            Return _comprobante
        End Get
        Set(ByVal value As String)
            _comprobante = value
        End Set
    End Property

    Public Property cuenta_id() As Integer
        Get
            Return _cuenta_id
        End Get
        Set(ByVal value As Integer)
            _cuenta_id = value
        End Set
    End Property

    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal value As Integer)
            _proceso_id = value
        End Set
    End Property

    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
        End Set
    End Property

    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property

    Public Property moneda_id() As Integer
        Get
            Return _moneda_id
        End Get
        Set(ByVal value As Integer)
            _moneda_id = value
        End Set
    End Property

    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Public Property Cuenta() As cuenta
        Get
            ' On first read an empty cuenta is created and replaced by the cached account with
            ' this cuenta_id, if found. The getter returns the empty object when no match exists,
            ' so it does not return Nothing in that case.
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If cuenta_id > 0 Then
                    ' The lookup uses the in-memory ClsEnumerados list, not the database. Changing
                    ' cuenta_id after the first read does not refresh _Cuenta.
                    Dim cta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_id)
                    If cta IsNot Nothing Then
                        _Cuenta = cta
                    End If
                End If
            End If
            Return _Cuenta
        End Get
        Set(ByVal value As cuenta)
            _Cuenta = value
        End Set
    End Property

    Public Property Entidad() As entidad
        Get
            ' Unlike Cuenta and Moneda, the first read queries the database on the session
            ' connection, so reading Entidad across many rows costs one query each.
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If entidad_id > 0 Then
                    _Entidad.FillByEntidad(entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Public Property Moneda() As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                ' This test uses <> 0 where the other lookups use > 0. The match comes from the
                ' cached currency list.
                If _moneda_id <> 0 Then
                    Dim mon = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = _moneda_id)
                    If mon IsNot Nothing Then
                        _Moneda = mon
                    End If
                End If
            End If
            Return _Moneda
        End Get
        Set(ByVal value As moneda)
            _Moneda = value
        End Set
    End Property

    Public Property Proceso() As proceso
        Get
            ' FillByproceso runs on the first read even when _proceso_id is 0, and the result is
            ' kept until the setter replaces it.
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(ByVal value As proceso)
            _Proceso = value
        End Set
    End Property

End Class
