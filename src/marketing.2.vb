' Maps rows of the marketing table to marketing objects and writes them back through MySQL
' commands. The readers (FillList, FillBymarketing) fill a DataTable and pass each row to
' CargarFila, which turns database NULLs into 0, an empty string or the constructor's default
' date. The writers (Insert, Update, InsertUpdate, Delete) follow one pattern. Each opens the
' connection if needed and uses the caller's transaction or starts its own. It then runs one
' statement and commits or rolls back only a transaction it started itself. An empty descripcion
' is written as NULL, so it reads back as an empty string.
Imports MySql.Data.MySqlClient

Partial Public Class marketing
	#Region " Atributos "
	Private _id As Integer
	Private _descripcion As String
	Private _fecha As Date
	Private _EstadoFila As Char
	''' <summary>
	''' Neither the readers nor Clone fill this list; the getter creates an empty one on first read
	''' so callers can add items without a null check.
	''' </summary>
	Private _lst_Punto As List(Of puntoMarketing)
	#End Region

	#Region " Propiedades "
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id=value
		End Set
	End Property
	Public Property descripcion() As String 
		Get
			Return _descripcion
		End Get
		Set(value As String)
			_descripcion=value
		End Set
	End Property
	Public Property fecha() As Date 
		Get
			Return _fecha
		End Get
		Set(value As Date)
			_fecha=value
		End Set
	End Property
	Public Property EstadoFila() As Char 
		Get
			Return _EstadoFila
		End Get
		Set(value As Char)
			_EstadoFila=value
		End Set
	End Property
	Public Property lst_Punto() As List(Of puntoMarketing) 
		Get
			If _lst_Punto Is Nothing Then
				_lst_Punto = New List(Of puntoMarketing)
			End If
			Return _lst_Punto
		End Get
		Set(value As List(Of puntoMarketing)) 
			_lst_Punto=value
		End Set
	End Property
	#End Region
	#Region " Overrides "
	#End Region
	#Region " Metodos Generador "
	Public Sub New()
		id = 0
		descripcion = ""
		' The string is converted to Date; CargarFila assigns the same value when fecha is NULL,
		' so a new object and a row without a date look alike.
		fecha = "1900-01-01 00:00:00"
	End Sub
	''' <summary>
	''' Reads every row with no filter or ordering; an empty table gives an empty list, not Nothing.
	''' The data adapter opens and closes the connection itself when it is closed.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of marketing)
		Using Comando As New MySqlCommand
			Dim Lista As New List(Of Marketing)
			With Comando
				.CommandText = "SELECT id,descripcion,fecha FROM marketing"
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' A fresh object is created for each row, so list entries never share state.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of marketing))
		Dim row As DataRow
		If Dt.Rows.Count > 0 Then
			For Each row In Dt.Rows
				Dim O As New marketing
				CargarFila(row, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	''' <summary>
	''' Each column is checked against DBNull before assignment, because assigning DBNull to the
	''' Integer, String or Date property would throw. fecha passes through its string form and
	''' Date.Parse, so parsing follows the current culture.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As marketing)
		If Fila.Item("id") IsNot DBNull.Value Then
			O.id = Fila.Item("id")
		Else
			O.id = 0
		End If
		If Fila.Item("descripcion") IsNot DBNull.Value Then
			O.descripcion = Fila.Item("descripcion")
		Else
			O.descripcion = ""
		End If
		If Fila.Item("fecha") IsNot DBNull.Value Then 
			O.fecha = Date.Parse(Fila.Item("fecha").ToString())
		Else
			O.fecha = "1900-01-01 00:00:00"
		End If
	End Sub
	''' <summary>
	''' Overwrites this instance from the row with the given id; when no row matches, the fields
	''' simply keep their previous values.
	''' </summary>
	Public Sub FillBymarketing(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand
			With Comando
				.CommandText = "SELECT id,descripcion,fecha FROM marketing WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim Da As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub
	''' <summary>
	''' Only the four scalar fields are copied; lst_Punto is not, so the clone gets its own empty
	''' list on first access.
	''' </summary>
	Public Function Clone() As marketing
		Dim _Clone As New marketing
		With Me
			_Clone.id = .id
			_Clone.descripcion = .descripcion
			_Clone.fecha = .fecha
			_Clone.EstadoFila = .EstadoFila
		End With
		Return _Clone
	End Function
	''' <summary>
	''' The database assigns id because it is left out of the column list; the generated key is
	''' stored in id and also returned. Example: if the next auto-increment value is 57, a
	''' successful call sets id to 57 and returns 57.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
	

		Dim Pr As New MySqlParameter
		Dim tran As MySqlTransaction
		Using Comando As New MySqlCommand
			' The connection is opened here because BeginTransaction needs an open connection; the
			' method does not close it afterwards.
			If _Conexion.State <> ConnectionState.Open Then 
				_Conexion.Open()
			End If
			' When the caller supplies a transaction, commit and rollback are left to the caller,
			' so several writes can share it.
			If _tran Is Nothing Then 
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			With Comando
				.Transaction = tran
				.Connection = _Conexion
				Try
					.CommandText ="INSERT INTO marketing (descripcion,fecha) VALUES (?descripcion,?fecha)"
					Pr = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
						If descripcion = "" Then
							Pr.Value = DBNull.Value
						Else
							Pr.Value = descripcion
						End If
						Pr = .Parameters.Add("?fecha", MySqlDbType.Date, 0)
							Pr.Value = fecha
							.ExecuteNonQuery()
							If _tran Is Nothing Then
								tran.Commit()
							End If
				Catch ex As Exception
					If _tran Is Nothing Then
						tran.Rollback()
					End If
					' After rolling back any transaction of its own, the method rethrows as a
					' plain Exception that carries the original message.
					Throw New Exception(ex.Message)
				End Try
				' This line runs only after a successful insert, because the Catch block always
				' rethrows.
				id = .LastInsertedId
				Insert = .LastInsertedId
			End With
		End Using
	
	End Function
	''' <summary>
	''' Writes descripcion and fecha to the row matching id. It returns True whenever no exception
	''' occurs, even if no row matched.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
	

		Dim Pr As New MySqlParameter
		Dim tran As MySqlTransaction
		Using Comando As New MySqlCommand
			If _Conexion.State <> ConnectionState.Open Then 
				_Conexion.Open()
			End If
			If _tran Is Nothing Then 
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			With Comando
				.Transaction = tran
				.Connection = _Conexion
				Try
					.CommandText = "UPDATE marketing SET descripcion=?descripcion,fecha=?fecha WHERE id=?id"
					Pr = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
						Pr.Value = id
						Pr = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
							If descripcion = "" Then
								Pr.Value = DBNull.Value
							Else
								Pr.Value = descripcion
							End If
							Pr = .Parameters.Add("?fecha", MySqlDbType.Date, 0)
								Pr.Value = fecha
								.ExecuteNonQuery()
								If _tran Is Nothing Then
									tran.Commit()
								End If
				Catch ex As Exception
					If _tran Is Nothing Then
						tran.Rollback()
					End If
					Throw New Exception(ex.Message)
				End Try
				Return True
			End With
		End Using
	
	End Function
	''' <summary>
	''' An id of 0 is sent as NULL so the auto-increment column assigns a new key. Any other id
	''' inserts that row, or updates descripcion and fecha if the row already exists.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
	

	Dim Pr As New MySqlParameter
	Dim tran As MySqlTransaction
	Using Comando As New MySqlCommand
		If _Conexion.State <> ConnectionState.Open Then 
			_Conexion.Open()
		End If
		If _tran Is Nothing Then 
			tran = _Conexion.BeginTransaction
		Else
			tran = _tran
		End If
		With Comando
			.Transaction = tran
			.Connection = _Conexion
			Try
				.CommandText ="INSERT INTO marketing (id,descripcion,fecha) VALUES (?id,?descripcion,?fecha)
 ON DUPLICATE KEY UPDATE descripcion=?descripcion,fecha=?fecha"
				Pr = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
					If id = 0 Then
						Pr.Value = DBNull.Value
					Else
						Pr.Value = id
					End If
					Pr = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
						If descripcion = "" Then
							Pr.Value = DBNull.Value
						Else
							Pr.Value = descripcion
						End If
						Pr = .Parameters.Add("?fecha", MySqlDbType.Date, 0)
							Pr.Value = fecha
							.ExecuteNonQuery()
							If _tran Is Nothing Then
								tran.Commit()
							End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' Example: with id 0, a new row given key 58 leaves id at 58 and returns 58; an id of
			' 12 stays 12 whether the row was inserted or updated.
			If id = 0 Then id = .LastInsertedId
			InsertUpdate = id

		End With
	End Using
	End Function
	''' <summary>
	''' Removes the row matching id. The object keeps its values, including id, and True is returned
	''' even when no row matched.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
	

		Dim Pr As New MySqlParameter
		Dim tran As MySqlTransaction
		Using Comando As New MySqlCommand
			If _Conexion.State <> ConnectionState.Open Then 
				_Conexion.Open()
			End If
			If _tran Is Nothing Then 
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			With Comando
				.Transaction = tran
				.Connection = _Conexion
				Try
					.CommandText = "DELETE FROM marketing WHERE id=?id"
					.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
					.ExecuteNonQuery()
					If _tran Is Nothing Then
						tran.Commit()
					End If
				Catch ex As Exception
					If _tran Is Nothing Then
						tran.Rollback()
					End If
					Throw New Exception(ex.Message)
				End Try
				Return True
			End With
		End Using
	
	End Function
	#End Region

End Class
