''' <summary>
''' Maps rows of the factura_linea_remito_linea table to objects and writes them back through MySQL
''' commands; each row pairs a factura_linea id with a remito_linea id and a quantity. Shared Fill*
''' functions build a SELECT from CAMPOS, fill a DataTable through a data adapter and pass it to
''' CargarLista, which makes one object per row via CargarFila. Insert, Update, InsertUpdate and
''' Delete identify a row by the pair of ids, open the connection if it is closed, and either join
''' the caller's transaction or start and finish their own. Factura_linea and Remito_linea load
''' their related objects lazily on first read, using the session connection from
''' ClsVariablesSesion.
''' </summary>
Public Class factura_linea_remito_linea


    Private _factura_linea_id As Integer
    Private _remito_linea_id As Integer
    Private _cantidad As Decimal
    ''' <summary>
    ''' Row-state marker that no query reads or writes; only Clone copies it, and the constructor
    ''' leaves it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Returns every link row whose factura_linea_id is in the given list. The ids are joined into
    ''' the SQL text as integers, so {3, 7} becomes "IN (3,7)". Rows come back in whatever order
    ''' MySQL returns them.
    ''' </summary>
    Public Shared Function FillListByFacturaLineaIds(FacturaLineaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_remito_linea)

        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim Lista As New List(Of factura_linea_remito_linea)


            ' The query is skipped for an empty list because it would produce "IN ()", which MySQL
            ' rejects; the caller gets an empty list instead.
            If FacturaLineaIDs.Count > 0 Then
                Cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f 
 WHERE factura_linea_id IN (" & String.Join(",", FacturaLineaIDs.Select(Function(x) x.ToString)) & ")"
                Cmd.Connection = _Conexion

                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)

                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End If

            FillListByFacturaLineaIds = Lista

        End Using
    End Function


    ''' <summary>
    ''' Same lookup as FillListByFacturaLineaIds but filtered on remito_linea_id, and it takes no
    ''' connection argument.
    ''' </summary>
    Public Shared Function FillListByRemitoLineaIds(RemitoLineaIDs As List(Of Integer)) As List(Of factura_linea_remito_linea)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim Lista As New List(Of factura_linea_remito_linea)


            If RemitoLineaIDs.Count > 0 Then
                Cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f 
 WHERE remito_linea_id IN (" & String.Join(",", RemitoLineaIDs.Select(Function(x) x.ToString)) & ")"
                ' The connection is always the session connection, so this function cannot join a
                ' caller's connection or transaction.
                Cmd.Connection = ClsVariablesSesion.Instancia.getConn

                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)

                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End If

            FillListByRemitoLineaIds = Lista

        End Using
    End Function

    Public Property factura_linea_id() As Integer
        Get
            factura_linea_id = _factura_linea_id
        End Get

        Set(ByVal value As Integer)
            _factura_linea_id = value
        End Set

    End Property

    Public Property remito_linea_id() As Integer
        Get
            remito_linea_id = _remito_linea_id
        End Get

        Set(ByVal value As Integer)
            _remito_linea_id = value
        End Set

    End Property

    Public Property cantidad() As Decimal
        Get
            cantidad = _cantidad
        End Get

        Set(ByVal value As Decimal)
            _cantidad = value
        End Set

    End Property


    Public Property EstadoFila() As Char
        Get
            EstadoFila = _EstadoFila
        End Get

        Set(ByVal value As Char)
            _EstadoFila = value
        End Set

    End Property

    Private _Factura_linea As factura_linea
    Public Property Factura_linea() As factura_linea
        Get
            ' On first read an empty factura_linea is created and cached. It is loaded from the
            ' database only when factura_linea_id is above 0, so with an id of 0 the cached object
            ' stays blank. It is not refreshed if factura_linea_id changes later, unless the
            ' setter replaces it.
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Factura_linea = _Factura_linea
        End Get

        Set(ByVal value As factura_linea)
            _Factura_linea = value
        End Set

    End Property

    Private _Remito_linea As remito_linea
    Public Property Remito_linea() As remito_linea
        Get
            ' Same lazy load as Factura_linea, keyed on _remito_linea_id; an id of 0 leaves a
            ' blank cached remito_linea.
            If _Remito_linea Is Nothing Then
                _Remito_linea = New remito_linea
                If _remito_linea_id > 0 Then _Remito_linea.FillByremito_linea(_remito_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Remito_linea = _Remito_linea
        End Get

        Set(ByVal value As remito_linea)
            _Remito_linea = value
        End Set

    End Property

    ''' <summary>
    ''' Column list used by every SELECT here. It relies on the table alias f that each query
    ''' declares, and CargarFila reads exactly these three column names, so all three places must
    ''' change together.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            CAMPOS = "f.factura_linea_id,f.remito_linea_id,f.cantidad"
        End Get
    End Property
    ''' <summary>
    ''' New objects start with both ids and the quantity at 0; CargarFila uses the same 0 for NULL
    ''' columns.
    ''' </summary>
    Public Sub New()

        factura_linea_id = 0
        remito_linea_id = 0
        cantidad = 0

    End Sub

    ''' <summary>
    ''' Copies only the four scalar fields. The cached Factura_linea and Remito_linea objects are
    ''' not carried over, so the clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As factura_linea_remito_linea
        Clone = New factura_linea_remito_linea
        Clone.factura_linea_id = Me.factura_linea_id
        Clone.remito_linea_id = Me.remito_linea_id
        Clone.cantidad = Me.cantidad
        Clone.EstadoFila = Me.EstadoFila
    End Function

    ''' <summary>
    ''' Returns every row in the table with no filter; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_remito_linea)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f"
            Cmd.Connection = _Conexion

            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)

            FillList = Lista

        End Using
    End Function

    ''' <summary>
    ''' Parameterized lookup of all rows for one factura_linea_id.
    ''' </summary>
    Public Shared Function FillListByFactura_linea(factura_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_remito_linea)

        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f
"
            ' The literal on the previous line ends with a line break, which separates the alias f
            ' from WHERE; without it the text would read "fWHERE".
            Cmd.CommandText &= "WHERE factura_linea_id = ?factura_linea_id"
            Cmd.Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)

            FillListByFactura_linea = Lista

        End Using

    End Function

    ''' <summary>
    ''' Parameterized lookup of all rows for one remito_linea_id, using the same line-break join as
    ''' FillListByFactura_linea.
    ''' </summary>
    Public Shared Function FillListByRemito_linea(remito_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_remito_linea)

        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f
