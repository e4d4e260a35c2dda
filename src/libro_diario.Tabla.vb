' Maps rows of the libro_diario table to objects and runs the read queries over it. Column lists,
' row loading, inserts and defaults are delegated to dbTABLAS, keyed by the table name, so the
' class holds only fields, lazy links to related objects and query builders. Every Fill function
' builds a SELECT from CAMPOS, often rewriting column text into sums, adds filters, fills a
' DataTable and turns each row into a new instance through CargarLista and CargarFila. Several
' queries ignore the caller and take their connection, company and branch scope from
' ClsVariablesSesion session state.
Imports MySql.Data.MySqlClient
Imports modEntities.dbTABLAS

Partial Public Class libro_diario
	Private _id As Integer
	Private _cuota As Integer
	Private _cuotas As Integer
	Private _debe As Decimal
	Private _haber As Decimal
	Private _conciliado As Boolean
	Private _vencimiento As Date
	Private _reg_real As Boolean
	Private _comprobante As String
	Private _cuenta_id As Integer
	Private _proceso_id As Integer
	Private _sucursal_id As Integer
	Private _entidad_id As Integer
	Private _moneda_id As Integer
	Private _adicionales As String
	Private _EstadoFila As Char
	Private _Cuenta As cuenta
	Private _Entidad As entidad
	Private _Moneda As moneda
	Private _Proceso As proceso
	''' <summary>
	''' Built with a reference to this row at construction; setAdicional writes through it.
	''' </summary>
	Dim _adicional As New adicional(Me)
	''' <summary>
	''' Protected and empty by default; nothing in this part of the class assigns it.
	''' </summary>
	Protected _group_concat_id As String = ""
	Private _vComprobante As String = ""
	Private _vUltCobro As Date = "1900-01-01"
	Private _v_Seleccionado As Boolean = False

#Region " MIEMBROS "

	Dim _Sucursal As sucursal
	Dim _Banco_Conciliacion As banco_conciliacion
	Dim _Libro_Iva_Linea As libro_iva_linea
#End Region

