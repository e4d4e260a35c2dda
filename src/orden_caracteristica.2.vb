' Maps rows of the orden_caracteristica table to objects and writes them back with MySQL Connector
' commands. The shared list loaders run a SELECT over the CAMPOS column list and fill a DataTable.
' CargarLista then turns each row into an object through CargarFila. The instance methods push the
' scalar fields back, either in their own transaction or inside one the caller passes in. Null
' columns become sentinel values on load (1900-01-01, empty string, 0), and on write the same
' sentinels go back as NULL for fin, both observations and usuario_fin_id. Related caracteristica,
' usuario and orden objects are resolved lazily from the id fields, and named extra values are
' delegated to an adicional helper bound to the instance.
Imports MySql.Data.MySqlClient

''' <summary>
''' One row of orden_caracteristica: the id fields tie it to a caracteristica, an orden and the
''' users who opened and closed it, and the navigation properties below turn those ids into objects
''' on first read.
''' </summary>
Public Class orden_caracteristica
  Public Property id As Int32
  Public Property inicio As Date
  Public Property fin As Date
  Public Property observacion_inicio As String
  Public Property observacion_fin As String
  Public Property baja As Boolean
  Public Property caracteristica_id As Int32
  Public Property orden_id As Int32
  Public Property usuario_inicio_id As Int32
  Public Property usuario_fin_id As Int32
  ''' <summary>
  ''' EstadoFila is not in CAMPOS and no SQL here reads or writes it. Only Clone copies it, and the
  ''' constructor leaves it at the default Char value.
  ''' </summary>
  Public Property EstadoFila As Char
  Private _Caracteristica As caracteristica
  ''' <summary>
  ''' Lazy lookup against the shared in-memory list in ClsEnumerados; no database access happens
  ''' here.
  ''' </summary>
  Public Property Caracteristica() As caracteristica
    Get
      ' The cache is never Nothing after the first read, even when it holds a blank caracteristica
      ' because the id was 0 or not found. Changing caracteristica_id later has no effect until
      ' the setter assigns Nothing or another object.
      If _Caracteristica Is Nothing Then
        _Caracteristica = New caracteristica
        If Me.caracteristica_id > 0 Then
          Dim oCaracteristica = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(x) x.id = Me.caracteristica_id)
          If Not oCaracteristica Is Nothing Then
            _Caracteristica = oCaracteristica
          End If
        End If
      End If
      Return _Caracteristica
    End Get
    Set(ByVal value As caracteristica)
      _Caracteristica = value
    End Set
  End Property
  Private _UsuarioInicio As usuario
  ''' <summary>
  ''' Same lazy pattern as Caracteristica, matched by usuario_inicio_id against lst_Usuario.
  ''' </summary>
  Public Property UsuarioInicio() As usuario
    Get
      If _UsuarioInicio Is Nothing Then
        _UsuarioInicio = New usuario
        If Me.usuario_inicio_id > 0 Then
          Dim oUsuarioInicio = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me.usuario_inicio_id)
          If Not oUsuarioInicio Is Nothing Then
            _UsuarioInicio = oUsuarioInicio
          End If
        End If
      End If
      Return _UsuarioInicio
    End Get
    Set(ByVal value As usuario)
      _UsuarioInicio = value
    End Set
  End Property
  Private _Orden As orden
  ''' <summary>
  ''' Unlike the other navigation properties, this one queries the database, using the session
  ''' connection from ClsVariablesSesion.
  ''' </summary>
  Public Property Orden() As orden
    Get
      If _Orden Is Nothing Then
        _Orden = New orden
        ' Reads the auto-property's backing field _orden_id directly. When it is 0, a blank orden
        ' is cached and returned without a query.
        If _orden_id > 0 Then
          _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _Orden
    End Get
    Set(ByVal value As orden)
      _Orden = value
    End Set
  End Property
  Private _UsuarioFin As usuario
  ''' <summary>
  ''' Same lazy pattern, keyed on usuario_fin_id. A row that has not been closed yields a blank
  ''' usuario, which is then cached.
  ''' </summary>
  Public Property UsuarioFin() As usuario
    Get
      If _UsuarioFin Is Nothing Then
        _UsuarioFin = New usuario
        If Me.usuario_fin_id > 0 Then
          Dim oUsuarioFin = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me.usuario_fin_id)
          If Not oUsuarioFin Is Nothing Then
            _UsuarioFin = oUsuarioFin
          End If
        End If
      End If
      Return _UsuarioFin
    End Get
    Set(ByVal value As usuario)
      _UsuarioFin = value
    End Set
  End Property
  ''' <summary>
  ''' Every column carries the alias o, so each query that uses CAMPOS must alias the table as o.
  ''' CargarFila reads columns by name, so their order here does not matter, but the names must
  ''' match.
  ''' </summary>
  Public Shared ReadOnly Property CAMPOS() As String
    Get
      Return "o.id,o.inicio,o.fin,o.observacion_inicio,o.observacion_fin,o.baja,o.caracteristica_id,o.orden_id,o.usuario_inicio_id,o.usuario_fin_id"
    End Get
  End Property
  ''' <summary>
  ''' The field initializer runs before the body of Sub New, so each instance, clones included, gets
  ''' its own adicional bound to itself.
  ''' </summary>
  Private _adicional As New adicional(Me)
  Sub New()
    Me.id = 0
    ' 1900-01-01 is the "no date" sentinel. Insert, Update and InsertUpdate send NULL for fin when
    ' it holds this value, and CargarFila maps NULL back to it.
    Me.inicio = CDate("1900-01-01 00:00:00")
    Me.fin = CDate("1900-01-01 00:00:00")
    Me.observacion_inicio = ""
    Me.observacion_fin = ""
    Me.baja = False
    Me.caracteristica_id = 0
    Me.orden_id = 0
    Me.usuario_inicio_id = 0
    Me.usuario_fin_id = 0
  End Sub
  ''' <summary>
  ''' Copies only the scalar fields and EstadoFila. The cached related objects are not carried over,
  ''' so the copy resolves them again from its ids, and it starts with its own empty adicional.
  ''' </summary>
  Public Function Clone() As orden_caracteristica
    Dim _Lista As New orden_caracteristica
    With _Lista
      .id = Me.id
      .inicio = Me.inicio
      .fin = Me.fin
      .observacion_inicio = Me.observacion_inicio
      .observacion_fin = Me.observacion_fin
      .baja = Me.baja
      .caracteristica_id = Me.caracteristica_id
      .orden_id = Me.orden_id
      .usuario_inicio_id = Me.usuario_inicio_id
      .usuario_fin_id = Me.usuario_fin_id
      .EstadoFila = Me.EstadoFila
    End With
    Return _Lista
  End Function
  ''' <summary>
  ''' Loads every row of the table with no filter.
  ''' </summary>
  Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_caracteristica)
    Using _Command As New MySqlCommand
      Dim _Lista As New List(Of orden_caracteristica)
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o"
        .Connection = _Conexion
      End With
      ' When the connection is closed, the DataAdapter opens it for Fill and closes it again
      ' afterwards.
      Dim _DataAdapter As New MySqlDataAdapter(_Command)
      Dim _Dt As New DataTable
      _DataAdapter.Fill(_Dt)
      CargarLista(_Dt, _Lista)
      Return _Lista
    End Using
  End Function
  ''' <summary>
  ''' Rows this class writes without a closing user hold NULL in usuario_fin_id. Passing 0 therefore
  ''' does not return those rows.
  ''' </summary>
  Public Shared Function FillListByUsuarioFin(usuario_fin_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_caracteristica)
    Using _Command As New MySqlCommand
      Dim _Lista As New List(Of orden_caracteristica)
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf
        .CommandText += "WHERE usuario_fin_id = ?usuario_fin_id"
        .Parameters.AddWithValue("?usuario_fin_id", usuario_fin_id)
        .Connection = _Conexion
      End With
      Dim _DataAdapter As New MySqlDataAdapter(_Command)
      Dim _Dt As New DataTable
      _DataAdapter.Fill(_Dt)
      CargarLista(_Dt, _Lista)
      Return _Lista
    End Using
  End Function
  ''' <summary>
  ''' Returns every characteristic row linked to one orden. An id with no rows gives an empty list.
  ''' </summary>
  Public Shared Function FillListByOrden(orden_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_caracteristica)
    Using _Command As New MySqlCommand
      Dim _Lista As New List(Of orden_caracteristica)
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf
        .CommandText += "WHERE orden_id = ?orden_id"
        .Parameters.AddWithValue("?orden_id", orden_id)
        .Connection = _Conexion
      End With
      Dim _DataAdapter As New MySqlDataAdapter(_Command)
      Dim _Dt As New DataTable
      _DataAdapter.Fill(_Dt)
      CargarLista(_Dt, _Lista)
      Return _Lista
    End Using
  End Function
  ''' <summary>
  ''' Filters on the opening user. That column is written as-is, so 0 is stored as 0, not as NULL.
  ''' </summary>
  Public Shared Function FillListByUsuarioInicio(usuario_inicio_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_caracteristica)
    Using _Command As New MySqlCommand
      Dim _Lista As New List(Of orden_caracteristica)
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf
        .CommandText += "WHERE usuario_inicio_id = ?usuario_inicio_id"
        .Parameters.AddWithValue("?usuario_inicio_id", usuario_inicio_id)
        .Connection = _Conexion
      End With
      Dim _DataAdapter As New MySqlDataAdapter(_Command)
      Dim _Dt As New DataTable
      _DataAdapter.Fill(_Dt)
      CargarLista(_Dt, _Lista)
      Return _Lista
    End Using
  End Function
  ''' <summary>
  ''' Appends to the list it is given and never clears it. An empty table leaves the list untouched.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_caracteristica))
    If Dt.Rows.Count > 0 Then
      For Each Fila As DataRow In Dt.Rows
        Dim _Lista As New orden_caracteristica
        CargarFila(Fila, _Lista)
        Lista.Add(_Lista)
      Next
    End If
  End Sub
  ''' <summary>
  ''' For each column, NULL becomes the same sentinel the constructor uses, and any other value is
  ''' converted to the property type.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_caracteristica)
    If Fila("id") IsNot DBNull.Value Then
      O.id = Fila("id")
    Else
      O.id = 0
    End If
    If Fila("inicio") IsNot DBNull.Value Then
      ' Dates go through their string form and DateTime.Parse, so the conversion depends on the
      ' current culture reading back the format it wrote.
      O.inicio = DateTime.Parse(Fila("inicio").ToString)
    Else
      O.inicio = CDate("1900-01-01 00:00:00")
    End If
    If Fila("fin") IsNot DBNull.Value Then
      O.fin = DateTime.Parse(Fila("fin").ToString)
    Else
      O.fin = CDate("1900-01-01 00:00:00")
    End If
    If Fila("observacion_inicio") IsNot DBNull.Value Then
      O.observacion_inicio = Fila("observacion_inicio")
    Else
      O.observacion_inicio = ""
    End If
    If Fila("observacion_fin") IsNot DBNull.Value Then
      O.observacion_fin = Fila("observacion_fin")
    Else
      O.observacion_fin = ""
    End If
    If Fila("baja") IsNot DBNull.Value Then
      O.baja = Fila("baja")
    Else
      O.baja = False
    End If
    If Fila("caracteristica_id") IsNot DBNull.Value Then
      O.caracteristica_id = Fila("caracteristica_id")
    Else
      O.caracteristica_id = 0
    End If
    If Fila("orden_id") IsNot DBNull.Value Then
      O.orden_id = Fila("orden_id")
    Else
      O.orden_id = 0
    End If
    If Fila("usuario_inicio_id") IsNot DBNull.Value Then
      O.usuario_inicio_id = Fila("usuario_inicio_id")
    Else
      O.usuario_inicio_id = 0
    End If
    If Fila("usuario_fin_id") IsNot DBNull.Value Then
      O.usuario_fin_id = Fila("usuario_fin_id")
    Else
      O.usuario_fin_id = 0
    End If
  End Sub
  ''' <summary>
  ''' Loads the row into this instance. If no row matches, every field keeps its previous value.
  ''' Cached related objects are not cleared, so they can disagree with ids that have just been
  ''' reloaded.
  ''' </summary>
  Public Sub FillByorden_caracteristica(Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
    Using _Command As New MySqlCommand
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
      End With
      Dim _Dt As New DataTable
      Dim _Da As New MySqlDataAdapter(_Command)
      _Da.Fill(_Dt)
      If _Dt.Rows.Count > 0 Then
        CargarFila(_Dt.Rows(0), Me)
      End If
    End Using
  End Sub
  ''' <summary>
  ''' Returns the new id. If a transaction is passed in, the caller owns it: this method neither
  ''' commits nor rolls it back.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
      Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
    Dim _Parameter As New MySqlParameter
    Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction
    Using _Command As New MySql.Data.MySqlClient.MySqlCommand
      ' Opens a closed connection and leaves it open afterwards.
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If
      ' With no caller transaction, a local one is started and then committed or rolled back here.
      If _tran Is Nothing Then
        _tran_local = _Conexion.BeginTransaction
      Else
        _tran_local = _tran
      End If
      _Command.Transaction = _tran_local
      _Command.Connection = _Conexion
      Try
        ' The stored inicio comes from the server's NOW(), not from Me.inicio. The reload after
        ' the insert brings that server time back into the object.
        _Command.CommandText = "INSERT INTO orden_caracteristica (inicio,fin,observacion_inicio,observacion_fin,baja,caracteristica_id,orden_id,usuario_inicio_id,usuario_fin_id) VALUES (NOW(),?fin,?observacion_inicio,?observacion_fin,?baja,?caracteristica_id,?orden_id,?usuario_inicio_id,?usuario_fin_id)"
        _Parameter = _Command.Parameters.Add("?inicio", MySqlDbType.DateTime, 0)
        _Parameter.Value = Me.inicio
        _Parameter = _Command.Parameters.Add("?fin", MySqlDbType.DateTime, 0)
        ' Sentinel date goes out as NULL. For example, a fresh object with fin = 1900-01-01 stores
        ' NULL and reads back as 1900-01-01.
        If Me.fin = CDate("1900-01-01 00:00:00") Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.fin
        End If
        _Parameter = _Command.Parameters.Add("?observacion_inicio", MySqlDbType.VarChar, 250)
        ' Empty strings are stored as NULL, and CargarFila turns NULL back into an empty string.
        If Me.observacion_inicio = "" Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.observacion_inicio
        End If
        _Parameter = _Command.Parameters.Add("?observacion_fin", MySqlDbType.VarChar, 250)
        If Me.observacion_fin = "" Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.observacion_fin
        End If
        _Parameter = _Command.Parameters.Add("?baja", MySqlDbType.Bit, 1)
        _Parameter.Value = Me.baja
        _Parameter = _Command.Parameters.Add("?caracteristica_id", MySqlDbType.UInt24, 5)
        _Parameter.Value = Me.caracteristica_id
        _Parameter = _Command.Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.orden_id
        _Parameter = _Command.Parameters.Add("?usuario_inicio_id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.usuario_inicio_id
        _Parameter = _Command.Parameters.Add("?usuario_fin_id", MySqlDbType.UInt32, 10)
        ' A closing user id of 0 is stored as NULL, so vFinalizada stays False after the reload.
        If Me.usuario_fin_id = 0 Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.usuario_fin_id
        End If
        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _tran_local.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _tran_local.Rollback()
        End If
        ' Callers receive a plain Exception that carries only the message. The original exception
        ' type and its stack trace are not passed on.
        Throw New Exception(ex.Message)
      End Try
      ' The id is read once the insert has finished, and the row is then reloaded. This replaces
      ' every scalar field with what the database stored, including the NOW() value for inicio.
      Me.id = _Command.LastInsertedId
      FillByorden_caracteristica(Me.id, _Conexion)
      Return Me.id
    End Using
  End Function
  ''' <summary>
  ''' Overwrites every column of the row matching Me.id, including inicio taken from Me.inicio. The
  ''' affected-row count is not checked, so an id with no row still returns True.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
      Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
    Dim _Parameter As New MySqlParameter
    Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction
    Using _Command As New MySql.Data.MySqlClient.MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        _tran_local = _Conexion.BeginTransaction
      Else
        _tran_local = _tran
      End If
      _Command.Transaction = _tran_local
      _Command.Connection = _Conexion
      Try
        _Command.CommandText = "UPDATE orden_caracteristica SET inicio=?inicio,fin=?fin,observacion_inicio=?observacion_inicio,observacion_fin=?observacion_fin,baja=?baja,caracteristica_id=?caracteristica_id,orden_id=?orden_id,usuario_inicio_id=?usuario_inicio_id,usuario_fin_id=?usuario_fin_id WHERE id=?id"
        _Parameter = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.id
        _Parameter = _Command.Parameters.Add("?inicio", MySqlDbType.DateTime, 0)
        _Parameter.Value = Me.inicio
        _Parameter = _Command.Parameters.Add("?fin", MySqlDbType.DateTime, 0)
        If Me.fin = CDate("1900-01-01 00:00:00") Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.fin
        End If
        _Parameter = _Command.Parameters.Add("?observacion_inicio", MySqlDbType.VarChar, 250)
        If Me.observacion_inicio = "" Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.observacion_inicio
        End If
        _Parameter = _Command.Parameters.Add("?observacion_fin", MySqlDbType.VarChar, 250)
        If Me.observacion_fin = "" Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.observacion_fin
        End If
        _Parameter = _Command.Parameters.Add("?baja", MySqlDbType.Bit, 1)
        _Parameter.Value = Me.baja
        _Parameter = _Command.Parameters.Add("?caracteristica_id", MySqlDbType.UInt24, 5)
        _Parameter.Value = Me.caracteristica_id
        _Parameter = _Command.Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.orden_id
        _Parameter = _Command.Parameters.Add("?usuario_inicio_id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.usuario_inicio_id
        _Parameter = _Command.Parameters.Add("?usuario_fin_id", MySqlDbType.UInt32, 10)
        If Me.usuario_fin_id = 0 Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.usuario_fin_id
        End If
        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _tran_local.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _tran_local.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function
  Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
      Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
    Dim _Parameter As New MySqlParameter
    Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction
    Using _Command As New MySql.Data.MySqlClient.MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        _tran_local = _Conexion.BeginTransaction
      Else
        _tran_local = _tran
      End If
      _Command.Transaction = _tran_local
      _Command.Connection = _Conexion
      Try
        ' An id of 0 is sent as NULL so the table assigns a new one, and a new row gets inicio
        ' from NOW(). An id that already exists takes the ON DUPLICATE KEY branch, which sets
        ' inicio from Me.inicio instead.
        _Command.CommandText = "INSERT INTO orden_caracteristica (id,inicio,fin,observacion_inicio,observacion_fin,baja,caracteristica_id,orden_id,usuario_inicio_id,usuario_fin_id) VALUES (?id,NOW(),?fin,?observacion_inicio,?observacion_fin,?baja,?caracteristica_id,?orden_id,?usuario_inicio_id,?usuario_fin_id)" & vbCrLf &
          " ON DUPLICATE KEY UPDATE inicio=?inicio,fin=?fin,observacion_inicio=?observacion_inicio,observacion_fin=?observacion_fin,baja=?baja,caracteristica_id=?caracteristica_id,orden_id=?orden_id,usuario_inicio_id=?usuario_inicio_id,usuario_fin_id=?usuario_fin_id"
        _Parameter = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        ' Example: with id = 0 a new row is created, while with id = 15 and row 15 present, that
        ' row is updated in place.
        If Me.id = 0 Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.id
        End If
        _Parameter = _Command.Parameters.Add("?inicio", MySqlDbType.DateTime, 0)
        _Parameter.Value = Me.inicio
        _Parameter = _Command.Parameters.Add("?fin", MySqlDbType.DateTime, 0)
        If Me.fin = CDate("1900-01-01 00:00:00") Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.fin
        End If
        _Parameter = _Command.Parameters.Add("?observacion_inicio", MySqlDbType.VarChar, 250)
        If Me.observacion_inicio = "" Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.observacion_inicio
        End If
        _Parameter = _Command.Parameters.Add("?observacion_fin", MySqlDbType.VarChar, 250)
        If Me.observacion_fin = "" Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.observacion_fin
        End If
        _Parameter = _Command.Parameters.Add("?baja", MySqlDbType.Bit, 1)
        _Parameter.Value = Me.baja
        _Parameter = _Command.Parameters.Add("?caracteristica_id", MySqlDbType.UInt24, 5)
        _Parameter.Value = Me.caracteristica_id
        _Parameter = _Command.Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.orden_id
        _Parameter = _Command.Parameters.Add("?usuario_inicio_id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.usuario_inicio_id
        _Parameter = _Command.Parameters.Add("?usuario_fin_id", MySqlDbType.UInt32, 10)
        If Me.usuario_fin_id = 0 Then
          _Parameter.Value = DBNull.Value
        Else
          _Parameter.Value = Me.usuario_fin_id
        End If
        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _tran_local.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _tran_local.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      ' Me.id is replaced only when the server reports a generated id. Otherwise the current id is
      ' kept and used for the reload.
      If _Command.LastInsertedId > 0 Then
        Me.id = _Command.LastInsertedId
      End If
      FillByorden_caracteristica(Me.id, _Conexion)
      Return Me.id
    End Using
  End Function
  ''' <summary>
  ''' Removes the row matching Me.id but leaves every field of this object, the id included,
  ''' unchanged. It returns True even when no row matched.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
      Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
    Dim _Parameter As New MySqlParameter
    Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction
    Using _Command As New MySql.Data.MySqlClient.MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        _tran_local = _Conexion.BeginTransaction
      Else
        _tran_local = _tran
      End If
      _Command.Transaction = _tran_local
      _Command.Connection = _Conexion
      Try
        _Command.CommandText = "DELETE FROM orden_caracteristica WHERE id=?id"
        _Parameter = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        _Parameter.Value = Me.id
        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _tran_local.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _tran_local.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function
  ''' <summary>
  ''' The adicional helper built for this instance stores and returns the named extra values.
  ''' </summary>
  Public Function getAdicional(ByVal nombreAdicional As String) As String
    Return _adicional.getAdicional(nombreAdicional)
  End Function
  Public Sub setAdicional(ByVal nombreAdicional As String, valor As String)
    _adicional.setAdicional(nombreAdicional, valor)
  End Sub
  ''' <summary>
  ''' Overloads for an array of values and for a decimal value, each passed to the matching
  ''' setAdicional on the helper.
  ''' </summary>
  Public Sub setAdicional(ByVal nombreAdicional As String, valores As String())
    _adicional.setAdicional(nombreAdicional, valores)
  End Sub
  Public Sub setAdicional(ByVal nombreAdicional As String, valor As Decimal)
    _adicional.setAdicional(nombreAdicional, valor)
  End Sub
  ''' <summary>
  ''' The comparison is done by the helper. This method only forwards the name and the value.
  ''' </summary>
  Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
    Return _adicional.hasAdicional(nombreAdicional, unValor)
  End Function
  ''' <summary>
  ''' A row counts as finished as soon as it has a closing user id. Neither fin nor observacion_fin
  ''' is checked.
  ''' </summary>
  Public ReadOnly Property vFinalizada() As Boolean
    Get
      Return (Me.usuario_fin_id > 0)
    End Get
  End Property
  ''' <summary>
  ''' An empty id list returns an empty list without running a query. Repeated ids are harmless,
  ''' because IN matches each row once.
  ''' </summary>
  Public Shared Function FillListByOrdenIds(OrdenIDs As List(Of Int32), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_caracteristica)
    Using _Command As New MySqlCommand
      Dim _Lista As New List(Of orden_caracteristica)
      If OrdenIDs.Count > 0 Then
        With _Command
          Dim _str As String
          For Each id As Int32 In OrdenIDs
            ' Builds the IN list as text. For example, {4, 9} first gives "4,9,".
            _str += id & ","
          Next
          ' Drops the trailing comma, turning "4,9," into "4,9". The Count check above guarantees
          ' the string is not empty here.
          _str = _str.Remove(_str.Length - 1)
          .CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf +
            " WHERE orden_id IN (" & _str & ")"
          .Connection = _Conexion
          ' The adapter is created inside the With block, so it only runs when at least one id was
          ' given.
          Dim _DataAdapter As New MySqlDataAdapter(_Command)
          Dim _Dt As New DataTable
          _DataAdapter.Fill(_Dt)
          CargarLista(_Dt, _Lista)
        End With
      End If
      Return _Lista
    End Using
  End Function
End Class
