Public Class formulario_argumento
    Public Property id As Integer
    Public Property argumento As String
    Public Property formulario_id As Integer
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Holds the parent formulario once loaded or assigned. It stays Nothing until the first Get.
    ''' </summary>
    Private _Formulario As formulario
    Public Property Formulario As formulario
        Get
            ' On first access an empty formulario is created. It is filled through
            ' FillByformulario on ClsVariablesSesion.Instancia.getConn only when formulario_id is
            ' positive, so each instance makes at most one database call here. Later changes to
            ' formulario_id are not reflected.
            If _Formulario Is Nothing Then
                _Formulario = new formulario
                if _formulario_id > 0 then _Formulario.FillByformulario(_formulario_id,ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Formulario
        End Get
        Set(value As formulario)
            _Formulario = value
        End Set
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Queries that use these columns must alias the table as f.
            Return "f.id,f.argumento,f.formulario_id"
        End Get
    End Property
	Public Sub New()
		id = 0
		argumento = ""
		formulario_id = 0
	End Sub
	Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of formulario_argumento)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of formulario_argumento)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM formulario_argumento f"
			cmd.Connection = _Conexion
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function

	''' <summary>
	''' The argument shadows the formulario_id property, so filtering uses the value passed in.
	''' </summary>
	Public Shared Function FillListByFormulario(ByVal formulario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of formulario_argumento)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of formulario_argumento)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM formulario_argumento f" + vbCrLf
			cmd.CommandText += "WHERE formulario_id = ?formulario_id"
			cmd.Parameters.AddWithValue("?formulario_id", formulario_id)
			cmd.Connection = _Conexion
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of formulario_argumento))
		' An empty result leaves Lista untouched.
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New formulario_argumento
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	''' <summary>
	''' NULL columns map to 0 for the ids and to "" for argumento, matching the defaults set by the
	''' constructor.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As formulario_argumento)
		If (Fila!id IsNot System.DBNull.Value) Then
			O.id = Fila!id
		Else
			O.id = 0
		End If
		If (Fila!argumento IsNot System.DBNull.Value) Then
			O.argumento = Fila!argumento
		Else
			O.argumento = ""
		End If
		If (Fila!formulario_id IsNot System.DBNull.Value) Then
			O.formulario_id = Fila!formulario_id
		Else
			O.formulario_id = 0
		End If
	End Sub

	''' <summary>
	''' Looks up by the Id argument. When no row matches, the current field values are kept as they
	''' were.
	''' </summary>
	Public Sub FillByformulario_argumento(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			cmd.CommandText = "SELECT " + CAMPOS + " FROM formulario_argumento f WHERE id=?id"
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("id", Id)
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila( Dt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Copies only the scalar fields, so the clone's Formulario is loaded separately on its first
	''' access.
	''' </summary>
	Public Function Clone() As formulario_argumento
		Dim O As New formulario_argumento
		O.id = id
		O.argumento = argumento
		O.formulario_id = formulario_id
		O.EstadoFila = EstadoFila
		Return O
	End Function

	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim aParam As New MySql.Data.MySqlClient.MySqlParameter
		Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			cmd.Transaction = Tran
			cmd.Connection = _Conexion
			Try
				' id is left out of the column list so the table assigns it.
				cmd.CommandText = "INSERT INTO formulario_argumento (argumento,formulario_id) VALUES (?argumento,?formulario_id)"
				cmd.Parameters.Add("?argumento", MySql.Data.MySqlClient.MySqlDbType.VarChar, 100).Value = argumento
				cmd.Parameters.Add("?formulario_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = formulario_id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then Tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			
			' The generated key is written back to id before returning, so later Update or Delete
			' calls on this instance target the new row.
			id = cmd.LastInsertedId
			Return cmd.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' id selects the row; argumento and formulario_id overwrite its columns. It returns True
	''' whenever no exception is raised, even if no row matched.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim aParam As New MySql.Data.MySqlClient.MySqlParameter
		Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			cmd.Transaction = Tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "UPDATE formulario_argumento SET argumento=?argumento,formulario_id=?formulario_id WHERE id=?id"
				' UInt24 caps the id at 16777215.
				cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = id
				cmd.Parameters.Add("?argumento", MySql.Data.MySqlClient.MySqlDbType.VarChar, 100).Value = argumento
				cmd.Parameters.Add("?formulario_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = formulario_id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then Tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using
	End Function

	Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim aParam As New MySql.Data.MySqlClient.MySqlParameter
		Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			cmd.Transaction = Tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "INSERT INTO formulario_argumento (id,argumento,formulario_id) VALUES (?id,?argumento,?formulario_id)" + vbCrLf
				cmd.CommandText += " ON DUPLICATE KEY UPDATE argumento=?argumento,formulario_id=?formulario_id"
                aParam = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the table generates a new key. A nonzero id is
                ' sent as-is, and on collision the duplicate-key branch updates argumento and
                ' formulario_id on that row instead.
                If id = 0 Then
                    aParam.Value = DBNull.Value
                Else
                    aParam.Value = id
                End If
                aParam = cmd.Parameters.Add("?argumento", MySql.Data.MySqlClient.MySqlDbType.VarChar, 100)
                aParam.Value = argumento
                aParam = cmd.Parameters.Add("?formulario_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                aParam.Value = formulario_id
                cmd.ExecuteNonQuery()
				If _tran Is Nothing Then Tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			' Only a positive LastInsertedId replaces id. When it is 0, the existing id is kept,
			' but the raw 0 is still what the method returns.
			If cmd.LastInsertedId > 0 Then
				id = cmd.LastInsertedId
			End If
			Return cmd.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Deletes by id alone. It reports True even if nothing was removed, as long as no exception
	''' occurs.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim aParam As New MySql.Data.MySqlClient.MySqlParameter
		Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			cmd.Transaction = Tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "DELETE FROM formulario_argumento WHERE id=?id"
				cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then Tran.Commit()
			Catch ex As Exception
				' The rollback happens only for a transaction begun here; a passed-in transaction
				' is left for the caller to roll back after catching the rethrown Exception.
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using
	End Function

End Class