#Region " PROPIEDADES "
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(ByVal Value As Integer)
			_id = Value
		End Set
	End Property
	Public Property cuota() As Integer
		Get
			Return _cuota
		End Get
		Set(ByVal Value As Integer)
			_cuota = Value
		End Set
	End Property
	Public Property cuotas() As Integer
		Get
			Return _cuotas
		End Get
		Set(ByVal Value As Integer)
			_cuotas = Value
		End Set
	End Property
	Public Property debe() As Decimal
		Get
			Return _debe
		End Get
		Set(ByVal Value As Decimal)
			_debe = Value
		End Set
	End Property
	Public Property haber() As Decimal
		Get
			Return _haber
		End Get
		Set(ByVal Value As Decimal)
			_haber = Value
		End Set
	End Property
	Public Property conciliado() As Boolean
		Get
			Return _conciliado
		End Get
		Set(ByVal Value As Boolean)
			_conciliado = Value
		End Set
	End Property
	Public Property vencimiento() As Date
		Get
			Return _vencimiento
		End Get
		Set(ByVal Value As Date)
			_vencimiento = Value
		End Set
	End Property
	Public Property reg_real() As Boolean
		Get
			Return _reg_real
		End Get
		Set(ByVal Value As Boolean)
			_reg_real = Value
		End Set
	End Property
	Public Property comprobante() As String
		Get
			Return _comprobante
		End Get
		Set(ByVal Value As String)
			_comprobante = Value
		End Set
	End Property
	Public Property cuenta_id() As Integer
		Get
			Return _cuenta_id
		End Get
		Set(ByVal Value As Integer)
			_cuenta_id = Value
		End Set
	End Property
	Public Property proceso_id() As Integer
		Get
			Return _proceso_id
		End Get
		Set(ByVal Value As Integer)
			_proceso_id = Value
		End Set
	End Property
	Public Property sucursal_id() As Integer
		Get
			Return _sucursal_id
		End Get
		Set(ByVal Value As Integer)
			_sucursal_id = Value
		End Set
	End Property
	Public Property entidad_id() As Integer
		Get
			Return _entidad_id
		End Get
		Set(ByVal Value As Integer)
			_entidad_id = Value
		End Set
	End Property
	Public Property moneda_id() As Integer
		Get
			Return _moneda_id
		End Get
		Set(ByVal Value As Integer)
			_moneda_id = Value
		End Set
	End Property
	Public Property adicionales() As String
		Get
			Return _adicionales
		End Get
		Set(ByVal Value As String)
			_adicionales = Value
		End Set
	End Property
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal Value As Char)
			_EstadoFila = Value
		End Set
	End Property

	''' <summary>
	''' Lazy and cached: the first read resolves cuenta_id against the cached account list in
	''' ClsEnumerados. If the id is 0 or not found, an empty cuenta is cached instead, so changing
	''' cuenta_id afterwards does not change what this property returns until it is set again.
	''' </summary>
	Public Property Cuenta() As cuenta
		Get
			If _Cuenta Is Nothing Then
				_Cuenta = New cuenta
				If cuenta_id > 0 Then
					Dim encontrada As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_id)
					If encontrada IsNot Nothing Then _Cuenta = encontrada
				End If
			End If
			Return _Cuenta
		End Get
		Set(ByVal Value As cuenta)
			_Cuenta = Value
		End Set
	End Property
	''' <summary>
	''' Unlike Cuenta, this reads from the database on the session connection on first access. An id
	''' of 0 or less yields an empty entidad, which is then cached.
	''' </summary>
	Public Property Entidad() As entidad
		Get
			If _Entidad Is Nothing Then
				_Entidad = New entidad
				If entidad_id > 0 Then
					_Entidad.FillByEntidad(entidad_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Entidad
		End Get
		Set(ByVal Value As entidad)
			_Entidad = Value
		End Set
	End Property
	Public Property Moneda() As moneda
		Get
			If _Moneda Is Nothing Then
				_Moneda = New moneda
				' Tests for nonzero rather than positive, so a negative id still triggers a
				' lookup.
				If _moneda_id <> 0 Then
					Dim encontrada As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = _moneda_id)
					If encontrada IsNot Nothing Then _Moneda = encontrada
				End If
			End If
			Return _Moneda
		End Get
		Set(ByVal Value As moneda)
			_Moneda = Value
		End Set
	End Property
	Public Property Proceso() As proceso
		Get
			' There is no id guard here, so the first read always queries, even when proceso_id is
			' 0.
			If _Proceso Is Nothing Then
				_Proceso = New proceso
				_Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Proceso
		End Get
		Set(ByVal Value As proceso)
			_Proceso = Value
		End Set
	End Property
	Public Property Sucursal() As sucursal
		Get
			If _Sucursal Is Nothing Then
				_Sucursal = New sucursal
				If sucursal_id > 0 Then
					Dim encontrada As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
					If encontrada IsNot Nothing Then _Sucursal = encontrada
				End If
			End If
			Return _Sucursal
		End Get
		Set(ByVal Value As sucursal)
			_Sucursal = Value
		End Set
	End Property
	''' <summary>
	''' Looked up by this line's own id, not by a foreign key; an unsaved line (id 0) gets an empty
	''' object that stays cached after a later insert.
	''' </summary>
	Public Property Banco_Conciliacion() As banco_conciliacion
		Get
			If _Banco_Conciliacion Is Nothing Then
				_Banco_Conciliacion = New banco_conciliacion
				If _id > 0 Then
					_Banco_Conciliacion.FillBybanco_conciliacion(_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Banco_Conciliacion
		End Get
		Set(ByVal Value As banco_conciliacion)
			_Banco_Conciliacion = Value
		End Set
	End Property
	''' <summary>
	''' Same pattern as Banco_Conciliacion: keyed by this line's id and cached after the first read.
	''' </summary>
	Public Property Libro_Iva_Linea() As libro_iva_linea
		Get
			If _Libro_Iva_Linea Is Nothing Then
				_Libro_Iva_Linea = New libro_iva_linea
				If _id > 0 Then
					_Libro_Iva_Linea.FillBylibro_iva_linea(_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Libro_Iva_Linea
		End Get
		Set(ByVal Value As libro_iva_linea)
			_Libro_Iva_Linea = Value
		End Set
	End Property

	''' <summary>
	''' Balance and process date of a statement row; the statement queries fill them, no column
	''' holds them.
	''' </summary>
	Public Property saldo As Decimal
	Public Property fechahora As Date
	Public Property vImporteModificado As Decimal
	Public Property vComprobante() As String
		Get
			Return _vComprobante
		End Get
		Set(ByVal Value As String)
			_vComprobante = Value
		End Set
	End Property
	''' <summary>
	''' Signed amount of the line, debe minus haber.
	''' </summary>
	Public ReadOnly Property v_Importe() As Decimal
		Get
			' A line with debe 0 and haber 250 yields -250; debe 100 and haber 30 yields 70.
			Return debe - haber
		End Get
	End Property
	Public ReadOnly Property cuota_cuotas() As String
		Get
			' Has a leading space; cuota 2 of cuotas 6 gives " 2/6".
			Return " " & cuota & "/" & cuotas
		End Get
	End Property
	''' <summary>
	''' Shared key string, so callers can pass it to setAdicional without holding an instance.
	''' </summary>
	Public Shared ReadOnly Property vNombreAdicPagoProvID As String
		Get
			Return "pago_prov_id"
		End Get
	End Property
	''' <summary>
	''' Delegates to the adicional helper bound to this row.
	''' </summary>
	Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
		_adicional.setAdicional(nombreAdicional, valor)
	End Sub

#End Region

#Region " DECLARACIONES "
	''' <summary>
	''' Every dbTABLAS call is keyed by this name. The custom queries below hardcode "libro_diario
	''' l" and rewrite CAMPOS by matching text such as "l.debe", so they depend on CAMPOS using the
	''' l alias.
	''' </summary>
	Private Shared ReadOnly Property tabla As String
		Get
			Return "libro_diario"
		End Get
	End Property
	Protected Shared ReadOnly Property prefijo As String
		Get
			Return dbTABLAS.prefijo(tabla)
		End Get
	End Property
	Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
		Get
			Return dbTABLAS.lstColumnas(tabla)
		End Get
	End Property
	Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Nullable(Of Boolean) = Nothing, Optional ByVal esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
		Get
			Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
		End Get
	End Property
	Protected Shared ReadOnly Property CAMPOS As String
		Get
			Return dbTABLAS.CAMPOS(tabla)
		End Get
	End Property
#End Region

#Region " CONSTRUCTOR "
	''' <summary>
	''' dbTABLAS.Nuevo initializes members from the table definition first; reg_real is then set so
	''' a new line starts as a real record.
	''' </summary>
	Sub New()
		'--- INICIALIZACION DE MIEMBROS
		dbTABLAS.Nuevo(Me, tabla)
		reg_real = True
	End Sub
#End Region

#Region " FUNCIONES "

	''' <summary>
	''' Returns every row with no filter. The adapter's Fill opens the connection if it is closed
	''' and restores its state afterwards, so callers may pass either an open or a closed
	''' connection.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
				.Connection = _Conexion
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With

			Return Lista
		End Using
	End Function

	''' <summary>
	''' Filters on the unqualified cuenta_id column, which works here because only one table is
	''' queried.
	''' </summary>
	Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
				.CommandText &= "WHERE cuenta_id = ?cuenta_id"
				.Parameters.AddWithValue("?cuenta_id", cuenta_id)
				.Connection = _Conexion
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With

			Return Lista
		End Using
	End Function

	Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
				.CommandText &= "WHERE entidad_id = ?entidad_id"
				.Parameters.AddWithValue("?entidad_id", entidad_id)
				.Connection = _Conexion
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With

			Return Lista
		End Using
	End Function

	''' <summary>
	''' Appends to the list it receives rather than replacing it, so a caller's existing items are
	''' kept. An empty table leaves the list unchanged.
	''' </summary>
	Protected Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of libro_diario))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New libro_diario
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	Protected Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As libro_diario)
		dbTABLAS.CargarFila(O, tabla, Fila)
	End Sub
	''' <summary>
	''' Loads into this instance in place. When no row matches, every field keeps its previous
	''' value, so callers cannot tell a miss from an unchanged row.
	''' </summary>
	Public Sub FillBylibro_diario(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using cmd As New MySqlCommand
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE id=?id"
				.Parameters.AddWithValue("?id", Id)
				.Connection = _Conexion
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)
			End With
		End Using
	End Sub
	''' <summary>
	''' Overwrites id with whatever dbTABLAS.Insert returns.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
		Return id
	End Function
	''' <summary>
	''' The id is replaced only by a positive result. For example, if the call returns 0, a line
	''' already holding id 45 keeps 45 and returns it.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim iID As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
		If iID > 0 Then id = iID
		Return id
	End Function

	''' <summary>
	''' Balance per account, up to the day before hasta, of an account and its child accounts.
	''' Uses the session connection.
	''' </summary>
	Public Shared Function FillListSaldoAnterior(ByVal hasta As Date, ByVal cuenta_id As Integer, Optional ByVal entidad_id As Integer = 0, Optional ByVal conciliado As Nullable(Of Boolean) = Nothing, Optional ByVal reg_real As Nullable(Of Boolean) = Nothing, Optional ByVal lstSucursalIds As List(Of Integer) = Nothing, Optional ByVal todaLaEmpresa As Boolean = False) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				' The SUM rewrites make each result row carry the summed debe and haber of one
				' cuenta_id. Only lines in the account's currency, or in one whose base currency
				' is the account's, count. The date test is strict, so for hasta on the 10th,
				' lines due through the 9th are included.
				.CommandText = "SELECT " & CAMPOS.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber") & " FROM libro_diario l
 JOIN cuenta c ON c.id=l.cuenta_id
 JOIN moneda m ON m.id=l.moneda_id
 WHERE (l.cuenta_id=?cuenta_id OR c.madre_id=?cuenta_id) AND (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) AND DATE(l.vencimiento)<?hasta"
				.Parameters.AddWithValue("?cuenta_id", cuenta_id)
				.Parameters.AddWithValue("?hasta", hasta.Date)
				' Branch scope follows this precedence: todaLaEmpresa wins, then a non-empty list
				' of ids, else the session's current sucursal.
				If todaLaEmpresa Then
					' The company's branch id string is concatenated directly into the SQL.
					.CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
				ElseIf lstSucursalIds IsNot Nothing AndAlso lstSucursalIds.Count > 0 Then
					' Builds one named parameter per id; a list of two ids becomes "IN
					' (?sucursal0,?sucursal1)", matching the parameters added on the next line.
					.CommandText &= " AND l.sucursal_id IN (" & String.Join(",", lstSucursalIds.Select(Function(s, i) "?sucursal" & i)) & ")"
					For i = 0 To lstSucursalIds.Count - 1 : .Parameters.AddWithValue("?sucursal" & i, lstSucursalIds(i)) : Next
				Else
					.CommandText &= " AND l.sucursal_id=?sucursal_id"
					.Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
				End If
				' An entidad_id of 0, and Nothing for the two flags below, mean no filter.
				If entidad_id <> 0 Then
					.CommandText &= " AND l.entidad_id=?entidad_id"
					.Parameters.AddWithValue("?entidad_id", entidad_id)
				End If
				If conciliado IsNot Nothing Then
					.CommandText &= " AND l.conciliado=?conciliado"
					.Parameters.AddWithValue("?conciliado", conciliado)
				End If
				If reg_real IsNot Nothing Then
					.CommandText &= " AND l.reg_real=?reg_real"
					.Parameters.AddWithValue("?reg_real", reg_real)
				End If
				.CommandText &= vbCrLf & " GROUP BY l.cuenta_id"
				' Always runs on the session connection; this function takes no connection
				' argument.
				.Connection = ClsVariablesSesion.Instancia.getConn
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With
			Return Lista
		End Using
	End Function

	''' <summary>
	''' Ids of a supplier parent account and of its child accounts. With 0 the parent account comes
	''' from the parameter "CUENTA MADRE PROVEEDOR".
	''' </summary>
	Public Shared Function get_lstCuentasHijasProveedorIds(ByVal cuentaProvId As Integer) As List(Of Integer)
		' Only when given 0 does it read the parent account id from parametro, passing the default
		' value and description that GetValor takes.
		If cuentaProvId = 0 Then cuentaProvId = CInt(parametro.GetValor("CUENTA MADRE PROVEEDOR", 21100000, "Cuenta madre de la deuda con proveedor (Pasivo)"))
		Dim Ids As New List(Of Integer) From {cuentaProvId}
		' Only direct children, those whose madre_id equals the parent, are added, from the cached
		' account list. The parent id always comes first.
		Ids.AddRange(ClsEnumerados.Instancia.Cuentas.Where(Function(c) c.madre_id = cuentaProvId).Select(Function(c) c.id))
		Return Ids
	End Function


	''' <summary>
	''' Sums each account's movements per process (or per account when agruparSaldos), dated by the
	''' process timestamp rather than the due date. Only real lines count, and only in the account's
	''' currency or one based on it.
	''' </summary>
	Public Shared Function FillListPlanillaCaja(ByRef _Conexion As MySqlConnection, Optional ByVal lst_cuenta_id As List(Of Integer) = Nothing, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional sucursal_id As Integer = 0, Optional ByVal conciliado As Nullable(Of Boolean) = Nothing, Optional agruparSaldos As Boolean = False, Optional filtrarPorHora As Boolean = False, Optional caja_id As Integer = 0) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				Dim sCampos As String = CAMPOS
				sCampos = sCampos.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
				' The process time replaces the due date in the select, so each returned object's
				' vencimiento holds p.fechahora.
				sCampos = sCampos.Replace("l.vencimiento", "p.fechahora as vencimiento")
				.CommandText = "SELECT " & sCampos & " FROM libro_diario l 
 JOIN moneda m on m.id=l.moneda_id
 JOIN cuenta c ON c.id=l.cuenta_id
 JOIN proceso p ON p.id=l.proceso_id
