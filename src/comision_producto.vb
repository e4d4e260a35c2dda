''' <summary>
''' Maps rows of the comision_producto table, each pairing a comision_id with a producto_id, to
''' objects and writes them back through MySQL commands. Reads build a SELECT from CAMPOS, fill a
''' DataTable through a data adapter and pass it to CargarLista, which turns each row into an object
''' through CargarFila. Insert, Update, InsertUpdate and Delete all key on the pair of ids and share
''' one transaction pattern: they use the caller's transaction when given, otherwise they begin
''' their own and commit or roll it back locally. Producto and Comision load the related objects
''' lazily on first read through the session connection.
''' </summary>
Public Class comision_producto
    Public Property comision_id As Integer
    Public Property producto_id As Integer
    ''' <summary>
    ''' Row-state flag carried along by Clone; none of the queries or writes in this class read or
    ''' set it.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Backing field for Producto; it stays Nothing until the first read, so the product is fetched
    ''' at most once per instance.
    ''' </summary>
    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' First read only: creates an empty producto and fills it from the database through
            ' the session connection. The result is cached, so changing producto_id later does not
            ' reload it; assigning Nothing through the setter makes the next read load again.
            If _Producto Is Nothing Then
                _Producto = New producto
                ' With producto_id 0, the constructor default, no query runs and callers get a
                ' blank producto rather than Nothing.
                If _producto_id > 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = Value
        End Set
    End Property
    Private _Comision As comision
    Public Property Comision As comision
        Get
            ' Same lazy, cached pattern as Producto, keyed by comision_id and filled through
            ' FillBycomision.
            If _Comision Is Nothing Then
                _Comision = New comision
                If _comision_id > 0 Then
                    _Comision.FillBycomision(_comision_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Comision
        End Get
        Set(ByVal value As comision)
            _Comision = Value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here; each column carries the alias c, so every query
    ''' must alias the table as c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.comision_id,c.producto_id"
        End Get
    End Property
    Public Sub New()
        Me.comision_id = 0
        Me.producto_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the ids and EstadoFila; the cached Producto and Comision are not carried over,
    ''' so the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As comision_producto
        Dim Nvo As New comision_producto
        Nvo.comision_id = Me.comision_id
        Nvo.producto_id = Me.producto_id
        Nvo.EstadoFila = Me.EstadoFila
        Return Nvo
    End Function
    ''' <summary>
    ''' Returns every row of the table; an empty table yields an empty list, never Nothing. The
    ''' adapter opens a closed connection for the fill and restores its state afterwards.
    ''' </summary>
    Public Overloads Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_producto)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_producto)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_producto c"
            Cmd.Connection = _Conexion
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            comision_producto.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list passed in rather than creating one, so callers hand it a fresh list to
    ''' keep results separate.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_producto))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim nObj As New comision_producto
                CargarFila(Fila, nObj)
                Lista.Add(nObj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' NULL columns become 0, matching the constructor default; a row with comision_id 4 and
    ''' producto_id NULL yields comision_id 4 and producto_id 0. Non-null values are converted
    ''' implicitly to Integer.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_producto)
        If Not Fila.Item("comision_id") Is DBNull.Value Then
            O.comision_id = Fila.Item("comision_id")
        Else
            O.comision_id = 0
        End If
        If Not Fila.Item("producto_id") Is DBNull.Value Then
            O.producto_id = Fila.Item("producto_id")
        Else
            O.producto_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Reloads this instance from the row that matches its own current comision_id and producto_id;
    ''' when no row matches, the fields keep their values.
    ''' </summary>
    Public Sub FillBycomision_producto(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_producto c WHERE comision_id=?comision_id AND producto_id=?producto_id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("comision_id", comision_id)
            Cmd.Parameters.AddWithValue("producto_id", producto_id)
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The text becomes the SELECT over comision_producto c, a newline, then the WHERE clause; the
    ''' newline keeps the alias and WHERE apart. The result lists every comision linked to one
    ''' product.
    ''' </summary>
    Public Overloads Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_producto)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_producto)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_producto c" & vbNewLine
            With Cmd
                .CommandText += "WHERE producto_id=?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
            End With
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            comision_producto.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same query shape as FillListByProducto, filtered by comision_id, giving every product linked
    ''' to one comision.
    ''' </summary>
    Public Overloads Shared Function FillListByComision(comision_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_producto)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_producto)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_producto c" & vbNewLine
            With Cmd
                .CommandText += "WHERE comision_id=?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
            End With
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            comision_producto.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Shared write rule: with no _tran the method begins, commits and on error rolls back its own
    ''' transaction; with a caller's _tran it only enlists the command, and commit and rollback stay
    ''' with the caller. The connection is opened if needed and left open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Id As Integer = 0
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' BeginTransaction and ExecuteNonQuery need an open connection, so it is opened unless
            ' already open.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO comision_producto (comision_id,producto_id) VALUES (?comision_id,?producto_id)"
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.producto_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Read after the commit; the value returned is whatever the driver reports as the last
            ' inserted id for this command.
            Id = Cmd.LastInsertedId
        End Using
        Return Id
    End Function
    ''' <summary>
    ''' The SET values equal the WHERE values, both taken from this instance. The result is True
    ''' whenever no exception is raised, however many rows were affected.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Resultado As Boolean
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE comision_producto SET comision_id=?comision_id, producto_id=?producto_id WHERE comision_id=?comision_id AND producto_id=?producto_id"
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.producto_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Resultado = True
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Upsert: when the pair collides with an existing unique key, the duplicate clause rewrites
    ''' producto_id with the same value instead of raising an error.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim IdResultado As Integer = 0
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO comision_producto (comision_id,producto_id) VALUES (?comision_id,?producto_id)" & vbNewLine
                Cmd.CommandText += " ON DUPLICATE KEY UPDATE producto_id=VALUES(producto_id)"
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.producto_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' A positive last-inserted id is copied into comision_id; with 0, comision_id keeps
            ' its value. That id, or 0, is returned.
            If Cmd.LastInsertedId > 0 Then
                Me.comision_id = Cmd.LastInsertedId
            End If
            IdResultado = Cmd.LastInsertedId
        End Using
        Return IdResultado
    End Function
    ''' <summary>
    ''' Removes the row matching both ids; returns True whenever no exception occurs, even if no row
    ''' matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Resultado As Boolean
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM comision_producto WHERE comision_id=?comision_id AND producto_id=?producto_id"
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.producto_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Resultado = True
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Reading this triggers the lazy Producto load, so the first access can run a database query.
    ''' </summary>
    Public ReadOnly Property v_ProductoNombre As String
        Get
            Return Me.Producto.descripcion
        End Get
    End Property
End Class
