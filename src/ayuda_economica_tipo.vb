' Represents one economic-aid type row of the ayuda_economica_tipo table, with its installment
' limits, rates, fees and the ids of its ledger accounts and tax, and provides the database access
' for it. The account and tax properties turn those ids into objects on first read by searching
' lists cached in ClsEnumerados.Instancia, and then keep the result. The shared FillList functions
' build a SELECT from dbTABLAS column metadata, fill a DataTable, and pass it to CargarLista,
' which builds one instance per row through CargarFila. Insert, Update, InsertUpdate, Delete and
' Clone hand this instance and the table name to dbTABLAS, while UpdateId and SetAutoIncrement run
' their own SQL.
Option Strict Off
Imports System
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class ayuda_economica_tipo
	''' <summary>
	''' Primary key of the row. Insert and InsertUpdate write it back, and UpdateId uses it as the
	''' WHERE key.
	''' </summary>
	Private _id As Integer
	Private _descripcion As String
	Private _cuota_min As Integer
	Private _cuota_max As Integer
	Private _gastos_fijo As Decimal
	Private _gastos_porc As Decimal
	Private _tasa_interes As Decimal
	Private _tasa_minima As Decimal
	Private _tasa_maxima As Decimal
	Private _capital_minimo As Decimal
	Private _capital_maximo As Decimal
	Private _margen As Decimal
	Private _vigencia As DateTime
	Private _edad_maxima As Integer
	Private _punitorio As Decimal
	Private _punitorio_quita_max As Decimal
	Private _dia_vencimiento As Integer
	Private _orden As Integer
	Private _gasto_cuota_fijo As Decimal
	Private _gasto_cuota_porc As Decimal
	Private _impuesto_id As Integer
	Private _cuenta_capital_id As Integer
	Private _cuenta_interes_id As Integer
	Private _cuenta_iva_id As Integer
	Private _cuenta_punitorio_id As Integer
	Private _cuenta_iva_punitorio_id As Integer
	Private _cuenta_gasto_cuota_fijo_id As Integer
	Private _cuenta_gasto_cuota_porc_id As Integer
	Private _cuenta_iva_gastos_cuota_id As Integer
	Private _EstadoFila As Char
	Public Property id() As Integer
		Get
			id = _id
		End Get
		Set(value As Integer)
			_id = value
		End Set
	End Property
	Public Property descripcion() As String
		Get
			descripcion = _descripcion
		End Get
		Set(value As String)
			_descripcion = value
		End Set
	End Property
	Public Property cuota_min() As Integer
		Get
			cuota_min = _cuota_min
		End Get
		Set(value As Integer)
			_cuota_min = value
		End Set
	End Property
	Public Property cuota_max() As Integer
		Get
			cuota_max = _cuota_max
		End Get
		Set(value As Integer)
			_cuota_max = value
		End Set
	End Property
	Public Property gastos_fijo() As Decimal
		Get
			gastos_fijo = _gastos_fijo
		End Get
		Set(value As Decimal)
			_gastos_fijo = value
		End Set
	End Property
	Public Property gastos_porc() As Decimal
		Get
			gastos_porc = _gastos_porc
		End Get
		Set(value As Decimal)
			_gastos_porc = value
		End Set
	End Property
	Public Property tasa_interes() As Decimal
		Get
			tasa_interes = _tasa_interes
		End Get
		Set(value As Decimal)
			_tasa_interes = value
		End Set
	End Property
	Public Property tasa_minima() As Decimal
		Get
			tasa_minima = _tasa_minima
		End Get
		Set(value As Decimal)
			_tasa_minima = value
		End Set
	End Property
	Public Property tasa_maxima() As Decimal
		Get
			tasa_maxima = _tasa_maxima
		End Get
		Set(value As Decimal)
			_tasa_maxima = value
		End Set
	End Property
	Public Property capital_minimo() As Decimal
		Get
			capital_minimo = _capital_minimo
		End Get
		Set(value As Decimal)
			_capital_minimo = value
		End Set
	End Property
	Public Property capital_maximo() As Decimal
		Get
			capital_maximo = _capital_maximo
		End Get
		Set(value As Decimal)
			_capital_maximo = value
		End Set
	End Property
	Public Property margen() As Decimal
		Get
			margen = _margen
		End Get
		Set(value As Decimal)
			_margen = value
		End Set
	End Property
	Public Property vigencia() As DateTime
		Get
			vigencia = _vigencia
		End Get
		Set(value As DateTime)
			_vigencia = value
		End Set
	End Property
	Public Property edad_maxima() As Integer
		Get
			edad_maxima = _edad_maxima
		End Get
		Set(value As Integer)
			_edad_maxima = value
		End Set
	End Property
	Public Property punitorio() As Decimal
		Get
			punitorio = _punitorio
		End Get
		Set(value As Decimal)
			_punitorio = value
		End Set
	End Property
	Public Property punitorio_quita_max() As Decimal
		Get
			punitorio_quita_max = _punitorio_quita_max
		End Get
		Set(value As Decimal)
			_punitorio_quita_max = value
		End Set
	End Property
	Public Property dia_vencimiento() As Integer
		Get
			dia_vencimiento = _dia_vencimiento
		End Get
		Set(value As Integer)
			_dia_vencimiento = value
		End Set
	End Property
	Public Property orden() As Integer
		Get
			orden = _orden
		End Get
		Set(value As Integer)
			_orden = value
		End Set
	End Property
	Public Property gasto_cuota_fijo() As Decimal
		Get
			gasto_cuota_fijo = _gasto_cuota_fijo
		End Get
		Set(value As Decimal)
			_gasto_cuota_fijo = value
		End Set
	End Property
	Public Property gasto_cuota_porc() As Decimal
		Get
			gasto_cuota_porc = _gasto_cuota_porc
		End Get
		Set(value As Decimal)
			_gasto_cuota_porc = value
		End Set
	End Property
	Public Property impuesto_id() As Integer
		Get
			impuesto_id = _impuesto_id
		End Get
		Set(value As Integer)
			_impuesto_id = value
		End Set
	End Property
	Public Property cuenta_capital_id() As Integer
		Get
			cuenta_capital_id = _cuenta_capital_id
		End Get
		Set(value As Integer)
			_cuenta_capital_id = value
		End Set
	End Property
	Public Property cuenta_interes_id() As Integer
		Get
			cuenta_interes_id = _cuenta_interes_id
		End Get
		Set(value As Integer)
			_cuenta_interes_id = value
		End Set
	End Property
	Public Property cuenta_iva_id() As Integer
		Get
			cuenta_iva_id = _cuenta_iva_id
		End Get
		Set(value As Integer)
			_cuenta_iva_id = value
		End Set
	End Property
	Public Property cuenta_punitorio_id() As Integer
		Get
			cuenta_punitorio_id = _cuenta_punitorio_id
		End Get
		Set(value As Integer)
			_cuenta_punitorio_id = value
		End Set
	End Property
	Public Property cuenta_iva_punitorio_id() As Integer
		Get
			cuenta_iva_punitorio_id = _cuenta_iva_punitorio_id
		End Get
		Set(value As Integer)
			_cuenta_iva_punitorio_id = value
		End Set
	End Property
	Public Property cuenta_gasto_cuota_fijo_id() As Integer
		Get
			cuenta_gasto_cuota_fijo_id = _cuenta_gasto_cuota_fijo_id
		End Get
		Set(value As Integer)
			_cuenta_gasto_cuota_fijo_id = value
		End Set
	End Property
	Public Property cuenta_gasto_cuota_porc_id() As Integer
		Get
			cuenta_gasto_cuota_porc_id = _cuenta_gasto_cuota_porc_id
		End Get
		Set(value As Integer)
			_cuenta_gasto_cuota_porc_id = value
		End Set
	End Property
	Public Property cuenta_iva_gastos_cuota_id() As Integer
		Get
			cuenta_iva_gastos_cuota_id = _cuenta_iva_gastos_cuota_id
		End Get
		Set(value As Integer)
			_cuenta_iva_gastos_cuota_id = value
		End Set
	End Property
	Public Property EstadoFila() As Char
		Get
			EstadoFila = _EstadoFila
		End Get
		Set(value As Char)
			_EstadoFila = value
		End Set
	End Property