"
				' With a caja id, the inner join keeps only processes whose caja_operacion belongs
				' to that caja.
				If caja_id > 0 Then
					.CommandText &= String.Format(" JOIN caja_operacion co ON co.id=p.caja_operacion_id AND co.caja_id=?caja_id {0}", vbCrLf)
					.Parameters.AddWithValue("?caja_id", caja_id)
				End If

				.CommandText &= " WHERE (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) AND l.reg_real "
				If lst_cuenta_id IsNot Nothing AndAlso lst_cuenta_id.Count > 0 Then
					Dim cuentas As String = ""
					For Each cuenta As Integer In lst_cuenta_id
						cuentas &= CStr(cuenta) & ","
					Next
					' The list is known to be non-empty here, so the trailing comma always exists;
					' ids 10 and 20 give "10,20," and then "10,20".
					cuentas = cuentas.Remove(cuentas.Length - 1) 'remove last comma from list

					.CommandText &= " AND l.cuenta_id IN (" & cuentas & ")"
				End If

				' Skips the bound when desde is Nothing (Date.MinValue) or equals the column
				' default reported by dbCOLUMNS.
				If desde <> Nothing AndAlso desde <> dbCOLUMNS.getDefaultValue(desde.GetType) Then
					If filtrarPorHora Then
						.CommandText &= " AND p.fechahora>=?desde"
						' Minute precision: seconds are dropped, so the bound starts at the
						' beginning of that minute.
						Dim dDesde As New Date(desde.Year, desde.Month, desde.Day, desde.Hour, desde.Minute, 0)
						.Parameters.AddWithValue("?desde", dDesde)
					Else
						.CommandText &= " AND p.fechahora>=?desde"
						' Without hour filtering the bound is midnight of the day.
						Dim dDesde = New Date(desde.Year, desde.Month, desde.Day)
						.Parameters.AddWithValue("?desde", dDesde)
					End If

				End If
				If hasta <> Nothing AndAlso hasta <> dbCOLUMNS.getDefaultValue(hasta.GetType) Then
					If filtrarPorHora Then
						.CommandText &= " AND p.fechahora<=?hasta"
						' Seconds are set to 59 so the whole ending minute is included; 14:30
						' becomes 14:30:59.
						Dim dHasta As New Date(hasta.Year, hasta.Month, hasta.Day, hasta.Hour, hasta.Minute, 59)
						.Parameters.AddWithValue("?hasta", dHasta)
					Else
						.CommandText &= " AND p.fechahora<=?hasta"
						' Whole-day mode ends at 23:59:59 of the hasta day.
						Dim dHasta As New Date(hasta.Year, hasta.Month, hasta.Day, 23, 59, 59)
						.Parameters.AddWithValue("?hasta", dHasta)
					End If

				End If
				' A sucursal_id of 0 widens the query to every branch of the session's company.
				If sucursal_id <> 0 Then
					.CommandText &= " AND l.sucursal_id=?sucursal_id"
					.Parameters.AddWithValue("?sucursal_id", sucursal_id)
				Else
					.CommandText &= " AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
				End If

				If conciliado IsNot Nothing Then
					.CommandText &= " AND l.conciliado=?conciliado"
					.Parameters.AddWithValue("?conciliado", conciliado)
				End If

				' Saldo mode returns one row per account and drops accounts whose summed debe
				' minus haber is zero; HAVING refers to the aliased sums. Otherwise the result is
				' one row per process and account in chronological order.
				If agruparSaldos = True Then
					.CommandText &= vbCrLf & " GROUP BY l.cuenta_id" & vbCrLf
					.CommandText &= " HAVING debe-haber<>0 "
				Else
					.CommandText &= vbCrLf & " GROUP BY l.proceso_id,l.cuenta_id" & vbCrLf
					.CommandText &= vbCrLf & " ORDER BY p.fechahora"
				End If

				.Connection = _Conexion
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With

			Return Lista
		End Using
	End Function

	''' <summary>
	''' Restricts to accounts listed in banco_sucursal_cuenta for the session company. Without
	''' agruparParaSaldo, each real line is returned unsummed.
	''' </summary>
	Public Shared Function FillListBancos(ByRef _Conexion As MySqlConnection, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional ByVal conciliadoBanco As Nullable(Of Boolean) = Nothing, Optional agruparParaSaldo As Boolean = False) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				Dim sCampos As String = CAMPOS
				If agruparParaSaldo Then sCampos = sCampos.Replace("l.debe", "SUM(l.debe) as debe").Replace("l.haber", "SUM(l.haber) as haber")
				.CommandText = "SELECT " & sCampos & " FROM libro_diario l 
 JOIN moneda m ON m.id=l.moneda_id
 JOIN cuenta c ON c.id=l.cuenta_id
 LEFT JOIN banco_conciliacion bc on bc.libro_diario_id=l.id
 WHERE (l.moneda_id=c.moneda_id OR m.moneda_base_id=c.moneda_id) AND l.reg_real  AND l.cuenta_id IN (SELECT cuenta_id FROM banco_sucursal_cuenta WHERE empresa_id=?empresa_id)"
				.Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

				' A Nothing date adds no bound. Both bounds compare calendar days and are
				' inclusive.
				If desde <> Nothing Then
					.CommandText &= " AND DATE(l.vencimiento)>=?desde"
					.Parameters.AddWithValue("?desde", desde.Date)
				End If
				If hasta <> Nothing Then
					.CommandText &= " AND DATE(l.vencimiento)<=?hasta"
					.Parameters.AddWithValue("?hasta", hasta.Date)
				End If

				If conciliadoBanco IsNot Nothing Then
					If conciliadoBanco Then
						' Reconciled means a conciliation row exists with a non-null
						' banco_conciliado value.
						.CommandText &= " AND NOT ISNULL(bc.banco_conciliado)"
					Else
						.CommandText &= " AND ISNULL(bc.banco_conciliado)"
					End If
				End If

				' Grouping is added only together with the SUM rewrite, keeping the select and the
				' GROUP BY consistent.
				If agruparParaSaldo Then .CommandText &= vbCrLf & " GROUP BY l.cuenta_id"

				.Connection = _Conexion
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With

			Return Lista
		End Using
	End Function

	''' <summary>
	''' Finds capital, interest and IVA balances still owed up to Hasta that have no punitorio entry
	''' in the same month. The account ids come from every cached ayuda_economica_tipo, with
	''' duplicates skipped.
	''' </summary>
	Public Shared Function FillListPunitoriosPendientes(ByVal Hasta As Date, Optional agruparCuota As Boolean = True) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				.Connection = ClsVariablesSesion.Instancia.getConn
				Dim cuentaIDs As New List(Of Integer)
				Dim punitoriosIDS As New List(Of Integer)
				For Each at As ayuda_economica_tipo In ClsEnumerados.Instancia.lstAyudaEconomicaTipo
					If cuentaIDs.Contains(at.cuenta_capital_id) = False Then cuentaIDs.Add(at.cuenta_capital_id)
					If cuentaIDs.Contains(at.cuenta_interes_id) = False Then cuentaIDs.Add(at.cuenta_interes_id)
					If cuentaIDs.Contains(at.cuenta_iva_id) = False Then cuentaIDs.Add(at.cuenta_iva_id)
					If punitoriosIDS.Contains(at.cuenta_punitorio_id) = False Then punitoriosIDS.Add(at.cuenta_punitorio_id)
				Next
				Dim sCampos As String = CAMPOS
				sCampos = sCampos.Replace("l.debe", "SUM(l.debe) as debe")
				sCampos = sCampos.Replace("l.haber", "SUM(l.haber) as haber")
				If agruparCuota = False Then
					' The trailing comma in "l.cuota," keeps this from also matching "l.cuotas".
					' Without grouping by cuota, the highest cuota and the latest due date
					' represent the group.
					sCampos = sCampos.Replace("l.cuota,", "MAX(l.cuota) as cuota,")
					sCampos = sCampos.Replace("l.vencimiento", "MAX(l.vencimiento) as vencimiento")
				End If

				' Empty id lists become "0" so the IN clauses remain valid SQL.
				Dim sCuentaIDs As String = If(cuentaIDs.Count > 0, String.Join(",", cuentaIDs), "0")
				Dim sPunitorioIDs As String = If(punitoriosIDS.Count > 0, String.Join(",", punitoriosIDS), "0")
				' The self join looks for a punitorio line with the same comprobante and entidad,
				' due in the same year and month. ISNULL(ldp.id) keeps only debt with no such
				' line.
				.CommandText = "SELECT " & sCampos & " FROM libro_diario l
 LEFT JOIN libro_diario ldp on ldp.comprobante=l.comprobante and ldp.entidad_id=l.entidad_id and ldp.cuenta_id IN (" & sPunitorioIDs & ") and year(ldp.vencimiento)=year(l.vencimiento) and month(ldp.vencimiento)=month(l.vencimiento) AND ldp.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
 WHERE l.vencimiento <= ?hasta AND l.cuenta_id in (" & sCuentaIDs & ") AND l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")  AND ISNULL(ldp.id)
 GROUP BY l.entidad_id,l.comprobante"
				If agruparCuota Then .CommandText &= ",l.cuota"
				' Only groups with a positive outstanding balance are returned.
				.CommandText &= vbCrLf & " HAVING sum(l.debe)-sum(l.haber)>0" & vbCrLf
				' Hasta is passed with its time of day, unlike the other queries that pass .Date,
				' so due times later that day are excluded.
				.Parameters.AddWithValue("?hasta", Hasta)
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Returns balances before Desde of client current-account entries, grouped per entidad,
	''' comprobante, cuota and due date. Amounts are passed through the database function spCotizar
	''' with the line's moneda_id before summing.
	''' </summary>
	Public Shared Function FillSaldosCtaCtexVendedor(ByVal Desde As Date, Optional ByVal conciliados As Nullable(Of Boolean) = Nothing) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				.Connection = ClsVariablesSesion.Instancia.getConn
				Dim sCampos As String = CAMPOS
				sCampos = sCampos.Replace("l.debe", "SUM(spCotizar(l.moneda_id,l.debe)) as debe")
				sCampos = sCampos.Replace("l.haber", "SUM(spCotizar(l.moneda_id,l.haber)) as haber")
				' The accounts are those whose madre_id, or whose own id, is the madre_id of an
				' account used by a CLIENTE "CTA CTE" forma_pago, limited to matching or base
				' currency.
				Dim sDonde As String = "(cu.madre_id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE') OR cu.id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE')) AND (l.moneda_id=cu.moneda_id OR m.moneda_base_id=cu.moneda_id)"
				.CommandText = "SELECT " & sCampos & " FROM libro_diario l
 JOIN moneda m ON m.id=l.moneda_id
 JOIN cuenta cu ON cu.id=l.cuenta_id
 JOIN proceso p ON p.id=l.proceso_id
