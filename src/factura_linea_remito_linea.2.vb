' Maps rows of the factura_linea_remito_linea table to objects of this class, where each row pairs
' a factura_linea_id with a remito_linea_id and a cantidad. The shared FillList methods build a
' SELECT from the CAMPOS column list and fill a DataTable through a MySqlDataAdapter. CargarLista
' then passes each row to CargarFila, which copies it into a new object and turns DBNull into 0.
' Insert, Update, InsertUpdate and Delete all follow one pattern: open the connection if it is
' closed, then use the caller's transaction or start one of their own. They commit or roll back
' only a transaction they started. The Factura_linea and Remito_linea properties load their
' related objects lazily on first read, using the session connection.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class factura_linea_remito_linea
    'Hace falta aclarar que en todas las propiedades que sean objetos anidados, como por ejemplo  comprobante_detalle
    'se genera la propiedad comprobante_detalleID para facilitar la carga. 
    Public Shared Function FillListByFacturaLineaIds(FacturaLineaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_linea_remito_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            ' An empty id list returns an empty list without running a query. This keeps the SQL
            ' from ending in "IN ()", which MySQL rejects as a syntax error.
            If FacturaLineaIDs.Count > 0 Then
                With cmd
                    ' The ids are Integers, so the joined text holds only digits and commas. For
                    ' example, {4, 7, 9} becomes "IN (4,7,9)". A repeated id is just listed twice
                    ' and does not duplicate the rows returned.
                    .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f 
 WHERE factura_linea_id IN (" & String.Join(",", FacturaLineaIDs.Select(Function(x) x.ToString())) & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Works like FillListByFacturaLineaIds but filters on remito_linea_id. It takes no connection
    ''' argument and uses ClsVariablesSesion.Instancia.getConn instead.
    ''' </summary>
    Public Shared Function FillListByRemitoLineaIds(RemitoLineaIDs As List(Of Integer)) As List(Of factura_linea_remito_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            If RemitoLineaIDs.Count > 0 Then
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f 
 WHERE remito_linea_id IN (" & String.Join(",", RemitoLineaIDs.Select(Function(x) x.ToString())) & ")"
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' factura_linea_id and remito_linea_id together form the pair that Update, Delete and
    ''' FillByfactura_linea_remito_linea put in their WHERE clauses.
    ''' </summary>
    Private _factura_linea_id As Integer
    Public Property factura_linea_id() As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(ByVal value As Integer)
            _factura_linea_id = value
        End Set
    End Property
    Private _remito_linea_id As Integer
    Public Property remito_linea_id() As Integer
        Get
            Return _remito_linea_id
        End Get
        Set(ByVal value As Integer)
            _remito_linea_id = value
        End Set
    End Property
    ''' <summary>
    ''' Every write sends this value as MySqlDbType.Decimal with size 6.
    ''' </summary>
    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return _cantidad
        End Get
        Set(ByVal value As Decimal)
            _cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' No database method in this class reads or writes EstadoFila; only Clone copies it. New does
    ''' not set it, so it starts at the default Char value.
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
    Private _Factura_linea As factura_linea
    Public Property Factura_linea() As factura_linea
        Get
            ' The first read creates an empty factura_linea and fills it only when
            ' factura_linea_id is positive. With id 0 the caller gets a blank object, and that
            ' object stays cached. Changing factura_linea_id later does not reload it unless the
            ' property is first set to Nothing.
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If Me.factura_linea_id > 0 Then
                    _Factura_linea.FillByfactura_linea(Me.factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(ByVal value As factura_linea)
            _Factura_linea = value
        End Set
    End Property
    Private _Remito_linea As remito_linea
    Public Property Remito_linea() As remito_linea
        Get
            ' Same lazy load as Factura_linea, but this one checks the backing field
            ' _remito_linea_id directly. Any remito_linea it creates stays cached in the same way.
            If _Remito_linea Is Nothing Then
                _Remito_linea = New remito_linea
                If Me._remito_linea_id > 0 Then
                    _Remito_linea.FillByremito_linea(Me._remito_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Remito_linea
        End Get
        Set(ByVal value As remito_linea)
            _Remito_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias f, so each SELECT that uses CAMPOS must alias the table as f.
    ''' CargarFila reads these columns back by their names without the prefix.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.factura_linea_id,f.remito_linea_id,f.cantidad"
        End Get
    End Property

    Public Sub New()
        factura_linea_id = 0
        remito_linea_id = 0
        cantidad = 0
    End Sub

    ''' <summary>
    ''' Copies the four scalar values but not the cached Factura_linea or Remito_linea objects. The
    ''' clone loads those again lazily on first access.
    ''' </summary>
    Public Function Clone() As factura_linea_remito_linea
        Dim factura_linea_remito_lineaClon As New factura_linea_remito_linea
        With factura_linea_remito_lineaClon
            .factura_linea_id = factura_linea_id
            .remito_linea_id = remito_linea_id
            .cantidad = cantidad
            .EstadoFila = EstadoFila
        End With
        Return factura_linea_remito_lineaClon
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_linea_remito_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            With cmd
                ' Has no WHERE clause, so it returns every row in the table.
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByFactura_linea(factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea_remito_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            With cmd
                ' The text ends with a line break, so the WHERE appended below starts on its own
                ' line instead of running into the alias f.
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f
"
                'Agregar aqui los filtros
                .CommandText &= "WHERE factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByRemito_linea(remito_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea_remito_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_linea_remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f
"
                'Agregar aqui los filtros
                .CommandText &= "WHERE remito_linea_id = ?remito_linea_id"
                .Parameters.AddWithValue("?remito_linea_id", remito_linea_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list it is given and does not clear it first. The Count check only skips the
    ''' loop when there are no rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_linea_remito_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New factura_linea_remito_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each cell comes back as Object and is converted implicitly on assignment. A NULL column
    ''' becomes 0, so a NULL id cannot be told apart from an unset one.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_linea_remito_linea)
        If Fila("factura_linea_id") IsNot DBNull.Value Then
            O.factura_linea_id = Fila("factura_linea_id")
        Else
            O.factura_linea_id = 0
        End If
        If Fila("remito_linea_id") IsNot DBNull.Value Then
            O.remito_linea_id = Fila("remito_linea_id")
        Else
            O.remito_linea_id = 0
        End If
        If Fila("cantidad") IsNot DBNull.Value Then
            O.cantidad = Fila("cantidad")
        Else
            O.cantidad = 0
        End If
    End Sub

    Public Sub FillByfactura_linea_remito_linea(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' The row is selected by the factura_linea_id and remito_linea_id already set on
                ' this instance.
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_remito_linea f WHERE factura_linea_id=?factura_linea_id AND remito_linea_id=?remito_linea_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("factura_linea_id", factura_linea_id)
                .Parameters.AddWithValue("remito_linea_id", remito_linea_id)
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                ' When no row matches, the instance keeps its current values.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' Opens the connection only if it is not already open, and leaves it open afterwards.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Only when no transaction is passed does this method begin, commit and roll back its
            ' own. A caller that passes _tran keeps control of commit and rollback, so several
            ' writes can be grouped together.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO factura_linea_remito_linea (factura_linea_id,remito_linea_id,cantidad) VALUES (?factura_linea_id,?remito_linea_id,?cantidad)"

                ' The parameter names match the ?name placeholders in the INSERT text.
                p = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.factura_linea_id
                p = cmd.Parameters.Add("?remito_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.remito_linea_id
                p = cmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 6)
                p.Value = Me.cantidad

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message. The
                ' original exception type and stack trace are not attached.
                Throw New Exception(ex.Message)
            End Try
            ' Returns the factura_linea_id the object already had; no generated key is read back
            ' after the INSERT.
            Return Me.factura_linea_id
        End Using
    End Function

    ''' <summary>
    ''' Changes only cantidad on the row matching the id pair. It returns True whenever no exception
    ''' is thrown, even if no row matched, because the ExecuteNonQuery result is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE factura_linea_remito_linea SET cantidad=?cantidad WHERE factura_linea_id=?factura_linea_id AND remito_linea_id=?remito_linea_id"
                p = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.factura_linea_id
                p = cmd.Parameters.Add("?remito_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.remito_linea_id
                p = cmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 6)
                p.Value = Me.cantidad

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' When the insert collides with an existing unique or primary key, MySQL
                ' overwrites only cantidad on that row. The other columns are left as they were.
                cmd.CommandText = "INSERT INTO factura_linea_remito_linea (factura_linea_id,remito_linea_id,cantidad) VALUES (?factura_linea_id,?remito_linea_id,?cantidad)
 ON DUPLICATE KEY UPDATE cantidad=?cantidad"

                p = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.factura_linea_id
                p = cmd.Parameters.Add("?remito_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.remito_linea_id
                p = cmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 6)
                p.Value = Me.cantidad

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Runs after the commit or rollback handling. When LastInsertedId is positive, it is
            ' copied into factura_linea_id. When it is 0 or less, factura_linea_id is left as it
            ' was, and that value is still what the method returns.
            If (cmd.LastInsertedId > 0) Then
                factura_linea_id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row matching both ids. It returns True whenever no exception is thrown,
    ''' including when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM factura_linea_remito_linea WHERE factura_linea_id=?factura_linea_id AND remito_linea_id=?remito_linea_id"
                p = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.factura_linea_id
                p = cmd.Parameters.Add("?remito_linea_id", MySqlDbType.Int32, 10)
                p.Value = Me.remito_linea_id

                ' Uses the same transaction ownership as Insert: it commits here only if it
                ' started the transaction itself.
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