Private _CuentaCapital As cuenta
	Public Property CuentaCapital() As cuenta
		Get
			' Lazy resolution. On the first read an empty cuenta is created as a fallback, so the
			' getter never returns Nothing. The cached object is kept after that, so changing
			' cuenta_capital_id later does not refresh it unless the property is first set to
			' Nothing.
			If _CuentaCapital Is Nothing Then
				_CuentaCapital = New cuenta

				' A zero or negative id skips the lookup. For example, with cuenta_capital_id = 0
				' the caller gets a new, empty cuenta.
				If _cuenta_capital_id>0 then
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = _cuenta_capital_id)
					' If no cached account has a matching id, the empty fallback stays in place
					' and is cached too.
					If objeto IsNot Nothing Then _CuentaCapital = objeto
				end if
			End If
			CuentaCapital = _CuentaCapital
	End Get
		Set(value As cuenta)
			_CuentaCapital = value
		End Set
	End Property
Private _CuentaInteres As cuenta
	Public Property CuentaInteres() As cuenta
		Get
			' Follows the same lazy pattern as CuentaCapital, keyed by _cuenta_interes_id.
			If _CuentaInteres Is Nothing Then
				_CuentaInteres = New cuenta

				If _cuenta_interes_id>0 then
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = _cuenta_interes_id)
					If objeto IsNot Nothing Then _CuentaInteres = objeto
				end if
			End If
			CuentaInteres = _CuentaInteres
	End Get
		Set(value As cuenta)
			_CuentaInteres = value
		End Set
	End Property
