' Computes account balances from libro_diario ledger rows and loads lists of those rows by
' proceso, id, comprobante or report criteria. Each balance function builds a SELECT of
' SUM(debe)-SUM(haber), adds a WHERE clause only for each optional argument that is set, and
' returns the single value from ExecuteScalar. Each list function fills a DataTable from the
' shared CAMPOS column list and hands it to CargarLista or CargarFila to build libro_diario
' objects. Branch scope comes from ClsVariablesSesion.Instancia: the current sucursal, every
' sucursal of the session empresa, or an explicit id list. With Option Strict Off, the Object from
' ExecuteScalar converts to Decimal and integers can be concatenated into SQL strings.
Option Strict Off
Imports MySql.Data.MySqlClient
Imports modFunciones
Partial Public Class libro_diario

#Region "Saldo al Vencimiento"

    ''' <summary>
    ''' Balance of one account, with rows filtered by the date of their proceso rather than by due
    ''' date. Example: rows with debe 100 and haber 30 give 70. With no matching rows both sums are
    ''' NULL, so IFNULL returns 0.
    ''' </summary>
    Public Shared Function getSaldoAFechaProceso(ByRef _Conexion As MySqlConnection, cuenta_id As Integer, Optional hasta As Date = Nothing, Optional todaLaEmpresa As Boolean = False, Optional entidad_id As Integer = 0, Optional conciliado As Boolean? = Nothing, Optional caja_id As Integer = Nothing) As Decimal
        Using cmd = New MySqlCommand
            With cmd
                .CommandText = "SELECT IFNULL(SUM(debe)-SUM(haber), 0) AS saldo " _
                            & vbCrLf & "FROM libro_diario l" _
                            & vbCrLf & "JOIN proceso p on p.id=l.proceso_id" _
                            & vbCrLf & "JOIN cuenta c on l.cuenta_id=c.id" _
                            & vbCrLf
                ' The caja filter sits in the inner join condition, so rows whose proceso has no
                ' caja_operacion in that caja drop out entirely. A caja_id of 0 or less adds no
                ' join.
                If caja_id > 0 Then
                    .CommandText &= " JOIN caja_operacion co ON co.id=p.caja_operacion_id AND co.caja_id=?caja_id"
                    .Parameters.AddWithValue("?caja_id", caja_id)
                End If
                ' Only rows in the account's own currency count here, unlike getSaldoAFecha, which
                ' also admits currencies based on it.
                .CommandText &= " WHERE cuenta_id=?cuenta_id AND l.moneda_id=c.moneda_id " & vbCrLf


                ' reg_real is tested as a boolean, so only rows where it is true are summed.
                .CommandText &= " AND l.reg_real"

                ' todaLaEmpresa puts the empresa's sucursal id string directly into the IN list.
                ' Otherwise the current session sucursal is bound as a parameter.
                If todaLaEmpresa Then
                    .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                Else
                    .CommandText &= " AND l.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If
                ' An omitted Date is Date.MinValue, so comparing with Nothing skips the filter.
                ' The bound is exclusive: a proceso stamped exactly at hasta is left out.
                If hasta <> Nothing Then
                    .CommandText &= " AND p.fechahora<?hasta"
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                ' entidad_id 0 means every entity. conciliado Nothing means both reconciled and
                ' unreconciled rows count.
                If entidad_id <> 0 Then
                    .CommandText &= " AND l.entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                ' Parameters are matched to their ?names in the text, so the order of the
                ' AddWithValue calls does not matter.
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' Balance of one account up to a due date (vencimiento), with the result cast to
    ''' DECIMAL(20,4). It also counts rows in any currency whose moneda_base_id is the account's
    ''' currency. getCreditoAFavorDisponible relies on it.
    ''' </summary>
    Public Shared Function getSaldoAFecha(ByRef _Conexion As MySqlConnection, cuenta_id As Integer, Optional hasta As Date = Nothing, Optional todaLaEmpresa As Boolean = False, Optional entidad_id As Integer = 0, Optional conciliado As Boolean? = Nothing, Optional lstSucursalIds As List(Of Integer) = Nothing, Optional lstLDBlack As List(Of libro_diario) = Nothing) As Decimal
        Using cmd = New MySqlCommand
            With cmd
                .CommandText = "SELECT CAST(IFNULL(SUM(debe)-SUM(haber), 0) AS DECIMAL(20,4)) AS saldo " _
                    & vbCrLf & "FROM libro_diario l" _
                    & vbCrLf & "JOIN cuenta c on l.cuenta_id=c.id" _
                    & vbCrLf & "JOIN moneda m on m.id=l.moneda_id" _
                    & vbCrLf
                .CommandText &= " WHERE cuenta_id=?cuenta_id"
                ' Example: for an account in currency A, a row in currency B is included when B's
                ' moneda_base_id is A, and its debe and haber are summed as stored.
                .CommandText &= " AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id)" & vbCrLf

                .CommandText &= " AND l.reg_real"

                If todaLaEmpresa Then
                    .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                Else
                    ' Sucursal precedence is todaLaEmpresa first, then a non-empty lstSucursalIds,
                    ' then the session's current sucursal.
                    If Not lstSucursalIds Is Nothing AndAlso lstSucursalIds.Count > 0 Then
                        .CommandText &= " AND l.sucursal_id IN (" & FuncUtiles.ListaToString(lstSucursalIds) & ")"
                    Else
                        .CommandText &= " AND l.sucursal_id=?sucursal_id"
                        .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    End If
                End If
                If hasta <> Nothing Then
                    ' DATE() drops the time of vencimiento, so with a midnight hasta, rows due on
                    ' any earlier day count and rows due on hasta itself do not.
                    .CommandText &= " AND DATE(l.vencimiento)<?hasta"
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                If entidad_id <> 0 Then
                    .CommandText &= " AND l.entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                ' lstLDBlack excludes specific ledger rows by id. Example: ids 5 and 9 append "
                ' AND NOT l.id IN (5,9)". The Any check keeps an empty IN list out of the SQL.
                If Not lstLDBlack Is Nothing AndAlso lstLDBlack.Any Then
                    .CommandText &= String.Format(" AND NOT l.id IN ({0}){1}",
                                                  String.Join(",", lstLDBlack.Select(Function(x) x.id).ToList),
                                                  vbCrLf)
                End If
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' No date limit and no empresa-wide scope, so it uses lstSucursalIds or the current sucursal.
    ''' Example: a balance of -250 is returned as 250.
    ''' </summary>
    Public Shared Function getCreditoAFavorDisponible(ByRef _Conexion As MySqlConnection, cuenta_id As Integer, entidad_id As Integer, Optional conciliado As Boolean? = Nothing, Optional lstSucursalIds As List(Of Integer) = Nothing) As Decimal
        'Es el saldo negativo de la cuenta del cliente
        getCreditoAFavorDisponible = getSaldoAFecha(_Conexion, cuenta_id, Nothing, False, entidad_id, conciliado, lstSucursalIds) * -1
    End Function

    ''' <summary>
    ''' Balance summed over every account whose madre_id is in MadreIds, filtered by due date like
    ''' getSaldoAFecha. It runs on the session connection from getConn, since it takes no connection
    ''' argument.
    ''' </summary>
    Public Shared Function getSaldoAFechaCtaMadre(MadreIds As List(Of Integer),
                                                  Optional hasta As Date = Nothing,
                                                  Optional todaLaEmpresa As Boolean = False,
                                                  Optional entidad_id As Integer = 0,
                                                  Optional conciliado As Boolean? = Nothing,
                                                  Optional lstSucursalIds As List(Of Integer) = Nothing,
                                                  Optional Empresa As empresa = Nothing) As Decimal
        ' Returning early keeps the id string non-empty for the Remove below, and an empty IN ()
        ' out of the SQL.
        If MadreIds.Count = 0 Then Return 0
        Using cmd = New MySqlCommand
            With cmd
                .CommandText = "SELECT IFNULL(SUM(debe)-SUM(haber), 0) AS saldo " _
                            & vbCrLf & "FROM libro_diario l" _
                            & vbCrLf & "JOIN cuenta c on l.cuenta_id=c.id" _
                            & vbCrLf & "JOIN moneda m on m.id=l.moneda_id" _
                            & vbCrLf
                ' Example: MadreIds [3,7] builds "3,7," and then "3,7".
                Dim ids As String = ""
                For Each madreId As Integer In MadreIds
                    ids &= madreId & ","
                Next
                ' An empty MadreIds returned 0 above, so there is a trailing comma to drop.
                ids = ids.Remove(ids.Length - 1)
                .CommandText &= " WHERE c.madre_id IN (" & ids & ")"
                .CommandText &= " AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id)" & vbCrLf

                .CommandText &= " AND l.reg_real"
                ' A passed Empresa overrides every other scope argument. If its id is 0 or less,
                ' no sucursal condition is added at all, so every sucursal counts.
                If Not Empresa Is Nothing Then
                    If Empresa.id > 0 Then
                        .CommandText &= " AND l.sucursal_id IN (" & Empresa.StringIdsSucursales & ")"
                    End If
                Else
                    If todaLaEmpresa Then
                        .CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                    Else
                        If Not lstSucursalIds Is Nothing AndAlso lstSucursalIds.Count > 0 Then
                            .CommandText &= " AND l.sucursal_id IN (" & FuncUtiles.ListaToString(lstSucursalIds) & ")"
                        Else
                            .CommandText &= " AND l.sucursal_id=?sucursal_id"
                            .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        End If
                    End If
                End If
                If hasta <> Nothing Then
                    .CommandText &= " AND DATE(l.vencimiento)<?hasta"
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                If entidad_id <> 0 Then
                    .CommandText &= " AND l.entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Return .ExecuteScalar
            End With
        End Using
    End Function

#End Region

#Region "Listados Varios x Campos (id, comprobante, etc)"
    ''' <summary>
    ''' Loads every ledger row of the given procesos. An empty list returns an empty list without
    ''' querying.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of libro_diario)
        Using cmd As New MySqlCommand()
            Dim ret As New List(Of libro_diario)
            ' The guard is needed because Remove(p.Length - 1) on an empty string would throw.
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim p As String = ""
                    For Each i In ProcesoIDs
                        p &= i & ","
                    Next
                    ' Example: procesos [10,11] give "10,11" inside the IN list.
                    p = p.Remove(p.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                                   " where proceso_id IN (" & p & ")"
                    .Connection = _Conexion
                    ' DbDataAdapter.Fill opens a closed connection itself and closes it again
                    ' afterwards.
                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim table As New DataTable()
                    adapter.Fill(table)
                    CargarLista(table, ret)
                End With
            End If
            Return ret
        End Using
    End Function


    ''' <summary>
    ''' Loads reconciled rows with moneda_id 1 for the given procesos, limited to accounts listed in
    ''' gasto_tipo and, optionally, to supplier IVA service accounts.
    ''' </summary>
    Public Shared Function FillListNetoLibroCompras(ByRef _Conexion As MySqlConnection, ProcesoIDs As List(Of Integer), Optional incluirServiciosMercaderia As Boolean = False) As List(Of libro_diario)
        Using cmd As New MySqlCommand()
            Dim ret As New List(Of libro_diario)
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim p As String = ""
                    For Each i In ProcesoIDs
                        p &= i & ","
                    Next
                    p = p.Remove(p.Length - 1)
                    ' The subquery parenthesis opened here is closed further down, so the optional
                    ' UNION has to be appended in between.
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                                    " FROM libro_diario l " & vbCrLf &
                                    " WHERE l.moneda_id=1 AND proceso_id IN (" & p & ") AND l.conciliado " &
                                    "AND l.cuenta_id IN (SELECT cuenta_id FROM gasto_tipo"
                    ' Adds service accounts whose tipo contains LIBRO_IVA and whose aplicable
                    ' contains PROVEEDOR. UNION also removes duplicate cuenta_ids from the set.
                    If incluirServiciosMercaderia Then
                        .CommandText &= " UNION SELECT cuenta_id FROM servicio WHERE tipo LIKE '%LIBRO_IVA%' AND aplicable LIKE '%PROVEEDOR%'"
                    End If
                    .CommandText &= ")"
                    .Connection = _Conexion
                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim table As New DataTable()
                    adapter.Fill(table)
                    CargarLista(table, ret)
                End With
            End If
            Return ret
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as FillListByProcesoIds, but keyed by ledger row id.
    ''' </summary>
    Public Shared Function FillListByIds(IDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of libro_diario)
        Using cmd As New MySqlCommand()
            Dim ret As New List(Of libro_diario)
            If IDs.Count > 0 Then
                With cmd
                    Dim p As String = ""
                    For Each i In IDs
                        p &= i & ","
                    Next
                    p = p.Remove(p.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                                   " where l.id IN (" & p & ")"
                    .Connection = _Conexion
                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim table As New DataTable()
                    adapter.Fill(table)
                    CargarLista(table, ret)
                End With
            End If
            Return ret
        End Using
    End Function

    ''' <summary>
    ''' Each comprobante is bound as its own parameter. Example: ["A","B"] gives "IN
    ''' (?comprobante0,?comprobante1)". Optional filters of 0, Nothing or an empty list are skipped.
    ''' </summary>
    Public Shared Function FillListByComprobantes(Comprobantes As List(Of String), ByRef _Conexion As MySqlConnection, Optional EntidadId As Integer = 0, Optional CuentaId As Integer = 0, Optional lstCuentaId As List(Of Integer) = Nothing) As List(Of libro_diario)
        Using cmd As New MySqlCommand()
            Dim ret As New List(Of libro_diario)
            If Comprobantes.Count > 0 Then
                With cmd
                    Dim p As String = ""
                    Dim n As Integer = 0
                    For Each i In Comprobantes
                        p &= "?comprobante" & n & ","
                        .Parameters.AddWithValue("?comprobante" & n, i)
                        n += 1
                    Next
                    p = p.Remove(p.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                                   " WHERE comprobante IN (" & p & ")"

                    If EntidadId > 0 Then
                        .CommandText = .CommandText & " AND l.entidad_id=?entidad_id"
                        .Parameters.AddWithValue("?entidad_id", EntidadId)
                    End If

                    If CuentaId > 0 Then
                        .CommandText = .CommandText & " AND l.cuenta_id=?cuenta_id"
                        .Parameters.AddWithValue("?cuenta_id", CuentaId)
                    End If

                    If lstCuentaId IsNot Nothing AndAlso lstCuentaId.Count > 0 Then
                        ' The account ids are written as quoted strings. Example: [4,8] gives IN
                        ' ('4','8'). If CuentaId is also set, both conditions must hold.
                        .CommandText &= vbCrLf & " AND l.cuenta_id IN ('" & String.Join("','", lstCuentaId) & "') "
                    End If

                    .Connection = _Conexion
                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim table As New DataTable()
                    adapter.Fill(table)
                    CargarLista(table, ret)
                End With
            End If
            Return ret
        End Using
    End Function

    ''' <summary>
    ''' Overload in which account and sucursal are mandatory filters and only the entity is
    ''' optional.
    ''' </summary>
    Public Shared Function FillListByComprobantes(Comprobantes As List(Of String), CuentaID As Integer, SucursalID As Integer, ByRef _Conexion As MySqlConnection, Optional EntidadId As Integer = 0) As List(Of libro_diario)
        Using cmd As New MySqlCommand()
            Dim ret As New List(Of libro_diario)
            If Comprobantes.Count > 0 Then
                With cmd
                    Dim p As String = ""
                    Dim n As Integer = 0
                    For Each i In Comprobantes
                        p &= "?comprobante" & n & ","
                        .Parameters.AddWithValue("?comprobante" & n, i)
                        n += 1
                    Next
                    p = p.Remove(p.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                                   " WHERE comprobante IN (" & p & ") AND l.cuenta_id=?cuenta_id AND sucursal_id=?sucursal_id"
                    .Connection = _Conexion
                    .Parameters.AddWithValue("?cuenta_id", CuentaID)
                    .Parameters.AddWithValue("?sucursal_id", SucursalID)
                    ' Adding this parameter after Connection is set works because nothing runs
                    ' until Fill.
                    If EntidadId > 0 Then
                        .CommandText &= " AND l.entidad_id=?entidad_id"
                        .Parameters.AddWithValue("?entidad_id", EntidadId)
                    End If
                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim table As New DataTable()
                    adapter.Fill(table)
                    CargarLista(table, ret)
                End With
            End If
            Return ret
        End Using
    End Function

#End Region


    ''' <summary>
    ''' Lists tax-credit ledger rows (accounts in impuesto with tipo CREDITO) due between desde and
    ''' hasta, reconciled, in the account currency, across the empresa's conciliated sucursales. It
    ''' runs on the session connection from getConn.
    ''' </summary>
    Public Shared Function FillListIvaCompra(ByRef _Conexion As MySqlConnection,
                                             desde As Date,
                                             hasta As Date,
                                             Optional NoConciliados As Boolean = False,
                                             Optional agrupar As Boolean = False,
                                             Optional controlarConcilBanc As Boolean = False) As List(Of libro_diario)
        Using cmd = New MySqlCommand
            Dim ret As New List(Of libro_diario)
            With cmd
                Dim camposSel = CAMPOS
                ' Grouping replaces the plain debe and haber columns in CAMPOS with sums, which
                ' relies on CAMPOS containing the literal text l.debe and l.haber. Together with
                ' the GROUP BY below, this yields one row per account.
                If agrupar Then camposSel = CAMPOS.Replace("l.debe", "sum(l.debe) as debe").Replace("l.haber", "sum(l.haber) as haber")
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT " & camposSel & vbCrLf &
                               " FROM libro_diario l " & vbCrLf &
                               " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf
                ' A row is kept if its proceso has no banco_gasto, or if any ledger row of the
                ' same proceso appears in banco_conciliacion.
                If controlarConcilBanc Then
                    'Factura pagada con un bco pres de fecha no cumplida
                    .CommandText &= vbCrLf &
                        " WHERE (NOT EXISTS (SELECT 1 FROM banco_gasto bg WHERE bg.proceso_id=l.proceso_id) OR l.proceso_id IN (select proceso_id FROM libro_diario l1 JOIN banco_conciliacion bc ON bc.libro_diario_id=l1.id WHERE l1.proceso_id=l.proceso_id))"
                Else
                    ' WHERE 1=1 lets every later condition start with AND whichever branch ran.
                    .CommandText &= " WHERE 1=1"
                End If
                .CommandText &= " AND l.moneda_id=c.moneda_id AND l.conciliado AND DATE(l.vencimiento) BETWEEN ?desde AND ?hasta " &
                    " AND cuenta_id IN (SELECT cuenta_id FROM impuesto WHERE tipo='CREDITO') AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas & ")" & vbCrLf
                ' Leaves out rows already linked to a libro_iva_linea that is marked conciliado or
                ' excluir.
                If NoConciliados Then
                    .CommandText &= " AND l.id NOT IN (SELECT libro_diario_id FROM libro_iva_linea WHERE conciliado OR excluir)" & vbCrLf
                End If
                If agrupar Then
                    .CommandText &= " GROUP BY l.cuenta_id" & vbCrLf
                End If
                ' Within one due date, rows are ordered by the last 8 characters of comprobante.
                .CommandText &= " ORDER BY l.vencimiento,RIGHT(l.comprobante,8)"
                ' Passing .Date together with DATE(l.vencimiento) makes BETWEEN include both whole
                ' end days.
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim table As New DataTable()
                adapter.Fill(table)
                CargarLista(table, ret)
            End With
            Return ret
        End Using
    End Function

    <Obsolete("Usar FillListIvaCompra")>
    Public Shared Function getIvaCompraPendienteAFecha(ByRef _Conexion As MySqlConnection, hasta As Date) As Decimal
        Using cmd = New MySqlCommand
            With cmd
                .CommandText = "SELECT IFNULL(SUM(debe-haber), 0) AS saldo " &
                               vbCrLf & " FROM libro_diario l" &
                               vbCrLf & " WHERE l.moneda_id=1 AND DATE(l.vencimiento)<?hasta" &
                               " AND cuenta_id IN (SELECT cuenta_id FROM impuesto WHERE tipo='CREDITO')" &
                               " AND l.id NOT IN (SELECT libro_diario_id FROM libro_iva_linea WHERE (conciliado OR excluir))" &
                               " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas & ")" &
                               vbCrLf
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Connection = _Conexion
                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' Sales listing of reconciled rows with moneda_id 1 on the child accounts of the CTA CTE
    ''' payment method's parent account, due between Desde and Hasta. The bounds are compared with
    ''' their time included. Debe and haber are summed per comprobante, account and cuota.
    ''' </summary>
    Public Shared Function FillLibroVentaGenerico(Desde As Date,
                                                  Hasta As Date,
                                                  Optional lstProcCat As String = "",
                                                  Optional Suc As sucursal = Nothing) As List(Of libro_diario)
        Using cmd = New MySqlCommand
            Dim ret As New List(Of libro_diario)
            With cmd
                Dim Sucs As String
                ' A given Suc restricts the query to that single sucursal. Otherwise the empresa's
                ' conciliated sucursales are used.
                If Suc IsNot Nothing Then
                    Sucs = Suc.id
                Else
                    Sucs = ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim camposSel = CAMPOS
                camposSel = camposSel.Replace("l.debe", "SUM(debe) as debe")
                camposSel = camposSel.Replace("l.haber", "SUM(haber) as haber")
                ' The first forma_pago of tipo CTA CTE supplies the parent account. If there is
                ' none, the method throws before any query runs.
                Dim frMadre As forma_pago = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "CTA CTE")
                If frMadre Is Nothing Then
                    Throw New Exception("No existe ninguna forma de pago Cta Cte")
                End If
                .CommandText = "SELECT " & camposSel &
                               vbCrLf & " FROM libro_diario l" &
                               vbCrLf & " JOIN cuenta c ON c.id=l.cuenta_id" &
                               vbCrLf & " JOIN proceso p ON p.id=l.proceso_id" &
                               vbCrLf & " WHERE l.moneda_id=1 AND l.conciliado" &
                               vbCrLf & " AND c.madre_id=?cuenta_id AND l.vencimiento BETWEEN ?fecha1 AND ?fecha2" &
                               vbCrLf & " AND l.sucursal_id IN (" & Sucs & ") " & vbCrLf
                ' lstProcCat is inserted as written, so it must already be a comma-separated id
                ' list. An empty string adds no proceso category filter.
                If lstProcCat.Length > 0 Then
                    .CommandText &= " AND p.proceso_cat_id IN (" & lstProcCat & ")" & vbCrLf
                End If
                ' Grouping by comprobante, account and cuota collapses all movements of one
                ' installment into one row with net sums.
                .CommandText &= " GROUP BY l.comprobante,l.cuenta_id,l.cuota" & vbCrLf &
                                " ORDER BY l.vencimiento,l.comprobante,l.cuota"
                .Parameters.AddWithValue("?cuenta_id", frMadre.Cuenta.madre_id)
                .Parameters.AddWithValue("?fecha1", Desde)
                .Parameters.AddWithValue("?fecha2", Hasta)

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim table As New DataTable()
                adapter.Fill(table)
                ' Rows are mapped one at a time with CargarFila rather than through CargarLista.
                For Each row As DataRow In table.Rows
                    Dim tmpMov As New libro_diario()
                    CargarFila(row, tmpMov)
                    ret.Add(tmpMov)
                Next
            End With
            Return ret
        End Using
    End Function

#Region "Deuda Pendiente Prov."
    ''' <summary>
    ''' Pending supplier debt for one entity across every sucursal of the session empresa, limited
    ''' to the child accounts returned by get_lstCuentasHijasProveedorIds. Movements are netted per
    ''' currency, comprobante, due date, conciliado, reg_real and cuota.
    ''' </summary>
    Public Shared Function FillListDeudaPendienteProv(ByVal entidad_id As Integer, Optional ByVal desde As DateTime = Nothing, Optional ByVal hasta As DateTime = Nothing, Optional ByVal reg_real As Boolean? = Nothing, Optional ByVal conciliado As Boolean? = Nothing, Optional cuentaProvId As Integer = 0) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of libro_diario)
            With Comando
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMP = CAMPOS.Replace("l.debe", "sum(l.debe) as debe").Replace("l.haber", "sum(l.haber) as haber")
                ' Each grouped row reports the proceso of a factura when any row in the group has
                ' one (the highest such id). Otherwise it falls back to the group's own
                ' l.proceso_id.
                CAMP = CAMP.Replace("l.proceso_id", "IFNULL(MAX(IF(NOT ISNULL(f.id),f.proceso_id,NULL)),l.proceso_id) as proceso_id")
                .CommandText = "SELECT " & CAMP & " FROM libro_diario l" & vbCrLf &
                    " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf &
                    " JOIN moneda m ON m.id=l.moneda_id " & vbCrLf &
                    " JOIN sucursal s ON s.id=l.sucursal_id" & vbCrLf &
                    " LEFT JOIN factura f ON f.proceso_id=l.proceso_id" & vbCrLf
                .CommandText += " WHERE  l.entidad_id=?entidad_id " &
                    " AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) AND s.empresa_id=?empresa_id" & vbCrLf
                .CommandText += " AND l.cuenta_id IN (" & String.Join(",", get_lstCuentasHijasProveedorIds(cuentaProvId)) & ")" & vbCrLf
                ' An omitted DateTime equals Nothing and skips the bound. Both bounds are
                ' inclusive and compared with .Date.
                If desde <> Nothing Then
                    .CommandText += " AND l.vencimiento>=?desde"
                    .Parameters.AddWithValue("?desde", desde.Date)
                End If
                If hasta <> Nothing Then
                    .CommandText += " AND l.vencimiento<=?hasta"
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                ' reg_real Nothing leaves both real and non-real rows in.
                If reg_real.HasValue Then
                    .CommandText += " AND l.reg_real=?reg_real"
                    .Parameters.AddWithValue("?reg_real", reg_real)
                End If
                .CommandText += vbCrLf & " GROUP BY l.moneda_id,l.comprobante,l.vencimiento,l.conciliado,l.reg_real,l.cuota" & vbCrLf
                ' In HAVING, debe and haber are the summed aliases, so settled groups drop out.
                ' Example: haber 500 and debe 500 net to 0 and are removed, while haber 500 and
                ' debe 200 leave -300 and are kept.
                .CommandText += " HAVING debe-haber<>0"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                Dim adap As New MySqlDataAdapter(Comando)
                Dim tbl As New DataTable
                adap.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using
    End Function
#End Region
End Class
