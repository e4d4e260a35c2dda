''' <summary>
''' Maps rows of the tarjeta_promocion_plan table, a link keyed by a tarjeta_promocion_id and
''' tarjeta_cobro_id pair that carries two flags, to objects and writes them back through MySQL. The
''' shared FillList methods run a SELECT built from CAMPOS into a DataTable, and CargarLista then
''' turns each row into an object through CargarFila. Insert, Update, InsertUpdate and Delete share
''' one transaction pattern: they open the connection if it is closed, use the caller's transaction
''' or start their own, and commit or roll back only the one they started. The Tarjeta_cobro and
''' Tarjeta_promocion properties load their related objects from the session connection the first
''' time they are read.
''' </summary>
Public Class tarjeta_promocion_plan
    Public Property tarjeta_promocion_id As Integer
    Public Property tarjeta_cobro_id As Integer
    Public Property sin_percepcion As Boolean
    Public Property predeterminada As Boolean

    Public Property EstadoFila As Char

	''' <summary>
	''' Cache for the lazily loaded card; it stays Nothing until the getter first runs or a value is
	''' assigned.
	''' </summary>
	Private _Tarjeta_cobro as tarjeta_cobro
	Public Property Tarjeta_cobro As tarjeta_cobro
		Get
			' The object is built and cached on first read, even when the id is 0, so later reads
			' return the same instance. Changing tarjeta_cobro_id afterwards does not reload it
			' unless the property is set again, for example to Nothing.
			if _Tarjeta_cobro Is Nothing then
				_Tarjeta_cobro = new tarjeta_cobro()
				' An id of 0 means no card is linked, so the blank object is returned without
				' querying the database.
				if _tarjeta_cobro_id > 0 Then
					_Tarjeta_cobro.FillBytarjeta_cobro(_tarjeta_cobro_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Tarjeta_cobro
		End Get
		Set
			_Tarjeta_cobro = Value
		End Set
	End Property

	Private _Tarjeta_promocion as tarjeta_promocion
	Public Property Tarjeta_promocion As tarjeta_promocion
		Get
			' Same lazy rule as Tarjeta_cobro: one cached instance is created on first read and is
			' loaded only when tarjeta_promocion_id is above 0.
			if _Tarjeta_promocion Is Nothing then
				_Tarjeta_promocion = new tarjeta_promocion()
				if _tarjeta_promocion_id > 0 Then
					_Tarjeta_promocion.FillBytarjeta_promocion(_tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Tarjeta_promocion
		End Get
		Set
			_Tarjeta_promocion = Value
		End Set
	End Property

    ''' <summary>
    ''' Column list shared by every SELECT here. It uses the alias t, so each query must name the
    ''' table as "tarjeta_promocion_plan t", and its columns must match the names that CargarFila
    ''' reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.tarjeta_promocion_id,t.tarjeta_cobro_id,t.sin_percepcion,t.predeterminada"
        End Get
    End Property

	''' <summary>
	''' Sets ids to 0 and flags to false. These are the same defaults that CargarFila uses for NULL
	''' columns. EstadoFila is left at its default.
	''' </summary>
	public Sub new()
        Me.tarjeta_promocion_id = 0
        Me.tarjeta_cobro_id = 0
        Me.sin_percepcion = false
        Me.predeterminada = false
    End Sub

    ''' <summary>
    ''' Returns every row of the table, in no set order. DataAdapter.Fill opens a closed connection
    ''' and closes it again afterwards. An empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_plan)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of tarjeta_promocion_plan)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t"
                .Connection = _Conexion
            End With

            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt = New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function


    ''' <summary>
    ''' Returns the plans linked to one card. The id is passed as a parameter, not joined into the
    ''' SQL. An id with no rows gives an empty list.
    ''' </summary>
    Public Shared Function FillListByTarjeta_cobro(tarjeta_cobro_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_plan)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of tarjeta_promocion_plan)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t" & vbCrLf
                .CommandText += "WHERE tarjeta_cobro_id = ?tarjeta_cobro_id"
                cmd.Parameters.AddWithValue("?tarjeta_cobro_id", tarjeta_cobro_id)
                .Connection = _Conexion
            End With

            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt = New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the plans linked to one promotion. It is built the same way as
    ''' FillListByTarjeta_cobro, only the WHERE column differs.
    ''' </summary>
    Public Shared Function FillListByTarjeta_promocion(tarjeta_promocion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_plan)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of tarjeta_promocion_plan)()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t" & vbCrLf
                .CommandText += "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
                cmd.Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
                .Connection = _Conexion
            End With

            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt = New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Adds one new object per row to the list it is given. It does not clear the list first, so
    ''' calling it twice on the same list would add the rows again.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion_plan))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
				Dim O As New tarjeta_promocion_plan()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column into O and maps DBNull to 0 or false. For example, a row with
    ''' tarjeta_cobro_id NULL and predeterminada 1 gives tarjeta_cobro_id = 0 and predeterminada =
    ''' True. EstadoFila and the cached related objects are not touched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion_plan)
	    If Fila("tarjeta_promocion_id") IsNot DBNull.Value Then
            O.tarjeta_promocion_id = CInt(Fila("tarjeta_promocion_id"))
        Else
            O.tarjeta_promocion_id = 0
        End If

        If Fila("tarjeta_cobro_id") IsNot DBNull.Value Then
            O.tarjeta_cobro_id = CInt(Fila("tarjeta_cobro_id"))
        Else
            O.tarjeta_cobro_id = 0
        End If

        If Fila("sin_percepcion") IsNot DBNull.Value Then
            O.sin_percepcion = CBool(Fila("sin_percepcion"))
        Else
            O.sin_percepcion = false
        End If

        If Fila("predeterminada") IsNot DBNull.Value Then
            O.predeterminada = CBool(Fila("predeterminada"))
        Else
            O.predeterminada = false
        End If

    End Sub

    ''' <summary>
    ''' Filters on tarjeta_promocion_id alone and loads only the first row returned. If no row
    ''' matches, the object keeps its current values and no error is raised.
    ''' </summary>
    Public Sub FillBytarjeta_promocion_plan(ByVal Id as Integer, ByRef _Conexion as MySql.Data.MySqlClient.MySqlConnection)
        Using _Mysqlc = New MySql.Data.MySqlClient.MySqlCommand()
            With _Mysqlc
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t WHERE tarjeta_promocion_id=?id"
                .Connection=_Conexion
                .Parameters.AddWithValue("id", Id)
            End With
            Dim _Da = New MySql.Data.MySqlClient.MySqlDataAdapter(_Mysqlc)
            Dim _Dt = New DataTable()
            _Da.Fill(_Dt)
            if _Dt.Rows.Count > 0 Then
                CargarFila(_Dt.Rows(0), Me)
            End If
        End Using
	End Sub

    ''' <summary>
    ''' Copies the four columns and EstadoFila. The cached Tarjeta_cobro and Tarjeta_promocion
    ''' objects are not copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_promocion_plan
        Dim Clon = New tarjeta_promocion_plan()
        With Clon
			.tarjeta_promocion_id = Me.tarjeta_promocion_id
            .tarjeta_cobro_id = Me.tarjeta_cobro_id
            .sin_percepcion = Me.sin_percepcion
            .predeterminada = Me.predeterminada
			.EstadoFila = Me.EstadoFila
        End With
        Return Clon
    End Function

    ''' <summary>
    ''' Adds one row with all four columns. If it fails, any transaction started here is rolled back
    ''' and the error is thrown again as a new exception that carries only the message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion as MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran as MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _p As New MySql.Data.MySqlClient.MySqlParameter()
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Dim _Command = New MySql.Data.MySqlClient.MySqlCommand()
        Try
            ' The connection is opened here but never closed in this method, so it stays open for
            ' the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With no transaction passed, the method owns myTrans and commits or rolls it back
            ' itself. With one passed, commit and rollback are left to the caller.
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            _Command.Transaction = myTrans
            _Command.Connection = _Conexion

            Try
                With _Command

                    .CommandText = "INSERT INTO tarjeta_promocion_plan " & _
                    "(tarjeta_promocion_id,tarjeta_cobro_id,sin_percepcion,predeterminada) " & _
                    "VALUES (?tarjeta_promocion_id,?tarjeta_cobro_id,?sin_percepcion,?predeterminada)"

                    _p = .Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_promocion_id

                    _p = .Parameters.Add("?tarjeta_cobro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_cobro_id

                    _p = .Parameters.Add("?sin_percepcion", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _p.Value = Me.sin_percepcion

                    _p = .Parameters.Add("?predeterminada", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _p.Value = Me.predeterminada

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then myTrans.Commit()
                End With
            Catch ex As System.Exception
                If _tran Is Nothing Then myTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Runs only after the insert succeeded. The catch block always rethrows, so a failed
            ' insert never reaches this point.
            If (_Command.LastInsertedId > 0) Then Me.tarjeta_promocion_id = CInt(_Command.LastInsertedId)
            Return CInt(_Command.LastInsertedId)
        Finally
            ' The Finally block disposes the command on every path, including a rethrow. Any
            ' transaction started here has already been committed or rolled back by then.
            if _Command IsNot Nothing Then _Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes only the two flags of the row that matches both ids. The key columns themselves
    ''' cannot be changed this way.
    ''' </summary>
    Public Function Update(ByRef _Conexion as MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran as MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _p As New MySql.Data.MySqlClient.MySqlParameter()
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Dim _Command = New MySql.Data.MySqlClient.MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            _Command.Transaction = myTrans
            _Command.Connection = _Conexion

            Try
                With _Command

                    ' The WHERE clause needs both ids, so an object with either id at 0 matches
                    ' only a row stored with that id.
                    .CommandText = "UPDATE tarjeta_promocion_plan " & "SET sin_percepcion=?sin_percepcion,predeterminada=?predeterminada WHERE tarjeta_promocion_id=?tarjeta_promocion_id AND tarjeta_cobro_id=?tarjeta_cobro_id"

                    _p = .Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_promocion_id

                    _p = .Parameters.Add("?tarjeta_cobro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_cobro_id

                    _p = .Parameters.Add("?sin_percepcion", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _p.Value = Me.sin_percepcion

                    _p = .Parameters.Add("?predeterminada", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _p.Value = Me.predeterminada

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then myTrans.Commit()
                End With
            Catch ex As System.Exception
                If _tran Is Nothing Then myTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Returns True once the statement runs without error, even if no row matched.
            Return True
        Finally
            if _Command IsNot Nothing Then _Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the row, or if the key already exists, overwrites only the two flags. For example,
    ''' saving (promotion 4, card 2) with predeterminada True over an existing (4, 2) row changes
    ''' just that row's flags.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion as MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran as MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _p As New MySql.Data.MySqlClient.MySqlParameter()
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Dim _Command = New MySql.Data.MySqlClient.MySqlCommand()
        Try
            ' The same connection and transaction ownership rules as Insert apply here.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            _Command.Transaction = myTrans
            _Command.Connection = _Conexion

            Try
                With _Command

                    .CommandText = "INSERT INTO tarjeta_promocion_plan " & _
                    "(tarjeta_promocion_id,tarjeta_cobro_id,sin_percepcion,predeterminada) " & _
                    "VALUES (?tarjeta_promocion_id,?tarjeta_cobro_id,?sin_percepcion,?predeterminada)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE " &
                    "sin_percepcion=?sin_percepcion,predeterminada=?predeterminada"

                    _p = .Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_promocion_id

                    _p = .Parameters.Add("?tarjeta_cobro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_cobro_id

                    _p = .Parameters.Add("?sin_percepcion", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _p.Value = Me.sin_percepcion

                    _p = .Parameters.Add("?predeterminada", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _p.Value = Me.predeterminada

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then myTrans.Commit()
                End With
            Catch ex As System.Exception
                If _tran Is Nothing Then myTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            If (_Command.LastInsertedId > 0) Then
                Me.tarjeta_promocion_id = CInt(_Command.LastInsertedId)
            End If
            Return CInt(_Command.LastInsertedId)
        Finally
            if _Command IsNot Nothing Then _Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row that matches both ids, inside the same transaction pattern as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion as MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran as MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _p As New MySql.Data.MySqlClient.MySqlParameter()
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Dim _Command = New MySql.Data.MySqlClient.MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            _Command.Transaction = myTrans
            _Command.Connection = _Conexion

            Try
                With _Command
                    .CommandText = "DELETE FROM tarjeta_promocion_plan WHERE tarjeta_promocion_id=?tarjeta_promocion_id AND tarjeta_cobro_id=?tarjeta_cobro_id"

                    _p = .Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_promocion_id

                    _p = .Parameters.Add("?tarjeta_cobro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    _p.Value = Me.tarjeta_cobro_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then myTrans.Commit()
                End With
            Catch ex As System.Exception
                If _tran Is Nothing Then myTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Returns True whenever the DELETE runs without error, including when no row matched.
            Return true
        Finally
            if _Command IsNot Nothing Then _Command.Dispose()
        End Try
    End Function

End Class
