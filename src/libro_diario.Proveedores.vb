' Reads ledger rows (libro_diario) for supplier and customer account statements and returns them
' as List(Of libro_diario). Each method builds one MySQL SELECT from the shared CAMPOS column
' list, rewrites some of its columns with plain text Replace, adds optional filters, fills a
' DataTable through MySqlDataAdapter and hands it to CargarLista to build the list. The filters
' follow one pattern: zero, Nothing or an empty list means no filter, and a zero sucursal_id falls
' back to the session company's branch list. The rewrites only work while CAMPOS contains the
' literal texts "l.id", "l.debe", "l.haber", "l.vencimiento" and "l.comprobante".
Imports MySql.Data.MySqlClient
Imports modRecursos

Partial Public Class libro_diario

    ''' <summary>
    ''' Returns ledger rows for the given accounts and their child accounts, with optional date,
    ''' entity, branch and flag filters, or one balance row per entity and account when agrupar is
    ''' set.
    ''' </summary>
    Public Shared Function FillListCuentaProveedor(ByRef _Conexion As MySqlConnection,
                                        Optional ByVal lst_cuenta_id As List(Of Integer) = Nothing,
                                        Optional ByVal desde As Date = Nothing,
                                        Optional ByVal hasta As Date = Nothing,
                                        Optional ByVal entidad_id As Integer = 0,
                                        Optional ByVal sucursal_id As Integer = 0,
                                        Optional ByVal conciliado As Boolean? = Nothing,
                                        Optional ByVal reg_real As Boolean? = Nothing,
                                        Optional ByVal agrupar As Boolean = False,
                                        Optional ByVal tomarVencimiento As Boolean = False) As List(Of libro_diario)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With cmd
                Dim strCampos As String = CAMPOS

                ' With agrupar, debe and haber become sums per entidad_id and cuenta_id (GROUP BY
                ' added below), and group_concat_id carries the ids of the summed rows as
                ' comma-separated text.
                If agrupar Then
                    strCampos = CAMPOS.Replace("l.debe", "SUM(l.debe) As debe").Replace("l.haber", "SUM(l.haber) As haber")
                    strCampos &= ",CAST(GROUP_CONCAT(l.id) As Char) As group_concat_id "
                End If

                ' Unless tomarVencimiento is set, vencimiento becomes the document date. It takes
                ' the invoice date, then the expense date; with no payment order it takes the
                ' row's own vencimiento, and otherwise the process fechahora. Example: a row whose
                ' process has a payment order but no invoice or expense gets p.fechahora.
                If tomarVencimiento = False Then
                    strCampos = strCampos.Replace("l.vencimiento", "IFNULL(f.fecha, IFNULL(g.fecha, If(ISNULL(op.id), l.vencimiento, p.fechahora))) As vencimiento")
                End If


                .CommandText = "Select " & strCampos & " FROM libro_diario l 
 JOIN cuenta c On c.id=l.cuenta_id
 JOIN moneda m On m.id=l.moneda_id
 JOIN proceso p On p.id=l.proceso_id
 LEFT JOIN factura f On f.proceso_id=l.proceso_id
 LEFT JOIN gasto g On g.proceso_id=l.proceso_id
 LEFT JOIN orden_pago op On op.proceso_id=l.proceso_id
"

                ' Keeps rows booked in the account's own currency, or in a currency whose base
                ' currency is the account's currency.
                .CommandText &= " WHERE (c.moneda_id=l.moneda_id Or m.moneda_base_id=c.moneda_id)"

                ' Ids are joined with a trailing comma that is then cut off, so {5,7} becomes
                ' "5,7". The Count > 0 check keeps Remove from running on an empty string. Rows
                ' match either the listed accounts or any account whose madre_id is listed.
                If Not lst_cuenta_id Is Nothing AndAlso lst_cuenta_id.Count > 0 Then
                    ' Agregar los id de las cuentas hijas
                    Dim idsCuentas As String = ""
                    For Each id As Integer In lst_cuenta_id
                        idsCuentas &= id & ","
                    Next
                    idsCuentas = idsCuentas.Remove(idsCuentas.Length - 1)
                    .CommandText &= " And (l.cuenta_id In (" & idsCuentas & ") Or c.madre_id In (" & idsCuentas & "))"
                End If
                ' A default Date compares equal to Nothing and means no lower bound. Both bounds
                ' use the same fallback chain as the rewritten vencimiento and compare only the
                ' date part, even when tomarVencimiento keeps the raw column.
                If Not desde = Nothing Then .CommandText &= " And (IFNULL(Date(f.fecha)>=?desde, IFNULL(Date(g.fecha)>=?desde, If(ISNULL(op.id), l.vencimiento>=?desde, Date(p.fechahora)>=?desde))) )" : .Parameters.AddWithValue("?desde", desde.Date)
                If Not hasta = Nothing Then .CommandText &= " And (IFNULL(Date(f.fecha)<=?hasta, IFNULL(Date(g.fecha)<=?hasta, If(ISNULL(op.id), l.vencimiento<=?hasta, Date(p.fechahora)<=?hasta))) )" : .Parameters.AddWithValue("?hasta", hasta.Date)
                If entidad_id <> 0 Then .CommandText &= " And l.entidad_id = ?entidad_id" : .Parameters.AddWithValue("?entidad_id", entidad_id)
                If sucursal_id <> 0 Then
                    .CommandText &= " And l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    ' With no branch given, rows are limited to the session company's branches,
                    ' inserted as text into the IN list.
                    .CommandText &= " And l.sucursal_id In (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If
                If conciliado IsNot Nothing Then .CommandText &= " And l.conciliado=?conciliado" : .Parameters.AddWithValue("?conciliado", conciliado)
                If reg_real IsNot Nothing Then .CommandText &= " And l.reg_real=?reg_real" : .Parameters.AddWithValue("?reg_real", reg_real)
                ' Groups whose balance nets to zero are dropped. For example, haber 1000 against
                ' debe 1000 is removed, while 1000 against 400 stays.
                If agrupar Then .CommandText &= "
 GROUP BY l.entidad_id,l.cuenta_id
 HAVING sum(haber)-sum(debe)<>0"
                ' The unqualified alias orders by the rewritten vencimiento when it was replaced
                ' above.
                .CommandText &= "
 ORDER BY vencimiento"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                ' DbDataAdapter.Fill opens the connection if it is closed and closes it again
                ' afterwards, so the caller may pass it either way.
                da.Fill(dt)

                CargarLista(dt, Lista)

                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns rows under the configured supplier-debt parent account, with id, vencimiento and
    ''' comprobante replaced by those of the originating invoice, expense, payment, retention or
    ''' cancelled order. With anticipos it also takes supplier advance accounts. With agrupar it
    ''' returns one nonzero balance per entity and account.
    ''' </summary>
    Public Shared Function FillListCuentaProvGarsania(ByRef _Conexion As MySqlConnection,
             Optional desde As Date = Nothing, Optional hasta As Date = Nothing,
             Optional entidad_id As Integer = 0, Optional sucursal_id As Integer = 0,
             Optional conciliado As Boolean? = Nothing, Optional reg_real As Boolean? = Nothing,
             Optional anticipos As Boolean = False, Optional ByVal agrupar As Boolean = False, Optional ByVal incluirAnulados As Boolean = True) As List(Of libro_diario)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With cmd
                Dim strCampos As String = CAMPOS

                If anticipos Then
                    ' The first joined source that exists supplies the id: invoice, expense,
                    ' order, then payment and retention both give their orden_pago_id, then the
                    ' cancelling order, else the ledger id. The two pp branches yield the same
                    ' value.
                    strCampos = CAMPOS.Replace("l.id", "If(Not ISNULL(f.id),f.id,If(Not ISNULL(g.id),g.id,If(Not ISNULL(opant.id),opant.id,If(Not ISNULL(pp.libro_diario_id), pp.orden_pago_id,If(Not ISNULL(pp.id),pp.orden_pago_id,If(Not ISNULL(opr.retencion_id),opr.orden_pago_id, If(Not ISNULL(opAnu.id), opAnu.id, l.id))))))) As id")
                    strCampos = strCampos.Replace("l.vencimiento", "If(Not ISNULL(f.id),f.fecha,If(Not ISNULL(g.id),g.fecha,If(Not ISNULL(opant.id), opant.fechahora,If(Not ISNULL(pp.libro_diario_id),op.fechahora,If(Not ISNULL(pp.id),pp.fecha,If(Not ISNULL(opr.retencion_id),opr.fecha, If(Not ISNULL(opAnu.id), p.fechahora, l.vencimiento))))))) As vencimiento")
                    strCampos = strCampos.Replace("l.comprobante", "CONVERT(If(Not ISNULL(f.id),f.nro_factura,If(Not ISNULL(g.id),g.comprobante,If(Not ISNULL(opant.id),opant.nro_orden,If(Not ISNULL(op.id),op.nro_orden, If(Not ISNULL(opAnu.id), opAnu.nro_orden, l.comprobante))))),Char) As comprobante")
                Else
                    ' Without anticipos, ppAnt (the payment behind the ledger row that pp points
                    ' to) takes the place of opant in the chain.
                    strCampos = CAMPOS.Replace("l.id", "If(Not ISNULL(f.id),f.id,If(Not ISNULL(g.id),g.id,If(Not ISNULL(ppAnt.id),ppAnt.id,If(Not ISNULL(pp.id),pp.orden_pago_id,If(Not ISNULL(opr.retencion_id),opr.orden_pago_id, If(Not ISNULL(opAnu.id), opAnu.id, l.id)))))) As id")
                    ' In this branch the date comes from lant, the ledger row referenced by the
                    ' payment, before the payment's own fecha is tried.
                    strCampos = strCampos.Replace("l.vencimiento", "If(Not ISNULL(f.id),f.fecha,If(Not ISNULL(g.id),g.fecha,If(Not ISNULL(lant.id),lant.vencimiento,If(Not ISNULL(pp.id),pp.fecha,If(Not ISNULL(opr.retencion_id),opr.fecha, If(Not ISNULL(opAnu.id), p.fechahora, l.vencimiento)))))) As vencimiento")
                    strCampos = strCampos.Replace("l.comprobante", "CONVERT(If(Not ISNULL(f.id),f.nro_factura,If(Not ISNULL(g.id),g.comprobante,If(Not ISNULL(lant.id),lant.comprobante,If(Not ISNULL(op.id),op.nro_orden, If(Not ISNULL(opAnu.id), opAnu.nro_orden, l.comprobante))))),Char) As comprobante")
                End If


                ' op is reached through the payment's order id, or through the retention's order
                ' id when there is no payment.
                .CommandText &= "Select " & strCampos &
                               "
 FROM libro_diario l 
 JOIN cuenta c On c.id=l.cuenta_id
 JOIN moneda m On m.id=l.moneda_id
 JOIN proceso p On p.id=l.proceso_id
 LEFT JOIN factura f On f.proceso_id=l.proceso_id
 LEFT JOIN gasto g On g.proceso_id=l.proceso_id
 LEFT JOIN pago_prov pp On pp.proceso_id=l.proceso_id
 LEFT JOIN orden_pago_retencion opr On opr.proceso_id=l.proceso_id
 LEFT JOIN orden_pago op On op.id=If(Not ISNULL(pp.id),pp.orden_pago_id,opr.orden_pago_id)
"
                ' The aliases opant, lant and ppAnt exist only in their own branch. They must
                ' match the Replace expressions chosen above, or the SELECT names a missing table.
                If anticipos Then
                    .CommandText &= "LEFT JOIN orden_pago opant On opant.proceso_id=l.proceso_id
"
                Else
                    .CommandText &= " LEFT JOIN libro_diario lant On lant.id=pp.libro_diario_id
 LEFT JOIN pago_prov ppAnt On ppAnt.proceso_id=lant.proceso_id
"
                End If
                ' opAnu is any order whose anulado column holds this row's proceso_id.
                .CommandText &= " LEFT JOIN orden_pago opAnu On opAnu.anulado=l.proceso_id
"


                .CommandText &= " WHERE (c.moneda_id=l.moneda_id Or m.moneda_base_id=c.moneda_id)"

                ' The parent account id comes from parametro.GetValor under this key, with
                ' 21100000 passed as default. Only rows on accounts whose madre_id equals it
                ' match, not rows on the parent itself.
                Dim cuenta_madre_prov As String = parametro.GetValor("CUENTA MADRE PROVEEDOR", 21100000, "Cuenta madre de la deuda con proveedor (Pasivo)")
                .CommandText &= " And (c.madre_id=?cuenta_id"
                .Parameters.AddWithValue("?cuenta_id", cuenta_madre_prov)
                ' The parenthesis opened with madre_id closes after this optional OR, so
                ' advance-account rows still pass every later AND filter.
                If anticipos Then .CommandText &= " Or l.cuenta_id In (Select cuenta_id FROM forma_pago WHERE tipo='ANTICIPO' AND aplicable LIKE '%PROVEEDOR%')"
                .CommandText &= ")"
                If entidad_id <> 0 Then .CommandText &= " AND l.entidad_id = ?entidad_id" : .Parameters.AddWithValue("?entidad_id", entidad_id)
                If sucursal_id <> 0 Then
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If
                If conciliado IsNot Nothing Then .CommandText &= " AND l.conciliado=?conciliado" : .Parameters.AddWithValue("?conciliado", conciliado)
                If reg_real IsNot Nothing Then .CommandText &= " AND l.reg_real=?reg_real" : .Parameters.AddWithValue("?reg_real", reg_real)
                ' When cancelled entries are excluded, rows tied to a cancelled order and rows of
                ' a process that cancelled an order are both dropped.
                If Not incluirAnulados Then .CommandText &= " AND ISNULL(op.anulado) AND ISNULL(opAnu.anulado)"

                ' The dates filter the computed vencimiento alias, so they go in HAVING. The first
                ' bound present opens HAVING and the second joins with AND. For example, only
                ' hasta gives "HAVING vencimiento<=?hasta".
                If Not desde = Nothing Then
                    .CommandText &= " HAVING vencimiento>=?desde"
                    .Parameters.AddWithValue("?desde", desde.Date)
                End If
                If Not hasta = Nothing Then
                    If desde = Nothing Then
                        .CommandText &= " HAVING vencimiento<=?hasta"
                    Else
                        .CommandText &= " AND vencimiento<=?hasta"
                    End If
                    .Parameters.AddWithValue("?hasta", modFunciones.FuncUtiles.FechaHoraHastaFin(hasta.Date))
                End If


                ' The filtered query becomes the derived table "algo". Every "l." text in CAMPOS
                ' is rewritten to "algo.", so the inner SELECT must expose each column under the
                ' same name. Debe and haber are summed per entity and account, and zero balances
                ' are dropped.
                If agrupar Then
                    strCampos = CAMPOS & ",CAST(GROUP_CONCAT(l.id) AS CHAR) as group_concat_id "

                    Dim cmdTxtAgrupado As String = "SELECT " & strCampos.Replace("l.", "algo.")
                    cmdTxtAgrupado = cmdTxtAgrupado.Replace("algo.debe", "SUM(algo.debe) as debe").Replace("algo.haber", "SUM(algo.haber) as haber")

                    cmdTxtAgrupado &= " FROM ("
                    .CommandText = cmdTxtAgrupado & .CommandText & ") as algo
"

                    .CommandText &= "
 GROUP BY algo.entidad_id,algo.cuenta_id
 HAVING sum(haber)-sum(debe)<>0"
                Else
                    ' The qualified l.vencimiento orders by the raw ledger column, not by the
                    ' rewritten alias.
                    .CommandText &= "
 ORDER BY l.vencimiento"
                End If

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, Lista)

                Return Lista
            End With
        End Using
    End Function
    ' Lista todos los anticipos que ya fueron usados (ya sea para pagar alguna factura u otra fines)
    Public Shared Function FillListAnticiposUsadosProveedor(ByRef _Conexion As MySqlConnection, Optional ByVal lst_cuenta_id As List(Of Integer) = Nothing, Optional ByVal hasta As Date = Nothing, Optional ByVal entidad_id As Integer = 0, Optional ByVal sucursal_id As Integer = 0, Optional ByVal conciliado As Boolean? = Nothing, Optional reg_real As Boolean? = Nothing) As List(Of libro_diario)

        ' Reports, for each entity, account, comprobante, vencimiento and cuota, the total
        ' credited to advance accounts as a debit amount.
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With cmd
                Dim strCampos As String = CAMPOS

                ' Debe carries SUM(haber) and haber is fixed at 0. For example, credits of 300 and
                ' 200 on one comprobante become one row with debe 500 and haber 0.
                strCampos = CAMPOS.Replace("l.debe", "SUM(haber) as debe").Replace("l.haber", "0 as haber")
                strCampos &= ",CAST(GROUP_CONCAT(l.id) AS CHAR) as group_concat_id "

                .CommandText = "SELECT " & strCampos & " FROM libro_diario l 
 JOIN cuenta c ON c.id=l.cuenta_id
 JOIN moneda m ON m.id=l.moneda_id
"

                .CommandText &= " WHERE (c.moneda_id=l.moneda_id OR m.moneda_base_id=c.moneda_id)"

                If Not lst_cuenta_id Is Nothing AndAlso lst_cuenta_id.Count > 0 Then
                    ' Agregar los id de las cuentas hijas
                    Dim idsCuentas As String = ""
                    For Each id As Integer In lst_cuenta_id
                        idsCuentas &= id & ","
                    Next
                    idsCuentas = idsCuentas.Remove(idsCuentas.Length - 1)
                    .CommandText &= " AND (l.cuenta_id IN (" & idsCuentas & ") OR c.madre_id IN (" & idsCuentas & "))"
                End If
                ' Here the upper bound checks the ledger's own vencimiento, since no document
                ' tables are joined.
                If Not hasta = Nothing Then .CommandText &= " AND l.vencimiento<=?hasta" : .Parameters.AddWithValue("?hasta", hasta.Date)
                If entidad_id <> 0 Then .CommandText &= " AND l.entidad_id = ?entidad_id" : .Parameters.AddWithValue("?entidad_id", entidad_id)
                If sucursal_id <> 0 Then
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If
                If conciliado IsNot Nothing Then .CommandText &= " AND l.conciliado=?conciliado" : .Parameters.AddWithValue("?conciliado", conciliado)
                If reg_real IsNot Nothing Then .CommandText &= " AND l.reg_real=?reg_real" : .Parameters.AddWithValue("?reg_real", reg_real)

                .CommandText &= "
 GROUP BY l.entidad_id,l.cuenta_id,l.comprobante,l.vencimiento,l.cuota
"
                ' Groups are kept only when they received credits. Groups with only debits are
                ' left out.
                .CommandText &= " HAVING sum(haber)>0"
                .CommandText &= "
 ORDER BY vencimiento"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, Lista)

                Return Lista
            End With
        End Using
    End Function


    ''' <summary>
    ''' Returns every row of one account whose vencimiento falls in the same month and year as
    ''' Fecha, using the session connection instead of a passed one.
    ''' </summary>
    Public Shared Function FillListByCuentaFecha(ByVal cuenta_id As Integer, ByVal Fecha As Date) As List(Of libro_diario)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of libro_diario)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l
"
                ' Both ends of BETWEEN are the same month/year text, so this is an equality on
                ' month and year, and the day part of Fecha is ignored.
                .CommandText &= "WHERE cuenta_id = ?cuenta_id AND DATE_FORMAT(l.vencimiento,'%m/%Y') BETWEEN DATE_FORMAT(?Fecha,'%m/%Y') and DATE_FORMAT(?Fecha,'%m/%Y') "
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Parameters.AddWithValue("?Fecha", Fecha.Date)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, Lista)

                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns open customer current-account balances per document installment, with optional
    ''' entity, comprobante and branch filters.
    ''' </summary>
    Public Shared Function FillListAyudasEconomicas(ByRef _Conexion As MySqlConnection, Optional lstEntidadId As List(Of Integer) = Nothing, Optional sucursal_id As Integer = 0, Optional comprobante As String = "") As List(Of libro_diario)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            With cmd
                Dim IdCuentas As New List(Of Integer)

                ' The accounts come from the cached forms of payment of type "CTA CTE" applicable
                ' to customers. A postable account (imputable "S") adds its parent, otherwise the
                ' account itself, so the IN below also reaches the children through madre_id.
                For Each fp In ClsEnumerados.Instancia.Formas_Pago.Where(Function(f) f.tipo = "CTA CTE" And f.aplicable.ToUpper.Contains("CLIENTE")).ToList
                    If fp.Cuenta.imputable = "S" Then
                        IdCuentas.Add(fp.Cuenta.madre_id)
                    Else
                        IdCuentas.Add(fp.Cuenta.id)
                    End If
                Next

                Dim strCampos As String = CAMPOS

                strCampos = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
                strCampos &= ",CAST(GROUP_CONCAT(l.id) AS CHAR) as group_concat_id "

                .CommandText = "SELECT " & strCampos & " FROM libro_diario l 
 JOIN cuenta c ON c.id=l.cuenta_id
 JOIN moneda m ON m.id=l.moneda_id
"

                .CommandText &= " WHERE (c.moneda_id=l.moneda_id OR m.moneda_base_id=c.moneda_id)"

                ' If no form of payment matches, the query has no account filter and returns all
                ' accounts.
                If IdCuentas.Count > 0 Then
                    ' Agregar los id de las cuentas hijas
                    Dim idsCuentas As String = ""
                    For Each id As Integer In IdCuentas
                        idsCuentas &= id & ","
                    Next
                    idsCuentas = idsCuentas.Remove(idsCuentas.Length - 1)
                    .CommandText &= " AND (l.cuenta_id IN (" & idsCuentas & ") OR c.madre_id IN (" & idsCuentas & "))"
                End If
                ' Entity ids are joined the same way as account ids, and the Count check again
                ' protects Remove from an empty string.
                If Not lstEntidadId Is Nothing AndAlso lstEntidadId.Count > 0 Then
                    Dim idsEntidades As String = ""
                    For Each id As Integer In lstEntidadId
                        idsEntidades &= id & ","
                    Next
                    idsEntidades = idsEntidades.Remove(idsEntidades.Length - 1)
                    .CommandText &= " AND l.entidad_id IN (" & idsEntidades & ")"
                End If
                ' The text goes through LIKE, so a caller can pass wildcards. An empty string
                ' skips the filter.
                If comprobante <> "" Then
                    .CommandText &= " AND l.comprobante LIKE ?comprobante"
                    .Parameters.AddWithValue("?comprobante", comprobante)
                End If
                If sucursal_id <> 0 Then
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                ' Each group is one document installment of one entity in one account and branch.
                ' The sums in debe and haber give its totals.
                .CommandText &= "
 GROUP BY l.cuenta_id,l.sucursal_id, l.comprobante, l.vencimiento, l.cuota, l.entidad_id
"
                ' Settled installments are dropped. For example, debe 1000 against haber 400 stays
                ' with both sums, while 1000 against 1000 is removed.
                .CommandText &= "
 HAVING debe-haber<>0 
"
                .CommandText &= "
 ORDER BY l.vencimiento
"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, Lista)

                Return Lista
            End With
        End Using

    End Function

End Class
