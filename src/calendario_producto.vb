' Maps rows of the calendario_producto table to objects that tie a calendario, a menu_plato and a
' producto together by id, and writes those objects back through MySQL commands. The shared
' loaders build a SELECT over CAMPOS, fill a DataTable, and hand it to CargarLista, which builds
' one object per row through CargarFila. Insert, Update, InsertUpdate and Delete each open the
' connection if needed. Each then either joins the caller's transaction or starts, commits and
' rolls back its own. Related objects are loaded lazily on first read, and the v-prefixed
' properties chain through them to produce display values.
Imports MySql.Data.MySqlClient

Public Class calendario_producto
    Public Property id As Integer
    Public Property menu_plato_id As Integer
    Public Property calendario_id As Integer
    Public Property producto_id As Integer
    ''' <summary>
    ''' No loader or write method reads or stores this value; only Clone copies it, so rows loaded
    ''' from the database keep the Char default.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Cache fields for the lazy properties below; once set, they are returned as-is even if the
    ''' matching id field changes later, until the setter replaces them.
    ''' </summary>
    Private _Calendario As calendario
    Private _Menu_plato As menu_plato
    Private _Producto As producto
    ''' <summary>
    ''' On first read it creates an empty calendario and queries the database through the session
    ''' connection only when calendario_id is positive, so an unsaved row (id 0) gets a blank object
    ''' without any query.
    ''' </summary>
    Public Property Calendario() As calendario
        Get
            If _Calendario Is Nothing Then
                _Calendario = New calendario()
                If _calendario_id > 0 Then _Calendario.FillBycalendario(_calendario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Calendario
        End Get
        Set(ByVal value As calendario)
            _Calendario = value
        End Set
    End Property
    Public Property Menu_plato As menu_plato
        Get
            ' Looked up in the in-memory list, not the database. When no entry matches, the
            ' empty menu_plato is kept.
            If _Menu_plato Is Nothing Then
                _Menu_plato = New menu_plato()
                ' The empty object is cached in the field, so an entry added to the list later is
                ' not picked up unless the setter first resets the field to Nothing.
                If _menu_plato_id > 0 Then
                    _Menu_plato = If(ClsEnumerados.Instancia.lstMenuPlato.Find(Function(x) x.id = _menu_plato_id), _Menu_plato)
                End If
            End If
            Return _Menu_plato
        End Get
        Set(ByVal value As menu_plato)
            _Menu_plato = value
        End Set
    End Property
    Public Property Producto() As producto
        Get
            ' Same lazy pattern as Calendario: a producto_id of 0 or less yields a blank producto
            ' and no database call.
            If _Producto Is Nothing Then
                _Producto = New producto()
                If producto_id > 0 Then _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property
    ''' <summary>
    ''' Columns carry the alias c, so every query using CAMPOS must alias the table as c; the result
    ''' columns still come back under the bare names that CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.menu_plato_id,c.calendario_id,c.producto_id"
        End Get
    End Property
    ''' <summary>
    ''' Zero ids mean "not stored or not linked": the lazy properties skip loading for 0, and
    ''' InsertUpdate turns an id of 0 into NULL.
    ''' </summary>
    Public Sub New()
        id = 0
        menu_plato_id = 0
        calendario_id = 0
        producto_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields; the cached related objects are not carried over, so the clone
    ''' loads its own on first access.
    ''' </summary>
    Public Function Clone() As calendario_producto
        Dim O As New calendario_producto
        O.id = Me.id
        O.menu_plato_id = Me.menu_plato_id
        O.calendario_id = Me.calendario_id
        O.producto_id = Me.producto_id
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function
    ''' <summary>
    ''' Returns every row with no filter. DataAdapter.Fill opens a closed connection for the query
    ''' and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of calendario_producto)
        Using mycmd As New MySqlCommand()
            Dim LT As New List(Of calendario_producto)
            mycmd.CommandText = "SELECT " & calendario_producto.CAMPOS & " FROM calendario_producto c"
            mycmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(mycmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            calendario_producto.CargarLista(dt, LT)
            Return LT
        End Using
    End Function
    Public Shared Function FillListByCalendario(ByVal calendario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of calendario_producto)
        Using mycmd As New MySqlCommand()
            Dim LT As New List(Of calendario_producto)
            ' The string literal ends in a line break, and that break separates the alias from the
            ' WHERE appended next; without it the text would read "calendario_producto cWHERE".
            mycmd.CommandText = "SELECT " & calendario_producto.CAMPOS & " FROM calendario_producto c
"
            With mycmd
                .CommandText &= "WHERE calendario_id = ?calendario_id"
                .Parameters.AddWithValue("?calendario_id", calendario_id)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(mycmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            calendario_producto.CargarLista(dt, LT)
            Return LT
        End Using
    End Function
    Public Shared Function FillListByMenu_plato(ByVal menu_plato_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of calendario_producto)
        Using mycmd As New MySqlCommand()
            Dim LT As New List(Of calendario_producto)
            mycmd.CommandText = "SELECT " & calendario_producto.CAMPOS & " FROM calendario_producto c
"
            With mycmd
                .CommandText &= "WHERE menu_plato_id = ?menu_plato_id"
                .Parameters.AddWithValue("?menu_plato_id", menu_plato_id)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(mycmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            calendario_producto.CargarLista(dt, LT)
            Return LT
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given and never clears it; an empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of calendario_producto))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New calendario_producto()
                calendario_producto.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each DBNull column becomes 0, the same value the constructor uses, so a null foreign key
    ''' behaves like an unlinked one in the lazy properties. Non-null values are assigned through
    ''' implicit conversion to Integer.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As calendario_producto)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("menu_plato_id") IsNot DBNull.Value Then
            O.menu_plato_id = Fila("menu_plato_id")
        Else
            O.menu_plato_id = 0
        End If
        If Fila("calendario_id") IsNot DBNull.Value Then
            O.calendario_id = Fila("calendario_id")
        Else
            O.calendario_id = 0
        End If
        If Fila("producto_id") IsNot DBNull.Value Then
            O.producto_id = Fila("producto_id")
        Else
            O.producto_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Loads into the current instance; if no row has this id, every field keeps its previous value
    ''' and no error is raised.
    ''' </summary>
    Public Sub FillBycalendario_producto(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using mycmd As New MySqlCommand()
            mycmd.CommandText = "SELECT " & calendario_producto.CAMPOS & " FROM calendario_producto c WHERE id=?id"
            mycmd.Connection = _Conexion
            mycmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(mycmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                calendario_producto.CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The id is left out of the INSERT so the database assigns it, and the generated value is
    ''' copied into id. When a transaction is passed in, committing or rolling back is left to the
    ''' caller. Any failure reaches the caller as a plain Exception carrying only the original
    ''' message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim dbParam As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim Tran As MySqlTransaction
            ' The connection must be open before BeginTransaction can be called on it.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO calendario_producto (menu_plato_id,calendario_id,producto_id) VALUES (?menu_plato_id,?calendario_id,?producto_id)"
                cmd.Parameters.Add("?menu_plato_id", MySqlDbType.UInt24, 5).Value = menu_plato_id
                cmd.Parameters.Add("?calendario_id", MySqlDbType.UInt32, 10).Value = calendario_id
                cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10).Value = producto_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Read after the commit; the command object still holds the id reported by the INSERT.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Matches the row by id and returns True whenever no exception occurs, including when no row
    ''' had that id, because the ExecuteNonQuery result is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim dbParam As New MySqlParameter
        Using cmd As New MySqlCommand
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
                cmd.CommandText = "UPDATE calendario_producto SET menu_plato_id=?menu_plato_id,calendario_id=?calendario_id,producto_id=?producto_id WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                cmd.Parameters.Add("?menu_plato_id", MySqlDbType.UInt24, 5).Value = menu_plato_id
                cmd.Parameters.Add("?calendario_id", MySqlDbType.UInt32, 10).Value = calendario_id
                cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10).Value = producto_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Works as an upsert. With id 0 the parameter is NULL, so the database assigns a new key and a
    ''' new row is inserted. With an existing id, such as 12, the duplicate key turns the statement
    ''' into an update of row 12's three columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim dbParam As New MySqlParameter
        Using cmd As New MySqlCommand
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
                cmd.CommandText = "INSERT INTO calendario_producto (id,menu_plato_id,calendario_id,producto_id) VALUES (?id,?menu_plato_id,?calendario_id,?producto_id)
 ON DUPLICATE KEY UPDATE menu_plato_id=?menu_plato_id,calendario_id=?calendario_id,producto_id=?producto_id"
                dbParam = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    dbParam.Value = DBNull.Value
                Else
                    dbParam.Value = id
                End If
                dbParam = cmd.Parameters.Add("?menu_plato_id", MySqlDbType.UInt24, 5)
                dbParam.Value = menu_plato_id
                dbParam = cmd.Parameters.Add("?calendario_id", MySqlDbType.UInt32, 10)
                dbParam.Value = calendario_id
                dbParam = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                dbParam.Value = producto_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The id is overwritten only when the command reports a positive generated id;
            ' otherwise the current id is kept, while the raw value is still returned.
            If cmd.LastInsertedId > 0 Then
                id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the current id and returns True whenever no exception occurs, whether or not a
    ''' row was removed; the in-memory object keeps its id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim dbParam As New MySqlParameter
        Using cmd As New MySqlCommand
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
                cmd.CommandText = "DELETE FROM calendario_producto WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' The first read can trigger a database query through the lazy Producto property; with
    ''' producto_id 0 the cost comes from a blank producto.
    ''' </summary>
    Public ReadOnly Property vCosto() As Decimal
        Get
            Return Me.Producto.vCostoRecetaOBruto()
        End Get
    End Property
    Public ReadOnly Property vProducto() As String
        Get
            Return Me.Producto.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Chains two levels of objects, so it first loads Producto and then asks it for Rubro.
    ''' </summary>
    Public ReadOnly Property vRubro() As String
        Get
            Return Me.Producto.Rubro.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Resolved through Menu_plato, which comes from the in-memory menu list rather than a query.
    ''' </summary>
    Public ReadOnly Property vMenuTipo() As String
        Get
            Return Me.Menu_plato.Menu.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Not part of CAMPOS or of any write, so it exists only in memory for callers to set and read.
    ''' </summary>
    Public Property vCantReal As Decimal
    ''' <summary>
    ''' Wraps a substitute dish's description in parentheses, so a plato described as Sopa shows as
    ''' "(Sopa)" when sustituto is true and as "Sopa" otherwise.
    ''' </summary>
    Public ReadOnly Property vPlatoSust As String
        Get
            If Me.Menu_plato.sustituto Then
                Return "(" + Me.Menu_plato.Plato.descripcion + ")"
            Else
                Return Me.Menu_plato.Plato.descripcion
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the IN list by concatenation; for ids {3, 8, 15} the text becomes "3,8,15" and the
    ''' query ends in "WHERE c.id IN (3,8,15)". Because the values are Integers, the list can hold
    ''' only digits and minus signs. An empty input list runs no query and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal calendarioProductoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of calendario_producto)
        Using mycmd As New MySqlCommand()
            Dim LT As New List(Of calendario_producto)
            With mycmd
                ' The count check is required, since Remove below would be called with index -1 on
                ' an empty string.
                If calendarioProductoIds.Count > 0 Then
                    Dim Array As String = ""
                    For Each id As Integer In calendarioProductoIds
                        Array &= id & ","
                    Next
                    ' Drops the trailing comma left by the loop.
                    Array = Array.Remove(Array.Length - 1)
                    .CommandText = "SELECT " & calendario_producto.CAMPOS & " FROM calendario_producto c 
"
                    .CommandText &= "WHERE c.id IN (" & Array & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(mycmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    calendario_producto.CargarLista(Dt, LT)
                End If
            End With
            Return LT
        End Using
    End Function

    ''' <summary>
    ''' Same construction as FillListByIds, but it filters on calendario_id, returning every row
    ''' that belongs to any of the given calendars.
    ''' </summary>
    Public Shared Function FillListByCalendarioIds(ByVal calendarioIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of calendario_producto)
        Using mycmd As New MySqlCommand()
            Dim LT As New List(Of calendario_producto)
            With mycmd
                If calendarioIds.Count > 0 Then
                    Dim Array As String = ""
                    For Each id As Integer In calendarioIds
                        Array &= id & ","
                    Next
                    Array = Array.Remove(Array.Length - 1)
                    .CommandText = "SELECT " & calendario_producto.CAMPOS & " FROM calendario_producto c 
"
                    .CommandText &= "WHERE c.calendario_id IN (" & Array & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(mycmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    calendario_producto.CargarLista(Dt, LT)
                End If
            End With
            Return LT
        End Using
    End Function

End Class
