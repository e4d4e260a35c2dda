' Maps rows of the encuesta_respuesta MySQL table to objects and writes them back. The shared
' FillList methods run a SELECT over the CAMPOS columns and fill a DataTable. CargarLista then
' turns each row into an object through CargarFila, which replaces database nulls with the same
' defaults the constructor uses. Insert, Update, InsertUpdate and Delete share one pattern: open
' the connection if it is closed, use the caller's transaction or start their own, and commit or
' roll back only a transaction they started. The related encuesta, entidad and pregunta objects
' are loaded lazily on first read, using the session connection.
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data

Public Class encuesta_respuesta
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Private _fechahora As Date
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As Date)
            _fechahora = Value
        End Set
    End Property
    Private _valor As String
    Public Property valor() As String
        Get
            Return _valor
        End Get
        Set(ByVal Value As String)
            _valor = Value
        End Set
    End Property
    Private _observacion As String
    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(ByVal Value As String)
            _observacion = Value
        End Set
    End Property
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal Value As Integer)
            _entidad_id = Value
        End Set
    End Property
    Private _pregunta_id As Integer
    Public Property pregunta_id() As Integer
        Get
            Return _pregunta_id
        End Get
        Set(ByVal Value As Integer)
            _pregunta_id = Value
        End Set
    End Property
    Private _encuesta_id As Integer
    Public Property encuesta_id() As Integer
        Get
            Return _encuesta_id
        End Get
        Set(ByVal Value As Integer)
            _encuesta_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the setter and Clone touch this field. The constructor and CargarFila leave it at the
    ''' Char default, so it holds whatever the calling code assigns.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' On first read this creates an empty encuesta and fills it from the database only when
    ''' encuesta_id is above 0. The result is cached, so changing encuesta_id afterwards does not
    ''' reload it unless the property is first set back to Nothing.
    ''' </summary>
    Private _Encuesta As encuesta
    Public Property Encuesta() As encuesta
        Get
            If (_Encuesta Is Nothing) Then
                _Encuesta = New encuesta()
                If (Me._encuesta_id > 0) Then _Encuesta.FillByencuesta(Me._encuesta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Encuesta
        End Get
        Set(ByVal Value As encuesta)
            _Encuesta = Value
        End Set
    End Property
    ''' <summary>
    ''' Loaded lazily and cached in the same way as Encuesta, keyed on entidad_id. An entidad_id of
    ''' 0 yields an empty, unfilled entidad.
    ''' </summary>
    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            If (_Entidad Is Nothing) Then
                _Entidad = New entidad()
                If (Me._entidad_id > 0) Then _Entidad.FillByEntidad(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal Value As entidad)
            _Entidad = Value
        End Set
    End Property
    ''' <summary>
    ''' Loaded lazily and cached in the same way as Encuesta, keyed on pregunta_id.
    ''' </summary>
    Private _Pregunta As pregunta
    Public Property Pregunta() As pregunta
        Get
            If (_Pregunta Is Nothing) Then
                _Pregunta = New pregunta()
                If (Me._pregunta_id > 0) Then _Pregunta.FillBypregunta(Me._pregunta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pregunta
        End Get
        Set(ByVal Value As pregunta)
            _Pregunta = Value
        End Set
    End Property
    ''' <summary>
    ''' Every SELECT here uses the table alias e. The result columns come back as id, fechahora and
    ''' so on, which are the names CargarFila reads. Adding a column here needs matching code in
    ''' CargarFila.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "e.id,e.fechahora,e.valor,e.observacion,e.entidad_id,e.pregunta_id,e.encuesta_id"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match the null replacements in CargarFila, so a freshly built object and one
    ''' loaded from an all-null row look the same. An id of 0 marks an unsaved row; InsertUpdate
    ''' sends it as NULL.
    ''' </summary>
    Public Sub New()
        id = 0
        fechahora = CDate("1900-01-01 00:00:00")
        valor = ""
        observacion = ""
        entidad_id = 0
        pregunta_id = 0
        encuesta_id = 0
    End Sub

	''' <summary>
	''' Copies the scalar fields, including EstadoFila. The cached Encuesta, Entidad and Pregunta
	''' objects are not carried over, so the clone loads its own on first access.
	''' </summary>
	Public Function Clone() As encuesta_respuesta
		Dim x As New encuesta_respuesta
		x.id = id
		x.fechahora = fechahora
		x.valor = valor
		x.observacion = observacion
		x.entidad_id = entidad_id
		x.pregunta_id = pregunta_id
		x.encuesta_id = encuesta_id
		x.EstadoFila = EstadoFila
		Return x
	End Function

	''' <summary>
	''' Returns every row without a filter. An empty table gives an empty list, not Nothing.
	''' DataAdapter.Fill opens a closed connection for the query and closes it again.
	''' </summary>
	Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using cm As New MySqlCommand
			Dim Lista As New List(Of encuesta_respuesta)
			cm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e"
			cm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(cm)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Same as FillList but bound to one encuesta_id through the ?encuesta_id parameter. An id with
	''' no rows returns an empty list.
	''' </summary>
	Shared Function FillListByEncuesta(ByVal encuesta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using cm As New MySqlCommand
			Dim Lista As New List(Of encuesta_respuesta)
			cm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e" & vbCrLf

			cm.CommandText &= "WHERE encuesta_id = ?encuesta_id"
			cm.Parameters.AddWithValue("?encuesta_id", encuesta_id)
			cm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(cm)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Filters on entidad_id with a bound parameter. Otherwise it follows the same flow as
	''' FillList.
	''' </summary>
	Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using cm As New MySqlCommand
			Dim Lista As New List(Of encuesta_respuesta)
			cm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e" & vbCrLf

			cm.CommandText &= "WHERE entidad_id = ?entidad_id"
			cm.Parameters.AddWithValue("?entidad_id", entidad_id)
			cm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(cm)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Filters on pregunta_id with a bound parameter. Otherwise it follows the same flow as
	''' FillList.
	''' </summary>
	Shared Function FillListByPregunta(ByVal pregunta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using cm As New MySqlCommand
			Dim Lista As New List(Of encuesta_respuesta)
			cm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e" & vbCrLf

			cm.CommandText &= "WHERE pregunta_id = ?pregunta_id"
			cm.Parameters.AddWithValue("?pregunta_id", pregunta_id)
			cm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(cm)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function


	''' <summary>
	''' Appends one new object per row, in table order. Items already in the list passed in are
	''' kept.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of encuesta_respuesta))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim NewO As New encuesta_respuesta
				CargarFila(Fila, NewO)
				Lista.Add(NewO)
			Next
		End If
	End Sub

	''' <summary>
	''' Each column is checked for DBNull on its own, so a partly null row still loads. Nulls become
	''' 0, an empty string or the 1900-01-01 date.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As encuesta_respuesta)
		If Fila("id") IsNot DBNull.Value Then
			O.id = CInt(Fila("id"))
		Else
			O.id = 0
		End If
		If Fila("fechahora") IsNot DBNull.Value Then
			' The date goes through ToString and then Date.Parse, both of which use the current
			' culture.
			O.fechahora = Date.Parse(Fila("fechahora").ToString)
		Else
			O.fechahora = CDate("1900-01-01 00:00:00")
		End If
		If Fila("valor") IsNot DBNull.Value Then
			O.valor = CStr(Fila("valor"))
		Else
			O.valor = ""
		End If
		If Fila("observacion") IsNot DBNull.Value Then
			O.observacion = CStr(Fila("observacion"))
		Else
			O.observacion = ""
		End If
		If Fila("entidad_id") IsNot DBNull.Value Then
			O.entidad_id = CInt(Fila("entidad_id"))
		Else
			O.entidad_id = 0
		End If
		If Fila("pregunta_id") IsNot DBNull.Value Then
			O.pregunta_id = CInt(Fila("pregunta_id"))
		Else
			O.pregunta_id = 0
		End If
		If Fila("encuesta_id") IsNot DBNull.Value Then
			O.encuesta_id = CInt(Fila("encuesta_id"))
		Else
			O.encuesta_id = 0
		End If
	End Sub

	''' <summary>
	''' Loads into this instance, using only the first matching row. If no row matches, the current
	''' field values are left as they were. Cached related objects are not cleared.
	''' </summary>
	Public Sub FillByencuesta_respuesta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using cm As New MySqlCommand
			cm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e WHERE id=?id"
			cm.Connection = _Conexion
			cm.Parameters.AddWithValue("id", Id)
			Dim Da As New MySqlDataAdapter(cm)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
		End Using

	End Sub


	''' <summary>
	''' The id column is not sent, so the database assigns it. After a successful insert, id is set
	''' from LastInsertedId and that same value is returned.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim param As New MySqlParameter
		Using cm As New MySqlCommand
			Dim _localTrans As MySqlTransaction
			' The connection is opened here if needed but is not closed by this method.
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			' When no transaction is passed in, this method starts its own and is the only one
			' that commits or rolls it back. A caller's transaction is left for the caller to
			' finish.
			If _tran Is Nothing Then
				_localTrans = _Conexion.BeginTransaction
			Else
				_localTrans = _tran
			End If
			cm.Transaction = _localTrans
			cm.Connection = _Conexion
			Try
				cm.CommandText = "INSERT INTO" & " encuesta_respuesta (fechahora,valor,observacion,entidad_id,pregunta_id,encuesta_id) " &
					"VALUES" & " (?fechahora,?valor,?observacion,?entidad_id,?pregunta_id,?encuesta_id)"
				param = cm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				param.Value = fechahora
				param = cm.Parameters.Add("?valor", MySqlDbType.VarChar, 150)
				param.Value = valor
				param = cm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				' An empty observacion is stored as NULL. Because CargarFila turns NULL back into
				' an empty string, the two cannot be told apart after a round trip.
				If observacion = "" Then param.Value = DBNull.Value Else param.Value = observacion
				param = cm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
				param.Value = entidad_id
				param = cm.Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6)
				param.Value = pregunta_id
				param = cm.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
				param.Value = encuesta_id

				cm.ExecuteNonQuery()
				If _tran Is Nothing Then _localTrans.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _localTrans.Rollback()
				' Callers receive a plain Exception that carries only the original message, not
				' its type or inner exception.
				Throw New Exception(ex.Message)
			End Try
			id = cm.LastInsertedId()
			Return cm.LastInsertedId()
		End Using
	End Function

	''' <summary>
	''' Updates the row whose key equals Me.id. It returns True whenever no exception occurs,
	''' including when no row matched.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim param As New MySqlParameter
		Using cm As New MySqlCommand
			Dim _localTrans As MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				_localTrans = _Conexion.BeginTransaction
			Else
				_localTrans = _tran
			End If
			cm.Transaction = _localTrans
			cm.Connection = _Conexion
			Try
				cm.CommandText = "UPDATE encuesta_respuesta SET fechahora=?fechahora,valor=?valor,observacion=?observacion,entidad_id=?entidad_id,pregunta_id=?pregunta_id,encuesta_id=?encuesta_id WHERE id=?id"
				param = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				param.Value = Me.id
				param = cm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				param.Value = fechahora
				param = cm.Parameters.Add("?valor", MySqlDbType.VarChar, 150)
				param.Value = valor
				param = cm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				If observacion = "" Then param.Value = DBNull.Value Else param.Value = observacion
				param = cm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
				param.Value = entidad_id
				param = cm.Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6)
				param.Value = pregunta_id
				param = cm.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
				param.Value = encuesta_id

				cm.ExecuteNonQuery()
				If _tran Is Nothing Then _localTrans.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _localTrans.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function

	''' <summary>
	''' If id is 0, it is sent as NULL so the database assigns a new key. A non-zero id either
	''' inserts with that key or, on a duplicate key, updates the existing row's other columns. For
	''' example, an id of 0 inserts a new row; if LastInsertedId reports 57, id becomes 57.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim param As New MySqlParameter
		Using cm As New MySqlCommand
			Dim _localTrans As MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				_localTrans = _Conexion.BeginTransaction
			Else
				_localTrans = _tran
			End If
			cm.Transaction = _localTrans
			cm.Connection = _Conexion
			Try
				cm.CommandText = "INSERT INTO encuesta_respuesta (id,fechahora,valor,observacion,entidad_id,pregunta_id,encuesta_id) VALUES (?id,?fechahora,?valor,?observacion,?entidad_id,?pregunta_id,?encuesta_id)" & vbCrLf &
					" ON DUPLICATE KEY UPDATE fechahora=?fechahora,valor=?valor,observacion=?observacion,entidad_id=?entidad_id,pregunta_id=?pregunta_id,encuesta_id=?encuesta_id"
				param = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				If id = 0 Then param.Value = DBNull.Value Else param.Value = id
				param = cm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				param.Value = fechahora
				param = cm.Parameters.Add("?valor", MySqlDbType.VarChar, 150)
				param.Value = valor
				param = cm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				If observacion = "" Then param.Value = DBNull.Value Else param.Value = observacion
				param = cm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
				param.Value = entidad_id
				param = cm.Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6)
				param.Value = pregunta_id
				param = cm.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
				param.Value = encuesta_id

				cm.ExecuteNonQuery()
				If _tran Is Nothing Then _localTrans.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _localTrans.Rollback()
				Throw New Exception(ex.Message)
			End Try
			' id is overwritten only when the reported value is positive, so a zero report keeps
			' the current id. The raw value is returned either way.
			If cm.LastInsertedId > 0 Then id = cm.LastInsertedId
			Return cm.LastInsertedId()
		End Using
	End Function

	''' <summary>
	''' Deletes by the current id and returns True even when no row matched. The object's fields,
	''' including id, are left unchanged.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim param As New MySqlParameter
		Using cm As New MySqlCommand
			Dim _localTrans As MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				_localTrans = _Conexion.BeginTransaction
			Else
				_localTrans = _tran
			End If
			cm.Transaction = _localTrans
			cm.Connection = _Conexion
			Try
				cm.CommandText = "DELETE FROM encuesta_respuesta WHERE id=?id"
				param = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				param.Value = id

				cm.ExecuteNonQuery()
				If _tran Is Nothing Then _localTrans.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _localTrans.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function
End Class
