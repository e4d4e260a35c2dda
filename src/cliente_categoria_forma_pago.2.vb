' Maps rows of the cliente_categoria_forma_pago table, which pairs a cliente_categoria_id with a
' forma_pago_id, to objects and back through MySQL commands. The shared FillList methods run a
' SELECT over CAMPOS, fill a DataTable and pass it to CargarLista, which builds one object per row
' through CargarFila. The instance methods Insert, Update, InsertUpdate and Delete write the
' object's two ids as parameters. Each of them opens the connection if it is closed, then either
' joins the caller's transaction or runs its own. The related cliente_categoria and forma_pago
' objects are loaded lazily through the session connection the first time their properties are
' read.
Imports MySql.Data.MySqlClient
Public Class cliente_categoria_forma_pago
	Private _cliente_categoria_id As Integer
	Public Property cliente_categoria_id() As Integer
        Get
            Return _cliente_categoria_id
        End Get
        Set(value As Integer)
            _cliente_categoria_id = value
        End Set
    End Property

    Private _forma_pago_id As Integer
    Public Property forma_pago_id() As Integer
        Get
            Return _forma_pago_id
        End Get
        Set(value As Integer)
            _forma_pago_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Cliente_categoria As cliente_categoria
    ''' <summary>
    ''' Built on first read and then cached. A new cliente_categoria is created and is filled from
    ''' the database with the session connection only when cliente_categoria_id is positive, so an
    ''' id of 0 yields an empty object. Once cached, later changes to cliente_categoria_id do not
    ''' reload it; setting the property to Nothing makes the next read rebuild it.
    ''' </summary>
    Public Property Cliente_categoria() As cliente_categoria
        Get
            If _Cliente_categoria Is Nothing Then
                _Cliente_categoria = New cliente_categoria
                If _cliente_categoria_id > 0 Then
                    _Cliente_categoria.FillBycliente_categoria(_cliente_categoria_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente_categoria
        End Get
        Set(value As cliente_categoria)
            _Cliente_categoria = value
        End Set
    End Property

    Private _Forma_pago As forma_pago
    ''' <summary>
    ''' Follows the same lazy pattern as Cliente_categoria. It is keyed by forma_pago_id, is filled
    ''' only when that id is above 0, and is cached until it is set again.
    ''' </summary>
    Public Property Forma_pago() As forma_pago
        Get
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                If _forma_pago_id > 0 Then
                    _Forma_pago.FillByforma_pago(_forma_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Forma_pago
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
        End Set
	End Property

	''' <summary>
	''' Column list shared by every SELECT in this class. It uses the alias c, so each query must
	''' name the table as c. CargarFila reads the result columns back by these same names.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
            Return "c.cliente_categoria_id,c.forma_pago_id"
		End Get
	End Property

    ''' <summary>
    ''' Both ids start at 0, which the lazy properties treat as having no related row to load.
    ''' </summary>
    Public Sub New()
		cliente_categoria_id = 0
		forma_pago_id = 0
	End Sub

    ''' <summary>
    ''' Copies only the two ids and EstadoFila. The cached related objects are not carried over, so
    ''' the clone loads its own on first access.
    ''' </summary>
    Function Clone() As cliente_categoria_forma_pago
        Dim CloneFERIADO As New cliente_categoria_forma_pago() With
	           {
	             	.cliente_categoria_id = cliente_categoria_id,
                    .forma_pago_id = forma_pago_id,
                    .EstadoFila = EstadoFila
	           }
        Return CloneFERIADO
    End Function


	''' <summary>
	''' Returns one object per table row, or an empty list when the table is empty. DataAdapter.Fill
	''' opens a closed connection for the query and closes it again afterwards.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_categoria_forma_pago)
		Using comm As New MySqlCommand()
			With comm
                Dim ListA As New List(Of cliente_categoria_forma_pago)
                .CommandText = "SELECT " + cliente_categoria_forma_pago.CAMPOS + " FROM cliente_categoria_forma_pago c"
				.Connection = _Conexion
				
				Dim da As New MySqlDataAdapter(comm)
				Dim Dt As New DataTable()
				da.Fill(Dt)
                cliente_categoria_forma_pago.CargarLista(Dt, ListA)
				Return ListA
			End With
		End Using
	End Function

    Public Shared Function FillListByCliente_categoria(cliente_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_categoria_forma_pago)
        Using comm As New MySqlCommand()
            With comm
                Dim ListA As New List(Of cliente_categoria_forma_pago)
                ' The line break inside the literal separates the alias c from the WHERE appended
                ' next. Without it the text would read "cWHERE".
                .CommandText = "SELECT " + cliente_categoria_forma_pago.CAMPOS + " FROM cliente_categoria_forma_pago c
"
                .CommandText += "WHERE cliente_categoria_id = ?cliente_categoria_id"
                ' The ?name placeholder is the MySQL connector's parameter syntax, so the id is
                ' sent as a value rather than spliced into the SQL.
                .Parameters.AddWithValue("?cliente_categoria_id", cliente_categoria_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                cliente_categoria_forma_pago.CargarLista(Dt, ListA)
                Return ListA
            End With
        End Using
    End Function
    Public Shared Function FillListByForma_pago(forma_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_categoria_forma_pago)
        Using comm As New MySqlCommand()
            With comm
                Dim ListA As New List(Of cliente_categoria_forma_pago)
                .CommandText = "SELECT " + cliente_categoria_forma_pago.CAMPOS + " FROM cliente_categoria_forma_pago c
"
                ' The filter is bound the same way here, but by forma_pago_id, returning every
                ' category linked to one payment form.
                .CommandText += "WHERE forma_pago_id = ?forma_pago_id"
                .Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                cliente_categoria_forma_pago.CargarLista(Dt, ListA)
                Return ListA
            End With
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given rather than replacing it, keeping the DataTable's row order.
    ''' When there are zero rows the list is left as passed.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_categoria_forma_pago))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim nuevacliente_categoria_forma_pago As New cliente_categoria_forma_pago()
                cliente_categoria_forma_pago.CargarFila(Fila, nuevacliente_categoria_forma_pago)
				Lista.Add(nuevacliente_categoria_forma_pago)
			Next
		End If
    End Sub

    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_categoria_forma_pago)
        ' A DBNull column becomes Nothing, which for an Integer is 0, the same value the
        ' constructor sets.
        If Not Fila("cliente_categoria_id") Is DBNull.Value Then O.cliente_categoria_id = CInt(Fila("cliente_categoria_id")) Else O.cliente_categoria_id = Nothing
        If Not Fila("forma_pago_id") Is DBNull.Value Then O.forma_pago_id = CInt(Fila("forma_pago_id")) Else O.forma_pago_id = Nothing
    End Sub

    ''' <summary>
    ''' The query is keyed by the object's current cliente_categoria_id and forma_pago_id
    ''' properties. When a row matches, its values are copied back into this instance through
    ''' CargarFila; when none matches, the instance is left unchanged.
    ''' </summary>
    Public Sub FillBycliente_categoria_forma_pago(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand()
            With comm
                .CommandText = "SELECT " + cliente_categoria_forma_pago.CAMPOS + " FROM cliente_categoria_forma_pago c WHERE cliente_categoria_id=?cliente_categoria_id AND forma_pago_id=?forma_pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?cliente_categoria_id", cliente_categoria_id)
                .Parameters.AddWithValue("?forma_pago_id", forma_pago_id)

                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    cliente_categoria_forma_pago.CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
	End Sub

    ''' <summary>
    ''' When the caller passes a transaction, the insert runs inside it and commit or rollback is
    ''' left to the caller. Otherwise a transaction is begun here and committed or rolled back
    ''' before returning.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim strsql As String
        Using cmd As New MySqlCommand
            ' Only the Closed state triggers an open, and the connection is not closed afterwards,
            ' so the caller keeps ownership of it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                strsql = "INSERT INTO cliente_categoria_forma_pago (cliente_categoria_id,forma_pago_id) VALUES (?cliente_categoria_id,?forma_pago_id)"
                cmd.CommandText = strsql
                ' Both ids are sent as unsigned 32-bit parameters with size 10.
                p = cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.UInt32, 10)
                p.Value = cliente_categoria_id
                p = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                p.Value = forma_pago_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The error is rethrown as a plain Exception carrying only the original message,
                ' so callers see Exception rather than MySqlException.
                Throw New Exception(ex.Message)
            End Try
            ' Returns the driver's LastInsertedId, converted with CInt.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Uses the same transaction and connection handling as Insert. It returns True whenever no
    ''' exception is raised, whatever the number of rows affected.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim strsql As String
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' The same two parameters supply both the SET values and the WHERE key.
                strsql = "UPDATE cliente_categoria_forma_pago SET cliente_categoria_id=?cliente_categoria_id, forma_pago_id=?forma_pago_id WHERE cliente_categoria_id=?cliente_categoria_id AND forma_pago_id=?forma_pago_id"
                cmd.CommandText = strsql
                p = cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.UInt32, 10)
                p.Value = cliente_categoria_id
                p = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                p.Value = forma_pago_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the pair. If it collides with an existing key, the ON DUPLICATE KEY clause turns the
    ''' statement into an update of forma_pago_id instead of an error. Transaction handling matches
    ''' Insert.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim strsql As String
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                strsql = "INSERT INTO cliente_categoria_forma_pago (cliente_categoria_id,forma_pago_id) VALUES (?cliente_categoria_id,?forma_pago_id)
 ON DUPLICATE KEY UPDATE forma_pago_id=?forma_pago_id"
                cmd.CommandText = strsql
                p = cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.UInt32, 10)
                p.Value = cliente_categoria_id
                p = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                p.Value = forma_pago_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' When the driver reports a positive id, it is copied into cliente_categoria_id.
            ' Otherwise the fields are left as they are, and the method returns the same id, which
            ' is 0 when none was reported.
            If cmd.LastInsertedId > 0 Then
                Me.cliente_categoria_id = CInt(cmd.LastInsertedId)
            End If
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function


	''' <summary>
	''' Removes the row matching both current ids, with transaction handling as in Insert. It
	''' returns True whenever no exception occurs, even if no row matched.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim strsql As String
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                strsql = "DELETE FROM cliente_categoria_forma_pago WHERE cliente_categoria_id=?cliente_categoria_id AND forma_pago_id=?forma_pago_id"
                cmd.CommandText = strsql
                p = cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.UInt32, 10)
                p.Value = cliente_categoria_id
                p = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                p.Value = forma_pago_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
