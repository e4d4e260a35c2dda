' Shared query helpers on libro_diario that read ledger entries from MySQL by appending filters to
' a base SELECT. The balance functions return summed debe minus haber as a Decimal, and the list
' functions fill a DataTable through MySqlDataAdapter and turn its rows into libro_diario objects
' with CargarLista or CargarFila. When no explicit branch list or company is given, branch scope
' comes from the session singleton ClsVariablesSesion.Instancia. Integer id lists are joined into
' comma-separated IN clauses, while comprobante strings are bound as numbered parameters.
' getCreditoAFavorDisponible is getSaldoAFecha with its sign flipped.
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles
Partial Public Class libro_diario
#Region "Funciones"
    ''' <summary>
    ''' Balance of one account: the sum of debe minus the sum of haber over real entries
    ''' (l.reg_real) whose currency is the account's own or has the account's currency as its base
    ''' currency. Branch scope is chosen in this order: todaLaEmpresa uses every branch of the
    ''' session company, then a non-empty lstSucursalIds, then only the session branch. Example:
    ''' entries with debe 500 and haber 200 give 300, and with no matching rows the NULL result
    ''' becomes 0 through IFNULL.
    ''' </summary>
    Public Shared Function getSaldoAFecha(ByRef _Conexion As MySqlConnection, ByVal cuenta_id As Integer, Optional ByVal hasta As Date = Nothing, Optional ByVal todaLaEmpresa As Boolean = False, Optional ByVal entidad_id As Integer = 0, Optional ByVal conciliado As Boolean? = Nothing, Optional ByVal lstSucursalIds As List(Of Integer) = Nothing, Optional lstLDBlack As List(Of libro_diario) = Nothing) As Decimal
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT CAST(IFNULL(SUM(debe)-SUM(haber), 0) AS DECIMAL(20,4)) AS saldo " & vbCrLf &
                    "FROM libro_diario l" & vbCrLf &
                    "JOIN cuenta c on l.cuenta_id=c.id" & vbCrLf &
                    "JOIN moneda m on m.id=l.moneda_id" & vbCrLf
                .CommandText += " WHERE cuenta_id=?cuenta_id"
                .CommandText += " AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id)" & vbCrLf
                .CommandText += " AND l.reg_real"
                ' todaLaEmpresa takes precedence, so lstSucursalIds is ignored whenever it is
                ' True.
                If todaLaEmpresa Then
                    .CommandText += " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                Else
                    If lstSucursalIds IsNot Nothing AndAlso lstSucursalIds.Count > 0 Then
                        .CommandText += " AND l.sucursal_id IN (" & ListaToString(lstSucursalIds) & ")"
                    Else
                        .CommandText += " AND l.sucursal_id=?sucursal_id"
                        .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    End If
                End If
                ' An omitted Date is Date.MinValue, so this filter is only added when a real date
                ' is passed. The comparison is strict: with hasta on the 10th, entries due on the
                ' 9th are counted and those due on the 10th are not.
                If hasta <> Nothing Then
                    .CommandText += " AND DATE(l.vencimiento)<?hasta"
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                ' Zero means no entity filter, so the balance covers every entity on the account.
                If entidad_id <> 0 Then
                    .CommandText += " AND l.entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                ' A Nothing value leaves conciliado unfiltered; True or False restricts to that
                ' state.
                If conciliado.HasValue Then
                    .CommandText += " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                ' Entries in lstLDBlack are left out by id, for example ids 4 and 9 add "AND NOT
                ' l.id IN (4,9)".
                If lstLDBlack IsNot Nothing AndAlso lstLDBlack.Any Then
                    .CommandText += String.Format(" AND NOT l.id IN ({0}){1}", String.Join(",", (From x In lstLDBlack Select x.id).ToList), vbCrLf)
                End If
                ' Parameters are bound by name, so adding ?cuenta_id after the optional ones is
                ' fine even though it appears first in the WHERE text.
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
                ' ExecuteScalar returns an Object that is converted to the Decimal return type;
                ' the IFNULL and CAST keep it a numeric value even when nothing matches.
                Return .ExecuteScalar
            End With
        End Using
    End Function
    ''' <summary>
    ''' Negates the account balance so that a haber-heavy balance reads as a positive credit, for
    ''' example a balance of -150 returns 150. No hasta is passed, so every date counts, and
    ''' todaLaEmpresa stays False, so scope is lstSucursalIds or the session branch.
    ''' </summary>
    Public Shared Function getCreditoAFavorDisponible(ByRef _Conexion As MySqlConnection, ByVal cuenta_id As Integer, ByVal entidad_id As Integer, Optional conciliado As Boolean? = Nothing, Optional lstSucursalIds As List(Of Integer) = Nothing) As Decimal
        Return getSaldoAFecha(_Conexion, cuenta_id, entidad_id:=entidad_id, conciliado:=conciliado, lstSucursalIds:=lstSucursalIds) * -1
    End Function
    ''' <summary>
    ''' Balance summed over every account whose madre_id is in MadreIds, using the same currency and
    ''' reg_real rules as getSaldoAFecha. An explicit Empresa overrides todaLaEmpresa and
    ''' lstSucursalIds. There is no CAST and no exclusion list here, and the command always runs on
    ''' the session connection.
    ''' </summary>
    Public Shared Function getSaldoAFechaCtaMadre(ByVal MadreIds As List(Of Integer), Optional ByVal hasta As Date = Nothing, Optional ByVal todaLaEmpresa As Boolean = False, Optional ByVal entidad_id As Integer = 0, Optional conciliado As Boolean? = Nothing, Optional ByVal lstSucursalIds As List(Of Integer) = Nothing, Optional Empresa As empresa = Nothing) As Decimal
        ' An empty list returns 0 before any SQL is built, which keeps the IN clause from being
        ' empty.
        If MadreIds.Count = 0 Then Return 0
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT IFNULL(SUM(debe)-SUM(haber), 0) AS saldo " & vbCrLf &
                    "FROM libro_diario l" & vbCrLf &
                    "JOIN cuenta c on l.cuenta_id=c.id" & vbCrLf &
                    "JOIN moneda m on m.id=l.moneda_id" & vbCrLf
                Dim StrIds As String = ""
                For Each int_madre In MadreIds
                    StrIds += int_madre & ","
                Next
                ' An empty MadreIds returned 0 above. Remove drops the trailing comma.
                StrIds = StrIds.Remove(StrIds.Length - 1)
                ' For MadreIds {3,7} this adds "WHERE c.madre_id IN (3,7)".
                .CommandText += " WHERE c.madre_id IN (" & StrIds & ")"
                .CommandText += " AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id)" & vbCrLf
                .CommandText += " AND l.reg_real"

                ' Without Empresa, branch scope follows the same precedence as getSaldoAFecha.
                If Empresa Is Nothing Then
                    If todaLaEmpresa Then
                        .CommandText += " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                    Else
                        If lstSucursalIds IsNot Nothing AndAlso lstSucursalIds.Count > 0 Then
                            .CommandText += " AND l.sucursal_id IN (" & ListaToString(lstSucursalIds) & ")"
                        Else
                            .CommandText += " AND l.sucursal_id=?sucursal_id"
                            .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        End If
                    End If
                Else
                    ' An Empresa with id 0 or less adds no branch condition, so entries from every
                    ' branch are summed.
                    If Empresa.id > 0 Then
                        .CommandText += " AND l.sucursal_id IN (" & Empresa.StringIdsSucursales & ")"
                    End If
                End If

                If hasta <> Nothing Then
                    .CommandText += " AND DATE(l.vencimiento)<?hasta"
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                If entidad_id <> 0 Then
                    .CommandText += " AND l.entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                End If
                If conciliado.HasValue Then
                    .CommandText += " AND l.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Return .ExecuteScalar
            End With
        End Using
    End Function
    ''' <summary>
    ''' Returns every entry belonging to the given proceso ids, or an empty list without touching
    ''' the database when the list is empty.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ByVal ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            ' The Count check keeps an empty id list from producing "IN ()", which MySQL rejects.
            If ProcesoIDs.Count > 0 Then
                With Comando
                    Dim StrIds As String = ""
                    For Each Registro In ProcesoIDs
                        StrIds += Registro & ","
                    Next
                    ' Drops the trailing comma, so {12,15} becomes "12,15".
                    StrIds = StrIds.Remove(StrIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                        " where proceso_id IN (" & StrIds & ")"
                    .Connection = _Conexion
                    Dim Adaptador As New MySqlDataAdapter(Comando)
                    Dim Tabla As New DataTable
                    Adaptador.Fill(Tabla)
                    CargarLista(Tabla, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillListByProcesoIds, but it matches entry ids instead of proceso ids.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal IDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            If IDs.Count > 0 Then
                With Comando
                    Dim StrIds As String = ""
                    For Each Registro In IDs
                        StrIds += Registro & ","
                    Next
                    StrIds = StrIds.Remove(StrIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                        " where l.id IN (" & StrIds & ")"
                    .Connection = _Conexion
                    Dim Adaptador As New MySqlDataAdapter(Comando)
                    Dim Tabla As New DataTable
                    Adaptador.Fill(Tabla)
                    CargarLista(Tabla, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Entries whose comprobante is in the given list, optionally narrowed by entity, by one
    ''' account and by a list of accounts. Each comprobante gets its own parameter, so {"A","B"}
    ''' yields "IN (?comp0,?comp1)" with both values bound. An empty list returns an empty list
    ''' without a query.
    ''' </summary>
    Public Shared Function FillListByComprobantes(ByVal Comprobantes As List(Of String), ByRef _Conexion As MySqlConnection, Optional ByVal EntidadId As Integer = 0, Optional ByVal CuentaId As Integer = 0, Optional ByVal lstCuentaId As List(Of Integer) = Nothing) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            If Comprobantes.Count > 0 Then
                With Comando
                    Dim StrComp As String = ""
                    Dim n As Integer = 0
                    For Each Registro In Comprobantes
                        StrComp += "?comp" & n & ","
                        .Parameters.AddWithValue("?comp" & n, Registro)
                        n += 1
                    Next
                    StrComp = StrComp.Remove(StrComp.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                        " WHERE comprobante IN (" & StrComp & ")"
                    ' EntidadId and CuentaId of 0 or less add no filter.
                    If EntidadId > 0 Then
                        .CommandText += " AND l.entidad_id=?entidad_id"
                        .Parameters.AddWithValue("?entidad_id", EntidadId)
                    End If
                    If CuentaId > 0 Then
                        .CommandText += " AND l.cuenta_id=?cuenta_id"
                        .Parameters.AddWithValue("?cuenta_id", CuentaId)
                    End If
                    ' This is ANDed with any CuentaId filter, so passing both keeps only entries
                    ' that meet each. Ids are written quoted, for example {5,8} gives "IN
                    ' ('5','8')".
                    If lstCuentaId IsNot Nothing AndAlso lstCuentaId.Count > 0 Then
                        .CommandText += vbCrLf & " AND l.cuenta_id IN ('" & String.Join("','", lstCuentaId) & "') "
                    End If
                    .Connection = _Conexion
                    Dim Adaptador As New MySqlDataAdapter(Comando)
                    Dim Tabla As New DataTable
                    Adaptador.Fill(Tabla)
                    CargarLista(Tabla, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Overload with account and branch required. Matching follows the same comprobante parameter
    ''' scheme, and EntidadId is the only optional filter.
    ''' </summary>
    Public Shared Function FillListByComprobantes(ByVal Comprobantes As List(Of String), ByVal CuentaID As Integer, ByVal SucursalID As Integer, ByRef _Conexion As MySqlConnection, Optional ByVal EntidadId As Integer = 0) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            If Comprobantes.Count > 0 Then
                With Comando
                    Dim StrComp As String = ""
                    Dim n As Integer = 0
                    For Each Registro In Comprobantes
                        StrComp += "?comp" & n & ","
                        .Parameters.AddWithValue("?comp" & n, Registro)
                        n += 1
                    Next
                    StrComp = StrComp.Remove(StrComp.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM libro_diario l " & vbCrLf &
                        " WHERE comprobante IN (" & StrComp & ") AND l.cuenta_id=?cuenta_id AND sucursal_id=?sucursal_id"
                    .Connection = _Conexion
                    ' These are named parameters, so binding them after the connection is set
                    ' makes no difference, as long as it happens before Fill.
                    .Parameters.AddWithValue("?cuenta_id", CuentaID)
                    .Parameters.AddWithValue("?sucursal_id", SucursalID)
                    If EntidadId > 0 Then
                        .CommandText += " AND l.entidad_id=?entidad_id"
                        .Parameters.AddWithValue("?entidad_id", EntidadId)
                    End If
                    Dim Adaptador As New MySqlDataAdapter(Comando)
                    Dim Tabla As New DataTable
                    Adaptador.Fill(Tabla)
                    CargarLista(Tabla, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
#End Region
#Region "Libro Compras"
    ''' <summary>
    ''' Entries of the given processes with moneda_id 1 and conciliado whose account is listed in
    ''' gasto_tipo. When incluirServiciosMercaderia is set, the accounts of servicio rows whose tipo
    ''' contains LIBRO_IVA and aplicable contains PROVEEDOR are also accepted.
    ''' </summary>
    Public Shared Function FillListNetoLibroCompras(ByRef _Conexion As MySqlConnection, ByVal ProcesoIDs As List(Of Integer), Optional incluirServiciosMercaderia As Boolean = False) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of libro_diario)
            If ProcesoIDs.Count > 0 Then
                With Comando
                    Dim StrIds As String = ""
                    For Each Registro In ProcesoIDs
                        StrIds += Registro & ","
                    Next
                    StrIds = StrIds.Remove(StrIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                        " FROM libro_diario l " & vbCrLf &
                        " WHERE l.moneda_id=1 AND proceso_id IN (" & StrIds & ") AND l.conciliado AND l.cuenta_id IN (SELECT cuenta_id FROM gasto_tipo"
                    ' The UNION is placed inside the still-open subquery, and the parenthesis is
                    ' added after it in both cases, so the order of these two lines matters.
                    If incluirServiciosMercaderia Then .CommandText += " UNION SELECT cuenta_id FROM servicio WHERE tipo LIKE '%LIBRO_IVA%' AND aplicable LIKE '%PROVEEDOR%'"
                    .CommandText += ")"
                    .Connection = _Conexion
                    Dim Adaptador As New MySqlDataAdapter(Comando)
                    Dim Tabla As New DataTable
                    Adaptador.Fill(Tabla)
                    CargarLista(Tabla, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
        ''' <summary>
        ''' Entries on tax accounts of type CREDITO from conciliated branches of the session
        ''' company, with moneda matching the account and vencimiento dates between desde and hasta
        ''' inclusive. The command runs on the session connection, and rows come ordered by
        ''' vencimiento and then by the last 8 characters of comprobante.
        ''' </summary>
        Public Shared Function FillListIvaCompra(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date, Optional ByVal NoConciliados As Boolean = False, Optional ByVal agrupar As Boolean = False, Optional ByVal controlarConcilBanc As Boolean = False) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of libro_diario)
            With Comando
                Dim CAMPOS_Modif = CAMPOS
                ' Grouping swaps l.debe and l.haber in CAMPOS for their sums, and the GROUP BY
                ' added below turns the result into one row per account. This relies on CAMPOS
                ' containing those exact texts.
                If agrupar Then
                    CAMPOS_Modif = CAMPOS.Replace("l.debe", "sum(l.debe) as debe").Replace("l.haber", "sum(l.haber) as haber")
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT " & CAMPOS_Modif & vbCrLf &
                    " FROM libro_diario l " & vbCrLf &
                    " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf
                ' Keeps processes that have no banco_gasto row, and processes with a banco_gasto
                ' row only when one of their entries has been bank-reconciled.
                If controlarConcilBanc Then
                    .CommandText += vbCrLf &
                    " WHERE (NOT EXISTS (SELECT 1 FROM banco_gasto bg WHERE bg.proceso_id=l.proceso_id) OR l.proceso_id IN (select proceso_id FROM libro_diario l1 JOIN banco_conciliacion bc ON bc.libro_diario_id=l1.id WHERE l1.proceso_id=l.proceso_id))"
                Else
                    ' "1=1" lets the following conditions always start with AND whichever branch
                    ' ran.
                    .CommandText += " WHERE 1=1"
                End If
                .CommandText += " AND l.moneda_id=c.moneda_id AND l.conciliado AND DATE(l.vencimiento) BETWEEN ?desde AND ?hasta " &
                    " AND cuenta_id IN (SELECT cuenta_id FROM impuesto WHERE tipo='CREDITO') AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas & ")" & vbCrLf
                ' Leaves out entries already recorded in libro_iva_linea as conciliado or excluir.
                If NoConciliados Then .CommandText += " AND l.id NOT IN (SELECT libro_diario_id FROM libro_iva_linea WHERE conciliado OR excluir)" & vbCrLf
                If agrupar Then .CommandText += " GROUP BY l.cuenta_id" & vbCrLf
                .CommandText += " ORDER BY l.vencimiento,RIGHT(l.comprobante,8)"
                ' Only the date part is bound, to match DATE(l.vencimiento) in the BETWEEN.
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                Dim adap As New MySqlDataAdapter(Comando)
                Dim tbl As New DataTable
                adap.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Single pending tax credit total: debe minus haber per row for CREDITO tax accounts with
    ''' moneda_id 1, due strictly before hasta, and not yet conciliated or excluded in
    ''' libro_iva_linea.
    ''' </summary>
    <Obsolete("Usar FillListIvaCompra")>
    Public Shared Function getIvaCompraPendienteAFecha(ByRef _Conexion As MySqlConnection, ByVal hasta As Date) As Decimal
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT IFNULL(SUM(debe-haber), 0) AS saldo " & vbCrLf &
                    " FROM libro_diario l" & vbCrLf &
                    " WHERE l.moneda_id=1 AND DATE(l.vencimiento)<?hasta AND cuenta_id IN (SELECT cuenta_id FROM impuesto WHERE tipo='CREDITO')" &
                    " AND l.id NOT IN (SELECT libro_diario_id FROM libro_iva_linea WHERE (conciliado OR excluir))" &
                    " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas & ")" & vbCrLf
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Connection = _Conexion
                Return .ExecuteScalar
            End With
        End Using
    End Function
#End Region
#Region "Libro Ventas"
    ''' <summary>
    ''' Sales book rows: conciliated entries with moneda_id 1 on accounts under the parent account
    ''' of the "CTA CTE" payment method, summed per comprobante, account and cuota, so each
    ''' installment gives one row. Suc limits the result to that branch; otherwise the session
    ''' company's conciliated branches are used.
    ''' </summary>
    Public Shared Function FillLibroVentaGenerico(Desde As Date, Hasta As Date, Optional lstProcCat As String = "", Optional Suc As sucursal = Nothing) As List(Of libro_diario)
        Using Comando As New MySqlCommand
            Dim lst As New List(Of libro_diario)
            With Comando
                Dim Sucursales As String
                If Suc IsNot Nothing Then
                    Sucursales = Suc.id
                Else
                    Sucursales = ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim CAMPOS_Modif = CAMPOS
                CAMPOS_Modif = CAMPOS_Modif.Replace("l.debe", "SUM(debe) as debe")
                CAMPOS_Modif = CAMPOS_Modif.Replace("l.haber", "SUM(haber) as haber")
                ' Find returns Nothing when no payment method has this tipo, and the next line
                ' turns that into an exception before any SQL runs.
                Dim fp As forma_pago = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "CTA CTE")
                If fp Is Nothing Then Throw New Exception("No existe ninguna forma de pago Cta Cte")
                .CommandText = "SELECT " & CAMPOS_Modif &
                    vbCrLf & " FROM libro_diario l" & vbCrLf &
                    " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf &
                    " JOIN proceso p ON p.id=l.proceso_id" & vbCrLf &
                    " WHERE l.moneda_id=1 AND l.conciliado" & vbCrLf &
                    " AND c.madre_id=?cuenta_id AND l.vencimiento BETWEEN ?fecha1 AND ?fecha2" & vbCrLf &
                    " AND l.sucursal_id IN (" & Sucursales & ") " & vbCrLf
                ' lstProcCat is a ready-made comma list of proceso_cat ids inserted as written; an
                ' empty string skips the filter.
                If lstProcCat.Length > 0 Then .CommandText += " AND p.proceso_cat_id IN (" & lstProcCat & ")" & vbCrLf
                .CommandText += " GROUP BY l.comprobante,l.cuenta_id,l.cuota" & vbCrLf &
                    " ORDER BY l.vencimiento,l.comprobante,l.cuota"
                ' The parent account of the payment method's account is what the ?cuenta_id
                ' placeholder in c.madre_id=?cuenta_id receives.
                .Parameters.AddWithValue("?cuenta_id", fp.Cuenta.madre_id)
                .Parameters.AddWithValue("?fecha1", Desde)
                .Parameters.AddWithValue("?fecha2", Hasta)
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Tabla As New DataTable
                Adaptador.Fill(Tabla)
                ' Rows are converted one at a time with CargarFila instead of CargarLista, each
                ' into a new libro_diario.
                For Each registro As DataRow In Tabla.Rows
                    Dim obj As New libro_diario
                    CargarFila(registro, obj)
                    lst.Add(obj)
                Next
            End With
            Return lst
        End Using
    End Function
#End Region
End Class
