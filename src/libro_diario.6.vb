' Queries libro_diario entries for client receivables: open installments per comprobante and
' cuota, installments posted by a given process category, open advance payments, a dated account
' statement, and the balance of one account. Each Fill method builds its SQL text step by step on
' one MySqlCommand. It adds a condition, with a bound parameter where one is used, only for the
' filters the caller supplied, then fills a DataTable through a MySqlDataAdapter on the caller's
' connection. Most queries sum debe and haber per group and keep only groups whose balance is
' nonzero. Rows become libro_diario objects, either through CargarLista or by mapping columns by
' hand, with DBNull turned into zero, empty text or a fixed default date.
Imports MySql.Data.MySqlClient
Imports modFunciones
Partial Public Class libro_diario

    ''' <summary>
    ''' Returns client installments that are still open, one row per comprobante and cuota, taken
    ''' from accounts whose parent is a client current-account payment method. Each optional
    ''' argument narrows the query only when it differs from its default. The grouping flags add
    ''' columns to the GROUP BY, which splits rows further instead of filtering them. If no matching
    ''' payment method exists, no query runs and the list comes back empty.
    ''' </summary>
    Shared Function FillListByCuotasCliente(ByRef _Conexion As MySqlConnection, Optional entidad_id As Integer = 0, Optional ByVal blackListId As List(Of Integer) = Nothing, Optional ByVal agruparPorCuenta As Boolean = False, Optional ByVal comprobante As String = "", Optional ByVal lstSucursales As List(Of sucursal) = Nothing, Optional ByVal conciliado? As Boolean = Nothing, Optional ByVal vencimiento? As Date = Nothing, Optional lstComprobante As List(Of String) = Nothing, Optional ByVal usuario_id As Integer = 0, Optional ByVal agruparPorVencimiento As Boolean = False, Optional RegReal As Boolean = True) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim _List As New List(Of libro_diario)
            Dim Cmd = _Cmd
            Dim madres = ""

            Dim lstFormasPago = New List(Of forma_pago)
            ' Only payment methods of type CTA CTE whose aplicable text contains CLIENTE, compared
            ' case-insensitively, supply accounts for the search.
            lstFormasPago = ClsEnumerados.Instancia.Formas_Pago.Where(Function(f) f.tipo = "CTA CTE" And f.aplicable.ToUpper.Contains("CLIENTE")).ToList

            ' Collects both the parent account of each method's Cuenta and the method's own
            ' cuenta_id. Union already removes duplicates, so for example parents 10 and 10 with
            ' accounts 20 and 21 give the set 10,20,21.
            Dim LasMadres = (From x In lstFormasPago
                             Select x.Cuenta.madre_id).Union(
                            From y In lstFormasPago
                            Select y.cuenta_id).Distinct

            madres = String.Join(",", LasMadres)
            ' An empty id list would produce an invalid IN (), so the whole query is skipped and
            ' the empty list is returned.
            If madres.Length > 0 Then

                ' Rewrites the column list from CAMPOS so that it works with GROUP BY. Debe and
                ' haber are summed, the earliest proceso_id is kept, and below the latest
                ' vencimiento is kept for each group.
                Dim Select_campos = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber").Replace("l.proceso_id", "MIN(l.proceso_id) as proceso_id")
                Select_campos = Select_campos.Replace("l.vencimiento", "MAX(l.vencimiento) as vencimiento")
                ' GROUP_CONCAT lists the ids of every entry merged into the group, and the CAST
                ' makes the driver read that list as text.
                Cmd.CommandText = "SELECT " & Select_campos & ",CAST(GROUP_CONCAT(l.id) AS CHAR) as group_concat_id FROM libro_diario l JOIN cuenta c ON c.id=l.cuenta_id 
 WHERE c.madre_id IN (" & madres & ")  "
                Cmd.Parameters.AddWithValue("?cuenta_id", madres)
                ' Keeps only entries posted in the account's own currency.
                Cmd.CommandText &= " AND l.moneda_id=c.moneda_id "
                Cmd.CommandText &= " AND l.reg_real=?reg_real"
                Cmd.Parameters.AddWithValue("?reg_real", RegReal)
                If entidad_id <> 0 Then
                    Cmd.CommandText &= " AND entidad_id = ?entidad_id "
                    Cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If usuario_id <> 0 Then
                    Cmd.CommandText &= " AND usuario_id = ?usuario_id "
                    Cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
                End If

                ' Builds a comma-separated id list and drops the trailing comma. For example,
                ' sucursales 3 and 5 give "3," then "3,5," and finally "3,5".
                If Not lstSucursales Is Nothing AndAlso lstSucursales.Count > 0 Then
                    Dim idSucs = ""
                    For Each suc In lstSucursales
                        idSucs &= suc.id & ","
                    Next
                    idSucs = idSucs.Remove(idSucs.Length - 1)
                    Cmd.CommandText &= " AND l.sucursal_id IN (" & idSucs & ") "
                Else
                    ' With no sucursales given, the search covers every sucursal of the session's
                    ' company.
                    Cmd.CommandText &= " AND sucursal_id In (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                ' Excludes entries by id. The list is joined the same way as the sucursal ids.
                If Not blackListId Is Nothing AndAlso blackListId.Any Then
                    Dim notIn = ""
                    For Each obj In blackListId
                        notIn &= obj & ","
                    Next
                    If notIn.Length > 0 Then notIn = notIn.Remove(notIn.Length - 1)
                    Cmd.CommandText &= "AND l.id NOT IN (" & notIn & ") "
                End If

                If Not comprobante = "" Then
                    Cmd.CommandText &= " AND l.comprobante=?comprobante"
                    Cmd.Parameters.AddWithValue("?comprobante", comprobante)
                End If

                ' Each comprobante gets its own numbered parameter. Two values produce "IN
                ' (?comprobante_in0,?comprobante_in1)" with one bound value each.
                If Not lstComprobante Is Nothing AndAlso lstComprobante.Count > 0 Then
                    Dim nombresParam As New List(Of String)
                    For i As Integer = 0 To lstComprobante.Count - 1
                        Dim nombreParam = "?comprobante_in" & i
                        nombresParam.Add(nombreParam)
                        Cmd.Parameters.AddWithValue(nombreParam, lstComprobante(i))
                    Next
                    Dim Stringlist As String = String.Join(",", nombresParam)
                    Cmd.CommandText &= " AND l.comprobante IN (" & Stringlist & ")"
                End If

                ' A nullable argument left at Nothing adds no condition, so both reconciled and
                ' unreconciled entries are returned.
                If Not conciliado Is Nothing Then
                    Cmd.CommandText &= " AND l.conciliado=?conciliado"
                    Cmd.Parameters.AddWithValue("?conciliado", conciliado)
                End If

                'ES UTIL PARA "SALDADOS EN UNA FECHA". EL MISMO CONTROL SE PEDE HACER EN EL CÓDIGO
                If Not vencimiento Is Nothing Then
                    Cmd.CommandText &= " AND l.vencimiento <=?vencimiento"
                    Cmd.Parameters.AddWithValue("?vencimiento", vencimiento)
                End If

                ' Grouping always uses comprobante and cuota. When no entidad is given, entidad_id
                ' is added so that installments of different clients with the same comprobante and
                ' cuota are not merged.
                Cmd.CommandText &= vbCrLf & "GROUP BY l.comprobante, l.cuota"
                If agruparPorVencimiento Then Cmd.CommandText &= ",l.vencimiento"
                If agruparPorCuenta Then Cmd.CommandText &= ",l.cuenta_id"
                If entidad_id = 0 Then Cmd.CommandText &= ",l.entidad_id"
                ' Drops settled installments. A group with debe 1500 and haber 1500 has a
                ' difference of 0 and is left out, while 1500 against 1000 stays.
                Cmd.CommandText &= vbCrLf & "HAVING debe-haber<>0 "
                Cmd.CommandText &= vbCrLf & "ORDER BY vencimiento "
                Cmd.Connection = _Conexion


                Dim Adap As New MySqlDataAdapter(_Cmd)
                Dim _Tabla As New DataTable
                Adap.Fill(_Tabla)

                ' CargarLista turns the filled table into libro_diario objects appended to _List.
                CargarLista(_Tabla, _List)

            End If
            ' Clears only the local alias. The Using block still disposes the command.
            Cmd = Nothing
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Returns the individual entries, without aggregation, whose proceso belongs to the given
    ''' process category. An entidad_id of 0 and a blank or whitespace comprobante leave those
    ''' filters out.
    ''' </summary>
    Public Shared Function FillListByCuotasDebitadasCliente(ByRef _Conexion As MySqlConnection, entidad_id As Integer,
                                                            comprobante As String, idProcCatLiqBancaria As Integer) As List(Of libro_diario)
        Using Cmd As New MySqlCommand
            Dim _List As New List(Of libro_diario)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf
            cmd.CommandText &= " JOIN proceso p ON p.id = l.proceso_id " & vbCrLf
            cmd.CommandText &= " JOIN proceso_cat pc ON pc.id = p.proceso_cat_id " & vbCrLf
            cmd.CommandText &= " WHERE pc.id = ?idProcCatLiqBancaria " & vbCrLf
            cmd.Parameters.AddWithValue("?idProcCatLiqBancaria", idProcCatLiqBancaria)
            If entidad_id <> 0 Then
                cmd.CommandText &= " AND l.entidad_id = ?entidad_id "
                cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            End If
            If Not String.IsNullOrWhiteSpace(comprobante) Then
                cmd.CommandText &= "And l.comprobante = ?comprobante " & vbCrLf
                cmd.Parameters.AddWithValue("?comprobante", comprobante)
            End If
            cmd.Connection = _Conexion
            Dim adap As New MySqlDataAdapter(cmd)
            Dim tabla As New DataTable
            adap.Fill(tabla)
            CargarLista(tabla, _List)

            Return _List
        End Using
    End Function

    Shared Function FillListByAnticiposCliente(ByRef _Conexion As MySqlConnection, entidad_id As Integer, Optional conciliado? As Boolean = Nothing, Optional lstSucursalIds As List(Of Integer) = Nothing) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim _List As New List(Of libro_diario)
            Dim Cmd = _Cmd
            ' Reads the SERVICIO SENA parameter, passing a default of 1 and a description, and
            ' uses it as the service id only when the cached service list has no match.
            Dim servicio_id_anticipos As String = parametro.GetValor("SERVICIO SENA", 1, "Servicio para tomar Señas")
            Dim objServ As servicio = ClsEnumerados.Instancia.lstServicio.Find(AddressOf ClsEnumerados.Instancia.FindServicioId)
            ' Falls back to loading the service from the database on the session connection.
            If objServ Is Nothing Then
                objServ = New servicio
                objServ.FillByservicio(servicio_id_anticipos, ClsVariablesSesion.Instancia.getConn)
            End If

            ' The query needs the service's account. A service without one stops the method with
            ' an exception before any SQL runs.
            If objServ.cuenta_id = 0 Then Throw New Exception("No se encontró la cuenta de señas")

            Dim Select_campos = CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
            ' Accepts entries in the account's currency and entries whose currency has the
            ' account's currency as its base currency.
            Cmd.CommandText = "SELECT " & Select_campos & " FROM libro_diario l 
 JOIN cuenta c ON c.id=l.cuenta_id
 JOIN moneda m ON m.id=l.moneda_id
 WHERE (m.id=c.moneda_id Or m.moneda_base_id=c.moneda_id) And l.cuenta_id=?cuenta_id"
            Cmd.Parameters.AddWithValue("?cuenta_id", objServ.cuenta_id)

            ' The given sucursal ids are used when present. Otherwise the query covers every
            ' sucursal of the session company, as in the installment query.
            If Not lstSucursalIds Is Nothing AndAlso lstSucursalIds.Any Then
                Cmd.CommandText &= " And sucursal_id IN (" & FuncUtiles.ListaToString(lstSucursalIds) & ")"
            Else
                Cmd.CommandText &= " And sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
            End If

            Cmd.CommandText &= " And entidad_id = ?entidad_id "
            Cmd.Parameters.AddWithValue("?entidad_id", entidad_id)

            ' The reconciled filter is written as a literal condition rather than a parameter.
            ' True selects l.conciliado and False selects NOT l.conciliado.
            If Not IsNothing(conciliado) Then
                Cmd.CommandText &= IIf(conciliado, " And l.conciliado", " And Not l.conciliado")
            End If

            ' Groups by comprobante and by reconciled state, so the reconciled and unreconciled
            ' parts of one comprobante come back as separate rows. Only nonzero balances are kept.
            Cmd.CommandText &= vbCrLf & "GROUP BY l.comprobante,l.conciliado "
            Cmd.CommandText &= vbCrLf & "HAVING debe-haber<>0 "
            Cmd.CommandText &= vbCrLf & "ORDER BY vencimiento "
            Cmd.Connection = _Conexion


            Dim Adap As New MySqlDataAdapter(_Cmd)
            Dim _Tabla As New DataTable
            Adap.Fill(_Tabla)

            CargarLista(_Tabla, _List)

            Cmd = Nothing
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Builds a client's statement for installments whose due date lies between desde and hasta.
    ''' Each row is one proceso, cuota and sucursal, with its balance and the number of installments
    ''' of that proceso. The row is labeled with the invoice number when a factura is linked to the
    ''' proceso.
    ''' </summary>
    Shared Function FillListByEstadoCuenta(ByRef _Conexion As MySqlConnection, entidad_id As Integer, desde As Date, hasta As Date, Optional saldado As Boolean = True, Optional list_id_not_in As String = "", Optional AgruparPorCuenta As Boolean = False) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim _List As New List(Of libro_diario)
            Dim Cmd = _Cmd

            ' The client receivables parent account comes from the first matching payment method.
            ' If none exists, the id stays 0 and the madre_id filter matches that value.
            Dim objFormaPago As forma_pago = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "CTA CTE" And x.aplicable.ToUpper.Contains("CLIENTE"))
            Dim cuenta_clientes_id = 0
            If objFormaPago IsNot Nothing Then cuenta_clientes_id = objFormaPago.cuenta_id

            ' The subquery counts the distinct cuota values of the same proceso for this client
            ' under the receivables parent, which gives the total number of installments. Without
            ' a linked factura, IFNULL makes the comprobante 0.
            Cmd.CommandText = "SELECT l.id as id,p.fechahora, IFNULL(CONCAT('Factura N° ',f.nro_factura),0) as comprobante, cuota,
 (SELECT (COUNT(DISTINCT l2.cuota))
 FROM libro_diario l2
 JOIN cuenta c ON l2.cuenta_id = c.id
 JOIN proceso p ON p.id=l2.proceso_id
 JOIN sucursal s ON s.id=l2.sucursal_id
 JOIN empresa e ON s.empresa_id = e.id
 LEFT JOIN factura f ON f.proceso_id=p.id
 WHERE l2.entidad_id = ?entidad_id
 AND l2.proceso_id = l.proceso_id
 AND c.madre_id = " & cuenta_clientes_id & "
 GROUP BY l2.proceso_id) as cuotas,
 sum(debe-haber) as saldo,l.vencimiento,s.id as sucursal_id
 FROM libro_diario l
 JOIN cuenta c ON l.cuenta_id = c.id
 JOIN proceso p ON p.id=l.proceso_id
 JOIN sucursal s ON s.id=l.sucursal_id
 JOIN empresa e ON s.empresa_id = e.id
 LEFT JOIN factura f ON f.proceso_id=p.id
 WHERE l.entidad_id = ?entidad_id 
 AND c.madre_id = " & cuenta_clientes_id & "
 AND DATE_FORMAT(l.vencimiento,  '%Y %m %d') BETWEEN DATE_FORMAT(?desde, '%Y %m %d') and DATE_FORMAT(?hasta, '%Y %m %d')"
            ' list_id_not_in is inserted as written, so it must already be a comma-separated id
            ' list.
            If list_id_not_in <> "" Then Cmd.CommandText &= " AND l.id NOT IN (" & list_id_not_in & ")"
            Cmd.CommandText &= vbCrLf & " GROUP BY l.proceso_id, cuota, sucursal_id"
            If AgruparPorCuenta Then Cmd.CommandText &= ", cuenta_id"

            Cmd.CommandText &= vbCrLf
            ' When saldado is True, only rows whose balance is not zero are kept. When it is
            ' False, paid installments appear as well.
            If saldado Then Cmd.CommandText &= " HAVING sum(l.debe-l.haber) <> 0" & vbCrLf

            Cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            Cmd.Parameters.AddWithValue("?desde", desde)
            Cmd.Parameters.AddWithValue("?hasta", hasta)
            Cmd.Connection = _Conexion

            Dim Adap As New MySqlDataAdapter(_Cmd)
            Dim _Tabla As New DataTable
            Adap.Fill(_Tabla)

            ' Columns are mapped by hand because this query returns its own column set, with saldo
            ' and cuotas, instead of CAMPOS. A missing date becomes 1900-01-01.
            If _Tabla.Rows.Count > 0 Then
                For Each _Row As DataRow In _Tabla.Rows
                    Dim libroD As New libro_diario

                    If Not _Row("id") Is DBNull.Value Then libroD.id = _Row("id") Else libroD.id = 0
                    If Not _Row("sucursal_id") Is DBNull.Value Then libroD.sucursal_id = _Row("sucursal_id") Else libroD.sucursal_id = 0
                    If Not _Row("vencimiento") Is DBNull.Value Then libroD.vencimiento = Date.Parse(_Row("vencimiento").ToString) Else libroD.vencimiento = "1900-01-01 00:00:00"
                    If Not _Row("cuota") Is DBNull.Value Then libroD.cuota = _Row("cuota") Else libroD.cuota = 0
                    If Not _Row("fechahora") Is DBNull.Value Then libroD.fechahora = Date.Parse(_Row("fechahora").ToString) Else libroD.fechahora = "1900-01-01 00:00:00"
                    If Not _Row("comprobante") Is DBNull.Value Then libroD.comprobante = _Row("comprobante") Else libroD.comprobante = ""
                    If Not _Row("cuotas") Is DBNull.Value Then libroD.cuotas = _Row("cuotas") Else libroD.cuotas = 0

                    If Not _Row("saldo") Is DBNull.Value Then libroD.saldo = _Row("saldo") Else libroD.saldo = 0


                    _List.Add(libroD)
                Next
            End If

            Cmd = Nothing
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Returns the sum of debe minus haber for one account, currency and sucursal, using the
    ''' session connection. For example, debe totals of 500 against haber totals of 200 give 300.
    ''' </summary>
    Shared Function SumatoriaCuenta(CuentaID As Integer, SucursalID As Integer, MonedaID As Integer) As Decimal
        Using cmd As New MySqlCommand
            With cmd
                Dim sql = "SELECT SUM(debe)-SUM(haber) FROM libro_diario 
