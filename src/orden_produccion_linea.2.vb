' Maps one row of the orden_produccion_linea table to an object holding requested and produced
' quantities plus the ids of its order, product and responsible user, with parent objects loaded
' lazily. Shared Fill functions run a SELECT over the CAMPOS column list, load the rows into a
' DataTable and pass it through CargarLista and CargarFila, which build one instance per row and
' map DBNull to zero. Insert, Update, InsertUpdate and Delete write the instance back, either
' inside a transaction the caller passes in or inside one they begin and then commit or roll back
' themselves. The remaining read-only properties derive display text and planning quantities from
' the product and its recipe. Several of them query the database on first read through the session
' connection.
Imports modFunciones
Imports MySql.Data.MySqlClient


Public Class orden_produccion_linea
#Region "Atributos"
    ''' <summary>
    ''' Primary key. Zero means the row is not yet saved, and the lazy child loader checks for that
    ''' before querying.
    ''' </summary>
    Private _id As Integer
    Private _orden_produccion_id As Integer
    Private _cantidad_solicitada As Decimal
    Private _cantidad_producida As Decimal
    Private _producto_id As Integer
    Private _responsable_id As Integer
    ''' <summary>
    ''' Row state flag. Clone copies it, but no SQL in this class reads or writes it, and neither
    ''' the constructor nor CargarFila sets it.
    ''' </summary>
    Private _EstadoFila As Char

#End Region
#Region "Objetos Padre"
    ''' <summary>
    ''' Parent caches, filled on the first property read and reused afterwards. Assigning a parent
    ''' object does not change the matching id field, so the two can disagree.
    ''' </summary>
    Private _Orden_produccion As orden_produccion
    Private _Producto As producto
    Private _Responsable As usuario
#End Region
#Region "Propiedades"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property orden_produccion_id() As Integer
        Get
            Return _orden_produccion_id
        End Get
        Set(ByVal Value As Integer)
            _orden_produccion_id = Value
        End Set
    End Property
    Public Property cantidad_solicitada() As Decimal
        Get
            Return _cantidad_solicitada
        End Get
        Set(ByVal Value As Decimal)
            _cantidad_solicitada = Value
        End Set
    End Property
    Public Property cantidad_producida() As Decimal
        Get
            Return _cantidad_producida
        End Get
        Set(ByVal Value As Decimal)
            _cantidad_producida = Value
        End Set
    End Property
    Public Property producto_id() As Integer
        Get
            Return _producto_id
        End Get
        Set(ByVal Value As Integer)
            _producto_id = Value
        End Set
    End Property
    Public Property responsable_id() As Integer
        Get
            Return _responsable_id
        End Get
        Set(ByVal Value As Integer)
            _responsable_id = Value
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
    ''' On first read this creates an empty orden_produccion and fills it only when the id is
    ''' positive, so a line with id 0 gets a blank parent rather than Nothing. Once cached, later
    ''' changes to orden_produccion_id are not reflected until the property is set again.
    ''' </summary>
    Public Property Orden_produccion As orden_produccion
        Get
            If _Orden_produccion Is Nothing Then
                _Orden_produccion = New orden_produccion()
                If _orden_produccion_id > 0 Then
                    _Orden_produccion.FillByorden_produccion(_orden_produccion_id, ClsVariablesSesion.
                                                             Instancia.getConn)
                End If
            End If
            Return _Orden_produccion
        End Get
        Set(ByVal value As orden_produccion)
            _Orden_produccion = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern for the product. Many v properties below read through this, so whichever
    ''' of them is read first triggers one query on the session connection.
    ''' </summary>
    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto()
                If _producto_id > 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.
                                                             Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern for the user. A responsable_id of 0, which the write methods store as
    ''' NULL, yields an empty usuario here.
    ''' </summary>
    Public Property Responsable As usuario
        Get
            If _Responsable Is Nothing Then
                _Responsable = New usuario()
                If _responsable_id > 0 Then
                    _Responsable.FillByUsuario(_responsable_id, ClsVariablesSesion.
                                                             Instancia.getConn)
                End If
            End If
            Return _Responsable
        End Get
        Set(ByVal value As usuario)
            _Responsable = value
        End Set
    End Property
