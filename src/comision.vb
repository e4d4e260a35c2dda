' Holds one commission rule from the MySQL "comision" table: either a fixed amount or a
' percentage, tied to an account and a process category, and linked to child lists such as users,
' brands, rubros, services, price lists, products, branches, payment forms, conditions and client
' categories. Column mapping, row loading, cloning and insert/update/delete are handed to
' dbTABLAS, keyed by the table name. Each shared Fill method runs a SELECT into a DataTable, and
' CargarLista turns each row into an instance through CargarFila. Related objects load lazily on
' first read, mostly by filtering cached lists on ClsEnumerados.Instancia by id, but products and
' client categories come from a query on the session connection. The display and total members
' decide between a fixed amount and a percentage from fijo alone: any nonzero fijo means a fixed
' amount.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports modFunciones
Imports System.Linq

Public Class comision
    ''' <summary>
    ''' The value-type members below return only FIJO or PORCENTAJE, and they derive it from fijo,
    ''' not from the tipo property.
    ''' </summary>
    Public Const COMISION_TIPO_PORCENTAJE As String = "PORCENTAJE"
    Public Const COMISION_TIPO_FIJO As String = "FIJO"
    Public Const COMISION_TIPO_COBRANZA As String = "COBRANZA"
    Public Const COMISION_TIPO_ORDEN_BENEFICIO As String = "ORDEN BENEFICIO"

