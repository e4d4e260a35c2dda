' Maps one row of the comision table to an object and back, and adds helpers that format the
' commission's value and compute it against a total. Scalar properties mirror the columns. The
' related account, process category and child lists are resolved the first time they are read,
' mostly by filtering lists held by ClsEnumerados.Instancia by this object's keys, and kept after
' that. The shared Fill methods run SELECTs built from the table metadata that dbTABLAS returns
' and turn each row into an object through CargarLista and CargarFila, while Insert, Update,
' InsertUpdate and Delete pass the object and table name to dbTABLAS. Because lazy values are
' stored on first read, id, cuenta_id and proceso_cat_id must be set before any related property
' is read.
Imports MySql.Data.MySqlClient
Public Class comision
    Private _id As Integer
    Private _periodo As String
    Private _nombre As String
    Private _fijo As Decimal
    Private _porcentaje As Decimal
    Private _fecha_vigencia As Date
    Private _fecha_hasta_vigencia As Date
    Private _cuenta_id As Integer
    Private _proceso_cat_id As Integer
    Private _tipo As String
    Private _EstadoFila As Char

    ''' <summary>
    ''' Related objects and child lists start as Nothing and are filled by their property getters on
    ''' first read; assigning through a setter replaces the stored value, and assigning Nothing
    ''' makes the next read resolve it again.
    ''' </summary>
    Private _Proceso_cat As proceso_cat
    Private _Cuenta As cuenta
    Private _lstUsuarioComision As List(Of usuario_comision)
    Private _lstComisionMarca As List(Of comision_marca)
    Private _lstComisionRubro As List(Of comision_rubro)
    Private _lstComisionServicio As List(Of comision_servicio)
    Private _lstComisionListaPrecio As List(Of comision_lista_precio)
    Private _lstComisionProducto As List(Of comision_producto)
    Private _lstComisionSucursal As List(Of comision_sucursal)
    Private _lstComisionClienteCategoria As List(Of comision_cliente_categoria)
    Private _lstComision_ComisionCondicion As List(Of comision_comision_condicion)
    Private _lstComisionFormaPago As List(Of comision_forma_pago)

    ''' <summary>
    ''' Values for tipo. v_TipoValorComision returns one of the first two, and it decides by whether
    ''' fijo is nonzero rather than by reading tipo.
    ''' </summary>
    Public Const COMISION_TIPO_PORCENTAJE As String = "PORCENTAJE"
    Public Const COMISION_TIPO_FIJO As String = "FIJO"
    Public Const COMISION_TIPO_COBRANZA As String = "COBRANZA"
    Public Const COMISION_TIPO_ORDEN_BENEFICIO As String = "ORDEN BENEFICIO"

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal _nVal As Integer)
            _id = _nVal
        End Set
    End Property

    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal _nVal As String)
            _nombre = _nVal
        End Set
    End Property

    Public Property periodo() As String
        Get
            Return _periodo
        End Get
        Set(ByVal _nVal As String)
            _periodo = _nVal
        End Set
    End Property

    Public Property fijo() As Decimal
        Get
            Return _fijo
        End Get
        Set(ByVal _nVal As Decimal)
            _fijo = _nVal
        End Set
    End Property

    Public Property porcentaje() As Decimal
        Get
            Return _porcentaje
        End Get
        Set(ByVal _nVal As Decimal)
            _porcentaje = _nVal
        End Set
    End Property

    Public Property cuenta_id() As Integer
        Get
            Return _cuenta_id
        End Get
        Set(ByVal _nVal As Integer)
            _cuenta_id = _nVal
        End Set
    End Property

    Public Property proceso_cat_id() As Integer
        Get
            Return _proceso_cat_id
        End Get
        Set(ByVal _nVal As Integer)
            _proceso_cat_id = _nVal
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal _nVal As Char)
            _EstadoFila = _nVal
        End Set
    End Property

    Public Property fecha_vigencia() As Date
        Get
            Return _fecha_vigencia
        End Get
        Set(ByVal _nVal As Date)
            _fecha_vigencia = _nVal
        End Set
    End Property

    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal _nVal As String)
            _tipo = _nVal
        End Set
    End Property

    Public Property fecha_hasta_vigencia() As Date
        Get
            Return _fecha_hasta_vigencia
        End Get
        Set(ByVal _nVal As Date)
            _fecha_hasta_vigencia = _nVal
        End Set
    End Property

    Public Property Proceso_cat() As proceso_cat
        Get
            ' On first read an empty proceso_cat is stored, then swapped for the entry in the
            ' shared list whose id equals proceso_cat_id. With proceso_cat_id 0, or no match, the
            ' empty object stays cached, so a later change to proceso_cat_id is not seen until
            ' this property is set to Nothing.
            If _Proceso_cat Is Nothing Then
                _Proceso_cat = New proceso_cat
                If proceso_cat_id > 0 Then
                    Dim c As proceso_cat = (From C1 In ClsEnumerados.Instancia.lstProcesoCat Where C1.id = proceso_cat_id).FirstOrDefault
                    If c IsNot Nothing Then
                        _Proceso_cat = c
                    End If
                End If
            End If
            Return _Proceso_cat
        End Get
        Set(ByVal _nVal As proceso_cat)
            _Proceso_cat = _nVal
        End Set
    End Property

    Public Property Cuenta() As cuenta
        Get
            ' Same lazy pattern as Proceso_cat, matching cuenta_id against
            ' ClsEnumerados.Instancia.Cuentas; the result is never Nothing unless Nothing was
            ' assigned and not yet re-read.
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If cuenta_id > 0 Then
                    Dim c As cuenta = (From C1 In ClsEnumerados.Instancia.Cuentas Where C1.id = cuenta_id).FirstOrDefault
                    If c IsNot Nothing Then
                        _Cuenta = c
                    End If
                End If
            End If
            Return _Cuenta
        End Get
        Set(ByVal _nVal As cuenta)
            _Cuenta = _nVal
        End Set
    End Property

    Public Property lstUsuarioComision() As List(Of usuario_comision)
        Get
            ' Filters the shared list by comision_id = id. ToList never yields Nothing, so the
            ' check below always passes. For an unsaved object (id 0) an empty list is cached, and
            ' it stays empty after Insert assigns an id unless the property is reset.
            If _lstUsuarioComision Is Nothing Then
                _lstUsuarioComision = New List(Of usuario_comision)
                If id > 0 Then
                    Dim c As List(Of usuario_comision) = (From C1 In ClsEnumerados.Instancia.lstUsuarioComision Where C1.comision_id = id).ToList
                    If c IsNot Nothing Then
                        _lstUsuarioComision = c
                    End If
                End If
            End If
            Return _lstUsuarioComision
        End Get
        Set(ByVal _nVal As List(Of usuario_comision))
            _lstUsuarioComision = _nVal
        End Set
    End Property

    Public Property lstComisionMarca() As List(Of comision_marca)
        Get
            ' Same lazy filter-by-comision_id pattern as lstUsuarioComision, against the shared
            ' marca list.
            If _lstComisionMarca Is Nothing Then
                _lstComisionMarca = New List(Of comision_marca)
                If id > 0 Then
                    Dim c As List(Of comision_marca) = (From C1 In ClsEnumerados.Instancia.lstComisionMarca Where C1.comision_id = id).ToList
                    If c IsNot Nothing Then
                        _lstComisionMarca = c
                    End If
                End If
            End If
            Return _lstComisionMarca
        End Get
        Set(ByVal _nVal As List(Of comision_marca))
            _lstComisionMarca = _nVal
        End Set
    End Property

    Public Property lstComisionRubro() As List(Of comision_rubro)
        Get
            ' Same lazy filter-by-comision_id pattern, against the shared rubro list; vStrRubro
            ' reads this property.
            If _lstComisionRubro Is Nothing Then
                _lstComisionRubro = New List(Of comision_rubro)
                If id > 0 Then
                    Dim c As List(Of comision_rubro) = (From C1 In ClsEnumerados.Instancia.lstComisionRubro Where C1.comision_id = id).ToList
                    If c IsNot Nothing Then
                        _lstComisionRubro = c
                    End If
                End If
            End If
            Return _lstComisionRubro
        End Get
        Set(ByVal _nVal As List(Of comision_rubro))
            _lstComisionRubro = _nVal
        End Set
    End Property

    Public Property lstComisionServicio() As List(Of comision_servicio)
        Get
            ' Same lazy filter-by-comision_id pattern, against the shared servicio list.
            If _lstComisionServicio Is Nothing Then
                _lstComisionServicio = New List(Of comision_servicio)
                If id > 0 Then
                    Dim c As List(Of comision_servicio) = (From C1 In ClsEnumerados.Instancia.lstComisionServicio Where C1.comision_id = id).ToList
                    If c IsNot Nothing Then
                        _lstComisionServicio = c
                    End If
                End If
            End If
            Return _lstComisionServicio
        End Get
        Set(ByVal _nVal As List(Of comision_servicio))
            _lstComisionServicio = _nVal
        End Set
    End Property

    Public Property lstComisionListaPrecio() As List(Of comision_lista_precio)
        Get
            If _lstComisionListaPrecio Is Nothing Then
                _lstComisionListaPrecio = New List(Of comision_lista_precio)
                If id > 0 Then
                    ' Besides filtering by comision_id, the entries are sorted by the name of
                    ' their Lista_precio, so each entry's Lista_precio property is read during the
                    ' sort.
                    Dim c As List(Of comision_lista_precio) = (From C1 In ClsEnumerados.Instancia.lstComisionListaPrecio Where C1.comision_id = id).OrderBy(Function(x) x.Lista_precio.nombre).ToList

                    If c IsNot Nothing Then
                        _lstComisionListaPrecio = c
                    End If
                End If
            End If
            Return _lstComisionListaPrecio
        End Get
        Set(ByVal _nVal As List(Of comision_lista_precio))
            _lstComisionListaPrecio = _nVal
        End Set
    End Property

    Public Property lstComisionProducto() As List(Of comision_producto)
        Get
            ' Unlike most lists here, this one is queried from the database through
            ' comision_producto.FillListByComision on the session connection. Its result is stored
            ' without a Nothing check, so if that call returns Nothing this property returns
            ' Nothing and the next read queries again.
            If _lstComisionProducto Is Nothing Then
                _lstComisionProducto = New List(Of comision_producto)
                If id > 0 Then
                    _lstComisionProducto = comision_producto.FillListByComision(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstComisionProducto
        End Get
        Set(ByVal _nVal As List(Of comision_producto))
            _lstComisionProducto = _nVal
        End Set
    End Property

    Public Property lstComisionSucursal() As List(Of comision_sucursal)
        Get
            ' Same lazy filter-by-comision_id pattern, against the shared sucursal list;
            ' vStrSucursal reads this property.
            If _lstComisionSucursal Is Nothing Then
                _lstComisionSucursal = New List(Of comision_sucursal)
                If id > 0 Then
                    Dim c As List(Of comision_sucursal) = (From C1 In ClsEnumerados.Instancia.lstComisionSucursal Where C1.comision_id = id).ToList
                    If c IsNot Nothing Then
                        _lstComisionSucursal = c
                    End If
                End If
            End If
            Return _lstComisionSucursal
        End Get
        Set(ByVal _nVal As List(Of comision_sucursal))
            _lstComisionSucursal = _nVal
        End Set
    End Property

    Public Property lstComisionFormaPago() As List(Of comision_forma_pago)
        Get
            ' Same lazy filter-by-comision_id pattern, against the shared forma-de-pago list.
            If _lstComisionFormaPago Is Nothing Then
                _lstComisionFormaPago = New List(Of comision_forma_pago)
                If id > 0 Then
                    Dim c As List(Of comision_forma_pago) = (From C1 In ClsEnumerados.Instancia.lstComisionFormaPago Where C1.comision_id = id).ToList
                    If c IsNot Nothing Then
                        _lstComisionFormaPago = c
                    End If
                End If
            End If
            Return _lstComisionFormaPago
        End Get
        Set(ByVal _nVal As List(Of comision_forma_pago))
            _lstComisionFormaPago = _nVal
        End Set
    End Property

    Public Property lstComision_ComisionCondicion() As List(Of comision_comision_condicion)
        Get
            ' Same lazy filter-by-comision_id pattern, against the shared list of condition links.
            If _lstComision_ComisionCondicion Is Nothing Then
                _lstComision_ComisionCondicion = New List(Of comision_comision_condicion)
                If id > 0 Then
                    Dim c As List(Of comision_comision_condicion) = (From C1 In ClsEnumerados.Instancia.lstComisionComisionCondicion Where C1.comision_id = id).ToList
                    If c IsNot Nothing Then
                        _lstComision_ComisionCondicion = c
                    End If
                End If
            End If
            Return _lstComision_ComisionCondicion
        End Get
        Set(ByVal _nVal As List(Of comision_comision_condicion))
            _lstComision_ComisionCondicion = _nVal
        End Set
    End Property

    Public Property lstComisionClienteCategoria() As List(Of comision_cliente_categoria)
        Get
            If _lstComisionClienteCategoria Is Nothing Then
                _lstComisionClienteCategoria = New List(Of comision_cliente_categoria)
                If id > 0 Then
                    ' Loaded from the database on the session connection; if the call returns
                    ' Nothing the empty list created above is kept and cached.
                    Dim c As List(Of comision_cliente_categoria) = comision_cliente_categoria.FillListByComision(id, ClsVariablesSesion.Instancia.getConn)
                    If c IsNot Nothing Then
                        _lstComisionClienteCategoria = c
                    End If
                End If
            End If
            Return _lstComisionClienteCategoria
        End Get
        Set(ByVal _nVal As List(Of comision_cliente_categoria))
            _lstComisionClienteCategoria = _nVal
        End Set
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            ' The table name is the key that every dbTABLAS call in this class uses to look up
            ' columns, prefix and field list.
            Return "comision"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            ' The two optional filters are passed through unchanged, together with a fixed True
            ' argument.
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' The new instance and the table name are passed to dbTABLAS.Nuevo, so building a comision
        ' involves that helper every time, including inside CargarLista and Clone.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As comision
        ' Copying is done by dbTABLAS.Clone into a fresh instance built through the same
        ' constructor.
        Dim o As New comision
        dbTABLAS.Clone(Me, tabla, o)
        Return o
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of comision)
            With cmd
                ' Loads the whole table; prefijo follows the table name, so in the SQL it is the
                ' table alias.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByProceso_cat(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of comision)
            With cmd
                ' Same query as FillList, restricted to one proceso_cat_id through a named MySQL
                ' parameter.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE proceso_cat_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of comision)
            With cmd
                ' Same query as FillList, restricted to one cuenta_id.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE cuenta_id = ?cuenta_id"
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision))
        ' Rows are appended to the list it is given, which is not cleared first; an empty table
        ' leaves the list as it was.
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim o As New comision
                CargarFila(fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads a row into this instance instead of returning a new one. If no row has that id, the
    ''' object is left unchanged, so callers cannot tell a miss from a hit by the return.
    ''' </summary>
    Public Sub FillBycomision(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Whatever dbTABLAS.Insert returns is written into id before being returned, so lazy child
        ' lists read afterwards use the new key.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A positive result becomes the id; zero or less keeps the current one. Example: an
        ' existing row with id 12 whose helper returns 0 still returns 12, while a new row whose
        ' helper returns 57 gets id 57.
        Dim nuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then id = nuevoId
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Public ReadOnly Property v_ValorComision() As String
        Get
            ' A nonzero fijo wins over porcentaje. With fijo 150 and porcentaje 5 the result is
            ' "150"; with fijo 0 and porcentaje 5 it is "5". CStr follows the current culture's
            ' number format.
            If fijo <> 0 Then
                Return CStr(fijo)
            Else
                Return CStr(porcentaje)
            End If
        End Get
    End Property

    Public ReadOnly Property v_TipoValorComision() As String
        Get
            ' Decided only by fijo, so a row with both fijo and porcentaje set counts as FIJO.
            If fijo <> 0 Then
                Return COMISION_TIPO_FIJO
            Else
                Return COMISION_TIPO_PORCENTAJE
            End If
        End Get
    End Property

    Public ReadOnly Property vNombreTipoValor() As String
        Get
            ' Name followed by the formatted value, for example a name plus " 7.5%" when fijo is 0
            ' and porcentaje is 7.5.
            Return nombre & " " & v_TipoValor
        End Get
    End Property

    Public ReadOnly Property v_TipoValor() As String
        Get
            If fijo <> 0 Then
                ' The c format uses the current culture's currency symbol and decimals.
                Return String.Format("{0:c}", fijo)
            Else
                Return CStr(porcentaje) & "%"
            End If
        End Get
    End Property

    Public ReadOnly Property vStrNombreTipoValor() As String
        Get
            ' An unsaved commission (id 0) shows an empty string instead of its name and value.
            If id <> 0 Then
                Return vNombreTipoValor
            Else
                Return ""
            End If
        End Get
    End Property

    Public Shared Function EnumComisionPeriodo() As List(Of String)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of String)
            With cmd
                ' Reads the column definition of comision.periodo from information_schema in the
                ' session's schema. For a type such as enum('X','Y'), SUBSTRING from position 5
                ' drops the leading word, leaving ('X','Y').
                .CommandText = "SELECT SUBSTRING(COLUMN_TYPE,5) as Periodo" & vbCrLf & " FROM information_schema.COLUMNS" & vbCrLf & " WHERE TABLE_NAME='comision' AND COLUMN_NAME='periodo' AND TABLE_SCHEMA=?db"
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("db", ClsVariablesSesion.Db)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Only an exact single row is parsed; otherwise the list comes back empty.
                If dt.Rows.Count = 1 Then
                    Dim valores As String = ""
                    If Not dt.Rows(0)("Periodo") Is DBNull.Value Then
                        valores = CStr(dt.Rows(0)("Periodo"))
                    Else
                        valores = ""
                    End If
                    ' Removing brackets and quotes turns ('X','Y') into X,Y, which the split turns
                    ' into X and Y. A NULL type becomes an empty string, and splitting that yields
                    ' a list holding one empty string.
                    valores = valores.Replace("(", "")
                    valores = valores.Replace(")", "")
                    valores = valores.Replace("'", "")
                    For Each valor As String In valores.Split(","c)
                        lista.Add(valor)
                    Next
                End If
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Writes the passed porcentaje to this row by id; the object's own porcentaje property keeps
    ''' its old value because the parameter hides the field.
    ''' </summary>
    Public Function UpdatePorcentaje(ByRef _Conexion As MySqlConnection, ByVal porcentaje As Decimal, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened if needed. A transaction is started here only when the
            ' caller gives none, and only that own transaction is committed or rolled back below;
            ' with a caller's transaction, commit and rollback are left to the caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE comision SET porcentaje=?porcentaje WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.Int32, 3)
                param.Value = id
                param = cmd.Parameters.Add("?porcentaje", MySqlDbType.Decimal, 10)
                param.Value = porcentaje
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Failures are rethrown as a new Exception carrying only the message, so the
                ' method returns True on success and never returns False.
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Public ReadOnly Property vStrRubro() As String
        Get
            ' Reading this loads lstComisionRubro if needed, then joins the distinct rubro
            ' descriptions with " | "; with no rubros the result is an empty string.
            Return String.Join(" | ", lstComisionRubro.Select(Function(cr) cr.Rubro.descripcion).Distinct().Distinct())
        End Get
    End Property

    Public ReadOnly Property vStrSucursal() As String
        Get
            ' Same as vStrRubro, using the branch names from lstComisionSucursal.
            Return String.Join(" | ", lstComisionSucursal.Select(Function(cs) cs.Sucursal.nombre).Distinct().Distinct())
        End Get
    End Property

    Public ReadOnly Property vObjetivo() As Decimal
        Get
            ' The objective is the fijo amount itself.
            Return fijo
        End Get
    End Property

    Public Function vTotalComision(ByVal total As Decimal) As Decimal
        ' With fijo 0, the percentage applies to the total: 1234.56 at 5 gives 61.728, rounded to
        ' 61.73. Otherwise the total is ignored and fijo is returned, so fijo 150 gives 150 for
        ' any total. Math.Round with two decimals rounds midpoints to even, so 0.125 becomes 0.12.
        If v_TipoValorComision = COMISION_TIPO_PORCENTAJE Then
            Return Math.Round(total * (porcentaje / 100D), 2)
        Else
            Return Math.Round(fijo, 2)
        End If
    End Function

    Public Shared Function FillListByIds(ByVal comisionesIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comision)
        Dim lista As List(Of comision)
        Dim ids As String
        Using cmd As New MySqlCommand
            lista = New List(Of comision)
            ' An empty id list returns an empty list without querying; a Nothing list throws at
            ' Count.
            If comisionesIds.Count > 0 Then
                ids = ""
                For Each comisionId As Integer In comisionesIds
                    ' Builds a comma-separated list, for example 3, 8 and 15 become "3,8,15," and
                    ' the trailing comma is removed below. The ids are written into the SQL text
                    ' rather than passed as parameters, and the table gets the alias c instead of
                    ' prefijo.
                    ids = ids & CStr(comisionId) & ","
                Next
                If ids.Length > 0 Then ids = ids.Remove(ids.Length - 1)
                With cmd
                    .CommandText = "Select " & CAMPOS & " FROM comision c" & vbCrLf
                    .CommandText &= "WHERE c.id In (" & ids & ")  "
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function

End Class