-- LEFT JOIN factura f on f.proceso_id=l.proceso_id
-- LEFT JOIN usuario u on u.entidad_id=f.usuario_id
 WHERE l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") AND " & sDonde & vbCrLf

				' Strictly before the Desde day, using the process date rather than the due date.
				.CommandText &= "AND DATE(p.fechahora) < ?desde " & vbCrLf
				.Parameters.AddWithValue("?desde", Desde.Date)
				' When conciliados is Nothing, both tests evaluate false, so no conciliation
				' filter is added.
				If conciliados Then
					.CommandText &= " AND l.conciliado" & vbCrLf
				ElseIf conciliados = False Then
					.CommandText &= " AND NOT l.conciliado" & vbCrLf
				End If

				.CommandText &= "GROUP BY l.entidad_id,l.comprobante,l.cuota,l.vencimiento" & vbCrLf
				' Rounding to two decimals drops groups whose difference is below half a cent.
				' Negative balances are kept here, unlike FillCtaCtexVendedor.
				.CommandText &= "HAVING ROUND(SUM(spCotizar(l.moneda_id,l.debe))-SUM(spCotizar(l.moneda_id,l.haber)),2)<>0 " & vbCrLf

				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With

			Return Lista
		End Using
	End Function

	''' <summary>
	''' The same account and currency selection as FillSaldosCtaCtexVendedor, over a date range. The
	''' inner joins to factura and usuario keep only lines whose process has a factura with a
	''' matching usuario.
	''' </summary>
	Public Shared Function FillCtaCtexVendedor(ByVal Desde As Date, ByVal Hasta As Date, Optional ByVal conciliados As Nullable(Of Boolean) = Nothing) As List(Of libro_diario)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of libro_diario)
			With cmd
				.Connection = ClsVariablesSesion.Instancia.getConn
				Dim sCampos As String = CAMPOS
				sCampos = sCampos.Replace("l.debe", "SUM(spCotizar(l.moneda_id,l.debe)) as debe")
				sCampos = sCampos.Replace("l.haber", "SUM(spCotizar(l.moneda_id,l.haber)) as haber")
				Dim sDonde As String = "(cu.madre_id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE') OR cu.id IN (SELECT madre_id FROM forma_pago fp join cuenta cu on cu.id=fp.cuenta_id WHERE aplicable LIKE 'CLIENTE%' AND tipo LIKE 'CTA CTE')) AND (l.moneda_id=cu.moneda_id OR m.moneda_base_id=cu.moneda_id)"
				.CommandText = "SELECT " & sCampos & " FROM libro_diario l
 JOIN moneda m ON m.id=l.moneda_id
 JOIN cuenta cu ON cu.id=l.cuenta_id
 JOIN proceso p ON p.id=l.proceso_id
 JOIN factura f on f.proceso_id=l.proceso_id
 JOIN usuario u on u.entidad_id=f.usuario_id
 WHERE l.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") AND " & sDonde & vbCrLf

				' BETWEEN includes both the Desde and Hasta days.
				.CommandText &= "AND DATE(p.fechahora) BETWEEN ?desde AND ?hasta" & vbCrLf
				.Parameters.AddWithValue("?desde", Desde.Date)
				.Parameters.AddWithValue("?hasta", Hasta.Date)
				If conciliados Then
					.CommandText &= " AND l.conciliado" & vbCrLf
				ElseIf conciliados = False Then
					.CommandText &= " AND NOT l.conciliado" & vbCrLf
				End If

				.CommandText &= "GROUP BY l.entidad_id,l.comprobante,l.cuota,l.vencimiento" & vbCrLf
				' Only groups with a positive rounded balance are returned.
				.CommandText &= "HAVING ROUND(SUM(spCotizar(l.moneda_id,l.debe))-SUM(spCotizar(l.moneda_id,l.haber)),2)>0 " & vbCrLf

				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, Lista)
			End With

			Return Lista
		End Using
	End Function



#End Region

End Class
