' Shared query methods of the libro_diario class read customer ledger lines from MySQL and return
' them as lists of libro_diario objects. Each method builds its SELECT text step by step in one
' MySqlCommand. Filters and their parameters are added only for the optional arguments the caller
' actually gave. The rows are then loaded into a DataTable through a MySqlDataAdapter and mapped
' either by CargarLista or by a hand-written loop. Several queries group lines, sum debe and
' haber, and keep only groups whose difference is not zero, so they return open amounts. Callers
' pass an open connection, except SumatoriaCuenta, which takes it from the session singleton.
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles

Partial Public Class libro_diario
#Region "Autos"
    ''' <summary>
    ''' Returns open customer instalments: ledger lines on the accounts reached through the customer
    ''' "CTA CTE" payment forms, summed per receipt and instalment. When no such payment form
    ''' exists, no query runs and the list comes back empty.
    ''' </summary>
    Public Shared Function FillListByCuotasCliente(ByRef _Conexion As MySqlConnection, Optional ByVal entidad_id As Integer = 0,
                                     Optional blackListId As List(Of Integer) = Nothing, Optional agruparPorCuenta As Boolean = False,
                                     Optional ByVal comprobante As String = "", Optional ByVal lstSucursales As List(Of sucursal) = Nothing,
                                     Optional conciliado As Boolean? = Nothing, Optional vencimiento As Date? = Nothing,
                                     Optional lstComprobante As List(Of String) = Nothing, Optional usuario_id As Integer = 0,
                                     Optional agruparPorVencimiento As Boolean = False, Optional RegReal As Boolean = True) As List(Of libro_diario)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of libro_diario)
            Dim cuentaid As String = ""
            With cmd
                Dim formaPagoCtaCte As New List(Of forma_pago)
                ' Takes the payment forms of type "CTA CTE" whose aplicable text contains
                ' "CLIENTE", compared in upper case so any casing matches.
                formaPagoCtaCte = ClsEnumerados.Instancia.Formas_Pago.Where(Function(f) f.tipo = "CTA CTE" And f.aplicable.ToUpper.Contains("CLIENTE")).ToList

                ' Both the parent account and the account itself of each form are collected,
                ' because the query matches on c.madre_id. For example, a form with cuenta_id 5
                ' whose account has madre_id 2 yields the text "2,5".
                Dim ixCuentas_id As IEnumerable(Of Integer) = formaPagoCtaCte.Select(
                    Function(x) x.Cuenta.madre_id).Union(formaPagoCtaCte.Select(Function(y) y.cuenta_id))
                cuentaid = String.Join(",", ixCuentas_id.Distinct())

                ' An empty id text means no matching payment form. Skipping the query here avoids
                ' building an "IN ()" clause.
                If cuentaid.Length > 0 Then

                    ' The field list is rewritten by text replacement, so debe and haber become
                    ' per-group sums, proceso_id becomes the smallest in the group, and
                    ' GROUP_CONCAT later gathers the ids of every summed line as text. This only
                    ' works while CAMPOS contains these exact substrings.
                    Dim camposSql As String = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber").Replace("l.proceso_id", "MIN(l.proceso_id) as proceso_id")
                    camposSql = camposSql.Replace("l.vencimiento", "MAX(l.vencimiento) as vencimiento") 'se necesita para las facturas agrupadas de las NCD

                    'PUSE UNA JOIN EN DONDE SE FIJA SI ES UNA CUENTA PADRE O NO, SI TRAE EL MADRE_ID PONE LAS CUENTAS HIJAS AUNQUE ESTAS NO SEAN ID MADRE
                    .CommandText = "SELECT " & camposSql & ",CAST(GROUP_CONCAT(l.id) AS CHAR) as group_concat_id FROM libro_diario l JOIN cuenta c ON c.id=l.cuenta_id 
 WHERE c.madre_id IN (" & cuentaid & ")  "
                    .Parameters.AddWithValue("?cuenta_id", cuentaid)

                    ' Only lines booked in the account's own currency are counted.
                    .CommandText &= " AND l.moneda_id=c.moneda_id "
                    ' The reg_real filter is always applied and defaults to True.
                    .CommandText &= " AND l.reg_real=?reg_real"
                    .Parameters.AddWithValue("?reg_real", RegReal)

                    ' An entidad_id of 0 means all customers. In that case the GROUP BY below also
                    ' splits by entidad_id, so different customers sharing a receipt and
                    ' instalment are not summed together.
                    If entidad_id <> 0 Then
                        .CommandText &= " AND entidad_id = ?entidad_id "
                        .Parameters.AddWithValue("?entidad_id", entidad_id)
                    End If
                    If usuario_id <> 0 Then
                        .CommandText &= " AND usuario_id = ?usuario_id "
                        .Parameters.AddWithValue("?usuario_id", usuario_id)
                    End If

                    ' Branch ids are joined with commas and the trailing comma is dropped; the
                    ' Count > 0 check guarantees there is one to drop. Without a list, the session
                    ' company's branches are used.
                    If lstSucursales IsNot Nothing AndAlso lstSucursales.Count > 0 Then
                        Dim strLstSucursales As String = ""
                        For Each s In lstSucursales
                            strLstSucursales &= s.id & ","
                        Next
                        strLstSucursales = strLstSucursales.Remove(strLstSucursales.Length - 1)
                        .CommandText &= " AND l.sucursal_id IN (" & strLstSucursales & ") "
                    Else
                        .CommandText &= " AND sucursal_id In (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                    End If

                    ' Lines whose ids are in the black list are left out before summing, so they
                    ' do not count toward any balance.
                    If blackListId IsNot Nothing AndAlso blackListId.Any Then
                        Dim IdsInBlackList As String = ""
                        For Each _id As Integer In blackListId
                            IdsInBlackList &= _id & ","
                        Next
                        If IdsInBlackList.Length > 0 Then
                            IdsInBlackList = IdsInBlackList.Remove(IdsInBlackList.Length - 1)
                        End If
                        .CommandText &= "AND l.id NOT IN (" & IdsInBlackList & ") "
                    End If

                    ' A non-empty comprobante is matched exactly. It can be combined with
                    ' lstComprobante, in which case both conditions must hold.
                    If comprobante <> "" Then
                        .CommandText &= " AND l.comprobante=?comprobante"
                        .Parameters.AddWithValue("?comprobante", comprobante)
                    End If

                    ' Each entry gets its own numbered parameter. A list of three yields IN
                    ' (?comprobante_lst0,?comprobante_lst1,?comprobante_lst2) with each value
                    ' bound separately.
                    If lstComprobante IsNot Nothing AndAlso lstComprobante.Count > 0 Then
                        Dim nombresComprobante As New List(Of String)
                        For i As Integer = 0 To lstComprobante.Count - 1
                            Dim nombreParam As String = "?comprobante_lst" & i
                            nombresComprobante.Add(nombreParam)
                            .Parameters.AddWithValue(nombreParam, lstComprobante(i))
                        Next
                        Dim strComprobante As String = String.Join(",", nombresComprobante)
                        .CommandText &= " AND l.comprobante IN (" & strComprobante & ")"
                    End If

                    If conciliado IsNot Nothing Then
                        .CommandText &= " AND l.conciliado=?conciliado"
                        .Parameters.AddWithValue("?conciliado", conciliado)
                    End If
                    ' vencimiento is an upper bound, so only lines due on or before that date are
                    ' kept.
                    If vencimiento IsNot Nothing Then
                        .CommandText &= " AND l.vencimiento <=?vencimiento"
                        .Parameters.AddWithValue("?vencimiento", vencimiento)
                    End If

                    ' There is one result row per receipt and instalment, split further by due
                    ' date, account or customer when requested.
                    .CommandText &= vbCrLf & "GROUP BY l.comprobante, l.cuota"
                    If agruparPorVencimiento Then
                        .CommandText &= ",l.vencimiento"
                    End If
                    If agruparPorCuenta Then
                        .CommandText &= ",l.cuenta_id"
                    End If
                    If entidad_id = 0 Then
                        .CommandText &= ",l.entidad_id"
                    End If
                    ' debe and haber here are the summed aliases. A group with debe 100 and haber
                    ' 100 drops out, while one with 100 and 40 stays.
                    .CommandText &= vbCrLf & "HAVING debe-haber<>0 "
                    ' The sort uses the vencimiento alias, which is the group's latest due date
                    ' because of the MAX replacement above.
                    .CommandText &= vbCrLf & "ORDER BY vencimiento "

                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    ' The DataTable rows are handed to CargarLista, which fills lst; lst is
                    ' returned empty when the table has no rows.
                    CargarLista(dt, lst)
                End If
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns the ungrouped ledger lines whose process belongs to the given process category. An
    ''' entidad_id of 0 means any customer, and a blank or whitespace-only comprobante means any
    ''' receipt.
    ''' </summary>
    Public Shared Function FillListByCuotasDebitadasCliente(ByRef _Conexion As MySqlConnection, entidad_id As Integer, comprobante As String,
                                                              idProcCatLiqBancaria As Integer) As List(Of libro_diario)
        Using cmd As New MySqlCommand
            Dim List As New List(Of libro_diario)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf
                .CommandText &= " JOIN proceso p ON p.id = l.proceso_id " & vbCrLf
                .CommandText &= " JOIN proceso_cat pc ON pc.id = p.proceso_cat_id " & vbCrLf
                .CommandText &= " WHERE pc.id = ?idProcCatLiqBancaria " & vbCrLf
                .Parameters.AddWithValue("?idProcCatLiqBancaria", idProcCatLiqBancaria)
                If entidad_id <> 0 Then
                    .CommandText &= " AND l.entidad_id = ?entidad_id "
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If Not String.IsNullOrWhiteSpace(comprobante) Then
                    .CommandText &= "And l.comprobante = ?comprobante " & vbCrLf
                    .Parameters.AddWithValue("?comprobante", comprobante)
                End If
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, List)
            End With
            Return List
        End Using
    End Function

    ''' <summary>
    ''' Returns a customer's open deposit balances: lines on the account of the service configured
    ''' as "SERVICIO SENA", summed per receipt and reconciliation state.
    ''' </summary>
    Public Shared Function FillListByAnticiposCliente(ByRef _Conexion As MySqlConnection,
        entidad_id As Integer, Optional conciliado As Boolean? = Nothing, Optional lstSucursalIds As List(Of Integer) = Nothing) As List(Of libro_diario)
        Using cmd As New MySqlCommand
            Dim List As New List(Of libro_diario)
            With cmd
                ' The service id comes back as text. It is looked up first in the cached service
                ' list, and only when it is missing there is the service loaded through its own
                ' FillByservicio.
                Dim idServicioSenas As String = parametro.GetValor("SERVICIO SENA", 1, "Servicio para tomar Señas")
                Dim servicioSenas As servicio = ClsEnumerados.Instancia.lstServicio.Find(Function(s) s.id = idServicioSenas)
                If servicioSenas Is Nothing Then
                    servicioSenas = New servicio
                    servicioSenas.FillByservicio(idServicioSenas, ClsVariablesSesion.Instancia.getConn)
                End If
                ' A service with no account (cuenta_id 0) stops here with an exception instead of
                ' querying account 0.
                If servicioSenas.cuenta_id = 0 Then
                    Throw New Exception("No se encontró la cuenta de señas")
                End If
                Dim camposSql As String = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
                ' A line qualifies when its currency is the account's currency or has the
                ' account's currency as its base. Unlike FillListByCuotasCliente, this query
                ' matches the exact account, not its children.
                .CommandText = "SELECT " & camposSql & " FROM libro_diario l 
 JOIN cuenta c ON c.id=l.cuenta_id
 JOIN moneda m ON m.id=l.moneda_id
 WHERE (m.id=c.moneda_id Or m.moneda_base_id=c.moneda_id) And l.cuenta_id=?cuenta_id"
                .Parameters.AddWithValue("?cuenta_id", servicioSenas.cuenta_id)

                ' Explicit branch ids take priority; otherwise the session company's branch list
                ' is used.
                If lstSucursalIds IsNot Nothing AndAlso lstSucursalIds.Any Then
                    .CommandText &= " And sucursal_id IN (" & ListaToString(lstSucursalIds) & ")"
                Else
                    .CommandText &= " And sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                .CommandText &= " And entidad_id = ?entidad_id "
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                ' The reconciliation filter is written as a bare boolean condition with no
                ' parameter. Nothing leaves both reconciled and unreconciled lines in.
                If Not IsNothing(conciliado) Then
                    .CommandText &= IIf(conciliado.Value, " And l.conciliado", " And Not l.conciliado")
                End If

                ' Grouping by conciliado keeps the reconciled and unreconciled parts of one
                ' receipt as separate rows.
                .CommandText &= vbCrLf & "GROUP BY l.comprobante,l.conciliado "
                .CommandText &= vbCrLf & "HAVING debe-haber<>0 "
                .CommandText &= vbCrLf & "ORDER BY vencimiento "
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, List)
            End With
            Return List
        End Using
    End Function

    ''' <summary>
    ''' Builds account statement rows for one customer, taking lines whose due date falls between
    ''' desde and hasta. Only the first matching "CTA CTE" customer payment form is used, and its
    ''' cuenta_id is compared with c.madre_id.
    ''' </summary>
    Public Shared Function FillListByEstadoCuenta(ByRef _Conexion As MySqlConnection,
                                                  entidad_id As Integer, desde As Date, hasta As Date,
                                                  Optional saldado As Boolean = True, Optional list_id_not_in As String = "", Optional AgruparPorCuenta As Boolean = False) As List(Of libro_diario)
        Using cmd As New MySqlCommand
            Dim List As New List(Of libro_diario)
            With cmd
                Dim formaPagoCtaCte As forma_pago = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "CTA CTE" And x.aplicable.ToUpper.Contains("CLIENTE"))
                Dim idCuenta As Integer = 0
                ' Without such a payment form, idCuenta stays 0 and the queries filter on madre_id
                ' = 0.
                If formaPagoCtaCte IsNot Nothing Then
                    idCuenta = formaPagoCtaCte.cuenta_id
                End If

                ' The receipt text is "Factura N° " with the invoice number, or 0 when the process
                ' has no invoice. cuotas counts the instalments of the row's own process.
                .CommandText = "SELECT l.id as id,p.fechahora, IFNULL(CONCAT('Factura N° ',f.nro_factura),0) as comprobante, cuota,
 (SELECT (COUNT(DISTINCT cuota))
 FROM libro_diario l
 JOIN cuenta c ON l.cuenta_id = c.id
 JOIN proceso p1 ON p1.id=l.proceso_id AND p1.id=p.id
 JOIN sucursal s ON s.id=l.sucursal_id
 JOIN empresa e ON s.empresa_id = e.id
 LEFT JOIN factura f ON f.proceso_id=p1.id
 WHERE l.entidad_id = ?entidad_id
 AND c.madre_id = " & idCuenta & "
 GROUP BY l.proceso_id) as cuotas,
 sum(debe-haber) as saldo,l.vencimiento,s.id as sucursal_id
 FROM libro_diario l
 JOIN cuenta c ON l.cuenta_id = c.id
 JOIN proceso p ON p.id=l.proceso_id
 JOIN sucursal s ON s.id=l.sucursal_id
 JOIN empresa e ON s.empresa_id = e.id
 LEFT JOIN factura f ON f.proceso_id=p.id
 WHERE l.entidad_id = ?entidad_id 
 AND c.madre_id = " & idCuenta & "
 AND DATE_FORMAT(l.vencimiento,  '%Y %m %d') BETWEEN DATE_FORMAT(?desde, '%Y %m %d') and DATE_FORMAT(?hasta, '%Y %m %d')"
                ' The lines left out are left out of the sums, before the grouping.
                If list_id_not_in <> "" Then
                    ' Entries are split on commas, empty ones are dropped, and each is trimmed and
                    ' parsed as Long. So " 4, 7,,9" becomes "4,7,9", and a non-numeric entry
                    ' throws a FormatException before any query runs.
                    Dim idsNotIn As String = String.Join(",", list_id_not_in.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Long.Parse(x.Trim())))
                    .CommandText &= " AND l.id NOT IN (" & idsNotIn & ")"
                End If
                ' The result has one row per process, instalment and branch, split further per
                ' account when AgruparPorCuenta is True.
                .CommandText &= vbCrLf & " GROUP BY l.proceso_id, cuota, sucursal_id"
                If AgruparPorCuenta Then
                    .CommandText &= ", cuenta_id"
                End If
                .CommandText &= vbCrLf
                ' When saldado is True (the default), only groups with a non-zero balance are
                ' returned; when False, settled groups come back too.
                If saldado Then .CommandText &= " HAVING sum(l.debe-l.haber) <> 0" & vbCrLf
                ' Parameters are named, so adding them after the text is complete does not change
                ' their binding. The ?entidad_id value serves both the outer query and the cuotas
                ' subquery.
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' The columns here differ from CAMPOS (cuotas, saldo, fechahora), so rows are
                ' mapped by hand. Each DBNull falls back to 0, an empty string or 1900-01-01.
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim dcd As New libro_diario '(Libro_diario Deda de Captura de Datos)
                        If dr.Item("id") IsNot DBNull.Value Then
                            dcd.id = dr.Item("id")
                        Else
                            dcd.id = 0
                        End If
                        If dr.Item("sucursal_id") IsNot DBNull.Value Then
                            dcd.sucursal_id = dr.Item("sucursal_id")
                        Else
                            dcd.sucursal_id = 0
                        End If
                        If dr.Item("vencimiento") IsNot DBNull.Value Then
                            dcd.vencimiento = Date.Parse(dr.Item("vencimiento").ToString)
                        Else
                            dcd.vencimiento = "1900-01-01 00:00:00"
                        End If
                        If dr.Item("cuota") IsNot DBNull.Value Then
                            dcd.cuota = dr.Item("cuota")
                        Else
                            dcd.cuota = 0
                        End If
                        If dr.Item("fechahora") IsNot DBNull.Value Then
                            dcd.fechahora = Date.Parse(dr.Item("fechahora").ToString)
                        Else
                            dcd.fechahora = "1900-01-01 00:00:00"
                        End If
                        If dr.Item("comprobante") IsNot DBNull.Value Then
                            dcd.comprobante = dr.Item("comprobante")
                        Else
                            dcd.comprobante = ""
                        End If
                        If dr.Item("cuotas") IsNot DBNull.Value Then
                            dcd.cuotas = dr.Item("cuotas")
                        Else
                            dcd.cuotas = 0
                        End If
                        If dr.Item("saldo") IsNot DBNull.Value Then
                            dcd.saldo = dr.Item("saldo")
                        Else
                            dcd.saldo = 0
                        End If
                        List.Add(dcd)
                    Next
                End If
            End With
            Return List
        End Using
    End Function

    ''' <summary>
    ''' Returns debe minus haber for one account, branch and currency, using the session connection
    ''' rather than a parameter.
    ''' </summary>
    Public Shared Function SumatoriaCuenta(CuentaID As Integer, SucursalID As Integer, MonedaID As Integer) As Decimal
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT SUM(debe)-SUM(haber) FROM libro_diario 
WHERE cuenta_id=?cuenta_id AND moneda_id=?moneda_id AND sucursal_id=?sucursal_id
"
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("?cuenta_id", CuentaID)
                .Parameters.AddWithValue("?moneda_id", MonedaID)
                .Parameters.AddWithValue("?sucursal_id", SucursalID)
                Dim resultado As Object = .ExecuteScalar
                ' With no matching lines, SUM yields NULL, so the check fails. Returning Nothing
                ' from a Decimal function gives 0.
                If IsNumeric(resultado) Then
                    Return resultado
                Else
                    Return Nothing
                End If
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns open balances of lines due between desde and hasta whose account has parent
    ''' 11410100, summed per account, receipt and instalment and sorted by due date.
    ''' </summary>
    Public Shared Function FillListDeudas(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date,
                                          Optional entidad_id As Integer = 0, Optional IdBlackList As List(Of Integer) = Nothing) As List(Of libro_diario)
        Using cmd As New MySqlCommand
            Dim List As New List(Of libro_diario)
            With cmd
                Dim camposSql As String = CAMPOS
                camposSql = camposSql.Replace("l.debe", "SUM(l.debe) as debe")
                camposSql = camposSql.Replace("l.haber", "SUM(l.haber) as haber")
                .CommandText = "SELECT " & camposSql & " FROM libro_diario as l JOIN cuenta c on l.cuenta_id=c.id
 WHERE (vencimiento BETWEEN ?desde AND ?hasta) AND madre_id=11410100"
                ' A customer filter is added only for a positive entidad_id; 0 or a negative value
                ' keeps every customer.
                If entidad_id > 0 Then
                    .CommandText &= " AND (entidad_id=?id)"
                    .Parameters.AddWithValue("?id", entidad_id)
                End If

                ' Black-listed line ids are excluded before summing; the Count > 0 check makes
                ' removing the trailing comma safe.
                If IdBlackList IsNot Nothing AndAlso IdBlackList.Count > 0 Then
                    Dim idsblacklist As String = ""
                    For Each _id As Integer In IdBlackList
                        idsblacklist &= _id & ","
                    Next
                    idsblacklist = idsblacklist.Remove(idsblacklist.Length - 1)
                    .CommandText &= " AND l.id NOT IN (" & idsblacklist & ")"
                End If

                ' debe and haber in HAVING are the summed aliases, so fully paid instalments drop
                ' out.
                .CommandText &= " GROUP BY cuenta_id, comprobante,cuota
 HAVING (debe-haber) <> 0
 ORDER BY vencimiento"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Each column is checked for DBNull and defaulted, as in FillListByEstadoCuenta.
                ' Here debe, haber, proceso_id and cuenta_id are also read.
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim dcd As New libro_diario
                        If dr.Item("id") IsNot DBNull.Value Then
                            dcd.id = dr.Item("id")
                        Else
                            dcd.id = 0
                        End If
                        If dr.Item("debe") IsNot DBNull.Value Then
                            dcd.debe = dr.Item("debe")
                        Else
                            dcd.debe = 0
                        End If
                        If dr.Item("haber") IsNot DBNull.Value Then
                            dcd.haber = dr.Item("haber")
                        Else
                            dcd.haber = 0
                        End If
                        If dr.Item("sucursal_id") IsNot DBNull.Value Then
                            dcd.sucursal_id = dr.Item("sucursal_id")
                        Else
                            dcd.sucursal_id = 0
                        End If
                        If dr.Item("vencimiento") IsNot DBNull.Value Then
                            dcd.vencimiento = Date.Parse(dr.Item("vencimiento").ToString)
                        Else
                            dcd.vencimiento = "1900-01-01 00:00:00"
                        End If
                        If dr.Item("cuota") IsNot DBNull.Value Then
                            dcd.cuota = dr.Item("cuota")
                        Else
                            dcd.cuota = 0
                        End If
                        If dr.Item("comprobante") IsNot DBNull.Value Then
                            dcd.comprobante = dr.Item("comprobante")
                        Else
                            dcd.comprobante = ""
                        End If
                        If dr.Item("cuotas") IsNot DBNull.Value Then
                            dcd.cuotas = dr.Item("cuotas")
                        Else
                            dcd.cuotas = 0
                        End If
                        If dr.Item("proceso_id") IsNot DBNull.Value Then
                            dcd.proceso_id = dr.Item("proceso_id")
                        Else
                            dcd.proceso_id = 0
                        End If
                        If dr.Item("cuenta_id") IsNot DBNull.Value Then
                            dcd.cuenta_id = dr.Item("cuenta_id")
                        Else
                            dcd.cuenta_id = 0
                        End If
                        ' The balance is computed from the summed values instead of being
                        ' selected; for example, debe 300 and haber 120 give saldo 180.
                        dcd.saldo = dcd.debe - dcd.haber
                        ' fechahora is not a column of this query; it is taken from the line's
                        ' Proceso object after proceso_id has been set.
                        dcd.fechahora = dcd.Proceso.fechahora
                        List.Add(dcd)
                    Next
                End If
            End With
            Return List
        End Using
    End Function
#End Region
End Class
