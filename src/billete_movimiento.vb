''' <summary>
''' Maps rows of the billete_movimiento MySQL table to objects and writes them back. Shared FillList
''' methods select the CAMPOS columns, with an optional filter on proceso_id, sucursal_id or
''' billete_id, into a DataTable, then CargarLista and CargarFila turn each row into an instance.
''' Instance methods Insert, Update, InsertUpdate and Delete each run one statement, in their own
''' transaction unless the caller passes one. Insert and InsertUpdate then reload the row through
''' FillBybillete_movimiento so the object holds the server-side timestamp. The Proceso, Billete and
''' Sucursal properties load related records lazily through the session connection.
''' </summary>
Public Class billete_movimiento
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _tipo As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Private _fechahora As Date
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property
    Private _billete_id As Integer
    Public Property billete_id() As Integer
        Get
            Return _billete_id
        End Get
        Set(ByVal value As Integer)
            _billete_id = value
        End Set
    End Property
    Private _proceso_id As Integer
    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal value As Integer)
            _proceso_id = value
        End Set
    End Property
    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
        End Set
    End Property
    ''' <summary>
    ''' EstadoFila is neither read from nor written to the table by this class; only Clone copies
    ''' it, so callers set and use it themselves.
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
    Private _Proceso As proceso
    Public Property Proceso() As proceso
        Get
            ' The related object is built on first read and cached. If proceso_id is 0 or
            ' negative, an empty proceso is cached and returned without a query. Changing
            ' proceso_id after the first read does not reload it; assign the property or set it to
            ' Nothing to force a new load.
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If _proceso_id > 0 Then
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(ByVal value As proceso)
            _Proceso = value
        End Set
    End Property
    Private _Billete As billete
    Public Property Billete() As billete
        Get
            ' Same lazy pattern as Proceso: an id of 0 gives an empty, unloaded billete, and the
            ' cached instance survives later changes to billete_id.
            If _Billete Is Nothing Then
                _Billete = New billete
                If _billete_id > 0 Then
                    _Billete.FillBybillete(_billete_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Billete
        End Get
        Set(ByVal value As billete)
            _Billete = value
        End Set
    End Property
    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            ' Same lazy pattern: the sucursal is queried through the session connection only on
            ' first read and only when sucursal_id is positive.
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    _Sucursal.FillBysucursal(_sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property
    ''' <summary>
    ''' Every SELECT here aliases the table as b, so these prefixed names must keep matching that
    ''' alias. CargarFila reads the resulting columns by their bare names (id, tipo, ...), so adding
    ''' a column means updating both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "b.id,b.tipo,b.fechahora,b.billete_id,b.proceso_id,b.sucursal_id"
        End Get
    End Property
    ''' <summary>
    ''' These defaults match the values CargarFila substitutes for NULL columns. The date string is
    ''' converted implicitly to Date, so a fresh object and a row with NULL fechahora look alike.
    ''' </summary>
    Public Sub New()
        id = 0
        tipo = ""
        fechahora = "1900-01-01 00:00:00"
        billete_id = 0
        proceso_id = 0
        sucursal_id = 0
    End Sub
	''' <summary>
	''' Loads every row of the table with no filter or ordering. An empty table yields an empty
	''' list, not Nothing.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of billete_movimiento)
        Using command As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As List(Of billete_movimiento) = New List(Of billete_movimiento)
            command.CommandText = "SELECT " & CAMPOS & 
			" FROM billete_movimiento b"
            command.Connection = _Conexion
            Dim da As MySql.Data.MySqlClient.MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function        
    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of billete_movimiento)
        Using command As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As List(Of billete_movimiento) = New List(Of billete_movimiento)
            ' The string ends with a line break, which keeps FROM ... b separate from the WHERE
            ' clause appended next.
            command.CommandText = "SELECT " & CAMPOS & 
			" FROM billete_movimiento b
"
command.CommandText &= "WHERE proceso_id = ?proceso_id"
' The value is bound as a parameter rather than concatenated into the SQL; an id that matches
' nothing simply returns an empty list.
command.Parameters.AddWithValue("?proceso_id",proceso_id)
            command.Connection = _Conexion
            Dim da As MySql.Data.MySqlClient.MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
	Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of billete_movimiento)
        Using command As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As List(Of billete_movimiento) = New List(Of billete_movimiento)
            command.CommandText = "SELECT " & CAMPOS & 
			" FROM billete_movimiento b
"
' Same construction as FillListByProceso, filtering on the branch column instead.
command.CommandText &= "WHERE sucursal_id = ?sucursal_id"
command.Parameters.AddWithValue("?sucursal_id",sucursal_id)
            command.Connection = _Conexion
            Dim da As MySql.Data.MySqlClient.MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
	Public Shared Function FillListByBillete(ByVal billete_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of billete_movimiento)
        Using command As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As List(Of billete_movimiento) = New List(Of billete_movimiento)
            command.CommandText = "SELECT " & CAMPOS & 
			" FROM billete_movimiento b
"
' Same construction again, returning every movement recorded for one billete.
command.CommandText &= "WHERE billete_id = ?billete_id"
command.Parameters.AddWithValue("?billete_id",billete_id)
            command.Connection = _Conexion
            Dim da As MySql.Data.MySqlClient.MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
	
    ''' <summary>
    ''' Appends to the list passed in rather than replacing it, so a caller could accumulate several
    ''' tables into one list. A table with no rows leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of billete_movimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New billete_movimiento
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull and falls back to the constructor's default, so a row with
    ''' NULLs still yields a complete object. Non-null values are assigned through implicit
    ''' conversion, so a value that does not fit the target type throws here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As billete_movimiento)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
        If Fila.Item("tipo") IsNot DBNull.Value Then
            O.tipo = Fila.Item("tipo")
        Else
            O.tipo = ""
        End If
        If Fila.Item("fechahora") IsNot DBNull.Value Then
            ' The date is formatted to text and parsed back with Date.Parse, so the result depends
            ' on the current culture's date format for both steps.
            O.fechahora = Date.Parse(Fila.Item("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Fila.Item("billete_id") IsNot DBNull.Value Then
            O.billete_id = Fila.Item("billete_id")
        Else
            O.billete_id = 0
        End If
        If Fila.Item("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = Fila.Item("proceso_id")
        Else
            O.proceso_id = 0
        End If
        If Fila.Item("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = Fila.Item("sucursal_id")
        Else
            O.sucursal_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Reloads this instance in place from the row with the given id. If no row matches, every
    ''' field keeps its previous value, so callers cannot tell a miss from a hit by the object
    ''' alone.
    ''' </summary>
    Public Sub FillBybillete_movimiento(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using command As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            command.CommandText = "SELECT " & CAMPOS & 
			" FROM billete_movimiento b WHERE id=?id"
            command.Connection = _Conexion
            command.Parameters.AddWithValue("id", Id)
            Dim da As MySql.Data.MySqlClient.MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached Proceso, Billete and Sucursal
    ''' objects are not copied, so the clone loads its own copies lazily on first access.
    ''' </summary>
    Public Function Clone() As billete_movimiento
        Dim clon As New billete_movimiento
        clon.id = id
        clon.tipo = tipo
        clon.fechahora = fechahora
        clon.billete_id = billete_id
        clon.proceso_id = proceso_id
        clon.sucursal_id = sucursal_id
        clon.EstadoFila = EstadoFila
        Return clon
    End Function
    ''' <summary>
    ''' Inserts a new row and returns the generated id. The object's fechahora is not sent: the
    ''' server's NOW() is stored, and the reload at the end brings that value back into the object.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _MyParameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using c As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            ' Opens the connection if needed but never closes it. The connection stays open for
            ' the caller and for the reload that follows.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' A transaction is started here only when the caller passes none. Commit and rollback
            ' below run only in that case, so a transaction passed by the caller is left for the
            ' caller to finish.
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            c.Transaction = _MyTrans
            c.Connection = _Conexion
            Try
                c.CommandText = "INSERT INTO billete_movimiento (tipo,fechahora,billete_id,proceso_id,sucursal_id) VALUES (?tipo,NOW(),?billete_id,?proceso_id,?sucursal_id)"
                c.Parameters.Add("?tipo",MySql.Data.MySqlClient.MySqlDbType.Enum,0).Value = tipo
c.Parameters.Add("?billete_id",MySql.Data.MySqlClient.MySqlDbType.UInt32,10).Value = billete_id
c.Parameters.Add("?proceso_id",MySql.Data.MySqlClient.MySqlDbType.UInt32,10).Value = proceso_id
c.Parameters.Add("?sucursal_id",MySql.Data.MySqlClient.MySqlDbType.UInt32,5).Value = sucursal_id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                ' Rethrows with only the message text, so the caller gets a plain Exception rather
                ' than the original MySQL exception type.
                Throw New Exception(ex.Message)
            End Try
            ' The auto-increment value of the row just inserted. For example, if the table's next
            ' id is 57, id becomes 57 and the row is re-read so tipo and fechahora reflect what
            ' the server stored.
            id = c.LastInsertedId
            FillBybillete_movimiento(id, _Conexion)
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id, including fechahora taken from the
    ''' object. It returns True whenever no exception occurs, even if no row has that id and nothing
    ''' changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _MyParameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using c As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            c.Transaction = _MyTrans
            c.Connection = _Conexion
            Try
                c.CommandText = "UPDATE billete_movimiento SET tipo=?tipo,fechahora=?fechahora,billete_id=?billete_id,proceso_id=?proceso_id,sucursal_id=?sucursal_id WHERE id=?id"
                ' Parameters are matched by name, so the order of these Add calls does not need to
                ' follow their order in the SQL.
                c.Parameters.Add("?id",MySql.Data.MySqlClient.MySqlDbType.UInt32,10).Value = id
c.Parameters.Add("?tipo",MySql.Data.MySqlClient.MySqlDbType.Enum,0).Value = tipo
c.Parameters.Add("?fechahora",MySql.Data.MySqlClient.MySqlDbType.DateTime,0).Value = fechahora
c.Parameters.Add("?billete_id",MySql.Data.MySqlClient.MySqlDbType.UInt32,10).Value = billete_id
c.Parameters.Add("?proceso_id",MySql.Data.MySqlClient.MySqlDbType.UInt32,10).Value = proceso_id
c.Parameters.Add("?sucursal_id",MySql.Data.MySqlClient.MySqlDbType.UInt32,5).Value = sucursal_id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert in one statement. When no row has the key, a new row is inserted and fechahora comes
    ''' from NOW(). When the key exists, the ON DUPLICATE KEY branch writes the object's own
    ''' fechahora instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _MyParameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using c As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            c.Transaction = _MyTrans
            c.Connection = _Conexion
            Try
                c.CommandText = "INSERT INTO billete_movimiento (id,tipo,fechahora,billete_id,proceso_id,sucursal_id) VALUES (?id,?tipo,NOW(),?billete_id,?proceso_id,?sucursal_id)
 ON DUPLICATE KEY UPDATE tipo=?tipo,fechahora=?fechahora,billete_id=?billete_id,proceso_id=?proceso_id,sucursal_id=?sucursal_id"
				_MyParameter = c.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
                ' An id of 0 is sent as NULL so MySQL assigns a new auto-increment key. For
                ' example, a new object with id 0 takes the insert path and gets, say, id 58,
                ' while an object with id 12 whose row exists takes the update path.
                If id = 0 Then
                    _MyParameter.Value = DBNull.Value
                Else
                    _MyParameter.Value = id
                End If
                _MyParameter = c.Parameters.Add("?tipo", MySql.Data.MySqlClient.MySqlDbType.Enum,0)
_MyParameter.Value = tipo
_MyParameter = c.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime,0)
_MyParameter.Value = fechahora
_MyParameter = c.Parameters.Add("?billete_id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
_MyParameter.Value = billete_id
_MyParameter = c.Parameters.Add("?proceso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
_MyParameter.Value = proceso_id
_MyParameter = c.Parameters.Add("?sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt32,5)
_MyParameter.Value = sucursal_id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
                ' The object is refreshed and given a new id only when the driver reports a
                ' positive generated id. Otherwise the current id is returned unchanged and the
                ' object is not re-read.
                If c.LastInsertedId > 0 Then
                    id = c.LastInsertedId
                        FillBybillete_movimiento(id, _Conexion)
                End If
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Removes the row whose key equals this object's id and returns True unless an exception
    ''' occurs, including when no row matched. The object's fields are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _MyParameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using c As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            c.Transaction = _MyTrans
            c.Connection = _Conexion
            Try
                c.CommandText = "DELETE FROM billete_movimiento WHERE id=?id"
                ' With id 0, the default for an unsaved object, the statement matches no row.
                c.Parameters.Add("?id",MySql.Data.MySqlClient.MySqlDbType.UInt32,10).Value = id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
