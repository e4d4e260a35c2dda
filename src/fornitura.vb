' Maps rows of the MySQL table fornitura to objects and writes them back. FillList and
' FillByfornitura run a SELECT built from CAMPOS, fill a DataTable with a MySqlDataAdapter and
' pass each row to CargarFila. Insert, Update, InsertUpdate and Delete all follow one pattern.
' Each opens the connection if it is closed and uses the caller's transaction or starts its own.
' It then runs a parameterized statement and commits or rolls back only a transaction it started
' itself.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports modFunciones.Funciones
Public Class fornitura
	''' <summary>
	''' Assigning Nothing to a value type gives its default, so id, costo and precio start at 0, the
	''' same values the constructor sets again.
	''' </summary>
	Public Property id As Integer = Nothing
	Public Property descripcion As String = Nothing
    Public Property costo As Decimal = Nothing
    Public Property precio As Decimal = Nothing
    Public Property EstadoFila As Char
	Dim _lst_TrabajoFornitura As List(Of trabajo_fornitura)
    ''' <summary>
    ''' The getter creates an empty list on first read. Assigning Nothing through the setter
    ''' therefore gives an empty list on the next read, not Nothing.
    ''' </summary>
    Public Overloads Property lst_TrabajoFornitura() As List(Of trabajo_fornitura)
        Get
            If _lst_TrabajoFornitura Is Nothing Then
                _lst_TrabajoFornitura = New List(Of trabajo_fornitura)
            End If
            Return _lst_TrabajoFornitura
        End Get
        Set(ByVal value As List(Of trabajo_fornitura))
            _lst_TrabajoFornitura = value
        End Set
    End Property
    ''' <summary>
    ''' The columns are prefixed with the alias f, so every query that uses CAMPOS must alias the
    ''' table as f. CargarFila reads the same four names by column.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
            Get
            Return "f.id,f.descripcion,f.costo,f.precio"
            End Get
        End Property
	Public Sub New()
id = 0
descripcion = ""
costo = 0
precio = 0
    End Sub
''' <summary>
''' The connection is not opened here; MySqlDataAdapter.Fill opens a closed connection and closes it
''' again. An empty table gives an empty list.
''' </summary>
Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of fornitura)
        Using cm As New MySqlCommand
		Dim dt As New DataTable
		Dim oLista As New List(Of fornitura)
        cm.CommandText = "SELECT " & CAMPOS & " FROM fornitura f"
		cm.Connection = _Conexion
		Dim da As New MySqlDataAdapter(cm)
		da.Fill(dt)
		CargarLista(dt, oLista)
		Return oLista
		End Using
	End Function
	''' <summary>
	''' Each row becomes a new fornitura appended in the order the DataTable holds them.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fornitura))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim _fornitura As New fornitura
				CargarFila(Fila, _fornitura)
				Lista.Add(_fornitura)
			Next
		End If
	End Sub
	''' <summary>
	''' Each column is converted by implicit assignment from Object. A DBNull id, costo or precio
	''' becomes 0, and a DBNull descripcion becomes "". For example, the row (7, NULL, 1.50, 2.00)
	''' gives id 7, descripcion "", costo 1.50 and precio 2.00.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fornitura)
		If Fila("id") IsNot DBNull.Value Then
			O.id = Fila("id")
		Else
			O.id = Nothing
		End If
		If Fila("descripcion") IsNot DBNull.Value Then
			O.descripcion = Fila("descripcion")
		Else
			O.descripcion = ""
		End If
		If Fila("costo") IsNot DBNull.Value Then
			O.costo = Fila("costo")
		Else
			O.costo = Nothing
		End If
		If Fila("precio") IsNot DBNull.Value Then
			O.precio = Fila("precio")
		Else
			O.precio = Nothing
		End If
    End Sub
		''' <summary>
		''' Loads into the current instance. If no row has this id, every field keeps its previous
		''' value.
		''' </summary>
		Public Sub FillByfornitura(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
		Dim Dt As New DataTable
        Comm.CommandText = "SELECT " & CAMPOS & " FROM fornitura f WHERE id=?id"
        Comm.Connection = _Conexion
        Comm.Parameters.AddWithValue("id", Id)
        Dim da As New MySqlDataAdapter(Comm)
		da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
        End Using
    End Sub
	''' <summary>
	''' Copies the four columns and EstadoFila but not lst_TrabajoFornitura, so the copy's list
	''' starts empty on first read.
	''' </summary>
	Public Function Clone() As fornitura
		Dim Copia As New fornitura
	Copia.id = id
	Copia.descripcion = descripcion
	Copia.costo = costo
	Copia.precio = precio
	Copia.EstadoFila = EstadoFila
		Return Copia
    End Function
	''' <summary>
	''' The id column is left out of the INSERT, so the database supplies it. After a successful
	''' run, that value is stored in id and returned as an Integer.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cm As New MySqlCommand
			' The connection is opened when needed but not closed here, so it stays open after the
			' call.
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			' Without a caller transaction the method owns one and commits or rolls it back
			' itself. With one, commit and rollback are left to the caller.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
        cm.Transaction = tran
        cm.Connection = _Conexion
        Try
            cm.CommandText = "INSERT INTO fornitura (descripcion,costo,precio) " &
                "VALUES " &
                "(?descripcion,?costo,?precio)"
            Parametro = cm.Parameters.Add("?descripcion", MySqlDbType.VarString, 80)
            ' An empty descripcion is stored as NULL, which CargarFila reads back as "".
            If descripcion = "" Then
                Parametro.Value = DBNull.Value
            Else
                Parametro.Value = descripcion
            End If
            Parametro = cm.Parameters.Add("?costo", MySqlDbType.Decimal, 7)
        Parametro.Value = costo
            Parametro = cm.Parameters.Add("?precio", MySqlDbType.Decimal, 7)
        Parametro.Value = precio
            cm.ExecuteNonQuery()
        If _tran Is Nothing Then
            tran.Commit()
        End If
        Catch ex As Exception
        If _tran Is Nothing Then
            tran.Rollback()
        End If
        ' Callers get a plain Exception carrying only the original message, not the original
        ' exception type.
        Throw New Exception(ex.Message)
        End Try
		' This is reached only on success, because the Catch block always rethrows.
		id=cm.LastInsertedId
        Return cm.LastInsertedId
        End Using
    End Function
		''' <summary>
		''' Matches the row by the current id. Returns True whenever no exception occurs, even if no
		''' row had that id.
		''' </summary>
		Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cm As New MySqlCommand
        If _Conexion.State = ConnectionState.Closed Then
            _Conexion.Open()
        End If
        If _tran Is Nothing Then
            tran = _Conexion.BeginTransaction
        Else
            tran = _tran
        End If
        cm.Transaction = tran
        cm.Connection = _Conexion
        Try
            cm.CommandText = "UPDATE fornitura SET " &
                "descripcion=?descripcion," &
                "costo=?costo," &
                "precio=?precio " &
                "WHERE id=?id"
            Parametro = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        Parametro.Value = id
            Parametro = cm.Parameters.Add("?descripcion", MySqlDbType.VarString, 80)
            If descripcion = "" Then
                Parametro.Value = DBNull.Value
            Else
                Parametro.Value = descripcion
            End If
            Parametro = cm.Parameters.Add("?costo", MySqlDbType.Decimal, 7)
        Parametro.Value = costo
            Parametro = cm.Parameters.Add("?precio", MySqlDbType.Decimal, 7)
        Parametro.Value = precio
            cm.ExecuteNonQuery()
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
        End Using
    End Function
		''' <summary>
		''' Inserts, or updates the row whose key already exists. For example, id 0 is sent as NULL,
		''' so a new row is created and id takes the new key. A nonzero id updates that row if it
		''' exists.
		''' </summary>
		Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cm As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
        cm.Transaction = tran
        cm.Connection = _Conexion
        Try
            cm.CommandText = "INSERT INTO fornitura (id,descripcion,costo,precio) " &
                "VALUES " &
                "(?id,?descripcion,?costo,?precio)" &
                vbCrLf & " ON DUPLICATE KEY UPDATE " &
                "descripcion=?descripcion," &
                "costo=?costo," &
                "precio=?precio"
            Parametro = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
            ' For an Integer, comparing with Nothing is the same as comparing with 0.
            If id = Nothing Then
                Parametro.Value = DBNull.Value
    Else
                Parametro.Value = id
            End If
            Parametro = cm.Parameters.Add("?descripcion", MySqlDbType.VarString, 80)
            If descripcion = "" Then
                Parametro.Value = DBNull.Value
            Else
                Parametro.Value = descripcion
            End If
            Parametro = cm.Parameters.Add("?costo", MySqlDbType.Decimal, 7)
        Parametro.Value = costo
            Parametro = cm.Parameters.Add("?precio", MySqlDbType.Decimal, 7)
        Parametro.Value = precio
            cm.ExecuteNonQuery()
        If _tran Is Nothing Then
            tran.Commit()
        End If
        Catch ex As Exception
        If _tran Is Nothing Then
            tran.Rollback()
        End If
        Throw New Exception(ex.Message)
        End Try
		' id is replaced only when LastInsertedId is positive, so a result of 0 leaves the current
		' id as it is.
		If cm.LastInsertedId>0 Then
			id=cm.LastInsertedId
		End If
        Return cm.LastInsertedId
        End Using
    End Function
		''' <summary>
		''' Deletes the row with the current id and leaves this object's fields unchanged. The row
		''' count is not checked before returning True.
		''' </summary>
		Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cm As New MySqlCommand
        If _Conexion.State = ConnectionState.Closed Then
            _Conexion.Open()
        End If
        If _tran Is Nothing Then
            tran = _Conexion.BeginTransaction
        Else
            tran = _tran
        End If
        cm.Transaction = tran
        cm.Connection = _Conexion
        Try
            cm.CommandText = "DELETE FROM fornitura WHERE id=?id"
        ' The parameter is typed UInt32, so id is expected to be zero or positive here.
        cm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
        cm.ExecuteNonQuery()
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
        End Using
    End Function
End Class