#Region "DECLARACIONES"
    Public Property id As Integer
    Public Property nombre As String
    Public Property periodo As String
    Public Property fijo As Decimal
    Public Property porcentaje As Decimal
    Public Property cuenta_id As Integer
    Public Property proceso_cat_id As Integer
    Public Property EstadoFila As Char


    'FECHA VIGENCIA
    Private _fecha_vigencia As Date
    Public Property fecha_vigencia() As Date
        Get
            Return _fecha_vigencia
        End Get
        Set(ByVal value As Date)
            _fecha_vigencia = value
        End Set
    End Property
    Public Property tipo As String
    Public Property fecha_hasta_vigencia As Date

    Private _Proceso_cat As proceso_cat
    ''' <summary>
    ''' On first read this creates an empty proceso_cat and swaps in the cached entry whose id
    ''' matches proceso_cat_id, when there is one. The result stays in the field, so changing
    ''' proceso_cat_id later has no effect until the property is set to Nothing.
    ''' </summary>
    Public Property Proceso_cat() As proceso_cat
        Get
            If _Proceso_cat Is Nothing Then
                _Proceso_cat = New proceso_cat
                If proceso_cat_id > 0 Then
                    Dim _vProceso_cat = ClsEnumerados.Instancia.lstProcesoCat.Find(Function(x) x.id = proceso_cat_id)
                    If (Not _vProceso_cat Is Nothing) Then
                        _Proceso_cat = _vProceso_cat
                    End If
                End If
            End If
            Return _Proceso_cat
        End Get
        Set(ByVal value As proceso_cat)
            _Proceso_cat = value
        End Set
    End Property

    ' Cuenta
    Private _Cuenta As cuenta
    ''' <summary>
    ''' Uses the same lazy pattern as Proceso_cat, with cuenta_id and the cached Cuentas list. An id
    ''' of 0 or an unmatched id yields a new empty cuenta rather than Nothing.
    ''' </summary>
    Public Property Cuenta() As cuenta
        Get
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If cuenta_id > 0 Then
                    Dim _vCuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_id)
                    If (Not _vCuenta Is Nothing) Then
                        _Cuenta = _vCuenta
                    End If
                End If
            End If
            Return _Cuenta
        End Get
        Set(ByVal value As cuenta)
            _Cuenta = value
        End Set
    End Property

    Private _lstUsuarioComision As List(Of usuario_comision)
    ''' <summary>
    ''' List.FindAll returns a new list and never Nothing, so items added to or removed from this
    ''' list do not change the shared cache list. If id is 0 on first read, for example before
    ''' Insert, the empty list stays cached even after id is assigned.
    ''' </summary>
    Public Property lstUsuarioComision() As List(Of usuario_comision)
        Get
            If _lstUsuarioComision Is Nothing Then
                _lstUsuarioComision = New List(Of usuario_comision)
                If id > 0 Then
                    Dim lstAux = ClsEnumerados.Instancia.lstUsuarioComision.FindAll(Function(x) x.comision_id = id)
                    If (Not lstAux Is Nothing) Then
                        _lstUsuarioComision = lstAux
                    End If
                End If
            End If
            Return _lstUsuarioComision
        End Get
        Set(ByVal value As List(Of usuario_comision))
            _lstUsuarioComision = value
        End Set
    End Property

    Private _lstComisionMarca As List(Of comision_marca)
    Public Property lstComisionMarca() As List(Of comision_marca)
        Get
            If _lstComisionMarca Is Nothing Then
                _lstComisionMarca = New List(Of comision_marca)
                If id > 0 Then
                    Dim lstAux = ClsEnumerados.Instancia.lstComisionMarca.FindAll(Function(x) x.comision_id = id)
                    If (Not lstAux Is Nothing) Then
                        _lstComisionMarca = lstAux
                    End If
                End If
            End If
            Return _lstComisionMarca
        End Get
        Set(ByVal value As List(Of comision_marca))
            _lstComisionMarca = value
        End Set
    End Property

    Private _lstComisionRubro As List(Of comision_rubro)
    Public Property lstComisionRubro() As List(Of comision_rubro)
        Get
            If _lstComisionRubro Is Nothing Then
                _lstComisionRubro = New List(Of comision_rubro)
                If id > 0 Then
                    Dim lstAux = ClsEnumerados.Instancia.lstComisionRubro.FindAll(Function(x) x.comision_id = id)
                    If (Not lstAux Is Nothing) Then
                        _lstComisionRubro = lstAux
                    End If
                End If
            End If
            Return _lstComisionRubro
        End Get
        Set(ByVal value As List(Of comision_rubro))
            _lstComisionRubro = value
        End Set
    End Property

    Private _lstComisionServicio As List(Of comision_servicio)
    Public Property lstComisionServicio() As List(Of comision_servicio)
        Get
            If _lstComisionServicio Is Nothing Then
                _lstComisionServicio = New List(Of comision_servicio)
                If id > 0 Then
                    Dim lstAux = ClsEnumerados.Instancia.lstComisionServicio.FindAll(Function(x) x.comision_id = id)
                    If (Not lstAux Is Nothing) Then
                        _lstComisionServicio = lstAux
                    End If
                End If
            End If
            Return _lstComisionServicio
        End Get
        Set(ByVal value As List(Of comision_servicio))
            _lstComisionServicio = value
        End Set
    End Property

    Private _lstComisionListaPrecio As List(Of comision_lista_precio)
    Public Property lstComisionListaPrecio() As List(Of comision_lista_precio)
        Get
            If _lstComisionListaPrecio Is Nothing Then
                _lstComisionListaPrecio = New List(Of comision_lista_precio)
                If id > 0 Then
                    ' Sorting by Lista_precio.nombre reads Lista_precio on every matching item, so
                    ' each entry must resolve to a price list with a name.
                    Dim lstAux As List(Of comision_lista_precio) = ClsEnumerados.Instancia.lstComisionListaPrecio.FindAll(Function(x) x.comision_id = id).OrderBy(Function(x) x.Lista_precio.nombre).ToList()
                    If (Not lstAux Is Nothing) Then
                        _lstComisionListaPrecio = lstAux
                    End If
                End If
            End If
            Return _lstComisionListaPrecio
        End Get
        Set(ByVal value As List(Of comision_lista_precio))
            _lstComisionListaPrecio = value
        End Set
    End Property


    ' Producto
    Private _lstComisionProducto As List(Of comision_producto)
    Public Property lstComisionProducto() As List(Of comision_producto)
        Get
            If _lstComisionProducto Is Nothing Then
                _lstComisionProducto = New List(Of comision_producto)
                If id > 0 Then
                    ' Unlike most lists here, this one queries the database on first read through
                    ' the session connection. Whatever FillListByComision returns is stored as is.
                    _lstComisionProducto = comision_producto.FillListByComision(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstComisionProducto
        End Get
        Set(ByVal value As List(Of comision_producto))
            _lstComisionProducto = value
        End Set
    End Property

    Private _lstComisionSucursal As List(Of comision_sucursal)
    Public Property lstComisionSucursal() As List(Of comision_sucursal)
        Get
            If _lstComisionSucursal Is Nothing Then
                _lstComisionSucursal = New List(Of comision_sucursal)
                If id > 0 Then
                    Dim lstAux = ClsEnumerados.Instancia.lstComisionSucursal.FindAll(Function(x) x.comision_id = id)
                    If (Not lstAux Is Nothing) Then
                        _lstComisionSucursal = lstAux
                    End If
                End If
            End If
            Return _lstComisionSucursal
        End Get
        Set(ByVal value As List(Of comision_sucursal))
            _lstComisionSucursal = value
        End Set
    End Property

    Private _lstComisionFormaPago As List(Of comision_forma_pago)
    Public Property lstComisionFormaPago() As List(Of comision_forma_pago)
        Get
            If _lstComisionFormaPago Is Nothing Then
                _lstComisionFormaPago = New List(Of comision_forma_pago)
                If id > 0 Then
                    Dim lstAux = ClsEnumerados.Instancia.lstComisionFormaPago.FindAll(Function(x) x.comision_id = id)
                    If (Not lstAux Is Nothing) Then
                        _lstComisionFormaPago = lstAux
                    End If
                End If
            End If
            Return _lstComisionFormaPago
        End Get
        Set(ByVal value As List(Of comision_forma_pago))
            _lstComisionFormaPago = value
        End Set
    End Property

    Private _lstComision_ComisionCondicion As List(Of comision_comision_condicion)
    Public Property lstComision_ComisionCondicion() As List(Of comision_comision_condicion)
        Get
            If _lstComision_ComisionCondicion Is Nothing Then
                _lstComision_ComisionCondicion = New List(Of comision_comision_condicion)
                If id > 0 Then
                    Dim lstAux = ClsEnumerados.Instancia.lstComisionComisionCondicion.FindAll(Function(x) x.comision_id = id)
                    If (Not lstAux Is Nothing) Then
                        _lstComision_ComisionCondicion = lstAux
                    End If
                End If
            End If
            Return _lstComision_ComisionCondicion
        End Get
        Set(ByVal value As List(Of comision_comision_condicion))
            _lstComision_ComisionCondicion = value
        End Set
    End Property

    Private _lstComisionClienteCategoria As List(Of comision_cliente_categoria)
    Public Property lstComisionClienteCategoria() As List(Of comision_cliente_categoria)
        Get
            If _lstComisionClienteCategoria Is Nothing Then
                _lstComisionClienteCategoria = New List(Of comision_cliente_categoria)
                If id > 0 Then
                    ' Loads client categories with a query on the session connection, not from the
                    ' ClsEnumerados cache.
                    Dim lstAux = comision_cliente_categoria.FillListByComision(id, ClsVariablesSesion.Instancia.getConn)
                    If (Not lstAux Is Nothing) Then
                        _lstComisionClienteCategoria = lstAux
                    End If
                End If
            End If
            Return _lstComisionClienteCategoria
        End Get
        Set(ByVal value As List(Of comision_cliente_categoria))
            _lstComisionClienteCategoria = value
        End Set
    End Property

#End Region 'FIN DECLARACIONES

#Region "METODOS GENERADOS"
#Region "MAPEO CON BD"
    ''' <summary>
    ''' Every dbTABLAS call below is keyed by this table name, so all column lists, prefixes and SQL
    ''' fragments come from it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision"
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
    ''' <summary>
    ''' Both filters are nullable, and Nothing is passed through unchanged to dbTABLAS.misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary? As Boolean = Nothing, Optional ByVal esAutoIncrement? As Boolean = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region 'FIN MAPEO CON BD

#Region "CONSTRUCTANTES"
    ''' <summary>
    ''' Lets dbTABLAS initialise the new instance according to the column mapping of "comision".
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Creates a fresh instance and has dbTABLAS copy this object's mapped values into it.
    ''' </summary>
    Public Function Clone() As comision
        Clone = New comision
        dbTABLAS.Clone(Me, tabla, Clone)
    End Function
#End Region 'FIN CONSTRUCTANTES

#Region "METODOS CARGAR CLASES"
    ''' <summary>
    ''' Loads every row of the table. The SELECT is built from the mapped column list, with prefijo
    ''' as the table alias.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySqlDataAdapter(Cmd)
                _Da.Fill(_Dt)
                CargarLista(_Dt, Lista)
                FillList = Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Filters by proceso_cat_id through a bound parameter. An empty result gives an empty list,
    ''' not Nothing.
    ''' </summary>
    Public Shared Function FillListByProceso_cat(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE proceso_cat_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySqlDataAdapter(Cmd)
                _Da.Fill(_Dt)
                CargarLista(_Dt, Lista)
                FillListByProceso_cat = Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Same as FillListByProceso_cat, but filters on cuenta_id.
    ''' </summary>
    Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE cuenta_id = ?cuenta_id"
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySqlDataAdapter(Cmd)
                _Da.Fill(_Dt)
                CargarLista(_Dt, Lista)
                FillListByCuenta = Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it receives rather than replacing it. An empty table leaves the list
    ''' untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New comision
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Fills the current instance instead of returning a new one. When no row has that id, every
    ''' field keeps its previous value.
    ''' </summary>
    Sub FillBycomision(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#End Region 'FIN METODOS CARGAR CLASES

#Region "METODOS ABM ESTANDAR"
    ''' <summary>
    ''' The id returned by dbTABLAS.Insert overwrites this object's id, so the lazy child lists can
    ''' find it afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' The id changes only when dbTABLAS returns a positive value. For example, if it returns 0 for
    ''' an existing row with id 15, id stays 15 and 15 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim iID As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If iID > 0 Then
            id = iID
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region 'FIN METODOS ABM ESTANDAR
#End Region 'FIN METODOS GENERADOS

#Region "METODOS COMPLEMENTARIOS"
    ''' <summary>
    ''' fijo takes priority over porcentaje. With fijo 0 and porcentaje 5 this returns "5"; with
    ''' fijo 200 it returns "200". The decimal is turned into text by implicit conversion under the
    ''' current culture.
    ''' </summary>
    Public ReadOnly Property v_ValorComision As String
        Get
            Dim res As String
            If fijo <> 0 Then
                res = fijo
            Else
                res = porcentaje
            End If

            Return res
        End Get
    End Property

    Public ReadOnly Property v_TipoValorComision As String
        Get
            Dim res As String
            If fijo <> 0 Then
                res = COMISION_TIPO_FIJO
            Else
                res = COMISION_TIPO_PORCENTAJE
            End If

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Appends the formatted value to the name, for example "Ventas 3%" for nombre "Ventas", fijo 0
    ''' and porcentaje 3.
    ''' </summary>
    Public ReadOnly Property vNombreTipoValor As String
        Get
            Dim res As String
            res = nombre & " " & v_TipoValor

            Return res
        End Get
    End Property

    ''' <summary>
    ''' A fixed amount uses the current culture's currency format, and a percentage is the raw
    ''' decimal followed by "%". For example, fijo 0 and porcentaje 2.5 give "2.5" plus "%", with
    ''' the culture's decimal separator.
    ''' </summary>
    Public ReadOnly Property v_TipoValor As String
        Get
            Dim res As String
            If fijo <> 0 Then
                res = String.Format("{0:c}", fijo)
            Else
                res = porcentaje & "%"
            End If

            Return res
        End Get
    End Property

    ''' <summary>
    ''' An unsaved commission (id 0) shows as an empty string, so lists can display a blank entry
    ''' for it.
    ''' </summary>
    Public ReadOnly Property vStrNombreTipoValor As String
        Get
            Dim res = ""

            If id <> 0 Then
                res = vNombreTipoValor
            Else
                res = ""
            End If

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Reads the allowed values of the ENUM column periodo from information_schema for the session
    ''' database. SUBSTRING(COLUMN_TYPE,5) drops the leading "enum", so "enum('A','B')" becomes
    ''' "('A','B')", and the replacements and split below turn it into the list "A", "B".
    ''' </summary>
    Public Shared Function EnumComisionPeriodo() As List(Of String)
        EnumComisionPeriodo = New List(Of String)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT SUBSTRING(COLUMN_TYPE,5) as Periodo
 FROM information_schema.COLUMNS
 WHERE TABLE_NAME='comision' AND COLUMN_NAME='periodo' AND TABLE_SCHEMA=?db"
            ' Uses the session connection and database name, not a connection passed in by the
            ' caller.
            Cmd.Connection = ClsVariablesSesion.Instancia.getConn
            Cmd.Parameters.AddWithValue("db", ClsVariablesSesion.Db)
            Dim _Da As New MySqlDataAdapter(Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            ' Any row count other than exactly one returns an empty list. A NULL column type
            ' leaves Columns empty, and splitting "" still yields one empty string, so the list
            ' then holds a single "".
            If _Dt.Rows.Count = 1 Then
                Dim Columns As String = ""
                If _Dt.Rows(0)("Periodo") IsNot DBNull.Value Then
                    Columns = _Dt.Rows(0)("Periodo")
                Else
                    Columns = ""
                End If
                Columns = Columns.Replace("(", "")
                Columns = Columns.Replace(")", "")
                Columns = Columns.Replace("'", "")
                Columns.Split(",")

                ' Each split piece is added as it is, with no trimming, so spaces inside the type
                ' text would stay in the values.
                For Each sColumn As String In Columns.Split(",")
                    EnumComisionPeriodo.Add(sColumn)
                Next
            End If
        End Using
    End Function

    'porcentaje
    Public Function UpdatePorcentaje(ByRef _Conexion As MySqlConnection, porcentaje As Decimal, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Writes the porcentaje argument, not the property, to the row matching this object's id.
        ' The porcentaje property of the object is left as it was. A closed connection is opened
        ' first and is not closed here.
        Dim cmdParam As New MySqlParameter()
        Dim cmd As New MySqlCommand
        Try
            'ACA SE ABRE LA CONEXION
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            ' With no transaction passed in, the method opens its own and commits or rolls it back
            ' itself. A caller's transaction is never committed or rolled back here, so finishing
            ' it is the caller's job.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran

            cmd.Connection = _Conexion
            Try
                'CABECERA
                cmd.CommandText = "UPDATE comision SET porcentaje=?porcentaje WHERE id=?id"
                ' The WHERE clause uses the object's current id. When id is 0 the statement runs
                ' but can update only a row whose id is 0.
                cmd.Parameters.Add("?id", MySqlDbType.Int32, 3).Value = id
                cmd.Parameters.Add("?porcentaje", MySqlDbType.Decimal, 10).Value = porcentaje
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try

            ' Reached only when the update did not throw, so the method returns True or raises an
            ' exception, never False.
            UpdatePorcentaje = True
        Finally
            ' The command is disposed whether or not the update succeeded.
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try
    End Function

    Public ReadOnly Property vStrRubro As String
        Get
            Dim separador = " | "
            ' Joins the distinct rubro descriptions with " | ". Rubros A, B and A give "A | B".
            ' Each entry's Rubro must be resolvable, because its descripcion is read.
            Return String.Join(separador, (lstComisionRubro.Select(Function(cr) cr.Rubro.descripcion).Distinct()).Distinct())
        End Get
    End Property

    Public ReadOnly Property vStrSucursal As String
        Get
            Dim separador = " | "
            ' Joins the distinct branch names with " | " in list order. An empty branch list gives
            ' an empty string.
            Return String.Join(separador, (lstComisionSucursal.Select(Function(cs) cs.Sucursal.nombre).Distinct()).Distinct())
        End Get
    End Property

    ''' <summary>
    ''' The objective is read straight from fijo, the same field that marks a commission as fixed.
    ''' </summary>
    Public ReadOnly Property vObjetivo As Decimal
        Get
            Return fijo
        End Get
    End Property

    ''' <summary>
    ''' In the percentage case the result is total times porcentaje/100, rounded to 2 decimals with
    ''' the default to-even midpoint rule. A total of 1234.50 at 3% gives 37.035, which rounds to
    ''' 37.04, and 0.125 would round to 0.12. In the fixed case total is ignored, so fijo 150
    ''' returns 150 for any total.
    ''' </summary>
    Public Function vTotalComision(total As Decimal) As Decimal
        If v_TipoValorComision = COMISION_TIPO_PORCENTAJE Then
            Return Math.Round((total * (porcentaje / 100)), 2)
        Else
            Return Math.Round(fijo, 2)
        End If
    End Function

    ''' <summary>
    ''' An empty id list returns an empty list without querying. Ids 3, 7 and 9 become the text
    ''' "3,7,9" inside IN (...). Repeated ids still return each row once, because IN matches every
    ''' row at most one time.
    ''' </summary>
    Public Shared Function FillListByIds(comisionesIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comision)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision)
            If comisionesIds.Count > 0 Then
                Dim ids As String = ""
                For Each item In comisionesIds
                    ids = ids & item & ","
                Next
                If ids.Length > 0 Then
                    ' Removes the trailing comma left by the loop, so "3,7,9," becomes "3,7,9".
                    ids = ids.Remove(ids.Length - 1)
                End If

                With Cmd
                    ' Aliases the table as "c" in the SQL text instead of using prefijo, and
                    ' selects the same mapped column list as the other loaders.
                    .CommandText = "Select " & CAMPOS & " FROM comision c" & vbNewLine
                    .CommandText &= "WHERE c.id In (" & ids & ")  "
                    .Connection = _Conexion
                    Dim _Dt As New DataTable
                    Dim _Da As New MySqlDataAdapter(Cmd)
                    _Da.Fill(_Dt)
                    CargarLista(_Dt, Lista)
                End With
            End If
            FillListByIds = Lista
        End Using
    End Function
#End Region 'FIN METODOS COMPLEMENTARIOS

End Class
