''' <summary>
''' Represents a combo row keyed by producto_id, with a discount type and value and a baja date, and
''' exposes lazily loaded related data: the underlying producto, its combo_producto components,
''' their producto_stk rows and a merged existence list. Column names, table prefix, row loading,
''' cloning and the insert, update and delete operations are delegated to dbTABLAS under the table
''' name "combo". The Fill methods build a SELECT from CAMPOS and the prefix, fill a DataTable and
''' turn rows into combo objects through CargarLista and CargarFila. The price properties read
''' lstComboProducto and first require vHayStock to report stock for every component.
''' </summary>
Public Class combo
Property producto_id As Integer
Property tipo_descuento As String
Property valor_descuento As Decimal
Property baja As DateTime

    Property EstadoFila As Char
    Private _Producto As producto
    ''' <summary>
    ''' Loads the producto once, on first read: a new empty producto is cached and filled from the
    ''' session connection only when producto_id is positive. Later reads return the cached object,
    ''' so changing producto_id afterwards does not reload it unless the setter is given Nothing
    ''' first.
    ''' </summary>
    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If producto_id > 0 Then
                    _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    Private _lstComboProducto As List(Of combo_producto)
    ''' <summary>
    ''' Same lazy pattern as Producto: with producto_id of zero or less the cached list stays empty;
    ''' otherwise it is replaced by the list FillListByCombo returns for this producto_id.
    ''' </summary>
    Public Property lstComboProducto As List(Of combo_producto)
        Get
            If _lstComboProducto Is Nothing Then
                _lstComboProducto = New List(Of combo_producto)
                If producto_id > 0 Then
                    _lstComboProducto = combo_producto.FillListByCombo(producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstComboProducto
        End Get
        Set(value As List(Of combo_producto))
            _lstComboProducto = value
        End Set
    End Property
    '            Se carga sobre esta var.
    Private _lstComboProductoStk As List(Of producto_stk)
    ''' <summary>
    ''' Fetched on first read through FillListByParameters, passing this combo's producto_id among
    ''' fixed default filter values; unlike Producto and lstComboProducto, the query runs even when
    ''' producto_id is zero.
    ''' </summary>
    Property LstComboProductoStk As List(Of producto_stk)
        Get
            If _lstComboProductoStk Is Nothing Then
                _lstComboProductoStk = producto_stk.FillListByParameters(False, "", "", "", "", "", 0, 0, 0, True, 0, "", False, False, Nothing, "", Me.producto_id, 0, Nothing, False, Nothing, False, Nothing, Date.MinValue, Date.MinValue, False, 0, False, 0D, Nothing, Nothing)
            End If
            Return _lstComboProductoStk
        End Get
        Set(value As List(Of producto_stk))
            _lstComboProductoStk = value
        End Set
    End Property
    Private _lstComboProductoExistencia As List(Of npProductoExistencia)
    ''' <summary>
    ''' Built once by concatenating two sources: one entry per LstComboProductoStk row carrying that
    ''' row's cantidad, followed by one entry per producto_cantidad row of this producto_id. Reading
    ''' it therefore also triggers the LstComboProductoStk load, and the producto_cantidad query
    ''' runs even when producto_id is zero.
    ''' </summary>
    Public Property lstComboProductoExistencia As List(Of npProductoExistencia)
        Get
            If _lstComboProductoExistencia Is Nothing Then
                _lstComboProductoExistencia = New List(Of npProductoExistencia)
                '            Cargo los productos existencia de los combos y su cantidad.
                For Each com_p_stk In LstComboProductoStk
                    _lstComboProductoExistencia.Add(New npProductoExistencia(com_p_stk, com_p_stk.cantidad))
                Next
                '            Cargo los IOTs como productos y su cantidad.
                Dim lstCantIOTs As List(Of producto_cantidad) = producto_cantidad.FillListByProducto(producto_id, ClsVariablesSesion.Instancia.getConn)
                For Each pCantIOT In lstCantIOTs
                    _lstComboProductoExistencia.Add(New npProductoExistencia(pCantIOT))
                Next
            End If
            Return _lstComboProductoExistencia
        End Get
        Set(value As List(Of npProductoExistencia))
            _lstComboProductoExistencia = value
        End Set
    End Property