Private _CuentaIva As cuenta
	Public Property CuentaIva() As cuenta
		Get
			If _CuentaIva Is Nothing Then
				_CuentaIva = New cuenta

' Unlike the other account getters, this one has no id > 0 guard, so an id of 0 is also searched
' for in the cached account list.
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = _cuenta_iva_id)
				If objeto IsNot Nothing Then _CuentaIva = objeto
			End If
			CuentaIva = _CuentaIva
	End Get
		Set(value As cuenta)
			_CuentaIva = value
		End Set
	End Property
Private _CuentaPunitorio As cuenta
	''' <summary>
	''' Propiedad para cta. de Interes Punitorio.
	''' </summary>
	Public Property CuentaPunitorio() As cuenta
		Get
			If _CuentaPunitorio Is Nothing Then
				_CuentaPunitorio = New cuenta

				' Reads the id through the public property rather than the field, which gives the
				' same value because the getter returns the field directly.
				If cuenta_punitorio_id>0 then
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_punitorio_id)
					If objeto IsNot Nothing Then _CuentaPunitorio = objeto
				end if
			End If
			CuentaPunitorio = _CuentaPunitorio
	End Get
		Set(value As cuenta)
			_CuentaPunitorio = value
		End Set
	End Property
Private _CuentaIvaPunitorio As cuenta
	Public Property CuentaIvaPunitorio() As cuenta
		Get
			If _CuentaIvaPunitorio Is Nothing Then
				_CuentaIvaPunitorio = New cuenta

				' Follows the same lazy pattern, keyed by cuenta_iva_punitorio_id, with the empty
				' cuenta kept when nothing matches.
				If cuenta_iva_punitorio_id>0 then
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_iva_punitorio_id)
					If objeto IsNot Nothing Then _CuentaIvaPunitorio = objeto
				end if
			End If
			CuentaIvaPunitorio = _CuentaIvaPunitorio
	End Get
		Set(value As cuenta)
			_CuentaIvaPunitorio = value
		End Set
	End Property
Private _Impuesto As impuesto
	Public Property Impuesto() As impuesto
		Get
			' Resolves the tax against ClsEnumerados.Instancia.lst_impuesto instead of the account
			' list. Otherwise it uses the same fallback and caching as the account properties.
			If _Impuesto Is Nothing Then
				_Impuesto = New impuesto

				If _impuesto_id>0 then
Dim objeto As impuesto = ClsEnumerados.Instancia.lst_impuesto.Find(Function(x) x.id = impuesto_id)
					If objeto IsNot Nothing Then _Impuesto = objeto
				end if
			End If
			Impuesto = _Impuesto
	End Get
		Set(value As impuesto)
			_Impuesto = value
		End Set
	End Property
Private _CuentaGastoCuotaFijo As cuenta
	Public Property CuentaGastoCuotaFijo() As cuenta
		Get
			If _CuentaGastoCuotaFijo Is Nothing Then
				_CuentaGastoCuotaFijo = New cuenta

				' Follows the same lazy pattern for the account of the fixed per-installment fee.
				If cuenta_gasto_cuota_fijo_id>0 then
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_gasto_cuota_fijo_id)
					If objeto IsNot Nothing Then _CuentaGastoCuotaFijo = objeto
				end if
			End If
			CuentaGastoCuotaFijo = _CuentaGastoCuotaFijo
	End Get
		Set(value As cuenta)
			_CuentaGastoCuotaFijo = value
		End Set
	End Property
Private _CuentaGastoCuotaPorc As cuenta
	Public Property CuentaGastoCuotaPorc() As cuenta
		Get
			If _CuentaGastoCuotaPorc Is Nothing Then
				_CuentaGastoCuotaPorc = New cuenta

				' Follows the same lazy pattern for the account of the percentage per-installment
				' fee.
				If cuenta_gasto_cuota_porc_id>0 then
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_gasto_cuota_porc_id)
					If objeto IsNot Nothing Then _CuentaGastoCuotaPorc = objeto
				end if
			End If
			CuentaGastoCuotaPorc = _CuentaGastoCuotaPorc
	End Get
		Set(value As cuenta)
			_CuentaGastoCuotaPorc = value
		End Set
	End Property
Private _CuentaIvaGastosCuota As cuenta
	Public Property CuentaIvaGastosCuota() As cuenta
		Get
			If _CuentaIvaGastosCuota Is Nothing Then
				_CuentaIvaGastosCuota = New cuenta

				' Follows the same lazy pattern for the account of the VAT on installment fees.
				If cuenta_iva_gastos_cuota_id>0 then
Dim objeto As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_iva_gastos_cuota_id)
					If objeto IsNot Nothing Then _CuentaIvaGastosCuota = objeto
				end if
			End If
			CuentaIvaGastosCuota = _CuentaIvaGastosCuota
	End Get
		Set(value As cuenta)
			_CuentaIvaGastosCuota = value
		End Set
	End Property
Private _lstAyudaEconomica As List(Of ayuda_economica)
	''' <summary>
	''' Propiedad para crear listas de elementos, si están vacías.
	''' </summary>
	Public Property lstAyudaEconomica() As List(Of ayuda_economica)
		Get
            ' Never returns Nothing. A list is created on the first read, and nothing in this
            ' class loads it from the database.
            If _lstAyudaEconomica Is Nothing Then
                _lstAyudaEconomica = New List(Of ayuda_economica)
            End If
            lstAyudaEconomica = _lstAyudaEconomica
		End Get
		Set(value As List(Of ayuda_economica))
			_lstAyudaEconomica = value
		End Set
    End Property
    ''' <summary>
    ''' The single source of the table name for every dbTABLAS call and SELECT. UpdateId and
    ''' SetAutoIncrement write the name out literally, so renaming the table means changing those
    ''' too.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "ayuda_economica_tipo"
        End Get
    End Property
    ''' <summary>
    ''' The text is placed right after the table name in each FROM clause, so in SQL it acts as the
    ''' table alias.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            prefijo = dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            lstColumnas = dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
	''' <summary>
	''' Passes the two nullable filters, plus a fixed True, straight to dbTABLAS.get_misColumnas.
	''' </summary>
	Protected shared Readonly Property misColumnas (Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of string)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The column list inserted between SELECT and FROM in every query of this class.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Every instance, including those built by CargarLista and Clone, goes through
        ' dbTABLAS.Nuevo before any column values are loaded into it.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As ayuda_economica_tipo
        ' A fresh instance is built first, so dbTABLAS.Clone copies from Me into an object that
        ' already went through its own constructor.
        Dim Nuevo = New ayuda_economica_tipo
        dbTABLAS.Clone(Me, tabla, Nuevo)
        Return Nuevo
    End Function
    ''' <summary>
    ''' Lee todos los tipos de ayuda económica.
    ''' </summary>
    ''' <param name="_Conexion"></param>
    ''' <returns>Una lista de ayuda_economica_tipo</returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ayuda_economica_tipo)
        ' The Using block disposes the command. The connection is not opened here, because a
        ' DbDataAdapter opens a closed connection for Fill and closes it again afterwards.
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of ayuda_economica_tipo)
            With _Comando
                ' Has no WHERE, so every row of the table is returned. The text reads "SELECT
                ' <CAMPOS> FROM ayuda_economica_tipo <prefijo>".
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' An empty table gives an empty list, not Nothing.
                CargarLista(Dt, Lista)
            End With
            FillList = Lista
        End Using
    End Function
    Public Shared Function FillListByCuentaInteres(cuenta_interes_id As Integer, _
ByRef _Conexion As MySqlConnection) As List(Of ayuda_economica_tipo)
		Using _Comando As New MySqlCommand
            Dim Lista As New List(Of ayuda_economica_tipo) 
            with _Comando
            ' vbCrLf separates the FROM clause from the WHERE added on the next line, so the two
            ' parts never run together.
            .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo  & vbCrLf
			.CommandText &= "WHERE cuenta_interes_id = ?cuenta_interes_id"
			' The value goes in as a ?-named parameter instead of being joined into the SQL text.
			' Any id with no match simply gives an empty list.
			.Parameters.AddWithValue("?cuenta_interes_id", cuenta_interes_id)
            .Connection = _Conexion
			Dim Da As New MySqlDataAdapter(_Comando)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
		End With
            FillListByCuentaInteres = Lista
        End Using
    End Function
	''' <summary>
	''' Follows the same pattern as FillListByCuentaInteres, filtered on cuenta_capital_id.
	''' </summary>
	Public Shared Function FillListByCuentaCapital(cuenta_capital_id As Integer, _
ByRef _Conexion As MySqlConnection) As List(Of ayuda_economica_tipo)
		Using _Comando As New MySqlCommand
            Dim Lista As New List(Of ayuda_economica_tipo) 
            with _Comando
            .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo  & vbCrLf
			.CommandText &= "WHERE cuenta_capital_id = ?cuenta_capital_id"
			.Parameters.AddWithValue("?cuenta_capital_id", cuenta_capital_id)
            .Connection = _Conexion
			Dim Da As New MySqlDataAdapter(_Comando)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
		End With
            FillListByCuentaCapital = Lista
        End Using
    End Function
	''' <summary>
	''' Follows the same pattern, filtered on cuenta_iva_id.
	''' </summary>
	Public Shared Function FillListByCuentaIva(cuenta_iva_id As Integer, _
ByRef _Conexion As MySqlConnection) As List(Of ayuda_economica_tipo)
		Using _Comando As New MySqlCommand
            Dim Lista As New List(Of ayuda_economica_tipo) 
            with _Comando
            .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo  & vbCrLf
			.CommandText &= "WHERE cuenta_iva_id = ?cuenta_iva_id"
			.Parameters.AddWithValue("?cuenta_iva_id", cuenta_iva_id)
            .Connection = _Conexion
			Dim Da As New MySqlDataAdapter(_Comando)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
		End With
            FillListByCuentaIva = Lista
        End Using
    End Function
	''' <summary>
	''' Follows the same pattern, filtered on impuesto_id.
	''' </summary>
	Public Shared Function FillListByImpuesto(impuesto_id As Integer, _
ByRef _Conexion As MySqlConnection) As List(Of ayuda_economica_tipo)
		Using _Comando As New MySqlCommand
            Dim Lista As New List(Of ayuda_economica_tipo) 
            with _Comando
            .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo  & vbCrLf
			.CommandText &= "WHERE impuesto_id = ?impuesto_id"
			.Parameters.AddWithValue("?impuesto_id", impuesto_id)
            .Connection = _Conexion
			Dim Da As New MySqlDataAdapter(_Comando)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
		End With
            FillListByImpuesto = Lista
        End Using
    End Function
    ''' <summary>
    ''' Función privada para cargar lista de tipos ayuda_economica_tipo. 
    ''' Se usa en las funciones que devuelven listas de tipo ayuda_economica_tipo
    ''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ayuda_economica_tipo))
		' Rows are appended to the list the caller passes in, so any entries already in it are
		' kept. A table with no rows leaves the list unchanged.
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New ayuda_economica_tipo
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
    End Sub
    ''' <summary>
    ''' Función privada para asignar los valores de un DataRow a un objeto de tipo ayuda_economica_tipo
    ''' Por lo general la utiliza la función ayuda_economica_tipo.CargarLista.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ayuda_economica_tipo)
        ' All mapping from columns to properties is done by dbTABLAS.CargarFila, using the
        ' metadata for this table.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads into this instance instead of returning a new one.
    ''' </summary>
    Public Sub FillByayuda_economica_tipo(Id As Integer, _
ByRef _Conexion As MySqlConnection)
		using _comando as new MySqlCommand
			with _comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE id=?id"
				.Connection = _Conexion
				' The parameter is added as "id" without the ? prefix, while the SQL text refers
				' to ?id.
				.Parameters.AddWithValue("id", Id)
				dim da As New MySqlDataAdapter(_comando)
				dim dt As New DataTable()
				da.Fill(dt)
				' When no row matches, the object is left exactly as it was and no error is
				' raised. Callers must check the fields themselves to detect a miss.
				If dt.rows.count>0 Then
                    Dim Fila = dt.Rows(0)
                    ' o points to the same object as Me, so CargarFila writes straight into this
                    ' instance. Only the first row is used.
                    Dim o = Me
                    CargarFila(Fila, o)
				End If
			End with
		End Using
	End sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' The value returned by dbTABLAS.Insert overwrites id, so the object carries its new key
		' after the call. Passing _tran makes the insert part of the caller's transaction.
		id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
		Return id
	End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		' The Boolean comes straight from dbTABLAS.Update. The key used for the update is decided
		' there.
		Update = dbTABLAS.Update(Me, tabla, _Conexion, _tran)
	End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. For example, if id is 15 and dbTABLAS returns 0, id
        ' stays 15 and 15 is returned.
        If res > 0 Then id = res
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' The Boolean comes straight from dbTABLAS.Delete, which receives the whole instance.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    Public ReadOnly Property vImpuesto As String
        Get
            ' When impuesto_id is zero or negative, this returns "" without touching Impuesto, so
            ' no lookup runs. Otherwise the lazy getter resolves the tax, and an id with no match
            ' yields v_nombre of an empty impuesto.
            If impuesto_id > 0 Then
                Return Impuesto.v_nombre
            Else
                Return ""
            End If
        End Get
    End Property
Public Function UpdateId(IdNuevo As Integer,
ByRef _Conexion As MySqlConnection, 
Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
	Dim _Err As New MySqlParameter
    Dim resp As Boolean
    Dim trans As MySqlTransaction
        Using _Comando As New MySqlCommand
            With _Comando
                ' Opens the connection only if it is not already open. This method never closes
                ' it.
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                ' When no transaction is passed in, the method starts its own, and only then
                ' commits or rolls back. A transaction passed in is left for the caller to finish.
                If _tran Is Nothing Then
                    trans = _Conexion.BeginTransaction
                Else
                    trans = _tran
                End If
                .Transaction = trans
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE ayuda_economica_tipo SET "
                    .CommandText &= "id=?IdNuevo WHERE id=?id"
					' Both ids are declared as unsigned 16-bit parameters, so the range accepted
					' in SQL is 0 to 65535.
					.Parameters.Add("?IdNuevo", MySqlDbType.UInt16, 3).Value = IdNuevo
					.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = id
                    ' After success the id property of this object still holds the old value,
                    ' because the method never assigns IdNuevo to it.
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        trans.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        trans.Rollback()
                    End If
                    ' The original exception is not rethrown. Callers receive a plain Exception
                    ' that carries only its message text.
                    Throw New Exception(ex.Message)
                End Try
                ' Reached only when no exception was thrown, so the function returns True or
                ' throws and never returns False.
                resp = True
            End With
        End Using
    Return resp
End Function
Public Shared Sub SetAutoIncrement(Valor As Integer)
	Dim _Err As New MySqlParameter
		Using _Comando As New MySqlCommand
		With _Comando
            ' Uses the session connection from ClsVariablesSesion.Instancia, not a connection
            ' passed by the caller. It does not open that connection or use a transaction.
            .Connection = ClsVariablesSesion.Instancia.getConn
            .CommandText = "ALTER TABLE ayuda_economica_tipo auto_increment=?valor"
            ' Valor is typed as an unsigned 16-bit parameter, just like the ids in UpdateId.
            .Parameters.Add("?valor", MySqlDbType.UInt16, 3).Value = Valor
            .ExecuteNonQuery()
            End With
    End Using
End Sub
End Class
