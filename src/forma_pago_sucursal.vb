''' <summary>
''' Maps rows of the forma_pago_sucursal table, each pairing a forma_pago_id with a sucursal_id, to
''' objects and writes them back through MySQL commands. FillList and FillListByForma_pago run a
''' SELECT built from CAMPOS and fill a DataTable. CargarLista then builds one object per row
''' through CargarFila. Insert, Update, InsertUpdate and Delete share one transaction pattern: they
''' open a closed connection, use the caller's transaction if one is passed, and otherwise begin,
''' commit or roll back their own. The Forma_pago and Sucursal properties resolve the two ids lazily
''' against lists held by ClsEnumerados.Instancia.
''' </summary>
Public Class forma_pago_sucursal
    Public Property forma_pago_id As Integer
    Public Property sucursal_id As Integer
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Caches the resolved payment object. It stays Nothing until the first Get or an explicit Set.
    ''' </summary>
    Private _Forma_pago As forma_pago
    Public Property Forma_pago As forma_pago
        Get
            ' The lookup runs only once. If forma_pago_id is 0 or has no match in Formas_Pago, an
            ' empty forma_pago is cached and returned. Later changes to forma_pago_id are not
            ' reflected until the property is set to Nothing.
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                If _forma_pago_id > 0 Then
                    Dim qForma_pago = From ord In ClsEnumerados.Instancia.Formas_Pago Where ord.id = forma_pago_id
                    If qForma_pago.Count > 0 Then _Forma_pago = qForma_pago.First()
                End If
            End If
            Return _Forma_pago
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
        End Set
    End Property
    Private _sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            ' Same lazy pattern as Forma_pago, using lst_Sucursal. A sucursal_id of 0 or an
            ' unmatched id leaves an empty sucursal cached.
            If _sucursal Is Nothing Then
                _sucursal = New sucursal
                If sucursal_id > 0 Then
                    Dim qsucursal = From ord In ClsEnumerados.Instancia.lst_Sucursal Where ord.id = sucursal_id
                    If qsucursal.Count > 0 Then _sucursal = qsucursal.First()
                End If
            End If
            Return _sucursal
        End Get
        Set(value As sucursal)
            _sucursal = value
        End Set
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Every query that uses this list must alias the table as f, or the column prefixes
            ' fail to resolve.
            Return "f.forma_pago_id,f.sucursal_id"
        End Get
    End Property
	Public Sub New()
		forma_pago_id = 0
		sucursal_id = 0
	End Sub
	''' <summary>
	''' Returns every row of the table. With no rows, the list comes back empty rather than Nothing.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of forma_pago_sucursal)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of forma_pago_sucursal)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM forma_pago_sucursal f"
			cmd.Connection = _Conexion
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			' DataAdapter.Fill opens a closed connection itself and closes it again, so this
			' method does not need the explicit Open used by the write methods.
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function

	''' <summary>
	''' The parameter shadows the forma_pago_id property, so the filter uses the argument and not
	''' any instance value.
	''' </summary>
	Public Shared Function FillListByForma_pago(ByVal forma_pago_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of forma_pago_sucursal)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of forma_pago_sucursal)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM forma_pago_sucursal f" + vbCrLf
			cmd.CommandText += "WHERE forma_pago_id = ?forma_pago_id"
			cmd.Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
			cmd.Connection = _Conexion
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of forma_pago_sucursal))
		' An empty table adds nothing, so Lista keeps whatever it already held.
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New forma_pago_sucursal
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As forma_pago_sucursal)
		' A NULL column becomes 0, which the lazy properties treat as "no lookup".
		If (Fila!forma_pago_id IsNot System.DBNull.Value) Then
			O.forma_pago_id = Fila!forma_pago_id
		Else
			O.forma_pago_id = 0
		End If
		If (Fila!sucursal_id IsNot System.DBNull.Value) Then
			O.sucursal_id = Fila!sucursal_id
		Else
			O.sucursal_id = 0
		End If
	End Sub

	Public Sub FillByforma_pago_sucursal(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			' The WHERE clause is filled from this instance's current forma_pago_id and
			' sucursal_id, not from the Id argument. Both fields must be set before the call. If
			' no row matches, the instance is left unchanged.
			cmd.CommandText = "SELECT " + CAMPOS + " FROM forma_pago_sucursal f WHERE forma_pago_id=?forma_pago_id AND sucursal_id=?sucursal_id"
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("forma_pago_id", forma_pago_id)
			cmd.Parameters.AddWithValue("sucursal_id", sucursal_id)
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila( Dt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Copies the ids and EstadoFila but not the cached Forma_pago or Sucursal objects, so the
	''' clone performs its own lookup on first access.
	''' </summary>
	Public Function Clone() As forma_pago_sucursal
		Dim O As New forma_pago_sucursal
		O.forma_pago_id = forma_pago_id
		O.sucursal_id = sucursal_id
		O.EstadoFila = EstadoFila
		Return O
	End Function

	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim aParam As New MySql.Data.MySqlClient.MySqlParameter
		Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			' When a transaction is passed in, the caller owns it: this method neither commits nor
			' rolls back, and the caller must commit for the insert to persist.
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			cmd.Transaction = Tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "INSERT INTO forma_pago_sucursal (forma_pago_id,sucursal_id) VALUES (?forma_pago_id,?sucursal_id)"
				cmd.Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = forma_pago_id
				cmd.Parameters.Add("?sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = sucursal_id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then Tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				' Callers receive a plain Exception that carries only the original message, not
				' the original exception type.
				Throw New Exception(ex.Message)
			End Try

			' The return value is whatever LastInsertedId reports after the INSERT; the instance's
			' fields are not changed here.
			Return cmd.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Both SET and WHERE use the current field values. The method returns True whenever no
	''' exception is raised, regardless of how many rows matched.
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
				cmd.CommandText = "UPDATE forma_pago_sucursal SET forma_pago_id=?forma_pago_id, sucursal_id=?sucursal_id WHERE forma_pago_id=?forma_pago_id AND sucursal_id=?sucursal_id"
				cmd.Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = forma_pago_id
				cmd.Parameters.Add("?sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = sucursal_id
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
				cmd.CommandText = "INSERT INTO forma_pago_sucursal (forma_pago_id,sucursal_id) VALUES (?forma_pago_id,?sucursal_id)" + vbCrLf
				' If the key already exists, the duplicate-key branch rewrites sucursal_id with
				' the same value instead of failing as Insert would.
				cmd.CommandText += " ON DUPLICATE KEY UPDATE sucursal_id=?sucursal_id"
				cmd.Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = forma_pago_id
				cmd.Parameters.Add("?sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = sucursal_id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then Tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			' Only a positive LastInsertedId replaces forma_pago_id. A zero result leaves the
			' field as it was.
			If cmd.LastInsertedId > 0 Then
				forma_pago_id = cmd.LastInsertedId
			End If
			Return cmd.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Removes the row matching both current ids. It returns True even when no row matched, as long
	''' as no exception occurs.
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
				cmd.CommandText = "DELETE FROM forma_pago_sucursal WHERE forma_pago_id=?forma_pago_id AND sucursal_id=?sucursal_id"
				cmd.Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = forma_pago_id
				cmd.Parameters.Add("?sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = sucursal_id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then Tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using
	End Function

End Class
