' Maps rows of the agenda_ruta_linea table to objects and writes them back through the MySQL
' connector. Reads run a SELECT of the CAMPOS columns into a DataTable, and CargarLista and
' CargarFila then turn each row into an object. Writes share one transaction pattern: open the
' connection if it is closed, then use the caller's transaction or start and finish a private one.
' Zona and Agenda_ruta load their related objects lazily, from an in-memory list or the session
' connection, the first time they are read.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos
Public Class agenda_ruta_linea
  Public Property id As Integer
  Public Property agenda_ruta_id As Integer
  Public Property zona_id As Integer
  Public Property horario As DateTime
  ''' <summary>
  ''' Only copied by Clone and never read or written by the database methods here.
  ''' </summary>
  Public Property EstadoFila As Char
  Private _Zona As zona
  ''' <summary>
  ''' Lazily resolved on first read and cached afterwards. With zona_id 0 it stays a blank zona;
  ''' otherwise it is looked up in the shared lstZona list, and an id missing from that list yields
  ''' Nothing, so the lookup repeats on the next read.
  ''' </summary>
  Public Property Zona As zona
    Get
      If _Zona Is Nothing Then
        _Zona = New zona
        If Me._zona_id > 0 Then
          _Zona = ClsEnumerados.Instancia.lstZona.Find(Function(x) x.id = Me.zona_id)
        End If
      End If
      Return _Zona
    End Get
    Set(value As zona)
      _Zona = value
    End Set
  End Property
  Private _Agenda_ruta As agenda_ruta
  ''' <summary>
  ''' Lazy and cached like Zona. A positive id loads the row through the session connection, and the
  ''' result is kept even if no row matched, so a later change of agenda_ruta_id is not picked up.
  ''' </summary>
  Public Property Agenda_ruta As agenda_ruta
    Get
      If _Agenda_ruta Is Nothing Then
        _Agenda_ruta = New agenda_ruta
        If Me._agenda_ruta_id > 0 Then
          _Agenda_ruta.FillByagenda_ruta(Me._agenda_ruta_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _Agenda_ruta
    End Get
    Set(value As agenda_ruta)
      _Agenda_ruta = value
    End Set
  End Property


  ''' <summary>
  ''' Column list shared by every SELECT here; each query aliases the table as "a", which the
  ''' prefixed names rely on.
  ''' </summary>
  Public Shared ReadOnly Property CAMPOS As String
    Get
      Return "a.id,a.agenda_ruta_id,a.zona_id,horario"
    End Get
  End Property

  Public Sub New()
    Me.id = 0
    Me.agenda_ruta_id = 0
    Me.zona_id = 0
    ' The string converts implicitly to a DateTime. InsertUpdate treats this exact value as "no
    ' time" and sends NULL.
    Me.horario = "1900-01-01 00:00:00"
  End Sub

  ''' <summary>
  ''' Copies only the scalar fields, so the clone rebuilds its own Zona and Agenda_ruta caches on
  ''' first access.
  ''' </summary>
  Public Function Clone() As agenda_ruta_linea
    Dim miClon As New agenda_ruta_linea
    miClon.id = Me.id
    miClon.agenda_ruta_id = Me.agenda_ruta_id
    miClon.zona_id = Me.zona_id
    miClon.horario = Me.horario
    miClon.EstadoFila = Me.EstadoFila
    Return miClon
  End Function

  ''' <summary>
  ''' Reads every row with no filter; the connector's data adapter opens and closes the connection
  ''' itself if it is closed.
  ''' </summary>
  Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
    Using vComando As New MySqlCommand
      Dim _List As New List(Of agenda_ruta_linea)
      vComando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta_linea a"
      vComando.Connection = _Conexion
      Dim vDataTable As New DataTable
      Dim vAdapter As New MySqlDataAdapter(vComando)
      vAdapter.Fill(vDataTable)
      CargarLista(vDataTable, _List)
      Return _List
    End Using
  End Function
  Shared Function FillListByZona(ByVal zona_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
    Using vComando As New MySqlCommand
      Dim _List As New List(Of agenda_ruta_linea)
      vComando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbCrLf
      vComando.CommandText += "WHERE zona_id = ?zona_id"
      vComando.Parameters.AddWithValue("?zona_id", zona_id)
      vComando.Connection = _Conexion
      Dim vDataTable As New DataTable
      Dim vAdapter As New MySqlDataAdapter(vComando)
      vAdapter.Fill(vDataTable)
      CargarLista(vDataTable, _List)
      Return _List
    End Using
  End Function
  Shared Function FillListByAgenda_ruta(ByVal agenda_ruta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
    Using vComando As New MySqlCommand
      Dim _List As New List(Of agenda_ruta_linea)
      vComando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbCrLf
      vComando.CommandText += "WHERE agenda_ruta_id = ?agenda_ruta_id"
      vComando.Parameters.AddWithValue("?agenda_ruta_id", agenda_ruta_id)
      vComando.Connection = _Conexion
      Dim vDataTable As New DataTable
      Dim vAdapter As New MySqlDataAdapter(vComando)
      vAdapter.Fill(vDataTable)
      CargarLista(vDataTable, _List)
      Return _List
    End Using
  End Function
  ''' <summary>
  ''' BETWEEN includes both ends, so rows exactly at inico or fin are returned.
  ''' </summary>
  Shared Function FillListByhorarioIntervalo(ByVal inico As DateTime, ByVal fin As DateTime, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
    Using vComando As New MySqlCommand
      Dim _List As New List(Of agenda_ruta_linea)
      vComando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbCrLf
      vComando.CommandText += "WHERE horario  BETWEEN ?inicio and ?fin"
      vComando.Parameters.AddWithValue("?inicio", inico)
      vComando.Parameters.AddWithValue("?fin", fin)

      vComando.Connection = _Conexion
      Dim vDataTable As New DataTable
      Dim vAdapter As New MySqlDataAdapter(vComando)
      vAdapter.Fill(vDataTable)
      CargarLista(vDataTable, _List)
      Return _List
    End Using
  End Function
  ''' <summary>
  ''' Matches the stored horario exactly, so the whole value in hs must equal the stored one.
  ''' </summary>
  Shared Function FillListByhorario(ByVal hs As DateTime, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
    Using vComando As New MySqlCommand
      Dim _List As New List(Of agenda_ruta_linea)
      vComando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbCrLf
      vComando.CommandText += "WHERE horario  = ?hs"
      vComando.Parameters.AddWithValue("?hs", hs)

      vComando.Connection = _Conexion
      Dim vDataTable As New DataTable
      Dim vAdapter As New MySqlDataAdapter(vComando)
      vAdapter.Fill(vDataTable)
      CargarLista(vDataTable, _List)
      Return _List
    End Using
  End Function


  ''' <summary>
  ''' Appends to Lista rather than replacing it, and an empty table leaves the list as it was.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of agenda_ruta_linea))
    If Dt.Rows.Count > 0 Then
      For Each Fila As DataRow In Dt.Rows
        Dim O As New agenda_ruta_linea
        CargarFila(Fila, O)
        Lista.Add(O)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Each NULL column becomes 0 so the lazy getters see "no reference".
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As agenda_ruta_linea)
    If Fila("id") IsNot DBNull.Value Then
      O.id = CInt(Fila("id"))
    Else
      O.id = 0
    End If
    If Fila("agenda_ruta_id") IsNot DBNull.Value Then
      O.agenda_ruta_id = CInt(Fila("agenda_ruta_id"))
    Else
      O.agenda_ruta_id = 0
    End If
    If Fila("zona_id") IsNot DBNull.Value Then
      O.zona_id = CInt(Fila("zona_id"))
    Else
      O.zona_id = 0
    End If
    If Fila("horario") IsNot DBNull.Value Then
      ' Goes through ToString and back, so the parse depends on the current culture reading the
      ' connector's text form.
      O.horario = DateTime.Parse(Fila("horario").ToString)
    Else
      O.horario = "00:00:00"
    End If
  End Sub

  ''' <summary>
  ''' Fills the current instance in place. When no row has that id, every field keeps its previous
  ''' value.
  ''' </summary>
  Public Sub FillByagenda_ruta_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
    Using vComando As New MySqlCommand
      vComando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta_linea a WHERE id=?id"
      vComando.Connection = _Conexion
      vComando.Parameters.AddWithValue("id", Id)
      Dim vDataTable As New DataTable
      Dim vAdapter As New MySqlDataAdapter(vComando)
      vAdapter.Fill(vDataTable)
      If vDataTable.Rows.Count > 0 Then
        Dim Fila As DataRow = vDataTable.Rows(0)
        CargarFila(Fila, Me)
      End If
    End Using
  End Sub


  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim vParam As New MySqlParameter
    Dim Mytran As MySqlTransaction
    Using Comm As New MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If

      ' A transaction passed by the caller is neither committed nor rolled back here; that is left
      ' to the caller.
      If _tran Is Nothing Then
        Mytran = _Conexion.BeginTransaction()
      Else
        Mytran = _tran
      End If

      Comm.Transaction = Mytran
      Comm.Connection = _Conexion

      Try
        Comm.CommandText = "INSERT INTO agenda_ruta_linea (agenda_ruta_id,zona_id,horario) VALUES (?agenda_ruta_id,?zona_id,?horario)"
        vParam = Comm.Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
        vParam.Value = Me.agenda_ruta_id

        vParam = Comm.Parameters.Add("?zona_id", MySqlDbType.UInt32, 10)
        ' zona_id 0 is sent as NULL, matching CargarFila, which reads NULL back as 0.
        If Me.zona_id = 0 Then
          vParam.Value = DBNull.Value
        Else
          vParam.Value = Me.zona_id
        End If

        vParam = Comm.Parameters.Add("?horario", MySqlDbType.Time, 0)
        ' Only DateTime.MinValue counts as empty here. Any other value sends just its time of day,
        ' so 2024-03-05 14:30 stores 14:30:00.
        If Me.horario = Nothing Then
          vParam.Value = DBNull.Value
        Else
          vParam.Value = Me.horario.TimeOfDay
        End If
        Comm.ExecuteNonQuery()

        If _tran Is Nothing Then
          Mytran.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          Mytran.Rollback()
        End If
        ' The original exception is rethrown as a plain Exception carrying only its message.
        Throw New Exception(ex.Message)
      End Try
      Me.id = CInt(Comm.LastInsertedId)
      Return CInt(Comm.LastInsertedId)
    End Using
  End Function

  ''' <summary>
  ''' Matches on id. It returns True whenever no exception occurs, even if no row had that id.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

    Dim vParam As New MySqlParameter
    Dim Mytran As MySqlTransaction

    Using Comm As New MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        Mytran = _Conexion.BeginTransaction()
      Else
        Mytran = _tran
      End If
      Comm.Transaction = Mytran
      Comm.Connection = _Conexion

      Try
        Comm.CommandText = "UPDATE agenda_ruta_linea SET agenda_ruta_id=?agenda_ruta_id,zona_id=?zona_id,horario=?horario WHERE id=?id"
        vParam = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
        vParam.Value = Me.id
        vParam = Comm.Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
        vParam.Value = Me.agenda_ruta_id
        vParam = Comm.Parameters.Add("?zona_id", MySqlDbType.UInt32, 10)
        If Me.zona_id = 0 Then
          vParam.Value = DBNull.Value
        Else
          vParam.Value = Me.zona_id
        End If
        ' Unlike Insert and InsertUpdate, the full DateTime is bound here, not only its TimeOfDay,
        ' and there is no NULL case.
        vParam = Comm.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
        vParam.Value = Me.horario
        Comm.ExecuteNonQuery()

        If _tran Is Nothing Then
          Mytran.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          Mytran.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function

  ''' <summary>
  ''' With id 0, NULL goes into the id column and the INSERT branch runs. A nonzero id that already
  ''' exists takes the UPDATE branch instead.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

    Dim vParam As New MySqlParameter
    Dim Mytran As MySqlTransaction
    Using Comm As New MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        Mytran = _Conexion.BeginTransaction()
      Else
        Mytran = _tran
      End If

      Comm.Transaction = Mytran
      Comm.Connection = _Conexion

      Try
        Comm.CommandText = "INSERT INTO agenda_ruta_linea (id,agenda_ruta_id,zona_id,horario) VALUES (?id,?agenda_ruta_id,?zona_id,?horario)" & vbCrLf
        Comm.CommandText += " ON DUPLICATE KEY UPDATE agenda_ruta_id=?agenda_ruta_id,zona_id=?zona_id, horario=?horario "
        vParam = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
        If Me.id = 0 Then
          vParam.Value = DBNull.Value
        Else
          vParam.Value = Me.id
        End If
        vParam = Comm.Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
        vParam.Value = Me.agenda_ruta_id
        vParam = Comm.Parameters.Add("?zona_id", MySqlDbType.UInt32, 10)
        If Me.zona_id = 0 Then
          vParam.Value = DBNull.Value
        Else
          vParam.Value = Me.zona_id
        End If
        vParam = Comm.Parameters.Add("?horario", MySqlDbType.Time, 0)
        ' Compares against the constructor's default. A line whose time was never set writes NULL,
        ' while any other value keeps only its time of day.
        If Me.horario = "1900-01-01 00:00:00" Then
          vParam.Value = DBNull.Value
        Else
          vParam.Value = Me.horario.TimeOfDay
        End If

        Comm.ExecuteNonQuery()

        If _tran Is Nothing Then
          Mytran.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          Mytran.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      ' id is overwritten only when the connector reports a positive value, so a result of 0
      ' leaves the current id unchanged.
      If Comm.LastInsertedId > 0 Then Me.id = CInt(Comm.LastInsertedId)
      Return CInt(Comm.LastInsertedId)
    End Using
  End Function
  ''' <summary>
  ''' Removes the row matching the current id and returns True whenever no exception is thrown,
  ''' whether or not a row was deleted.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim vParam As New MySqlParameter
    Dim Mytran As MySqlTransaction
    Using Comm As New MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        Mytran = _Conexion.BeginTransaction()
      Else
        Mytran = _tran
      End If
      Comm.Transaction = Mytran
      Comm.Connection = _Conexion
      Try
        Comm.CommandText = "DELETE FROM agenda_ruta_linea WHERE id=?id"
        Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = Me.id
        Comm.ExecuteNonQuery()
        If _tran Is Nothing Then
          Mytran.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          Mytran.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function
  ''' <summary>
  ''' Joins the name and the description in parentheses with no space between them, so "Norte" and
  ''' "Centro" give "Norte(Centro)".
  ''' </summary>
  Public ReadOnly Property vZonaNombre As String
    Get
      ' A zona_id missing from lstZona gives an empty name.
      If Me.Zona Is Nothing Then Return ""
      Return Me.Zona.nombre & "(" & Me.Zona.descripcion & ")"
    End Get
  End Property
End Class
