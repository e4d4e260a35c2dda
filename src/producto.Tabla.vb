' Maps rows of the producto table to producto objects and back, handing column lists, row loading,
' cloning and every write to dbTABLAS keyed by the table name. The shared FillList methods build a
' SELECT from CAMPOS and the prefijo alias, fill a DataTable and pass it to CargarLista, which
' makes one producto per row through CargarFila. Related records are loaded lazily: each getter
' creates an empty object or list on first read, queries only when the product id is positive, and
' keeps that result until the setter replaces it. Those lazy loads always use the session
' connection from ClsVariablesSesion, not a connection passed in by the caller.
' npProductoComponentes flattens one product into a grid row for a given price list.
Imports MySql.Data.MySqlClient
Partial Public Class producto
    ''' <summary>
    ''' Built with a reference back to this product when the instance is created, so it exists
    ''' before dbTABLAS.Nuevo runs in the constructor.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Private _v_CantidadSeleccionada As Decimal = 0
    Private _listaPrecioId As Integer = 0
    Private _v_Ingrear As Decimal = 0
    Private _es_producto_stk As Boolean
    Private _control_lote As Boolean
    Private _dias_aviso_lote As Integer
    Private _baja As Date
    Private _EstadoFila As Char

    ''' <summary>
    ''' Both FillListByPadreProducto overloads add ISNULL(p.baja), so a child row whose baja column
    ''' holds a date is left out of lst_HijoProducto.
    ''' </summary>
    Public Property baja As Date
        Get
            Return _baja
        End Get
        Set(value As Date)
            _baja = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property es_producto_stk As Boolean
        Get
            Return _es_producto_stk
        End Get
        Set(value As Boolean)
            _es_producto_stk = value
        End Set
    End Property
    Public Property control_lote As Boolean
        Get
            Return _control_lote
        End Get
        Set(value As Boolean)
            _control_lote = value
        End Set
    End Property
    Public Property dias_aviso_lote As Integer
        Get
            Return _dias_aviso_lote
        End Get
        Set(value As Integer)
            _dias_aviso_lote = value
        End Set
    End Property


    Private _MarKa As marca
    ''' <summary>
    ''' Resolved from the in-memory ClsEnumerados.Instancia.lstMarca list rather than by a query, so
    ''' the returned marca is the same instance the shared list holds.
    ''' </summary>
    Public Property MarKa As marca
        Get
            ' The first read caches its result, including an empty marca when nothing matches.
            ' Changing marca_id afterwards does not refresh it unless the setter is given Nothing
            ' first.
            If _MarKa Is Nothing Then
                _MarKa = New marca
                ' With marca_id 0 or negative, no lookup is done and a blank marca is returned.
                ' For example, marca_id 5 with a list entry of id 5 returns that entry.
                If marca_id > 0 Then
                    Dim lstmarca = From m In ClsEnumerados.Instancia.lstMarca Where m.id = marca_id
                    ' Count runs the deferred query once and First runs it again. A missing id
                    ' leaves the blank marca in place instead of throwing.
                    If lstmarca.Count <> 0 Then
                        _MarKa = lstmarca.First
                    End If
                End If
            End If
            Return _MarKa
        End Get
        Set(value As marca)
            _MarKa = value
        End Set
    End Property
    Private _Rubro As rubro
    ''' <summary>
    ''' Same lazy lookup as MarKa, but against ClsEnumerados.Instancia.lst_Rubro and keyed by
    ''' rubro_id.
    ''' </summary>
    Public Property Rubro As rubro
        Get
            If _Rubro Is Nothing Then
                _Rubro = New rubro
                If rubro_id > 0 Then
                    Dim lstRubro = From r As rubro In ClsEnumerados.Instancia.lst_Rubro
                                   Where r.id = Me.rubro_id
                    If lstRubro.Count > 0 Then
                        _Rubro = lstRubro.First
                    End If
                End If
            End If
            Return _Rubro
        End Get
        Set(value As rubro)
            _Rubro = value
        End Set
    End Property


    Private _Receta As receta
    ''' <summary>
    ''' Unlike MarKa and Rubro, this getter goes to the database through receta.FillByreceta. It
    ''' reads the _id backing field directly, and a new product with id 0 gets an empty receta.
    ''' </summary>
    Public Property Receta As receta
        Get
            If _Receta Is Nothing Then
                _Receta = New receta
                If _id > 0 Then
                    _Receta.FillByreceta(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Receta
        End Get
        Set(value As receta)
            _Receta = value
        End Set
    End Property

    Private _PadreProducto As producto
    ''' <summary>
    ''' Loads the parent row into a fresh producto via FillByproducto. When _padre_producto_id is 0,
    ''' the getter returns a blank producto, whose own id stays whatever dbTABLAS.Nuevo set.
    ''' </summary>
    Public Property PadreProducto As producto
        Get
            If _PadreProducto Is Nothing Then
                _PadreProducto = New producto
                If _padre_producto_id > 0 Then
                    ' The parent's own lazy properties are not touched here, so walking further up
                    ' the chain only queries when each level is read.
                    _PadreProducto.FillByproducto(_padre_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _PadreProducto
        End Get
        Set(value As producto)
            _PadreProducto = value
        End Set
    End Property

    Protected _Combo As combo
    ''' <summary>
    ''' The backing field is Protected, unlike most others here, so subclasses can preset or clear
    ''' it. The getter follows the same lazy pattern, keyed on the id property.
    ''' </summary>
    Public Property Combo As combo
        Get
            If _Combo Is Nothing Then
                _Combo = New combo
                If id > 0 Then
                    _Combo.FillByCombo(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Combo
        End Get
        Set(ByVal value As combo)
            _Combo = value
        End Set
    End Property

    Protected _lstComboProducto As List(Of combo_producto)
    ''' <summary>
    ''' The query result replaces the empty list made just above, so callers get whatever list
    ''' FillListByProducto returns rather than the placeholder.
    ''' </summary>
    Public Property lstComboProducto As List(Of combo_producto)
        Get
            If _lstComboProducto Is Nothing Then
                _lstComboProducto = New List(Of combo_producto)
                If id > 0 Then
                    _lstComboProducto = combo_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstComboProducto
        End Get
        Set(ByVal value As List(Of combo_producto))
            _lstComboProducto = value
        End Set
    End Property

    Private _lstProductoLote As List(Of producto_lote)
    ''' <summary>
    ''' Every list getter below follows the same rule: Nothing triggers a load, an id of 0 or less
    ''' yields an empty list, and assigning Nothing through the setter forces a reload on the next
    ''' read.
    ''' </summary>
    Public Property lstProductoLote As List(Of producto_lote)
        Get
            If _lstProductoLote Is Nothing Then
                _lstProductoLote = New List(Of producto_lote)
                If id > 0 Then
                    _lstProductoLote = producto_lote.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstProductoLote
        End Get
        Set(ByVal value As List(Of producto_lote))
            _lstProductoLote = value
        End Set
    End Property

    Private _lst_Foto As List(Of foto)
    ''' <summary>
    ''' Reading this list runs a query on first access; npProductoComponentes reads it for every row
    ''' it builds.
    ''' </summary>
    Public Property lst_Foto As List(Of foto)
        Get
            If _lst_Foto Is Nothing Then
                _lst_Foto = New List(Of foto)
                If id > 0 Then
                    _lst_Foto = foto.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Foto
        End Get
        Set(ByVal value As List(Of foto))
            _lst_Foto = value
        End Set
    End Property

    Private _lst_NotaPedidoLinea As List(Of nota_pedido_linea)
    Public Property lst_NotaPedidoLinea As List(Of nota_pedido_linea)
        Get
            If _lst_NotaPedidoLinea Is Nothing Then
                _lst_NotaPedidoLinea = New List(Of nota_pedido_linea)
                If id > 0 Then
                    _lst_NotaPedidoLinea = nota_pedido_linea.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_NotaPedidoLinea
        End Get
        Set(ByVal value As List(Of nota_pedido_linea))
            _lst_NotaPedidoLinea = value
        End Set
    End Property

    Private _lst_PresupuestoLinea As List(Of presupuesto_linea)
    Public Property lst_PresupuestoLinea As List(Of presupuesto_linea)
        Get
            If _lst_PresupuestoLinea Is Nothing Then
                _lst_PresupuestoLinea = New List(Of presupuesto_linea)
                If id > 0 Then
                    _lst_PresupuestoLinea = presupuesto_linea.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_PresupuestoLinea
        End Get
        Set(ByVal value As List(Of presupuesto_linea))
            _lst_PresupuestoLinea = value
        End Set
    End Property

    Private _lst_Producto_stk As List(Of producto_stk)
    Public Property lst_Producto_stk As List(Of producto_stk)
        Get
            If _lst_Producto_stk Is Nothing Then
                _lst_Producto_stk = New List(Of producto_stk)
                If id > 0 Then
                    _lst_Producto_stk = producto_stk.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Producto_stk
        End Get
        Set(ByVal value As List(Of producto_stk))
            _lst_Producto_stk = value
        End Set
    End Property

    Protected _lst_PropiedadProducto As List(Of propiedad_producto)
    Public Property lst_PropiedadProducto As List(Of propiedad_producto)
        Get
            If _lst_PropiedadProducto Is Nothing Then
                _lst_PropiedadProducto = New List(Of propiedad_producto)
                If id > 0 Then
                    _lst_PropiedadProducto = propiedad_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_PropiedadProducto
        End Get
        Set(ByVal value As List(Of propiedad_producto))
            _lst_PropiedadProducto = value
        End Set
    End Property

    Private _lstFacturaPendiente As List(Of factura_pendiente)
    ''' <summary>
    ''' The extra argument "A" is passed as a fixed filter to factura_pendiente.FillListByProducto
    ''' for every product.
    ''' </summary>
    Public Property lstFacturaPendiente As List(Of factura_pendiente)
        Get
            If _lstFacturaPendiente Is Nothing Then
                _lstFacturaPendiente = New List(Of factura_pendiente)
                If id > 0 Then
                    _lstFacturaPendiente = factura_pendiente.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn, "A")
                End If
            End If
            Return _lstFacturaPendiente
        End Get
        Set(ByVal value As List(Of factura_pendiente))
            _lstFacturaPendiente = value
        End Set
    End Property


    Private _lstRecetaProducto As List(Of receta_producto)
    Public Property lstRecetaProducto As List(Of receta_producto)
        Get
            If _lstRecetaProducto Is Nothing Then
                _lstRecetaProducto = New List(Of receta_producto)
                If id > 0 Then
                    _lstRecetaProducto = receta_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstRecetaProducto
        End Get
        Set(ByVal value As List(Of receta_producto))
            _lstRecetaProducto = value
        End Set
    End Property

    Private _lst_Producto_cantidad As List(Of producto_cantidad)
    Public Property lst_Producto_cantidad As List(Of producto_cantidad)
        Get
            If _lst_Producto_cantidad Is Nothing Then
                _lst_Producto_cantidad = New List(Of producto_cantidad)
                If id > 0 Then
                    _lst_Producto_cantidad = producto_cantidad.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Producto_cantidad
        End Get
        Set(ByVal value As List(Of producto_cantidad))
            _lst_Producto_cantidad = value
        End Set
    End Property

    Private _lst_Movimiento_cantidad As List(Of movimiento_cantidad)
    Public Property lst_Movimiento_cantidad As List(Of movimiento_cantidad)
        Get
            If _lst_Movimiento_cantidad Is Nothing Then
                _lst_Movimiento_cantidad = New List(Of movimiento_cantidad)
                If id > 0 Then
                    _lst_Movimiento_cantidad = movimiento_cantidad.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Movimiento_cantidad
        End Get
        Set(ByVal value As List(Of movimiento_cantidad))
            _lst_Movimiento_cantidad = value
        End Set
    End Property

    Private _lst_Comision_Producto As List(Of comision_producto)
    Public Property lst_Comision_Producto As List(Of comision_producto)
        Get
            If _lst_Comision_Producto Is Nothing Then
                _lst_Comision_Producto = New List(Of comision_producto)
                If id > 0 Then
                    _lst_Comision_Producto = comision_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Comision_Producto
        End Get
        Set(ByVal value As List(Of comision_producto))
            _lst_Comision_Producto = value
        End Set
    End Property

    Private _lst_HijoProducto As List(Of producto)
    ''' <summary>
    ''' Filled by this class's own FillListByPadreProducto, so it holds only child products whose
    ''' parent is this id and whose baja is NULL.
    ''' </summary>
    Public Property lst_HijoProducto As List(Of producto)
        Get
            If _lst_HijoProducto Is Nothing Then
                _lst_HijoProducto = New List(Of producto)
                If id > 0 Then
                    _lst_HijoProducto = FillListByPadreProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_HijoProducto
        End Get
        Set(ByVal value As List(Of producto))
            _lst_HijoProducto = value
        End Set
    End Property

    Private _lstProductoSucursal As List(Of producto_sucursal)
    Public Property lstProductoSucursal As List(Of producto_sucursal)
        Get
            If _lstProductoSucursal Is Nothing Then
                _lstProductoSucursal = New List(Of producto_sucursal)
                If id > 0 Then
                    _lstProductoSucursal = producto_sucursal.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstProductoSucursal
        End Get
        Set(ByVal value As List(Of producto_sucursal))
            _lstProductoSucursal = value
        End Set
    End Property

    Private _lstProductoModelo As List(Of producto_modelo)
    ''' <summary>
    ''' producto_modelo.FillListByProducto takes only the id here, with no connection argument,
    ''' unlike the other list loaders.
    ''' </summary>
    Public Property lstProductoModelo As List(Of producto_modelo)
        Get
            If _lstProductoModelo Is Nothing Then
                _lstProductoModelo = New List(Of producto_modelo)
                If id > 0 Then
                    _lstProductoModelo = producto_modelo.FillListByProducto(id)
                End If
            End If
            Return _lstProductoModelo
        End Get
        Set(ByVal value As List(Of producto_modelo))
            _lstProductoModelo = value
        End Set
    End Property
    Private _lstGrupo As List(Of producto_grupo_linea)
    ''' <summary>
    ''' The public name differs from its backing field _lstGrupo. The loader takes the connection
    ''' first, then the id, then False as a fixed third argument.
    ''' </summary>
    Public Property lstGrupoActivo As List(Of producto_grupo_linea)
        Get
            If _lstGrupo Is Nothing Then
                _lstGrupo = New List(Of producto_grupo_linea)
                If id > 0 Then
                    _lstGrupo = producto_grupo_linea.FillListByProductoID(ClsVariablesSesion.Instancia.getConn, id, False)

                End If
            End If
            Return _lstGrupo
        End Get
        Set(ByVal value As List(Of producto_grupo_linea))
            _lstGrupo = value
        End Set
    End Property

    ' Propiedades de la Tabla
    Private Shared ReadOnly Property tabla As String
        Get
            ' The key for every dbTABLAS call in this class; column metadata, alias and select
            ' list are all looked up by this name.
            Return "producto"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' The WHERE clauses in this class write columns as p.column, so they only work when
            ' this alias resolves to p.
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            ' Forwards the optional primary-key and auto-increment filters unchanged to dbTABLAS,
            ' with True as a fixed final argument.
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' The select list placed between SELECT and FROM in every query below.
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Every instance goes through this initialisation for the producto table before any column
        ' is loaded. That includes the blank placeholders made by the lazy getters and each row
        ' built in CargarLista.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of producto)
            With Com
                ' No WHERE clause, so rows with a baja date are returned as well.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByRubro(ByVal rubro_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of producto)
            With Com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The id is bound as a parameter. Rows are not filtered on baja here, unlike
                ' FillListByPadreProducto.
                .CommandText &= "WHERE p.rubro_id = ?rubro_id"
                .Parameters.AddWithValue("?rubro_id", rubro_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Used by lst_HijoProducto. It returns the direct children of one parent, skipping any with a
    ''' baja date.
    ''' </summary>
    Public Shared Function FillListByPadreProducto(ByVal padre_producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of producto)
            With Com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE p.padre_producto_id = ?padre_producto_id "
                .CommandText &= " AND ISNULL(p.baja) " & vbCrLf
                .Parameters.AddWithValue("?padre_producto_id", padre_producto_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByPadreProducto(ByVal lstPadreProdId As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of producto)
        ' Returning early avoids building "IN ()", which is not valid SQL. An empty input list
        ' gives an empty result without touching the connection.
        If lstPadreProdId.Count = 0 Then Return New List(Of producto)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of producto)
            With Com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                ' The ids are integers joined into the text instead of bound parameters. For
                ' example, {3, 7} becomes "WHERE p.padre_producto_id IN (3,7)".
                .CommandText &= String.Format("WHERE p.padre_producto_id IN ({0})", String.Join(",", lstPadreProdId))
                .CommandText &= " AND ISNULL(p.baja) " & vbCrLf

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Takes no connection argument and always queries through the session connection.
    ''' </summary>
    Public Shared Function FillListByMarca(ByVal marca_id As Integer) As List(Of producto)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of producto)
            With Com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' This filter names marca_id without the p. alias, unlike the other queries in the
                ' class.
                .CommandText &= " WHERE marca_id=?marca_id"
                .Parameters.AddWithValue("?marca_id", marca_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list the caller passes in without clearing it, so repeated calls on one list
    ''' accumulate rows.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New producto
                CargarFila(Fila, O)

                ' The optional cantProd column is only handled when the result set carries it. A
                ' value such as 12.5 is stored as 12.5D, while DBNull or blank text is stored as
                ' zero.
                If Fila.Table.Columns.Contains("cantProd") Then
                    If Not Fila.IsNull("cantProd") AndAlso Not String.IsNullOrWhiteSpace(Fila("cantProd").ToString) Then
                        O.setAdicional("cantProd", CDec(Fila("cantProd")))
                    Else
                        O.setAdicional("cantProd", Decimal.Zero)
                    End If

                End If
                Lista.Add(O)
            Next
        End If
    End Sub

    Protected Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto)
        ' All column-to-property copying is done by dbTABLAS using the table's column metadata.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads into this instance instead of returning a new one. When no row has that id, every
    ''' current value is left as it was.
    ''' </summary>
    Public Sub FillByproducto(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Com As New MySqlCommand
            With Com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE p.id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    Public Function Clone() As producto
        Dim O As New producto
        ' Builds a new producto through the normal constructor and lets dbTABLAS copy this
        ' instance's table values into it.
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Stores the id returned by dbTABLAS.Insert on this instance, then returns it, so callers
        ' can use either.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id is only overwritten when the returned value is positive. For example, a result of
        ' 0 keeps the existing id.
        Dim idInsertado As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If idInsertado > 0 Then
            Me.id = idInsertado
        End If
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' The result is whatever dbTABLAS.Delete reports; the lazily loaded related lists are not
        ' cleared here.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    Public Function UpdateTimeStampNow(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Sets the updated_at column through dbTABLAS, optionally inside the caller's transaction.
        Return dbTABLAS.UpdateTimeStampNow(Me, tabla, "updated_at", _Conexion, _tran)
    End Function

    Partial Public Class npProductoComponentes
        ''' <summary>
        ''' Every property is filled once in the constructor from the source product; none of them
        ''' recalculate when the product changes later.
        ''' </summary>
        Public Property id As Integer
        Public Property vProducto As producto
        Public Property vCodBar As String
        Public Property vCodBarProv As String
        Public Property vCodBarProveedores As String
        Public Property vDescripcion As String
        Public Property vGrupo As String
        Public Property vCodDesc As String
        Public Property detalles As String
        Public Property cant_fotos As Integer
        Public Property vStrProductoCalculo As String
        Public Property vCostoBruto As Decimal
        Public Property vPrecioVta As Decimal
        Public Property lista_precio_id As Integer

        ''' <summary>
        ''' A row of the product's price grid for the price list LP: its codes (with the code that
        ''' ProveedorCodigo gives it), its components of supplier intProveedorCodigoId, cost and price.
        ''' </summary>
        Public Sub New(ByVal prod As producto, ByVal LP As lista_precio, ByVal ProveedorCodigo As proveedor, ByVal intProveedorCodigoId As Integer, ByVal strTipoCalculo As String, ByVal mostrarListaPrecios As Boolean)
            id = prod.id
            vProducto = prod
            ' Only the id of LP is kept, and the same id is passed to the calculation, cost and
            ' price calls below.
            lista_precio_id = LP.id
            vCodBar = prod.cod_bar
            ' The per-supplier code depends on the ProveedorCodigo given to the constructor, so
            ' the same product can show different codes in different grids.
            vCodBarProv = prod.vCodBarProv(ProveedorCodigo)
            vCodBarProveedores = prod.vCodBarProveedores
            vDescripcion = prod.descripcion
            vGrupo = prod.StringRubro
            ' Concatenated as "code - description", for example "123 - Tornillo".
            vCodDesc = prod.cod_bar & " - " & prod.descripcion
            detalles = prod.detalles
            ' Reading lst_Foto triggers its lazy query on first access, so building rows for many
            ' products runs one photo query per product.
            cant_fotos = prod.lst_Foto.Count
            ' Combines the supplier id, calculation type, price-list id and the flag for showing
            ' price lists into one descriptive string produced by the product.
            vStrProductoCalculo = prod.vStrProductoCalculo(intProveedorCodigoId, strTipoCalculo, LP.id, mostrarListaPrecios)
            ' Only lstProductoCalculo entries whose empresa_id matches the session company are
            ' passed in, so calculations from other companies never affect this cost. The literal
            ' arguments are passed as fixed values.
            vCostoBruto = prod.ObtenerCostoBruto(prod.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id), False, intProveedorCodigoId, Date.MinValue, LP.id, 0)
            ' Uses the same company filter as the cost above, with the price list's id and fixed
            ' False and 0 arguments.
            vPrecioVta = prod.ObtenerPrecioVta(prod.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id), False, 0, LP.id)
        End Sub
    End Class

End Class