#Region "Columnas"
    ''' <summary>
    ''' Table name shared by every dbTABLAS call in this class; prefijo is written after it as the
    ''' table alias, and the WHERE clauses here that use c.producto_id depend on that alias being c.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "combo"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.Prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Lets dbTABLAS set up each new instance for the combo table; CargarLista and Clone create
    ''' their objects through this constructor.
    ''' </summary>
    Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns every combo row with no filter, one object per DataTable row; an empty table yields
    ''' an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of combo)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of combo)

            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim DAO As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                DAO.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list the caller passes in rather than creating one, so Lista must already
    ''' exist.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of combo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New combo
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As combo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads into this instance instead of returning a new one; only the first matching row is
    ''' used, and when nothing matches the current field values stay as they were. Cached Producto
    ''' and lists already read are not cleared.
    ''' </summary>
    Public Sub FillByCombo(productoId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .CommandText &= " WHERE c.producto_id=?productoId " & vbNewLine
                .Connection = _Conexion
                .Parameters.AddWithValue("?productoId", productoId)
                Dim DAO As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                DAO.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' dbTABLAS copies the column values of this combo into a freshly constructed instance, which
    ''' is returned.
    ''' </summary>
    Public Shadows Function Clone() As combo
        Dim Copia As New combo
        dbTABLAS.Clone(Me, tabla, Copia)
        Return Copia
    End Function
    ''' <summary>
    ''' Returns producto_id after the insert as the row's key; the optional transaction is passed
    ''' through so the write can take part in it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return producto_id
    End Function
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Like Insert, the result is producto_id as it stands after dbTABLAS decides between insert
    ''' and update.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return producto_id
    End Function
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    Public ReadOnly Property nombre As String
        Get
            Return Producto.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Sum of the precio of the first producto_stk in each component's vlstProdStock, computed only
    ''' after vHayStock confirms stock; otherwise Nothing is returned, which for Decimal is 0. For
    ''' components priced 100 and 50 the result is 150.
    ''' </summary>
    Public ReadOnly Property vPrecioComboReal As Decimal
        Get
            If Me.vHayStock(Nothing) Then
                Dim total As Decimal = 0

                For Each com_prod In lstComboProducto
                    total += com_prod.vlstProdStock.First.precio
                Next
                Return total
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same base sum as vPrecioComboReal, then the discount, compared case-insensitively: for
    ''' "importe" valor_descuento rounded to 2 decimals is subtracted, for "porcentaje" that
    ''' percentage of the total rounded to 2 decimals is subtracted, and any other type leaves the
    ''' total as is. Example: total 150 with porcentaje 10 gives 135; with importe 20.456 gives 150
    ''' - 20.46 = 129.54.
    ''' </summary>
    Public ReadOnly Property vPrecioComboBonif As Decimal
        Get
            If Me.vHayStock(Nothing) Then
                Dim total As Decimal = 0

                For Each com_prod In lstComboProducto
                    total += com_prod.vlstProdStock.First.precio
                Next

                If tipo_descuento.ToLower = "importe" Then
                    total -= Math.Round(valor_descuento, 2)
                ElseIf tipo_descuento.ToLower = "porcentaje" Then
                    total -= Math.Round((valor_descuento / 100) * total, 2)
                End If

                Return total
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Calls Setear_vStock on each component with the given list, then checks its vStock; it
    ''' returns False at the first component whose vStock is 0, so later components are not updated.
    ''' An empty component list yields True.
    ''' </summary>
    Public ReadOnly Property vHayStock(lstps As List(Of producto_stk)) As Boolean
        Get
            For Each comboProd In lstComboProducto
                comboProd.Setear_vStock(lstps)
                If comboProd.vStock = 0 Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    '            Ver si está de baja el combo.
    Public ReadOnly Property vBaja As Boolean
        Get
            If Me.baja = dbCOLUMNS.getDefaultValue(Me.baja.GetType) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Sum of the components' ponderacion rounded to a whole number with Math.Round's default
    ''' rounding, where midpoints go to the even number; 33.3 + 33.3 + 33.5 = 100.1 gives 100. With
    ''' no components it returns 0.
    ''' </summary>
    Public ReadOnly Property vPondTotal As Decimal
        Get
            If lstComboProducto.Count > 0 Then
                Return Math.Round(lstComboProducto.Select(Function(cp) cp.ponderacion).Sum)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' These v_ properties read through Producto, so the first one used triggers its lazy load.
    ''' </summary>
    ReadOnly Property v_Descripcion As String
        Get
            Return Me.Producto.descripcion
        End Get
    End Property
    ReadOnly Property v_CodBar As String
        Get
            Return Me.Producto.cod_bar
        End Get
    End Property
    ReadOnly Property v_PrecioVta As Decimal
        Get
            Return Me.Producto.vPrecioVta
        End Get
    End Property
    ''' <summary>
    ''' Adds cantidad over all components; 0 when there are none.
    ''' </summary>
    ReadOnly Property v_CantidadTotalProductos As Integer
        Get
            Return lstComboProducto.Sum(Function(cp) cp.cantidad)
        End Get
    End Property
    ''' <summary>
    ''' Returns the first component whose vEsReferenciaAdic is true; when none is, a new empty
    ''' combo_producto is returned instead of Nothing, so callers get an object in either case.
    ''' </summary>
    ReadOnly Property vComboProductoReferencia As combo_producto
        Get
            Dim combo_prod As combo_producto = Me.lstComboProducto.Find(Function(x) x.vEsReferenciaAdic)
            If combo_prod IsNot Nothing Then
                Return combo_prod
            Else
                Return New combo_producto
            End If
        End Get
    End Property
    ''' <summary>
    ''' activos selects the WHERE: both combo and producto with null baja, or either one set. The
    ''' optional filters are appended with AND after it: comboProdId only when nonzero, and
    ''' codigoONombre, wrapped in % for LIKE, only when non-empty and matched against both
    ''' descripcion and cod_bar of the joined producto. It always uses the session connection.
    ''' </summary>
    Public Shared Function FillListByFiltros(ByVal activos As Boolean, Optional ByVal codigoONombre As String = "", Optional ByVal comboProdId As Integer = 0) As List(Of combo)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of combo)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .CommandText &= " JOIN producto p ON c.producto_id = p.id "
                If activos Then
                    .CommandText &= " WHERE p.baja IS NULL AND c.baja IS NULL"
                Else
                    .CommandText &= " WHERE (p.baja IS NOT NULL OR c.baja IS NOT NULL)"
                End If
                If comboProdId <> 0 Then
                    .CommandText &= " AND c.producto_id = ?comboProdId "
                    .Parameters.AddWithValue("?comboProdId", comboProdId)
                End If
                ' Length is used as a Boolean here, so any nonzero length counts as true.
                If codigoONombre.Length Then
                    .CommandText &= " AND (p.descripcion LIKE  ?codigoONombre OR p.cod_bar LIKE ?codigoONombre) "
                    .Parameters.AddWithValue("?codigoONombre", "%" & codigoONombre & "%")
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim DAO As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                DAO.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' An empty id list returns an empty list without querying; otherwise the ids are joined with
    ''' commas into the IN list, so 3, 7 and 12 become IN (3,7,12).
    ''' </summary>
    Public Shared Function FillListByIds(ProductoIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of combo)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of combo)
            If ProductoIDs.Any Then
                With Comando
                    Dim ProdIDsComma As String = String.Join(",", ProductoIDs)

                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                    .CommandText &= " WHERE producto_id IN (" & ProdIDsComma & ")"
                    .Connection = _Conexion

                    Dim DAO As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    DAO.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