WHERE cuenta_id=?cuenta_id AND moneda_id=?moneda_id AND sucursal_id=?sucursal_id
"
                .CommandText = sql
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("?cuenta_id", CuentaID)
                .Parameters.AddWithValue("?moneda_id", MonedaID)
                .Parameters.AddWithValue("?sucursal_id", SucursalID)

                Dim Rslt = .ExecuteScalar

                ' When no entries match, SUM yields NULL and ExecuteScalar returns DBNull. That
                ' value is not numeric, so the method falls through to 0.
                If IsNumeric(Rslt) Then Return Rslt
            End With
            Return 0
        End Using
    End Function

    ''' <summary>
    ''' Returns open receivable installments due between desde and hasta, inclusive, grouped by
    ''' account, comprobante and cuota. Optional filters select one entidad and exclude entries by
    ''' id. Only a positive entidad_id adds the entidad filter.
    ''' </summary>
    Shared Function FillListDeudas(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date,
                                   Optional entidad_id As Integer = 0,
                                   Optional ByVal IdBlackList As List(Of Integer) = Nothing) As List(Of libro_diario)
        Using _Cmd As New MySqlCommand
            Dim _List As New List(Of libro_diario)
            Dim Cmd = _Cmd

            Dim Select_campos = CAMPOS
            Select_campos = Select_campos.Replace("l.debe", "SUM(l.debe) as debe")
            Select_campos = Select_campos.Replace("l.haber", "SUM(l.haber) as haber")

            Cmd.CommandText = "SELECT " & Select_campos & " FROM libro_diario as l JOIN cuenta c on l.cuenta_id=c.id
 WHERE (vencimiento BETWEEN ?desde AND ?hasta) AND madre_id=11410100"

            If entidad_id > 0 Then
                Cmd.CommandText &= " AND (entidad_id=?id)"
                Cmd.Parameters.AddWithValue("?id", entidad_id)
            End If

            ' Excluded ids are joined with commas and the trailing comma is removed. For example,
            ' ids 7 and 9 become "7,9".
            If Not IsNothing(IdBlackList) Then
                If IdBlackList.Count > 0 Then

                    Dim NotIn = ""
                    For Each id In IdBlackList
                        NotIn &= id & ","
                    Next
                    NotIn = NotIn.Remove(NotIn.Length - 1)

                    Cmd.CommandText &= " AND l.id NOT IN (" & NotIn & ")"
                End If
            End If

            ' A group whose debe and haber totals cancel out is dropped, and the remaining groups
            ' are ordered by due date.
            Cmd.CommandText &= " GROUP BY cuenta_id, comprobante,cuota
 HAVING (debe-haber) <> 0
 ORDER BY vencimiento"

            Cmd.Parameters.AddWithValue("?desde", desde)
            Cmd.Parameters.AddWithValue("?hasta", hasta)


            Cmd.Connection = _Conexion

            Dim Adap As New MySqlDataAdapter(_Cmd)
            Dim _Tabla As New DataTable
            Adap.Fill(_Tabla)

            If _Tabla.Rows.Count > 0 Then
                For Each _Row As DataRow In _Tabla.Rows
                    Dim D_Cuenta As New libro_diario
                    If Not _Row("id") Is DBNull.Value Then D_Cuenta.id = _Row("id") Else D_Cuenta.id = 0
                    If Not _Row("debe") Is DBNull.Value Then D_Cuenta.debe = _Row("debe") Else D_Cuenta.debe = 0
                    If Not _Row("haber") Is DBNull.Value Then D_Cuenta.haber = _Row("haber") Else D_Cuenta.haber = 0
                    If Not _Row("sucursal_id") Is DBNull.Value Then D_Cuenta.sucursal_id = _Row("sucursal_id") Else D_Cuenta.sucursal_id = 0
                    If Not _Row("vencimiento") Is DBNull.Value Then D_Cuenta.vencimiento = Date.Parse(_Row("vencimiento").ToString) Else D_Cuenta.vencimiento = "1900-01-01 00:00:00"
                    If Not _Row("cuota") Is DBNull.Value Then D_Cuenta.cuota = _Row("cuota") Else D_Cuenta.cuota = 0
                    If Not _Row("comprobante") Is DBNull.Value Then D_Cuenta.comprobante = _Row("comprobante") Else D_Cuenta.comprobante = ""
                    If Not _Row("cuotas") Is DBNull.Value Then D_Cuenta.cuotas = _Row("cuotas") Else D_Cuenta.cuotas = 0
                    If Not _Row("proceso_id") Is DBNull.Value Then D_Cuenta.proceso_id = _Row("proceso_id") Else D_Cuenta.proceso_id = 0
                    If Not _Row("cuenta_id") Is DBNull.Value Then D_Cuenta.cuenta_id = _Row("cuenta_id") Else D_Cuenta.cuenta_id = 0

                    ' The balance is computed in code from the summed columns. Debe 800 against
                    ' haber 300 gives a saldo of 500.
                    D_Cuenta.saldo = D_Cuenta.debe - D_Cuenta.haber

                    ' fechahora is not selected by this query, so it is copied from the entry's
                    ' Proceso object.
                    D_Cuenta.fechahora = D_Cuenta.Proceso.fechahora

                    _List.Add(D_Cuenta)
                Next
            End If
            Cmd = Nothing
            Return _List
        End Using
    End Function

End Class