#End Region
    Private _lstContratoCalendarioProducto As List(Of contrato_calendario_producto)
    ''' <summary>
    ''' Keyed on this line's own id, so a line not yet inserted (id 0) returns an empty list without
    ''' querying. When id is positive, the list returned by the fill call replaces the empty one
    ''' created first.
    ''' </summary>
    Public Property lstContratoCalendarioProducto As List(Of contrato_calendario_producto)
        Get
            If _lstContratoCalendarioProducto Is Nothing Then
                _lstContratoCalendarioProducto = New List(Of contrato_calendario_producto)
                If id > 0 Then
                    _lstContratoCalendarioProducto = contrato_calendario_producto.
                        FillListByOrden_produccion_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstContratoCalendarioProducto
        End Get
        Set(ByVal value As List(Of contrato_calendario_producto))
            _lstContratoCalendarioProducto = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT in this class. The alias o must match each FROM clause,
    ''' and CargarFila reads these exact column names, so adding a column means editing both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "o.id,o.orden_produccion_id,o.cantidad_solicitada,o.cantidad_producida,o.producto_id,o.responsable_id"
        End Get
    End Property
    ''' <summary>
    ''' Zeroes every numeric field. EstadoFila keeps the default Char value.
    ''' </summary>
    Public Sub New()
        id = 0
        orden_produccion_id = 0
        cantidad_solicitada = 0.00
        cantidad_producida = 0.00
        producto_id = 0
        responsable_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the stored fields. Cached parents, the child list, the recipe and the auxiliary
    ''' quantities are not copied, so the clone reloads them lazily from its ids on first access.
    ''' </summary>
    Public Function Clone() As orden_produccion_linea
        Dim r = New orden_produccion_linea()
        With r
            .id = id
            .orden_produccion_id = orden_produccion_id
            .cantidad_solicitada = cantidad_solicitada
            .cantidad_producida = cantidad_producida
            .producto_id = producto_id
            .responsable_id = responsable_id
            .EstadoFila = EstadoFila
        End With
        Return r

    End Function
#Region "Complex Select"
    ''' <summary>
    ''' Returns every row of the table, unfiltered. An empty table yields an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand
            Dim r As New List(Of orden_produccion_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS &
                    " FROM orden_produccion_linea o"
                .Connection = _Conexion
                Dim dap As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function
    ''' <summary>
    ''' Returns the lines of one production order. The id is bound as a parameter instead of being
    ''' concatenated into the SQL text.
    ''' </summary>
    Public Shared Function FillListByOrdenProduccion(ByVal orden_produccion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand
            Dim r As New List(Of orden_produccion_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS &
                    " FROM orden_produccion_linea o" & vbCrLf
                ' The vbCrLf appended on the previous line keeps this WHERE clause separate from
                ' the table alias.
                .CommandText &= "WHERE orden_produccion_id = ?orden_produccion_id"
                .Parameters.AddWithValue("?orden_produccion_id", orden_produccion_id)
                .Connection = _Conexion
                Dim dap As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function
    ''' <summary>
    ''' Same pattern as FillListByOrdenProduccion, filtered by product.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand
            Dim r As New List(Of orden_produccion_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS &
                    " FROM orden_produccion_linea o" & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim dap As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function
    ''' <summary>
    ''' Same pattern again, filtered by responsible user. Lines stored with a NULL responsable_id
    ''' never match a numeric value here.
    ''' </summary>
    Public Shared Function FillListByResponsable(ByVal responsable_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand
            Dim r As New List(Of orden_produccion_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS &
                    " FROM orden_produccion_linea o" & vbCrLf
                .CommandText &= "WHERE responsable_id = ?responsable_id"
                .Parameters.AddWithValue("?responsable_id", responsable_id)
                .Connection = _Conexion
                Dim dap As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                dap.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function
#End Region
#Region "Metodos Generador"
    ''' <summary>
    ''' Appends to the list it is given rather than creating a new one. Rows keep the order the
    ''' database returned; an empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_produccion_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New orden_produccion_linea()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next Fila
        End If
    End Sub
    ''' <summary>
    ''' Copies each column into O and turns DBNull into 0, so a NULL cantidad_producida or
    ''' responsable_id read back matches the 0 that the write methods store as NULL. The row must
    ''' contain every column named here, or indexing it throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_produccion_linea)

        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("orden_produccion_id") IsNot DBNull.Value Then
            O.orden_produccion_id = CInt(Fila("orden_produccion_id"))
        Else
            O.orden_produccion_id = 0
        End If
        If Fila("cantidad_solicitada") IsNot DBNull.Value Then
            O.cantidad_solicitada = CDec(Fila("cantidad_solicitada"))
        Else
            O.cantidad_solicitada = 0.00
        End If
        If Fila("cantidad_producida") IsNot DBNull.Value Then
            O.cantidad_producida = CDec(Fila("cantidad_producida"))
        Else
            O.cantidad_producida = 0.00
        End If
        If Fila("producto_id") IsNot DBNull.Value Then
            O.producto_id = CInt(Fila("producto_id"))
        Else
            O.producto_id = 0
        End If
        If Fila("responsable_id") IsNot DBNull.Value Then
            O.responsable_id = CInt(Fila("responsable_id"))
        Else
            O.responsable_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Loads the row with the given id into this instance. If no row matches, the current field
    ''' values are left as they were rather than reset.
    ''' </summary>
    Public Sub FillByorden_produccion_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS &
                    " FROM orden_produccion_linea o" &
                    " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Da As New MySqlDataAdapter(cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)

                If _Dt.Rows.Count > 0 Then
                    Dim Dr As DataRow
                    Dr = _Dt.Rows(0)
                    CargarFila(Dr, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts the line without an id so the database assigns one, then stores the new key in id
    ''' and returns it. With no _tran the method begins, commits or rolls back its own transaction;
    ''' with a caller's transaction it leaves commit and rollback to the caller. A closed connection
    ''' is opened here and is not closed afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim mparam As New MySqlParameter
        Dim _Trans As MySqlTransaction
        Using cm As New MySqlCommand
            ' BeginTransaction needs an open connection, so a closed one is opened first; an
            ' already open connection is reused as it is.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            cm.Transaction = _Trans
            cm.Connection = _Conexion
            Try
                cm.CommandText = "INSERT INTO orden_produccion_linea " &
                                 "(orden_produccion_id,cantidad_solicitada,cantidad_producida," &
                                 "producto_id,responsable_id)" &
                                 " VALUES " &
                                 "(?orden_produccion_id,?cantidad_solicitada,?cantidad_producida," &
                                 "?producto_id,?responsable_id)"
                mparam = cm.Parameters.Add("?orden_produccion_id", MySqlDbType.UInt32, 10)
                mparam.Value = orden_produccion_id
                mparam = cm.Parameters.Add("?cantidad_solicitada", MySqlDbType.Decimal, 16)
                mparam.Value = cantidad_solicitada
                mparam = cm.Parameters.Add("?cantidad_producida", MySqlDbType.Decimal, 16)
                ' A produced quantity of zero is written as NULL. CargarFila maps NULL back to 0,
                ' so a save and reload round trip still gives 0.
                If cantidad_producida = 0.00 Then
                    mparam.Value = DBNull.Value
                Else
                    mparam.Value = cantidad_producida
                End If
                mparam = cm.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                mparam.Value = producto_id
                mparam = cm.Parameters.Add("?responsable_id", MySqlDbType.Int32, 10)
                ' A responsable_id of 0 means no responsible user and is stored as NULL.
                If responsable_id = 0 Then
                    mparam.Value = DBNull.Value
                Else
                    mparam.Value = responsable_id
                End If
                cm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit and holds the key generated by this
            ' command's insert.
            id = CInt(cm.LastInsertedId)
            Return CInt(cm.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Updates every column of the row that matches id. It returns True once the command has run,
    ''' whether or not a row matched; for example, id 0 updates nothing and still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim mparam As New MySqlParameter
        Dim _Trans As MySqlTransaction
        Using cm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            cm.Transaction = _Trans
            cm.Connection = _Conexion
            Try
                cm.CommandText = "UPDATE orden_produccion_linea" &
                                 " SET orden_produccion_id=?orden_produccion_id," &
                                 "cantidad_solicitada=?cantidad_solicitada," &
                                 "cantidad_producida=?cantidad_producida," &
                                 "producto_id=?producto_id," &
                                 "responsable_id=?responsable_id" &
                                 " WHERE id=?id"
                mparam = cm.Parameters.Add("?id", MySqlDbType.Int32, 11)
                mparam.Value = id
                mparam = cm.Parameters.Add("?orden_produccion_id", MySqlDbType.UInt32, 10)
                mparam.Value = orden_produccion_id
                mparam = cm.Parameters.Add("?cantidad_solicitada", MySqlDbType.Decimal, 16)
                mparam.Value = cantidad_solicitada
                mparam = cm.Parameters.Add("?cantidad_producida", MySqlDbType.Decimal, 16)
                ' Same zero-to-NULL rule as in Insert, so an update can clear a produced quantity
                ' by setting it to 0.
                If cantidad_producida = 0.00 Then
                    mparam.Value = DBNull.Value
                Else
                    mparam.Value = cantidad_producida
                End If
                mparam = cm.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                mparam.Value = producto_id
                mparam = cm.Parameters.Add("?responsable_id", MySqlDbType.Int32, 10)
                If responsable_id = 0 Then
                    mparam.Value = DBNull.Value
                Else
                    mparam.Value = responsable_id
                End If
                cm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True 'row updated
        End Using
    End Function
    ''' <summary>
    ''' Insert-or-update keyed on id. A new id inserts a row; an existing id makes the ON DUPLICATE
    ''' KEY clause overwrite the other columns. The id is replaced only when LastInsertedId is
    ''' positive, so on the update path id keeps its current value, and either way it is what the
    ''' method returns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim mparam As New MySqlParameter
        Dim _Trans As MySqlTransaction
        Using cm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            cm.Transaction = _Trans
            cm.Connection = _Conexion
            Try
                cm.CommandText = "INSERT INTO orden_produccion_linea " &
                                 "(id,orden_produccion_id,cantidad_solicitada,cantidad_producida," &
                                 "producto_id,responsable_id)" &
                                 " VALUES " &
                                 "(?id,?orden_produccion_id,?cantidad_solicitada,?cantidad_producida," &
                                 "?producto_id,?responsable_id)" & vbCrLf &
                                 " ON DUPLICATE KEY UPDATE orden_produccion_id=?orden_produccion_id," &
                                 "cantidad_solicitada=?cantidad_solicitada," &
                                 "cantidad_producida=?cantidad_producida," &
                                 "producto_id=?producto_id," &
                                 "responsable_id=?responsable_id"
                mparam = cm.Parameters.Add("?id", MySqlDbType.Int32, 10)
                mparam.Value = id
                mparam = cm.Parameters.Add("?orden_produccion_id", MySqlDbType.UInt32, 10)
                mparam.Value = orden_produccion_id
                mparam = cm.Parameters.Add("?cantidad_solicitada", MySqlDbType.Decimal, 16)
                mparam.Value = cantidad_solicitada
                mparam = cm.Parameters.Add("?cantidad_producida", MySqlDbType.Decimal, 16)
                ' Same zero-to-NULL rules as Insert and Update, applied to both the insert values
                ' and the update assignments, since they share the parameters.
                If cantidad_producida = 0.00 Then
                    mparam.Value = DBNull.Value
                Else
                    mparam.Value = cantidad_producida
                End If
                mparam = cm.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                mparam.Value = producto_id
                mparam = cm.Parameters.Add("?responsable_id", MySqlDbType.Int32, 10)
                If responsable_id = 0 Then
                    mparam.Value = DBNull.Value
                Else
                    mparam.Value = responsable_id
                End If
                cm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            If cm.LastInsertedId > 0 Then
                id = CInt(cm.LastInsertedId)
            End If
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row that matches id, inside its own transaction or the caller's. It returns True
    ''' even when no row matched. The instance keeps its id and values afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim mparam As New MySqlParameter
        Dim _Trans As MySqlTransaction
        Using cm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            cm.Transaction = _Trans
            cm.Connection = _Conexion
            Try

                cm.CommandText = "DELETE FROM orden_produccion_linea WHERE id=?id"
                mparam = cm.Parameters.Add("?id", MySqlDbType.Int32, 11)
                mparam.Value = id
                cm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()

                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Trans.Rollback()

                End If
                Throw New Exception(ex.Message)
            End Try

            Return True 'rows deleted
        End Using
    End Function
#End Region
#Region "Propiedades y Metodos Complemetarios"
    ''' <summary>
    ''' Barcode of the product. Reading it triggers the lazy product load.
    ''' </summary>
    Public ReadOnly Property vCodigoProd As String
        Get
            Return Producto.cod_bar

        End Get
    End Property
    ''' <summary>
    ''' Override for the working quantity. A value of 0 means it has not been set.
    ''' </summary>
    Private _vCantAux As Decimal
    ''' <summary>
    ''' Falls back to cantidad_solicitada while the override is 0, so setting it back to 0 restores
    ''' the requested quantity. For example, with 50 requested, an override of 0 reads 50 and an
    ''' override of 30 reads 30.
    ''' </summary>
    Public Property vCantAux As Decimal
        Get
            If _vCantAux = 0 Then
                Return cantidad_solicitada
            End If
            Return _vCantAux
        End Get
        Set(value As Decimal)
            _vCantAux = value
        End Set
    End Property
    Public ReadOnly Property vProductoDescripcion As String
        Get
            Return Producto.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Appends the abbreviated magnitude in parentheses only when the product's magnitud is not
    ''' empty. IIf evaluates both branches, so vMagnitudAbreviada is read even when magnitud is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property vProductoDescripcionMagn As String
        Get
            Return Producto.descripcion & IIf(Producto.magnitud <> "", " (" & Producto.vMagnitudAbreviada & ")", "")
        End Get
    End Property
    ''' <summary>
    ''' Stock is taken as is from the product's vSucursalStock.
    ''' </summary>
    Public ReadOnly Property vStock As Decimal
        Get
            Return Producto.vSucursalStock
        End Get
    End Property
    ''' <summary>
    ''' Suggested quantity to produce: the shortfall below the product's minimum stock, rounded to a
    ''' whole number, or 0 otherwise. For example, stock 12.4 with minimum 20 gives Round(7.6) = 8,
    ''' and stock 25 gives 0. Decimal Math.Round uses banker's rounding, so a shortfall of 6.5 gives
    ''' 6 and 7.5 gives 8.
    ''' </summary>
    Public ReadOnly Property vSugerido As Decimal
        Get
            Dim sugerido As Decimal
            If vStock < Producto.stockminimo Then
                sugerido = Math.Round(Producto.stockminimo - vStock, 0)
            Else
                sugerido = 0
            End If
            Return sugerido
        End Get
    End Property

    ''' <summary>
    ''' Builds one line per flour ingredient of the product's recipe, formatted as the description
    ''' followed by the quantity in parentheses and joined with CRLF. It returns an empty string
    ''' when that list is Nothing or empty.
    ''' </summary>
    Public ReadOnly Property vDescripHarinaEnReceta As String
        Get
            Dim result As String = ""
            If Producto.Receta.vlstRecetaProductoHarina IsNot Nothing AndAlso
                Producto.Receta.vlstRecetaProductoHarina.Count > 0 Then

                For Each op As receta_producto In Producto.Receta.vlstRecetaProductoHarina
                    result = result & op.vProductoDescripcion & " (" & op.cantidad & ")" & vbCrLf
                Next
                ' The loop ran at least once here, so the string ends with a CRLF, and removing
                ' its length drops only the final line break.
                result = result.Remove(result.Length - vbCrLf.Length)
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing rather than an empty list when the product's recipe has no flour
    ''' ingredients.
    ''' </summary>
    Public ReadOnly Property vlstRecetaProductoHarina As List(Of receta_producto)
        Get
            If Producto.Receta.vlstRecetaProductoHarina.Count > 0 Then
                Return Producto.Receta.vlstRecetaProductoHarina
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property vResponsableAyN As String
        Get
            Return Responsable.vAyN
        End Get
    End Property
    ''' <summary>
    ''' Recipe cache loaded by product id, kept apart from the Producto.Receta object used by the
    ''' flour properties above.
    ''' </summary>
    Private _receta As receta

    ''' <summary>
    ''' The lazy load is keyed on producto_id, not on this line's id, and a producto_id of 0 returns
    ''' an empty receta. Changing producto_id after the first read does not reload the cached
    ''' recipe.
    ''' </summary>
    Public Property receta() As receta
        Get
            If _receta Is Nothing Then
                _receta = New receta()
                If producto_id > 0 Then
                    _receta.FillByreceta(producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _receta
        End Get
        Set(ByVal value As receta)
            _receta = value
        End Set
    End Property
    ''' <summary>
    ''' Picks the first recipe ingredient flagged vEsReferenciaAdic that has a positive product id;
    ''' otherwise it returns a new empty receta_producto, so callers get an object rather than
    ''' Nothing. A fresh search runs on every read.
    ''' </summary>
    Public ReadOnly Property vRecetaProductoReferencia As receta_producto
        Get
            Dim q As New receta_producto
            q = receta.lstRecetaProducto.Find(Function(x) x.vEsReferenciaAdic)
            If q IsNot Nothing AndAlso q.producto_id > 0 Then
                Return q
            End If
            Return New receta_producto
        End Get
    End Property
    ''' <summary>
    ''' Override for the reference product quantity. A value of 0 means it has not been set.
    ''' </summary>
    Private _vCantProdReferenciaAux As Decimal = 0D
    ''' <summary>
    ''' While unset, derives the value from the requested quantity through getCantProdReferencia.
    ''' For example, 10 requested with a reference quantity of 2.5 gives 25.
    ''' </summary>
    Public Property vCantProdReferenciaAux As Decimal
        Get
            If _vCantProdReferenciaAux = 0 Then
                Return getCantProdReferencia(cantidad_solicitada)
            End If
            Return _vCantProdReferenciaAux
        End Get
        Set(value As Decimal)
            _vCantProdReferenciaAux = value
        End Set
    End Property
    ''' <summary>
    ''' Each read of these two properties rebuilds vRecetaProductoReferencia and searches the recipe
    ''' list again.
    ''' </summary>
    Public ReadOnly Property vRecetaProductoReferenciaDescripcion As String
        Get
            Return vRecetaProductoReferencia.Producto.descripcion
        End Get
    End Property
    Public ReadOnly Property vRecetaProductoReferenciaCantidad As Decimal
        Get
            Return vRecetaProductoReferencia.cantidad
        End Get
    End Property

    ''' <summary>
    ''' Remaining quantity: requested minus vCantProducidaAux (not cantidad_producida), floored at
    ''' 0. For example, 100 requested and 30 produced gives 70, while 120 produced gives 0.
    ''' </summary>
    Public ReadOnly Property vCantPendiente As Decimal 'sequiere saber que se paso de la planificacion de ordenes de produccion
        Get
            Dim result As Decimal
            result = 0.00
            result = cantidad_solicitada - vCantProducidaAux
            If result < 0 Then result = 0.00
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Nonzero only when something was produced and it exceeds the request. The result is requested
    ''' minus produced, so it comes out negative; for example, 100 requested and 120 produced gives
    ''' -20. Otherwise it is 0.
    ''' </summary>
    Public ReadOnly Property vCantSobrante As Decimal
        Get
            Dim result As Decimal
            result = 0.00
            If cantidad_producida <> 0 Then
                If Me.cantidad_solicitada < Me.cantidad_producida Then
                    result = cantidad_solicitada - cantidad_producida
                End If
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Produced quantity set by callers; it is never loaded from the database. It starts at 0, so
    ''' vCantPendiente equals the full request until this is set.
    ''' </summary>
    Private _vCantProducidaAux As Decimal
    Public Property vCantProducidaAux As Decimal
        Get
            Return _vCantProducidaAux
        End Get
        Set(value As Decimal)
            _vCantProducidaAux = value
        End Set
    End Property
#End Region
#Region "Select Lista por Ids"
    ''' <summary>
    ''' Loads the lines of several orders in one query. The ids are joined as comma-separated text
    ''' into the IN list, so 3, 7 and 9 become "3,7,9". An empty input list skips the query and
    ''' returns an empty list.
    ''' </summary>
    Public Shared Function FillListByOrdenProduccionIds(OrdenProduccionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_produccion_linea)
        Using cmd As New MySqlCommand
            Dim r As New List(Of orden_produccion_linea)
            If OrdenProduccionIds.Count > 0 Then

                Dim _ordenProduccionIds As String = ""
                For Each Id As Integer In OrdenProduccionIds
                    _ordenProduccionIds = _ordenProduccionIds & CStr(Id) _
                        & ","
                Next
                ' Drops the trailing comma added after the last id.
                If _ordenProduccionIds.Length > 0 Then
                    _ordenProduccionIds = _ordenProduccionIds.Remove(_ordenProduccionIds.Length - 1)
                End If
                With cmd
                    .CommandText = "SELECT " & CAMPOS &
                        " FROM orden_produccion_linea o" & vbCrLf
                    .CommandText &= "WHERE o.orden_produccion_id IN (" & _ordenProduccionIds & ")  "
                    .Connection = _Conexion
                    Dim dap As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    dap.Fill(Dt)
                    CargarLista(Dt, r)
                End With
            End If
            Return r
        End Using
    End Function
#End Region
#Region "Metodos Recplanificacion"
    ''' <summary>
    ''' Inverse of getCantProdReferencia: converts a reference product quantity back into units of
    ''' this line. It returns 0 when the reference quantity is not positive, which also avoids
    ''' dividing by zero; for example, 25 with a reference of 2.5 gives 10.
    ''' </summary>
    Public Function getCant(cantProdRefencia As Decimal) As Decimal
        Dim result As Decimal
        result = 0D

        If vRecetaProductoReferenciaCantidad > 0 Then
            result = cantProdRefencia / vRecetaProductoReferenciaCantidad
        End If

        Return result

    End Function

    ''' <summary>
    ''' Multiplies by the reference quantity with no check. When no reference ingredient exists, the
    ''' result depends on the cantidad of the empty receta_producto returned in that case.
    ''' </summary>
    Public Function getCantProdReferencia(cantidad As Decimal) As Decimal
        Dim result As Decimal
        result = 0D

        result = cantidad * vRecetaProductoReferenciaCantidad

        Return result

    End Function
#End Region


End Class
