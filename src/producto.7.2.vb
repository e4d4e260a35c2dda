' Extends the partial producto class with lazily loaded related data and the MySQL queries and
' writes for the product table. Each navigation property builds its value on first read. It
' creates an empty object or list, fills it from a lookup list or a query over the session
' connection only when the relevant id is above zero, and then returns that cached value until the
' setter replaces it. The shared FillList functions build a SELECT from the table metadata held by
' dbTABLAS, fill a DataTable and turn each row into a producto through CargarLista and CargarFila.
' Instance methods hand inserts, updates, deletes and timestamp writes to dbTABLAS together with
' the table name.
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports modFunciones
Imports modEntidadDB


Partial Public Class producto
    Public Property control_lote As Boolean
    Public Property dias_aviso_lote As Integer

    ''' <summary>
    ''' Resolves the brand from the in-memory ClsEnumerados list rather than the database. The
    ''' result is cached on first read. If marca_id is 0 or is not in the list, an empty marca is
    ''' kept. A later change to marca_id is not seen until the setter is given Nothing or a new
    ''' value.
    ''' </summary>
    Public Property MarKa As marca
        Get
            If _MarKa Is Nothing Then
                _MarKa = New marca()
                If marca_id > 0 Then
                    Dim d = ClsEnumerados.Instancia.lstMarca.Where(Function(m) m.id = marca_id)
                    ' With duplicate ids in the lookup list, the first match is used.
                    If d.Count <> 0 Then _MarKa = d.First
                End If
            End If
            Return _MarKa
        End Get
        Set(ByVal value As marca)
            _MarKa = value
        End Set
    End Property

    ''' <summary>
    ''' Same caching rule as MarKa, read from lst_Rubro. A rubro_id of 0 or below yields an empty
    ''' rubro without any lookup.
    ''' </summary>
    Public Property Rubro As rubro
        Get
            If _Rubro Is Nothing Then
                _Rubro = New rubro()
                If rubro_id > 0 Then
                    Dim d = ClsEnumerados.Instancia.lst_Rubro.Where(Function(r) r.id = rubro_id)
                    If d.Count > 0 Then _Rubro = d.First
                End If
            End If
            Return _Rubro
        End Get
        Set(ByVal value As rubro)
            _Rubro = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike MarKa and Rubro, this one queries the database, calling FillByreceta with this
    ''' product's own id. A product not yet inserted (id 0) gets an empty receta. That empty receta
    ''' stays cached after Insert assigns an id, unless the setter clears it.
    ''' </summary>
    Public Property Receta As receta
        Get
            If _Receta Is Nothing Then
                _Receta = New receta()
                If _id > 0 Then
                    _Receta.FillByreceta(_id, ClsVariablesSesion.Instancia.getconn)
                End If
            End If
            Return _Receta
        End Get
        Set(ByVal value As receta)
            _Receta = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the parent by calling FillByproducto on a fresh instance. The getter never returns
    ''' Nothing. When no row matches, or padre_producto_id is 0, the caller gets the freshly
    ''' constructed producto.
    ''' </summary>
    Public Property PadreProducto As producto
        Get
            If _PadreProducto Is Nothing Then
                _PadreProducto = New producto()
                If _padre_producto_id > 0 Then
                    _PadreProducto.FillByproducto(_padre_producto_id, ClsVariablesSesion.Instancia.getconn)
                End If
            End If
            Return _PadreProducto
        End Get
        Set(ByVal value As producto)
            _PadreProducto = value
        End Set
    End Property

    ''' <summary>
    ''' Keyed by this product's own id and filled through FillByCombo. The same empty-then-cached
    ''' rule applies when id is 0.
    ''' </summary>
    Public Property Combo As combo
        Get
            If _Combo Is Nothing Then
                _Combo = New combo()
                If Me.id > 0 Then
                    _Combo.FillByCombo(Me.id, ClsVariablesSesion.Instancia.getconn)
                End If
            End If
            Return _Combo
        End Get
        Set(ByVal value As combo)
            _Combo = value
        End Set
    End Property

    ''' <summary>
    ''' Every list getter below follows one pattern. It starts with an empty list, so the first read
    ''' never returns Nothing, and replaces it with the query result only when id &gt; 0. The empty
    ''' list of an unsaved product is cached too, so items added to it before saving stay in memory
    ''' and are not reloaded.
    ''' </summary>
    Public Property lstComboProducto() As List(Of combo_producto)
        Get
            If _lstComboProducto Is Nothing Then
                _lstComboProducto = New List(Of combo_producto)
                If id > 0 Then _lstComboProducto = combo_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lstComboProducto
        End Get
        Set(ByVal value As List(Of combo_producto))
            _lstComboProducto = value
        End Set
    End Property

    Public Property lstProductoLote() As List(Of producto_lote)
        Get
            If _lstProductoLote Is Nothing Then
                _lstProductoLote = New List(Of producto_lote)
                If id > 0 Then _lstProductoLote = producto_lote.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lstProductoLote
        End Get
        Set(ByVal value As List(Of producto_lote))
            _lstProductoLote = value
        End Set
    End Property


    Public Property lst_Foto() As List(Of foto)
        Get
            If _lst_Foto Is Nothing Then
                _lst_Foto = New List(Of foto)
                If id > 0 Then _lst_Foto = foto.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_Foto
        End Get
        Set(ByVal value As List(Of foto))
            _lst_Foto = value
        End Set
    End Property

    Public Property lst_NotaPedidoLinea() As List(Of nota_pedido_linea)
        Get
            If _lst_NotaPedidoLinea Is Nothing Then
                _lst_NotaPedidoLinea = New List(Of nota_pedido_linea)
                If id > 0 Then _lst_NotaPedidoLinea = nota_pedido_linea.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_NotaPedidoLinea
        End Get
        Set(ByVal value As List(Of nota_pedido_linea))
            _lst_NotaPedidoLinea = value
        End Set
    End Property

    Public Property lst_PresupuestoLinea() As List(Of presupuesto_linea)
        Get
            If _lst_PresupuestoLinea Is Nothing Then
                _lst_PresupuestoLinea = New List(Of presupuesto_linea)
                If id > 0 Then _lst_PresupuestoLinea = presupuesto_linea.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_PresupuestoLinea
        End Get
        Set(ByVal value As List(Of presupuesto_linea))
            _lst_PresupuestoLinea = value
        End Set
    End Property

    Public Property lst_Producto_stk() As List(Of producto_stk)
        Get
            If _lst_Producto_stk Is Nothing Then
                _lst_Producto_stk = New List(Of producto_stk)
                If id > 0 Then _lst_Producto_stk = producto_stk.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_Producto_stk
        End Get
        Set(ByVal value As List(Of producto_stk))
            _lst_Producto_stk = value
        End Set
    End Property

    Public Property lst_PropiedadProducto() As List(Of propiedad_producto)
        Get
            If _lst_PropiedadProducto Is Nothing Then
                _lst_PropiedadProducto = New List(Of propiedad_producto)
                If id > 0 Then _lst_PropiedadProducto = propiedad_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_PropiedadProducto
        End Get
        Set(ByVal value As List(Of propiedad_producto))
            _lst_PropiedadProducto = value
        End Set
    End Property

    Public Property lstFacturaPendiente() As List(Of factura_pendiente)
        Get
            If _lstFacturaPendiente Is Nothing Then
                _lstFacturaPendiente = New List(Of factura_pendiente)
                ' Passes the fixed argument "A" besides the product id and connection, so this
                ' list is narrower than a plain by-product load.
                If id > 0 Then _lstFacturaPendiente = factura_pendiente.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn, "A")
            End If
            Return _lstFacturaPendiente
        End Get
        Set(ByVal value As List(Of factura_pendiente))
            _lstFacturaPendiente = value
        End Set
    End Property

    Public Property lstRecetaProducto() As List(Of receta_producto)
        Get
            If _lstRecetaProducto Is Nothing Then
                _lstRecetaProducto = New List(Of receta_producto)
                If id > 0 Then _lstRecetaProducto = receta_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lstRecetaProducto
        End Get
        Set(ByVal value As List(Of receta_producto))
            _lstRecetaProducto = value
        End Set
    End Property

    Public Property lstProductoSucursal() As List(Of producto_sucursal)
        Get
            If _lstProductoSucursal Is Nothing Then
                _lstProductoSucursal = New List(Of producto_sucursal)
                If id > 0 Then _lstProductoSucursal = producto_sucursal.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lstProductoSucursal
        End Get
        Set(ByVal value As List(Of producto_sucursal))
            _lstProductoSucursal = value
        End Set
    End Property

    Public Property lst_Producto_cantidad() As List(Of producto_cantidad)
        Get
            If _lst_Producto_cantidad Is Nothing Then
                _lst_Producto_cantidad = New List(Of producto_cantidad)
                If id > 0 Then _lst_Producto_cantidad = producto_cantidad.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_Producto_cantidad
        End Get
        Set(ByVal value As List(Of producto_cantidad))
            _lst_Producto_cantidad = value
        End Set
    End Property

    Public Property lst_Movimiento_cantidad() As List(Of movimiento_cantidad)
        Get
            If _lst_Movimiento_cantidad Is Nothing Then
                _lst_Movimiento_cantidad = New List(Of movimiento_cantidad)
                If id > 0 Then _lst_Movimiento_cantidad = movimiento_cantidad.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_Movimiento_cantidad
        End Get
        Set(ByVal value As List(Of movimiento_cantidad))
            _lst_Movimiento_cantidad = value
        End Set
    End Property


    Public Property lst_Comision_Producto() As List(Of comision_producto)
        Get
            If _lst_Comision_Producto Is Nothing Then
                _lst_Comision_Producto = New List(Of comision_producto)
                If id > 0 Then _lst_Comision_Producto = comision_producto.FillListByProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_Comision_Producto
        End Get
        Set(ByVal value As List(Of comision_producto))
            _lst_Comision_Producto = value
        End Set
    End Property

    Public Property lst_HijoProducto() As List(Of producto)
        Get
            If _lst_HijoProducto Is Nothing Then
                _lst_HijoProducto = New List(Of producto)
                ' Children come from the single-id FillListByPadreProducto, so products whose baja
                ' column is set are left out of this list.
                If id > 0 Then _lst_HijoProducto = FillListByPadreProducto(id, ClsVariablesSesion.Instancia.getconn)
            End If
            Return _lst_HijoProducto
        End Get
        Set(ByVal value As List(Of producto))
            _lst_HijoProducto = value
        End Set
    End Property

    Public Property lstProductoModelo() As List(Of producto_modelo)
        Get
            If _lstProductoModelo Is Nothing Then
                _lstProductoModelo = New List(Of producto_modelo)
                ' FillListByProducto is called here with only the id and no connection argument,
                ' unlike the sibling lists.
                If id > 0 Then _lstProductoModelo = producto_modelo.FillListByProducto(id)
            End If
            Return _lstProductoModelo
        End Get
        Set(ByVal value As List(Of producto_modelo))
            _lstProductoModelo = value
        End Set
    End Property


    ''' <summary>
    ''' Backed by _lstGrupo. FillListByProductoID takes the connection first and the id second, and
    ''' is given False as its third argument.
    ''' </summary>
    Public Property lstGrupoActivo() As List(Of producto_grupo_linea)
        Get
            If _lstGrupo Is Nothing Then
                _lstGrupo = New List(Of producto_grupo_linea)
                If id > 0 Then _lstGrupo = producto_grupo_linea.FillListByProductoID(ClsVariablesSesion.Instancia.getconn, id, False)
            End If
            Return _lstGrupo
        End Get
        Set(ByVal value As List(Of producto_grupo_linea))
            _lstGrupo = value
        End Set
    End Property

    ''' <summary>
    ''' Table name on which every metadata lookup and every dbTABLAS call in this class is keyed.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto"
        End Get
    End Property

    ''' <summary>
    ''' Alias placed after the table name in each FROM clause. The WHERE clauses that qualify
    ''' columns with p. depend on this resolving to that alias.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.get_Prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property


    ''' <summary>
    ''' Either filter left as Nothing is passed unchanged to get_misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    ''' <summary>
    ''' Column list placed after SELECT in every query in this file.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' CargarLista creates each row's object through this constructor, so dbTABLAS.Nuevo runs once
    ''' per loaded producto before CargarFila is applied to it.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Loads every row of the table with no filter, including rows whose baja is set. The whole
    ''' DataTable is filled before conversion, so all rows are held in memory at once.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto)
        Using dbComand = New MySqlCommand()
            Dim oLista = New List(Of producto)
            With dbComand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Adapatador = New MySqlDataAdapter(dbComand)
                Dim Dt = New DataTable
                Adapatador.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' No baja filter is applied here, so every product of the rubro is returned.
    ''' </summary>
    Public Shared Function FillListByRubro(rubro_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto)

        Using dbComand = New MySqlCommand()
            Dim oLista = New List(Of producto)
            With dbComand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE p.rubro_id = ?rubro_id"
                .Parameters.AddWithValue("?rubro_id", rubro_id)
                .Connection = _Conexion
                Dim Adapatador = New MySqlDataAdapter(dbComand)
                Dim Dt = New DataTable
                Adapatador.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' Only children with a NULL baja are returned. For example, parent id 5 with three children,
    ''' one of them with baja set, yields two products.
    ''' </summary>
    Public Shared Function FillListByPadreProducto(padre_producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto)

        Using dbComand = New MySqlCommand()
            Dim oLista = New List(Of producto)
            With dbComand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE p.padre_producto_id = ?padre_producto_id "
                .CommandText &= " AND ISNULL(p.baja) " & vbCrLf
                .Parameters.AddWithValue("?padre_producto_id", padre_producto_id)
                .Connection = _Conexion
                Dim Adapatador = New MySqlDataAdapter(dbComand)
                Dim Dt = New DataTable
                Adapatador.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' The ids are joined into the SQL text, not bound as parameters. For example, {3, 7} gives IN
    ''' (3,7). An empty list gives an empty list.
    ''' </summary>
    Public Shared Function FillListByPadreProducto(lstPadreProdId As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of producto)
        ' Returning early also avoids building IN (), which MySQL rejects as a syntax error.
        If lstPadreProdId.Count = 0 Then Return New List(Of producto)

        Using dbComand = New MySqlCommand()
            Dim oLista = New List(Of producto)
            With dbComand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= String.Format("WHERE p.padre_producto_id IN ({0})", String.Join(",", lstPadreProdId))
                .CommandText &= " AND ISNULL(p.baja) " & vbCrLf
                .Connection = _Conexion
                Dim Adapatador = New MySqlDataAdapter(dbComand)
                Dim Dt = New DataTable
                Adapatador.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' Takes no connection parameter and uses the session connection directly. Its marca_id column
    ''' is left unqualified in the WHERE clause.
    ''' </summary>
    Public Shared Function FillListByMarca(marca_id As Integer) As List(Of producto)
        Using dbComand = New MySqlCommand()
            Dim oLista = New List(Of producto)
            With dbComand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE marca_id=?marca_id"
                .Parameters.AddWithValue("?marca_id", marca_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Adapatador = New MySqlDataAdapter(dbComand)
                Dim Dt = New DataTable
                Adapatador.Fill(Dt)
                CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given instead of replacing it, so a list passed in with items
    ''' keeps them. An empty DataTable leaves the list unchanged.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto))
        If Dt.Rows.Count > 0 Then
            For Each oFila As DataRow In Dt.Rows
                Dim O = New producto
                CargarFila(oFila, O)
                'CargaCantidad Agragdo 06/10/2023
                If oFila.Table.Columns.Contains("cantProd") Then
                    If Not oFila.IsNull("cantProd") AndAlso Not String.IsNullOrWhiteSpace(oFila.Item("cantProd")) Then
                        O.setAdicional("cantProd", CDec(oFila.Item("cantProd")))
                    Else
                        O.setAdicional("cantProd", 0D)
                    End If
                End If

                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one DataRow into O through dbTABLAS, using the producto table metadata.
    ''' </summary>
    Protected Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads one row by primary key into this same instance. If no row matches, the fields stay as
    ''' they were and no error is raised, which is how PadreProducto ends up with an empty parent.
    ''' </summary>
    Public Sub FillByproducto(Id As Integer, ByRef _Conexion As MySqlConnection)

        Using dbComand = New MySqlCommand()
            With dbComand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE p.id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Adapatador = New MySqlDataAdapter(dbComand)
                Dim Dt = New DataTable
                Adapatador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim oFila = Dt.Rows(0)
                    CargarFila(oFila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds a new producto through the constructor and lets dbTABLAS.Clone copy this instance's
    ''' table data into it.
    ''' </summary>
    Public Function Clone() As producto
        Dim Copia As New producto
        dbTABLAS.Clone(Me, tabla, Copia)
        Return Copia
    End Function

    ''' <summary>
    ''' Stores the value returned by dbTABLAS.Insert as id, so lazy getters read for the first time
    ''' after this call query by the new id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' The id is overwritten only for a positive result. For example, a result of 0 on a product
    ''' with id 42 leaves id at 42 and returns 42.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Resultado = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Resultado > 0 Then Me.id = Resultado
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Names the updated_at column explicitly in the call to dbTABLAS.UpdateTimeStampNow.
    ''' </summary>
    Public Function UpdateTimeStampNow(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.UpdateTimeStampNow(Me, tabla, "updated_at", _Conexion, _tran)
    End Function

    Partial Public Class npProductoComponentes
        ''' <summary>
        ''' Plain data holder with no behaviour. Nothing in this file fills its fields.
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
    End Class
End Class
