' Maps rows of the nota_pedido_linea MySQL table to objects and writes them back. The readers fill
' a DataTable and pass each row through CargarFila, which copies only non-NULL columns, so the
' defaults set in New stay in place for NULLs. The writers open the connection if it is closed.
' When no transaction is passed in, they begin, commit or roll back their own; when the caller
' passes one, committing and rolling back are left to the caller. The related nota_pedido and
' producto objects are loaded lazily on first access, using the session's connection.
Imports MySql.Data.MySqlClient
Imports modFunciones.Funciones

Public Class nota_pedido_linea
    Private Property _SubTot As String
    ''' <summary>
    ''' Multiplies precio by cantidad as a Decimal and returns it converted to text. For example,
    ''' precio 12.50 and cantidad 3 give 37.50, formatted in the current culture.
    ''' </summary>
    Public ReadOnly Property SubTot As String
        Get
            Return precio * cantidad
        End Get
    End Property

    ''' <summary>
    ''' Reading this triggers the lazy load of Producto if it has not been loaded or set yet, so it
    ''' can query the database.
    ''' </summary>
    Public ReadOnly Property codigo As String
        Get
            Return Producto.cod_bar
        End Get
    End Property

    Public Property id As Integer
    Public Property descripcion As String
    Public Property cantidad As Integer
    Public Property precio As Decimal
    Public Property nota_pedido_id As Integer
    Public Property producto_id As Integer
    Public Property EstadoFila As Char
    Private _Nota_pedido As nota_pedido
    Public Property Nota_pedido As nota_pedido
        Get
            ' The header is loaded only once, using nota_pedido_id as it stands at that moment.
            ' Changing nota_pedido_id later does not reload it, and the setter replaces the cached
            ' object without touching nota_pedido_id.
            If _Nota_pedido Is Nothing Then
                _Nota_pedido = New nota_pedido
                ' _nota_pedido_id is the backing field of the nota_pedido_id auto-property, since
                ' VB names are case-insensitive.
                _Nota_pedido.FillBynota_pedido(_nota_pedido_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Nota_pedido
        End Get
        Set(ByVal value As nota_pedido)
            _Nota_pedido = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' Same caching rule as Nota_pedido: it is loaded once from producto_id, and a later
            ' change of producto_id does not reload it.
            If _Producto Is Nothing Then
                _Producto = New producto
                _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property
    ''' <summary>
    ''' These zero and empty values are what CargarFila leaves in place for NULL columns. For
    ''' descripcion, precio and producto_id, they are also what the writers turn back into NULL.
    ''' </summary>
    Public Sub New()
        id = 0
        descripcion = ""
        cantidad = 0
        precio = 0
        nota_pedido_id = 0
        producto_id = 0

    End Sub
    ''' <summary>
    ''' Returns every row of the table with no filter. The adapter opens a closed connection for the
    ''' fill and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of nota_pedido_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of nota_pedido_linea)
            Comm.CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea"
            Comm.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            adapter.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByNota_pedido(nota_pedido_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of nota_pedido_linea)
            ' The vbCrLf keeps the table name and the appended WHERE clause apart; without
            ' whitespace the two would run together into invalid SQL.
            Comm.CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea" & vbCrLf
            Comm.CommandText &= "WHERE nota_pedido_id = ?nota_pedido_id"
            Comm.Parameters.AddWithValue("?nota_pedido_id", nota_pedido_id)
            Comm.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            adapter.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same as FillListByNota_pedido, but filtered on producto_id, giving every line that refers to
    ''' one product.
    ''' </summary>
    Public Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of nota_pedido_linea)
            Comm.CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea" & vbCrLf
            Comm.CommandText &= "WHERE producto_id = ?producto_id"
            Comm.Parameters.AddWithValue("?producto_id", producto_id)
            Comm.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            adapter.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of nota_pedido_linea))
        ' An empty result leaves Lista empty rather than Nothing, so callers can iterate without a
        ' null check.
        If Dt.Rows.Count > 0 Then
            For Each Row As DataRow In Dt.Rows
                Dim o As New nota_pedido_linea
                CargarFila(Row, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is assigned only when it is not DBNull, relying on implicit conversion from the
    ''' database type to the property type.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As nota_pedido_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        End If
        If Fila("cantidad") IsNot DBNull.Value Then
            O.cantidad = Fila("cantidad")
        End If
        If Fila("precio") IsNot DBNull.Value Then
            O.precio = Fila("precio")
        End If
        If Fila("nota_pedido_id") IsNot DBNull.Value Then
            O.nota_pedido_id = Fila("nota_pedido_id")
        End If
        If Fila("producto_id") IsNot DBNull.Value Then
            O.producto_id = Fila("producto_id")
        End If
    End Sub
    ''' <summary>
    ''' Loads into this instance rather than returning a new one. If no row matches, the object is
    ''' left unchanged, so callers must check id to tell whether a row was found.
    ''' </summary>
    Public Sub FillBynota_pedido_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim dt As New DataTable
            adapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the six column values. The cached Nota_pedido and Producto objects and
    ''' EstadoFila are not copied, so the clone loads its related objects again on first access.
    ''' </summary>
    Public Function Clone() As nota_pedido_linea
        Dim _O As New nota_pedido_linea
        _O.id = id
        _O.descripcion = descripcion
        _O.cantidad = cantidad
        _O.precio = precio
        _O.nota_pedido_id = nota_pedido_id
        _O.producto_id = producto_id
        Return _O
    End Function


    ''' <summary>
    ''' Leaves id out of the INSERT so the database assigns it, then stores the generated key in id
    ''' and also returns it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            ' The connection is opened only if it is closed and is not closed here afterwards;
            ' closing it is left to the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Commit and Rollback below are called only on a transaction this method began itself,
            ' so a caller's transaction can group several writes.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO nota_pedido_linea (descripcion,cantidad,precio,nota_pedido_id,producto_id) VALUES (?descripcion,?cantidad,?precio,?nota_pedido_id,?producto_id)"
                ' An empty descripcion and a zero precio are stored as NULL. CargarFila turns NULL
                ' back into "" and 0, so a value read back matches what was written.
                Param = Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : If descripcion = "" Then Param.Value = DBNull.Value Else Param.Value = descripcion
                Param = Comm.Parameters.Add("?cantidad", MySqlDbType.Int32, 4) : Param.Value = cantidad
                Param = Comm.Parameters.Add("?precio", MySqlDbType.Decimal, 5) : If precio = 0 Then Param.Value = DBNull.Value Else Param.Value = precio
                Param = Comm.Parameters.Add("?nota_pedido_id", MySqlDbType.UInt32, 10) : Param.Value = nota_pedido_id
                ' For an Integer, comparing with Nothing means comparing with 0, so producto_id 0
                ' is written as NULL.
                Param = Comm.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10) : If producto_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = producto_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Callers receive a plain Exception carrying only the message text, not the
                ' original exception type.
                Throw New Exception(ex.Message)
            Finally
            End Try
            ' LastInsertedId is read after the commit; for a caller-supplied transaction, it is
            ' read before the caller commits.
            id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Updates the row whose key equals id. It returns True whenever no exception is raised, even
    ''' if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE nota_pedido_linea SET descripcion=?descripcion,cantidad=?cantidad,precio=?precio,nota_pedido_id=?nota_pedido_id,producto_id=?producto_id WHERE id=?id"
                Param = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10) : Param.Value = id
                Param = Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : If descripcion = "" Then Param.Value = DBNull.Value Else Param.Value = descripcion
                Param = Comm.Parameters.Add("?cantidad", MySqlDbType.Int32, 4) : Param.Value = cantidad
                Param = Comm.Parameters.Add("?precio", MySqlDbType.Decimal, 5) : If precio = 0 Then Param.Value = DBNull.Value Else Param.Value = precio
                Param = Comm.Parameters.Add("?nota_pedido_id", MySqlDbType.UInt32, 10) : Param.Value = nota_pedido_id
                ' producto_id 0 is written as NULL here as well, matching Insert.
                Param = Comm.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10) : If producto_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = producto_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            Finally
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Sends id along with the other columns. If a row with that key exists, ON DUPLICATE KEY turns
    ''' the insert into an update of it; otherwise a new row is inserted.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO nota_pedido_linea (id,descripcion,cantidad,precio,nota_pedido_id,producto_id) VALUES (?id,?descripcion,?cantidad,?precio,?nota_pedido_id,?producto_id)
 ON DUPLICATE KEY UPDATE descripcion=?descripcion,cantidad=?cantidad,precio=?precio,nota_pedido_id=?nota_pedido_id,producto_id=?producto_id"
                ' An id of 0 compares equal to Nothing and is sent as NULL, so a line that was
                ' never saved is inserted without a given key, as in Insert.
                Param = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10) : If id = Nothing Then Param.Value = DBNull.Value Else Param.Value = id
                Param = Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : If descripcion = "" Then Param.Value = DBNull.Value Else Param.Value = descripcion
                Param = Comm.Parameters.Add("?cantidad", MySqlDbType.Int32, 4) : Param.Value = cantidad
                Param = Comm.Parameters.Add("?precio", MySqlDbType.Decimal, 5) : If precio = 0 Then Param.Value = DBNull.Value Else Param.Value = precio
                Param = Comm.Parameters.Add("?nota_pedido_id", MySqlDbType.UInt32, 10) : Param.Value = nota_pedido_id
                Param = Comm.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10) : If producto_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = producto_id

                ' Runs under the same transaction rules as Insert and Update: it commits here only
                ' when it began its own transaction.
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            Finally
            End Try
            ' Only a positive LastInsertedId replaces id, so an updated row keeps its id.
            If Comm.LastInsertedId > 0 Then id = Comm.LastInsertedId
            Return id
        End Using
    End Function


    ''' <summary>
    ''' Deletes the row whose key equals id. It returns True whenever no exception is raised, even
    ''' if nothing was deleted, and the in-memory object keeps its id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM nota_pedido_linea WHERE id=?id"
                ' The key comes only from the id property, so id must be loaded or set beforehand;
                ' with id 0 no existing row is targeted.
                Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            Finally
            End Try
            Return True
        End Using
    End Function
End Class
