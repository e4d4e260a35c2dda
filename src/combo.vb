' Represents a combo: a product sold as a bundle of component products with an optional discount,
' stored in the "combo" table through the generic dbTABLAS helpers. The related product, component
' list, stock rows and existence list load lazily on first read, keyed by producto_id and using
' the session connection. Each is cached until its setter replaces it. Every query builds its
' SELECT from the dbTABLAS column list and alias, fills a DataTable and maps rows through
' CargarFila. The price properties call vHayStock first, which also sets each component's vStock,
' and then add up the first stock-row price of each component.
Imports modFunciones
Imports modRecursos
Imports MySql.Data.MySqlClient

Public Class combo

    ''' <summary>
    ''' Key of the combo and link to its producto row; the lazy properties load by it, and Insert
    ''' and InsertUpdate return it.
    ''' </summary>
    Public Property producto_id As Integer
    ''' <summary>
    ''' Compared case-insensitively with "importe" or "porcentaje" in vPrecioComboBonif; any other
    ''' value applies no discount.
    ''' </summary>
    Public Property tipo_descuento As String
    Public Property valor_descuento As Decimal
    ''' <summary>
    ''' Holding the Date default means the combo is active (see vBaja).
    ''' </summary>
    Public Property baja As Date
    Public Property EstadoFila As Char
    Private _Producto As producto

    Public Property Producto As producto
        Get
            ' Loaded once; when producto_id is zero or negative, an empty producto is cached
            ' without querying.
            If _Producto Is Nothing Then
                _Producto = New producto
                If _producto_id > 0 Then
                    _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn())
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property
    Private _lstComboProducto As List(Of combo_producto)
    Public Property lstComboProducto As List(Of combo_producto)
        Get
            ' With no positive producto_id, an empty list is cached, so a later producto_id change
            ' does not reload it unless the setter resets it.
            If _lstComboProducto Is Nothing Then
                _lstComboProducto = New List(Of combo_producto)
                If producto_id > 0 Then
                    _lstComboProducto = combo_producto.FillListByCombo(producto_id, ClsVariablesSesion.Instancia.getConn())
                End If
            End If
            Return _lstComboProducto
        End Get
        Set(ByVal value As List(Of combo_producto))
            _lstComboProducto = value
        End Set
    End Property

    Private _lstComboProductoStk As List(Of producto_stk)
    Public Property LstComboProductoStk As List(Of producto_stk)
        Get
            If _lstComboProductoStk Is Nothing Then
                ' Stock rows for this combo are requested by passing producto_id into the
                ' parameter list; unlike the other lazy loads, there is no producto_id check
                ' before the query.
                _lstComboProductoStk = producto_stk.FillListByParameters(False, "", "", "", "", "", 0, 0, 0, True, 0, "", False, False, Nothing, "", producto_id, 0, Nothing, False, Nothing, False, Nothing, Date.MinValue, Date.MinValue, False, 0, False, 0D, Nothing, Nothing)
            End If
            Return _lstComboProductoStk
        End Get
        Set(ByVal value As List(Of producto_stk))
            _lstComboProductoStk = value
        End Set
    End Property
    Private _lstComboProductoExistencia As List(Of npProductoExistencia)

    Public Property lstComboProductoExistencia As List(Of npProductoExistencia)
        Get
            ' Built once: one entry per stock row carrying its cantidad, followed by one entry per
            ' producto_cantidad row of the same producto_id.
            If _lstComboProductoExistencia Is Nothing Then
                _lstComboProductoExistencia = New List(Of npProductoExistencia)

                Dim lstProductoCantidad As List(Of producto_cantidad)
                For Each it As producto_stk In LstComboProductoStk
                    _lstComboProductoExistencia.Add(New npProductoExistencia(it, it.cantidad))
                Next
                lstProductoCantidad = producto_cantidad.FillListByProducto(producto_id, ClsVariablesSesion.Instancia.getConn())
                For Each it As producto_cantidad In lstProductoCantidad
                    _lstComboProductoExistencia.Add(New npProductoExistencia(it))
                Next
            End If
            Return _lstComboProductoExistencia
        End Get
        Set(ByVal value As List(Of npProductoExistencia))
            _lstComboProductoExistencia = value
        End Set
    End Property

    ' para manio de tablas ########################################################
    Private Shared ReadOnly Property tabla As String
        Get
            ' Table name that every dbTABLAS call below uses to find columns, alias and mapping.
            Return "combo"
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
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    Public Sub New()
        ' Lets dbTABLAS set up the new instance's fields for the "combo" table.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of combo)
        Using cmd As New MySqlCommand
            ' genera la lista para el datagrid ========================================
            Dim Lista As New List(Of combo)
            With cmd
                ' The prefijo after the table name acts as the table alias; the WHERE clauses
                ' elsewhere qualify combo columns with "c." and depend on it.
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                .Connection = _Conexion
                Dim ad As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using ' --------------------------------------------------------------
    End Function
    ' maneja el objeto DT ========== metodos basicos ==============================
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of combo))
        ' Rows are appended to the caller's list, which is not cleared; an empty table leaves it
        ' as it was.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O = New combo
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As combo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    Public Sub FillByCombo(productoId As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            With comm
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                ' Parameterized filter on the combo key.
                .CommandText &= " WHERE c.producto_id=" & "?productoId " & vbNewLine
                .Connection = _Conexion
                .Parameters.AddWithValue("?productoId", productoId)
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Only the first row is used; when nothing matches, the current field values stay
                ' untouched.
                If dt.Rows.Count > 0 Then
                    Dim Row As DataRow = dt.Rows(0)
                    CargarFila(Row, Me)
                End If
            End With
        End Using
    End Sub
    Public Function Clone() As combo
        Clone = New combo
        ' dbTABLAS copies the table's column values into the new instance.
        dbTABLAS.Clone(Me, tabla, Clone)
    End Function
    ' guarda ============ actualiza ============ inserta ============ elimina ==========
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Returns the current producto_id, not a result from dbTABLAS.
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return producto_id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return producto_id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    ' ===============================================================================
    Public ReadOnly Property nombre As String
        Get
            Return Producto.descripcion
        End Get
    End Property

    Public ReadOnly Property vPrecioComboReal As Decimal
        Get
            Dim Acumulador As Decimal = 0
            ' Passing Nothing lets each component work out its own stock; if any component has
            ' none, the price is 0.
            If (vHayStock(Nothing)) Then
                For Each cp As combo_producto In lstComboProducto
                    Acumulador += cp.vlstProdStock.First.precio
                Next
                Return Acumulador
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property vPrecioComboBonif As Decimal
        Get
            Dim Acumulador As Decimal = 0
            If (vHayStock(Nothing)) Then
                For Each cp As combo_producto In lstComboProducto
                    Acumulador += cp.vlstProdStock.First.precio
                Next
                ' For example, component prices 100 and 50 give 150; importe 20 gives 130, and
                ' porcentaje 10 subtracts Math.Round(0.1 * 150, 2) = 15, giving 135.
                If Me.tipo_descuento.ToLower = "importe" Then
                    Acumulador -= Math.Round(valor_descuento, 2)
                ElseIf Me.tipo_descuento.ToLower = "porcentaje" Then
                    Acumulador -= Math.Round(valor_descuento / 100 * Acumulador, 2)
                End If
                Return Acumulador
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first component whose vStock is 0, so later components keep their previous
    ''' vStock; an empty component list yields True.
    ''' </summary>
    Public ReadOnly Property vHayStock(lstps As List(Of producto_stk)) As Boolean
        Get
            For Each cp As combo_producto In lstComboProducto
                cp.Setear_vStock(lstps)
                If cp.vStock = 0 Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property vBaja As Boolean
        Get
            ' A baja equal to the Date default from dbCOLUMNS counts as not deregistered.
            If baja = dbCOLUMNS.getDefaultValue(baja.GetType) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property vPondTotal As Decimal
        Get
            If Me.lstComboProducto.Count > 0 Then
                ' Math.Round without digits rounds the sum to a whole number with banker's
                ' rounding, so 2.5 becomes 2 and 3.5 becomes 4.
                Return Math.Round(Me.lstComboProducto.Select(Function(cp) cp.ponderacion).Sum)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property v_Descripcion As String
        Get
            Return Producto.descripcion
        End Get
    End Property
    Public ReadOnly Property v_CodBar As String
        Get
            Return Producto.cod_bar
        End Get
    End Property
    Public ReadOnly Property v_PrecioVta As Decimal
        Get
            Return Producto.vPrecioVta
        End Get
    End Property
    Public ReadOnly Property v_CantidadTotalProductos As Integer
        Get
            ' Total units across components, e.g. quantities 2 and 3 give 5; 0 for an empty list.
            Return lstComboProducto.Sum(Function(cp) cp.cantidad)
        End Get
    End Property
    Public ReadOnly Property vComboProductoReferencia As combo_producto
        Get
            ' Returns the first component flagged vEsReferenciaAdic, or a new empty
            ' combo_producto, so the result is never Nothing.
            Return If(lstComboProducto.Find(Function(x) x.vEsReferenciaAdic), New combo_producto())
        End Get
    End Property
    Public Shared Function FillListByFiltros(activos As Boolean, Optional codigoONombre As String = "", Optional comboProdId As Integer = 0) As List(Of combo)
        Using comm As New MySqlCommand
            ' genera la lista para el datagrid ========================================
            Dim Lista As New List(Of combo)
            With comm
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                .CommandText += " JOIN producto p ON c.producto_id = p.id "
                ' Active means neither the product nor the combo has a baja; inactive means either
                ' one does. The optional filters below are appended with AND.
                If activos Then
                    .CommandText += " WHERE p.baja IS NULL AND c.baja IS NULL"
                Else
                    .CommandText += " WHERE (p.baja IS NOT NULL OR c.baja IS NOT NULL)"
                End If
                If comboProdId <> 0 Then
                    .CommandText += " AND c.producto_id = ?comboProdId "
                    .Parameters.AddWithValue("?comboProdId", comboProdId)
                End If
                ' Substring match on description or barcode, e.g. "cafe" becomes the pattern
                ' "%cafe%".
                If codigoONombre.Length <> 0 Then
                    .CommandText += " AND (p.descripcion LIKE  ?codigoONombre OR p.cod_bar LIKE ?codigoONombre) "
                    .Parameters.AddWithValue("?codigoONombre", "%" & codigoONombre & "%")
                End If
                ' Uses the session connection rather than a caller-supplied one.
                .Connection = ClsVariablesSesion.Instancia.getConn()
                Dim ad As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using ' --------------------------------------------------------------
    End Function

    Public Shared Function FillListByIds(ProductoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of combo)
        'genera la lista para el datagrid ========================================
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of combo)
            ' An empty ID list returns an empty list without running a query.
            If ProductoIDs.Any() Then
                With cmd
                    ' The integer IDs are inlined into the IN clause, e.g. {3, 7} becomes "IN
                    ' (3,7)".
                    Dim idList As String = String.Join(",", ProductoIDs)
                    .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                    .CommandText &= " WHERE producto_id" & " IN (" & idList & ")"
                    .Connection = _Conexion
                    Dim ad As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    ad.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With ' --------------------------------------------------------------
            End If
            Return Lista
        End Using
    End Function
End Class
