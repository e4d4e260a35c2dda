' Maps rows of the orden_produccion_linea table to objects and back, using MySQL commands over a
' connection the caller passes in. The shared FillList methods select the columns in CAMPOS into a
' DataTable, and CargarLista and CargarFila turn each row into an object. Insert, Update,
' InsertUpdate and Delete write the current field values, either in a transaction of their own or
' inside one the caller supplies. The related order, product, user, recipe and calendar objects
' are loaded on first access from the session connection and then cached. The v-prefixed
' properties derive display text and quantities from those related objects, and several of them
' treat zero as "not set".
Imports MySql.Data.MySqlClient

Public Class orden_produccion_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _orden_produccion_id As Integer
    Public Property orden_produccion_id() As Integer
        Get
            Return _orden_produccion_id
        End Get
        Set(ByVal value As Integer)
            _orden_produccion_id = value
        End Set
    End Property
    Private _cantidad_solicitada As Decimal
    Public Property cantidad_solicitada() As Decimal
        Get
            Return _cantidad_solicitada
        End Get
        Set(ByVal value As Decimal)
            _cantidad_solicitada = value
        End Set
    End Property
    Private _cantidad_producida As Decimal
    Public Property cantidad_producida() As Decimal
        Get
            Return _cantidad_producida
        End Get
        Set(ByVal value As Decimal)
            _cantidad_producida = value
        End Set
    End Property
    Private _producto_id As Integer
    Public Property producto_id() As Integer
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Integer)
            _producto_id = value
        End Set
    End Property
    ''' <summary>
    ''' Zero means no responsible user: the write methods send it as NULL, and CargarFila reads NULL
    ''' back as zero.
    ''' </summary>
    Private _responsable_id As Integer
    Public Property responsable_id() As Integer
        Get
            Return _responsable_id
        End Get
        Set(ByVal value As Integer)
            _responsable_id = value
        End Set
    End Property

    ''' <summary>
    ''' No SQL in this class reads or writes this value. The constructor leaves it at the default
    ''' Char, and only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _Orden_produccion As orden_produccion
    Public Property Orden_produccion() As orden_produccion
        Get
            ' The cached object is created even when the key is zero or no row is found, so this
            ' getter never returns Nothing. Changing orden_produccion_id later does not reload the
            ' cache unless the setter is first given Nothing.
            If _Orden_produccion Is Nothing Then
                _Orden_produccion = New orden_produccion()
                If _orden_produccion_id > 0 Then _Orden_produccion.FillByorden_produccion(_orden_produccion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_produccion
        End Get
        Set(ByVal value As orden_produccion)
            _Orden_produccion = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto() As producto
        Get
            ' Uses the same lazy, cached pattern keyed by producto_id. Every v property that reads
            ' Me.Producto may trigger this database load on its first call.
            If _Producto Is Nothing Then
                _Producto = New producto()
                If _producto_id > 0 Then _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property
    Private _Responsable As usuario
    Public Property Responsable() As usuario
        Get
            ' Uses the same lazy pattern keyed by responsable_id. A zero key leaves an empty
            ' usuario, which vResponsableAyN then reads.
            If _Responsable Is Nothing Then
                _Responsable = New usuario()
                If _responsable_id > 0 Then _Responsable.FillByUsuario(_responsable_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Responsable
        End Get
        Set(ByVal value As usuario)
            _Responsable = value
        End Set
    End Property

    Private _lstContratoCalendarioProducto As List(Of contrato_calendario_producto)
    Public Property lstContratoCalendarioProducto() As List(Of contrato_calendario_producto)
        Get
            If _lstContratoCalendarioProducto Is Nothing Then
                _lstContratoCalendarioProducto = New List(Of contrato_calendario_producto)()
                ' The key is this line's own id, so a line not yet inserted (id 0) gets an empty
                ' list. When id is positive, the freshly created list is replaced by the one the
                ' query returns.
                If id > 0 Then _lstContratoCalendarioProducto = contrato_calendario_producto.FillListByOrden_produccion_linea(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstContratoCalendarioProducto
        End Get
        Set(ByVal value As List(Of contrato_calendario_producto))
            _lstContratoCalendarioProducto = value
        End Set
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Every column is prefixed with the alias o, so every SELECT that uses CAMPOS must
            ' alias the table as o. CargarFila reads the columns by their unprefixed names, so a
            ' new column must be added both here and there.
            Return "o.id,o.orden_produccion_id,o.cantidad_solicitada,o.cantidad_producida,o.producto_id,o.responsable_id"
        End Get
    End Property
    ''' <summary>
    ''' Constructor, setea valores por defautl
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' EstadoFila and the aux quantities are not set here, so they keep their type defaults.
        Me.id = 0
        Me.orden_produccion_id = 0
        Me.cantidad_solicitada = 0.0
        Me.cantidad_producida = 0.0
        Me.producto_id = 0
        Me.responsable_id = 0
    End Sub
    ''' <summary>
    ''' Crea un nuevo objeto OrdenProduccionLinea cargado con todos los valores de la fila
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As orden_produccion_linea
        ' Only the scalar column values and EstadoFila are copied. The cached related objects and
        ' the aux fields are left out, so the clone reloads related data on demand and its aux
        ' properties fall back to their computed defaults.
        Dim ol As New orden_produccion_linea()
        ol.id = id
        ol.orden_produccion_id = orden_produccion_id
        ol.cantidad_solicitada = cantidad_solicitada
        ol.cantidad_producida = cantidad_producida
        ol.producto_id = producto_id
        ol.responsable_id = responsable_id

        ol.EstadoFila = EstadoFila
        Return ol
    End Function
    ''' <summary>
    ''' Devuelve una List(Of OrdenProduccionLinea) cargada segun los cargadores recibidos por parámetro
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_produccion_linea)()
            ' There is no WHERE clause, so every row of the table is returned.
            cmd.CommandText = String.Concat("SELECT ", CAMPOS, " FROM orden_produccion_linea o")
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Devuelve una List(Of OrdenProduccionLinea) cargada segun los cargadores recibidos por parámetro
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillListByOrdenProduccion(ByVal orden_produccion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_produccion_linea)()
            ' The vbCrLf keeps the appended WHERE clause separated from the table alias.
            cmd.CommandText = String.Concat("SELECT ", CAMPOS, " FROM orden_produccion_linea o" & vbCrLf)
            cmd.CommandText &= "WHERE orden_produccion_id = ?orden_produccion_id"
            ' The value is bound as a parameter. This method has no special case for zero, so a
            ' zero id simply matches rows stored with that value.
            cmd.Parameters.AddWithValue("?orden_produccion_id", orden_produccion_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Devuelve una List(Of OrdenProduccionLinea) cargada segun los cargadores recibidos por parámetro
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_produccion_linea)()
            cmd.CommandText = String.Concat("SELECT ", CAMPOS, " FROM orden_produccion_linea o" & vbCrLf)
            cmd.CommandText &= "WHERE producto_id = ?producto_id"
            cmd.Parameters.AddWithValue("?producto_id", producto_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Devuelve una List(Of OrdenProduccionLinea) cargada segun los cargadores recibidos por parámetro
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillListByResponsable(ByVal responsable_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_produccion_linea)()
            cmd.CommandText = String.Concat("SELECT ", CAMPOS, " FROM orden_produccion_linea o" & vbCrLf)
            cmd.CommandText &= "WHERE responsable_id = ?responsable_id"
            cmd.Parameters.AddWithValue("?responsable_id", responsable_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Dado un DataTable carga una Lista de Objetitos ProndcuccionOrdenLinea
    ''' </summary>
    ''' <param name="Dt"></param>
    ''' <param name="Lista"></param>
    ''' <remarks></remarks>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_produccion_linea))
        ' The rows are added in the order the server returned them. An empty table leaves the list
        ' as it was, so callers always get a list back and never Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim L As New orden_produccion_linea()
                CargarFila(Fila, L)
                Lista.Add(L)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Dada una fila de la tabla carga el objeto OrdenProduccionLinea
    ''' </summary>
    ''' <param name="Fila"></param>
    ''' <param name="O"></param>
    ''' <remarks></remarks>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_produccion_linea)
        ' Each NULL column becomes zero. This mirrors the write methods, which store a zero
        ' cantidad_producida or responsable_id as NULL, so a value of zero survives a save and
        ' reload.
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Fila("orden_produccion_id") IsNot DBNull.Value Then O.orden_produccion_id = CInt(Fila("orden_produccion_id")) Else O.orden_produccion_id = 0
        If Fila("cantidad_solicitada") IsNot DBNull.Value Then O.cantidad_solicitada = CDec(Fila("cantidad_solicitada")) Else O.cantidad_solicitada = 0.0
        If Fila("cantidad_producida") IsNot DBNull.Value Then O.cantidad_producida = CDec(Fila("cantidad_producida")) Else O.cantidad_producida = 0.0
        If Fila("producto_id") IsNot DBNull.Value Then O.producto_id = CInt(Fila("producto_id")) Else O.producto_id = 0
        If Fila("responsable_id") IsNot DBNull.Value Then O.responsable_id = CInt(Fila("responsable_id")) Else O.responsable_id = 0
    End Sub


    ''' <summary>
    ''' Busca en la tabla por el id para cargar el objeto
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <remarks></remarks>
    Public Sub FillByorden_produccion_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            ' Only the first row is used. The id is expected to identify at most one line.
            cmd.CommandText = String.Concat("SELECT ", CAMPOS, " FROM orden_produccion_linea o WHERE id=?id")
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            ' When no row matches, the object keeps whatever values it already had, so the caller
            ' cannot tell from the object alone whether the load succeeded.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub


    ''' <summary>
    ''' Crea un nuevo OrdendeProduccionLinea y lo guarda en la base. el id lo guarda en el objeto y tambien devuelve el valor
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()
            Dim Tran As MySqlTransaction
            ' The connection is opened if it is closed and is left open afterwards. Closing it is
            ' the caller's job.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' A transaction is started only when none is passed in. With a caller's transaction,
            ' this method neither commits nor rolls back, leaving both to the caller.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO orden_produccion_linea (orden_produccion_id,cantidad_solicitada,cantidad_producida,producto_id,responsable_id) VALUES (?orden_produccion_id,?cantidad_solicitada,?cantidad_producida,?producto_id,?responsable_id)"

                ' The foreign keys are sent as unsigned integers, while responsable_id below is
                ' sent as a signed integer.
                param = cmd.Parameters.Add("?orden_produccion_id", MySqlDbType.UInt32, 10)
                param.Value = orden_produccion_id
                param = cmd.Parameters.Add("?cantidad_solicitada", MySqlDbType.Decimal, 16)
                param.Value = cantidad_solicitada
                param = cmd.Parameters.Add("?cantidad_producida", MySqlDbType.Decimal, 16)
                ' A produced quantity of zero is stored as NULL. For example, a new line with
                ' cantidad_producida 0 saves NULL, and CargarFila later reads it back as 0.
                If cantidad_producida = 0 Then param.Value = DBNull.Value Else param.Value = cantidad_producida
                param = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                param.Value = producto_id
                param = cmd.Parameters.Add("?responsable_id", MySqlDbType.Int32, 10)
                ' A zero responsable_id is stored as NULL rather than as a reference to user 0.
                If responsable_id = 0 Then param.Value = DBNull.Value Else param.Value = responsable_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' Only the message is kept. Callers receive a plain Exception, not the original
                ' MySqlException type.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit, and the generated key is stored in id so
            ' that later Update or Delete calls target the new row.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Recibe el objeto OrdenProduccionLinea y actualiza los datos en la base.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()
            Dim Tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' The row to change is chosen by id, so the object must have been loaded or
                ' inserted first.
                cmd.CommandText = "UPDATE orden_produccion_linea SET orden_produccion_id=?orden_produccion_id,cantidad_solicitada=?cantidad_solicitada,cantidad_producida=?cantidad_producida,producto_id=?producto_id,responsable_id=?responsable_id WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                param.Value = id
                param = cmd.Parameters.Add("?orden_produccion_id", MySqlDbType.UInt32, 10)
                param.Value = orden_produccion_id
                param = cmd.Parameters.Add("?cantidad_solicitada", MySqlDbType.Decimal, 16)
                param.Value = cantidad_solicitada
                param = cmd.Parameters.Add("?cantidad_producida", MySqlDbType.Decimal, 16)
                If cantidad_producida = 0 Then param.Value = DBNull.Value Else param.Value = cantidad_producida
                param = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                param.Value = producto_id
                param = cmd.Parameters.Add("?responsable_id", MySqlDbType.Int32, 10)
                If responsable_id = 0 Then param.Value = DBNull.Value Else param.Value = responsable_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever the statement runs without an exception, even if no row had
            ' the given id. Failures surface only as exceptions.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserta o actualiza el objeto ordendeProduccionLinea en la base segun el valor de la primary key
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()
            Dim Tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' The id is sent explicitly. If it collides with an existing key, the ON DUPLICATE
                ' KEY clause rewrites that row's other columns instead of failing.
                cmd.CommandText = "INSERT INTO orden_produccion_linea (id,orden_produccion_id,cantidad_solicitada,cantidad_producida,producto_id,responsable_id) VALUES (?id,?orden_produccion_id,?cantidad_solicitada,?cantidad_producida,?producto_id,?responsable_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE orden_produccion_id=?orden_produccion_id,cantidad_solicitada=?cantidad_solicitada,cantidad_producida=?cantidad_producida,producto_id=?producto_id,responsable_id=?responsable_id"

                param = cmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                param.Value = id
                param = cmd.Parameters.Add("?orden_produccion_id", MySqlDbType.UInt32, 10)
                param.Value = orden_produccion_id
                param = cmd.Parameters.Add("?cantidad_solicitada", MySqlDbType.Decimal, 16)
                param.Value = cantidad_solicitada
                param = cmd.Parameters.Add("?cantidad_producida", MySqlDbType.Decimal, 16)
                ' The same zero-to-NULL rules as Insert and Update apply here, so all three write
                ' paths store identical values.
                If cantidad_producida = 0 Then param.Value = DBNull.Value Else param.Value = cantidad_producida
                param = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                param.Value = producto_id
                param = cmd.Parameters.Add("?responsable_id", MySqlDbType.Int32, 10)
                If responsable_id = 0 Then param.Value = DBNull.Value Else param.Value = responsable_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the server reports a generated key. Otherwise the id
            ' already held is returned unchanged.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Borra un objeto OrdenProduccionLinea de la base de datos
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()
            Dim Tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM orden_produccion_linea WHERE id=?id"
                ' Deletes by this object's id alone. The in-memory object keeps its values and
                ' cached data after the row is gone.
                cmd.Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Like Update, this returns True even when no row matched the id.
            Return True
        End Using
    End Function

    Public ReadOnly Property vCodigoProd As String
        Get
            ' Reading this property loads Producto on first use, so binding it in a grid can cost
            ' one query per line.
            Return Me.Producto.cod_bar
        End Get
    End Property

    Private _vCantAux As Decimal
    Public Property vCantAux As Decimal
        Get
            ' Zero acts as the "not set" marker. With cantidad_solicitada 25 and nothing assigned,
            ' the getter returns 25, and assigning 0 also falls back to 25, so an explicit zero
            ' cannot be kept.
            If _vCantAux = 0 Then
                Return Me.cantidad_solicitada
            End If
            Return _vCantAux
        End Get
        Set(value As Decimal)
            _vCantAux = value
        End Set
    End Property

    Public ReadOnly Property vProductoDescripcion As String
        Get
            Return Me.Producto.descripcion
        End Get
    End Property

    Public ReadOnly Property vProductoDescripcionMagn As String
        Get
            ' IIf evaluates both branches, so vMagnitudAbreviada is read even when magnitud is
            ' empty. The result is the description alone, or the description followed by a space
            ' and the abbreviation in parentheses.
            Return Me.Producto.descripcion & IIf(Me.Producto.magnitud <> "", " (" + Me.Producto.vMagnitudAbreviada + ")", "")
        End Get
    End Property

    Public ReadOnly Property vStock() As Decimal
        Get
            Return Me.Producto.vSucursalStock
        End Get
    End Property

    Public ReadOnly Property vSugerido() As Decimal
        Get
            ' Suggests how much to produce to reach the product's minimum stock. For example,
            ' stockminimo 20 and stock 7.5 give 12.5, which Math.Round on a Decimal rounds to
            ' even, giving 12. At or above the minimum, the result is 0.
            If Me.vStock < Me.Producto.stockminimo Then
                Return Math.Round(Me.Producto.stockminimo - vStock, 0)
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property vDescripHarinaEnReceta() As String
        Get
            Dim harinas As String = ""
            ' Goes through Producto.Receta, not the receta property of this class, and checks for
            ' Nothing before counting.
            If Me.Producto.Receta.vlstRecetaProductoHarina IsNot Nothing AndAlso Me.Producto.Receta.vlstRecetaProductoHarina.Count > 0 Then
                For Each rh As receta_producto In Me.Producto.Receta.vlstRecetaProductoHarina
                    ' Each entry becomes "description (quantity)" followed by CRLF.
                    harinas &= rh.vProductoDescripcion & " (" & rh.cantidad & ")" & vbCrLf
                Next
                ' Removes the trailing CRLF left by the last entry. This is reached only when at
                ' least one entry was added, so the string is long enough. With no entries, the
                ' result is an empty string.
                harinas = harinas.Remove(harinas.Length - vbCrLf.Length)
            End If

            Return harinas
        End Get
    End Property

    Public ReadOnly Property vlstRecetaProductoHarina() As List(Of receta_producto)
        Get
            ' This calls Count without a Nothing check. An empty list is turned into Nothing, so
            ' callers must test for Nothing rather than for an empty list.
            If Me.Producto.Receta.vlstRecetaProductoHarina.Count > 0 Then
                Return Me.Producto.Receta.vlstRecetaProductoHarina
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property vResponsableAyN As String
        Get
            Return Me.Responsable.vAyN
        End Get
    End Property

    Private _receta As receta
    Public Property receta() As receta
        Get
            If _receta Is Nothing Then
                _receta = New receta()
                ' The recipe is loaded with producto_id as its key. It is cached separately from
                ' Producto.Receta, which the harina properties use.
                If producto_id > 0 Then _receta.FillByreceta(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _receta
        End Get
        Set(ByVal value As receta)
            _receta = value
        End Set
    End Property

    Public ReadOnly Property vRecetaProductoReferencia() As receta_producto
        Get
            Dim rpRef As New receta_producto
            ' Find returns the first entry whose vEsReferenciaAdic is true, or Nothing. The
            ' receta_producto created on the line above is always overwritten.
            rpRef = Me.receta.lstRecetaProducto.Find(Function(x) x.vEsReferenciaAdic)
            ' A match without a product does not count. In that case, or with no match at all, an
            ' empty receta_producto is returned, so this property never returns Nothing.
            If rpRef IsNot Nothing AndAlso rpRef.producto_id > 0 Then
                Return rpRef
            End If
            Return New receta_producto
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing to a Decimal gives 0, which the getter treats as "not set".
    ''' </summary>
    Private _vCantProdReferenciaAux As Decimal = Nothing
    Public Property vCantProdReferenciaAux As Decimal
        Get
            ' With nothing assigned, the value is derived from cantidad_solicitada. For example, 4
            ' requested units and a reference quantity of 2.5 give 10. As with vCantAux, an
            ' explicit zero cannot be kept.
            If _vCantProdReferenciaAux = 0 Then
                Return getCantProdReferencia(cantidad_solicitada)
            End If
            Return _vCantProdReferenciaAux
        End Get
        Set(value As Decimal)
            _vCantProdReferenciaAux = value
        End Set
    End Property

    Public ReadOnly Property vRecetaProductoReferenciaDescripcion As String
        Get
            Return Me.vRecetaProductoReferencia.Producto.descripcion
        End Get
    End Property

    Public ReadOnly Property vRecetaProductoReferenciaCantidad As Decimal
        Get
            ' This is 0 when the recipe has no valid reference entry, because the empty
            ' receta_producto is used instead.
            Return Me.vRecetaProductoReferencia.cantidad
        End Get
    End Property

    Public ReadOnly Property vCantPendiente As Decimal
        Get
            Dim cantp As Decimal = 0
            ' Subtracts vCantProducidaAux, not cantidad_producida. The aux value defaults to 0, so
            ' the pending quantity equals cantidad_solicitada until a caller sets it.
            cantp = cantidad_solicitada - Me.vCantProducidaAux
            ' Overproduction is clamped to zero. For example, 10 requested and 12 in the aux value
            ' give 0, not -2.
            If cantp < 0 Then cantp = 0
            Return cantp
        End Get
    End Property

    Public ReadOnly Property vCantSobrante As Decimal
        Get
            Dim cants As Decimal = 0
            ' This uses the stored cantidad_producida. A surplus comes out negative: 10 requested
            ' and 12 produced give -2. Otherwise the result is 0.
            If cantidad_producida <> 0 Then
                If cantidad_solicitada < cantidad_producida Then
                    cants = cantidad_solicitada - cantidad_producida
                End If
            End If
            Return cants
        End Get
    End Property

    Private _vCantProducidaAux As Decimal
    Public Property vCantProducidaAux() As Decimal
        Get
            Return _vCantProducidaAux
        End Get
        Set(ByVal value As Decimal)
            _vCantProducidaAux = value
        End Set
    End Property

    Public Shared Function FillListByOrdenProduccionIds(ByVal OrdenProduccionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_produccion_linea)()

            ' An empty list returns an empty result without a query, because IN () with nothing
            ' inside is not valid SQL.
            If OrdenProduccionIds.Count > 0 Then


                Dim ids As String = ""
                For Each ordenId As Integer In OrdenProduccionIds
                    ' The ids are joined into text such as "3,7," and the trailing comma is then
                    ' removed, giving "3,7" for the IN list.
                    ids &= ordenId & ","
                Next
                If ids.Length > 0 Then ids = ids.Remove(ids.Length - 1)
                cmd.CommandText = String.Concat("SELECT ", CAMPOS, " FROM orden_produccion_linea o" & vbCrLf)
                cmd.CommandText &= "WHERE o.orden_produccion_id IN (" & ids & ")  "
                cmd.Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End If
            Return Lista
        End Using
    End Function

    Public Function getCant(ByVal cantProdRefencia As Decimal) As Decimal
        ' A reference quantity of zero or less returns 0 instead of dividing by zero.
        If Me.vRecetaProductoReferenciaCantidad > 0 Then
            ' Converts a reference-product amount back into line units, the inverse of
            ' getCantProdReferencia. For example, 10 divided by a reference quantity of 2.5 gives
            ' 4.
            Return cantProdRefencia / Me.vRecetaProductoReferenciaCantidad
        End If
        Return 0
    End Function

    Public Function getCantProdReferencia(ByVal cantidad As Decimal) As Decimal
        ' Multiplies by the reference quantity per unit. For example, 4 units times 2.5 gives 10.
        ' It returns 0 when the recipe has no reference entry.
        Return cantidad * Me.vRecetaProductoReferenciaCantidad
    End Function


End Class