"
            Cmd.CommandText &= "WHERE remito_linea_id = ?remito_linea_id"
            Cmd.Parameters.AddWithValue("?remito_linea_id", remito_linea_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)

            FillListByRemito_linea = Lista

        End Using

    End Function

    ''' <summary>
    ''' Appends one new object per row to the caller's list without clearing it first, so calling it
    ''' twice on the same list gives duplicates. A table with no rows leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_linea_remito_linea))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim rec As New factura_linea_remito_linea
                CargarFila(Fila, rec)
                Lista.Add(rec)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Copies the three columns into the object and turns DBNull into 0. The row must contain all
    ''' three column names, or the indexer throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_linea_remito_linea)
        If Fila("factura_linea_id") IsNot System.DBNull.Value Then O.factura_linea_id = CInt(Fila("factura_linea_id")) Else O.factura_linea_id = 0
        If Fila("remito_linea_id") IsNot System.DBNull.Value Then O.remito_linea_id = CInt(Fila("remito_linea_id")) Else O.remito_linea_id = 0
        If Fila("cantidad") IsNot System.DBNull.Value Then O.cantidad = CDec(Fila("cantidad")) Else O.cantidad = 0
    End Sub

    ''' <summary>
    ''' The WHERE clause uses the object's current factura_linea_id and remito_linea_id properties,
    ''' so both must be set before calling.
    ''' </summary>
    Public Sub FillByfactura_linea_remito_linea(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f WHERE factura_linea_id=?factura_linea_id AND remito_linea_id=?remito_linea_id"

            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("factura_linea_id", factura_linea_id)
            Cmd.Parameters.AddWithValue("remito_linea_id", remito_linea_id)


            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)

            Dim Dt As New DataTable
            Da.Fill(Dt)

            ' Only the first matching row is loaded. If nothing matches, the object keeps the
            ' values it already had.
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Inserts this object as a new row and returns its factura_linea_id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _Reader As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction

        Using com As New MySql.Data.MySqlClient.MySqlCommand

            ' The connection is opened here if needed but never closed, so the caller still owns
            ' it afterwards.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' A transaction from the caller is reused and left open, so the caller decides when to
            ' commit. Otherwise a local one is started and committed or rolled back inside this
            ' method.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If


            com.Transaction = Tran

            com.Connection = _Conexion
            Try


                com.CommandText = "INSERT INTO factura_linea_remito_linea (factura_linea_id,remito_linea_id,cantidad) VALUES (?factura_linea_id,?remito_linea_id,?cantidad)"

                com.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = factura_linea_id
                com.Parameters.Add("?remito_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = remito_linea_id
                com.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 6).Value = cantidad

                com.ExecuteNonQuery()

                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' Rethrows a plain Exception that carries only the message text, so callers cannot
                ' catch the original MySQL exception type.
                Throw New Exception(ex.Message)

            End Try

            ' Returns the id the object already held, not a generated key. For example,
            ' factura_linea_id 12 returns 12.
            Insert = factura_linea_id


        End Using

    End Function

    ''' <summary>
    ''' Changes only cantidad on the row matched by the id pair. It returns True whenever no
    ''' exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _Reader As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction

        Using com As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If


            com.Transaction = Tran

            com.Connection = _Conexion
            Try


                com.CommandText = "UPDATE factura_linea_remito_linea " &
       "SET cantidad=?cantidad " &
       "WHERE factura_linea_id=?factura_linea_id AND remito_linea_id=?remito_linea_id"
                com.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = factura_linea_id
                com.Parameters.Add("?remito_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = remito_linea_id
                com.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 6).Value = cantidad


                com.ExecuteNonQuery()

                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)

            End Try


            Update = True

        End Using

    End Function

    ''' <summary>
    ''' Inserts the row; if it collides with an existing unique key, only cantidad is overwritten
    ''' with the new value.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _Reader As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction

        Using com As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If


            com.Transaction = Tran

            com.Connection = _Conexion
            Try


                com.CommandText = "INSERT INTO factura_linea_remito_linea (factura_linea_id,remito_linea_id,cantidad) VALUES (?factura_linea_id,?remito_linea_id,?cantidad)
 ON DUPLICATE KEY UPDATE cantidad=?cantidad"

                com.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = factura_linea_id
                com.Parameters.Add("?remito_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = remito_linea_id
                com.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 6).Value = cantidad

                com.ExecuteNonQuery()

                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)

            End Try

            ' When the driver reports a positive LastInsertedId, that value is copied into
            ' factura_linea_id. The return value is LastInsertedId cast to Integer either way, so
            ' a report of 0 leaves the id unchanged and returns 0.
            If com.LastInsertedId > 0 Then
                factura_linea_id = CInt(com.LastInsertedId)
            End If

            InsertUpdate = CInt(com.LastInsertedId)

        End Using

    End Function

    ''' <summary>
    ''' Removes the row matched by both ids. It returns True whenever no exception occurs, whether
    ''' or not a row existed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _Reader As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction

        Using com As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If


            com.Transaction = Tran

            com.Connection = _Conexion
            Try


                com.CommandText = "DELETE FROM factura_linea_remito_linea " &
                        "WHERE factura_linea_id=?factura_linea_id AND remito_linea_id=?remito_linea_id"

                com.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = factura_linea_id
                com.Parameters.Add("?remito_linea_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = remito_linea_id

                com.ExecuteNonQuery()

                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)

            End Try


            Delete = True

        End Using

    End Function


End Class
