' Maps rows of the tarjeta_liquidacion_gastos table to objects and back through MySQL. Each read
' method builds a SELECT over the CAMPOS column list, fills a DataTable and passes it to
' CargarLista, which makes one object per row through CargarFila. Each write method opens the
' connection if it is closed, then uses the caller's transaction or else begins, commits or rolls
' back its own. The linked percepcion and liquidacion objects load lazily on first access: the
' first from the shared list in ClsEnumerados.Instancia, the second from the database over the
' session connection.
Imports MySql.Data.MySqlClient
Public Class tarjeta_liquidacion_gastos


  Private _id As Integer
  Public Property id() As Integer
    Get
      Return _id
    End Get
    Set(ByVal value As Integer)
      _id = value
    End Set
  End Property
  Private _importe As Decimal
  Public Property importe() As Decimal
    Get
      Return _importe
    End Get
    Set(ByVal value As Decimal)
      _importe = value
    End Set
  End Property
  Private _formula As String
  Public Property formula() As String
    Get
      Return _formula
    End Get
    Set(ByVal value As String)
      _formula = value
    End Set
  End Property
  Private _tarjeta_liquidacion_id As Integer
  Public Property tarjeta_liquidacion_id() As Integer
    Get
      Return _tarjeta_liquidacion_id
    End Get
    Set(ByVal value As Integer)
      _tarjeta_liquidacion_id = value
    End Set
  End Property
  Private _tarjeta_percepcion_id As Integer
  Public Property tarjeta_percepcion_id() As Integer
    Get
      Return _tarjeta_percepcion_id
    End Get
    Set(ByVal value As Integer)
      _tarjeta_percepcion_id = value
    End Set
  End Property


  ''' <summary>
  ''' EstadoFila is set by neither the constructor nor CargarFila, so it keeps the Char default
  ''' until a caller assigns it; Clone is the only place in this class that reads it.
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

  Private _Tarjeta_percepcion As tarjeta_percepcion
  Public Property Tarjeta_percepcion() As tarjeta_percepcion
    Get
      ' The first read caches an object even when tarjeta_percepcion_id is 0 or has no match in
      ' the list. In that case it caches an empty new tarjeta_percepcion, so later changes to
      ' tarjeta_percepcion_id are not reflected until the property is set to Nothing.
      If _Tarjeta_percepcion Is Nothing Then
        _Tarjeta_percepcion = New tarjeta_percepcion
        If _tarjeta_percepcion_id > 0 Then
          Dim obj = ClsEnumerados.Instancia.lst_tarjeta_percepcion.Find(Function(x) x.id = _tarjeta_percepcion_id)
          If obj IsNot Nothing Then
            _Tarjeta_percepcion = obj

          End If
        End If
      End If
      Return _Tarjeta_percepcion
    End Get
    Set(ByVal value As tarjeta_percepcion)
      _Tarjeta_percepcion = value
    End Set
  End Property


  Private _Tarjeta_liquidacion As tarjeta_liquidacion
  Public Property Tarjeta_liquidacion() As tarjeta_liquidacion
    Get
      ' As with Tarjeta_percepcion, the result is cached on first read. With an id of 0 it stays
      ' an empty tarjeta_liquidacion; otherwise FillBytarjeta_liquidacion loads it over the
      ' session connection rather than any connection passed to this object.
      If _Tarjeta_liquidacion Is Nothing Then
        _Tarjeta_liquidacion = New tarjeta_liquidacion
        If _tarjeta_liquidacion_id > 0 Then
          _Tarjeta_liquidacion.FillBytarjeta_liquidacion(_tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)

        End If
      End If
      Return _Tarjeta_liquidacion
    End Get
    Set(ByVal value As tarjeta_liquidacion)
      _Tarjeta_liquidacion = value
    End Set
  End Property



  ''' <summary>
  ''' Every SELECT in this class uses this list with the alias t, and CargarFila reads the same
  ''' column names, so a new column must be added in both places.
  ''' </summary>
  Public Shared ReadOnly Property CAMPOS() As String
    Get
      Return "t.id,t.importe,t.formula,t.tarjeta_liquidacion_id,t.tarjeta_percepcion_id"
    End Get
  End Property

  Public Sub New()


    ' These defaults match the values CargarFila uses for DB nulls; id 0 marks a row not yet
    ' stored, which InsertUpdate turns into NULL so the database assigns a key.
    id = 0
    importe = 0.00D
    formula = ""
    tarjeta_liquidacion_id = 0
    tarjeta_percepcion_id = 0

  End Sub

  ''' <summary>
  ''' Returns every row of the table; with no rows the result is an empty list, not Nothing.
  ''' </summary>
  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
    Using Comm As New MySqlCommand
      Dim Lista As New List(Of tarjeta_liquidacion_gastos)()
      With Comm
        .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t"

        .Connection = _Conexion
        Dim DA As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable()
        DA.Fill(Dt)
        CargarLista(Dt, Lista)
      End With
      Return Lista
    End Using
  End Function


  Public Shared Function FillListByTarjeta_percepcion(tarjeta_percepcion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
    Using Comm As New MySqlCommand
      Dim Lista As New List(Of tarjeta_liquidacion_gastos)()
      With Comm
        ' vbNewLine keeps the table name apart from the WHERE clause appended next.
        .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t" & vbNewLine

        .CommandText &= "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
        .Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
        .Connection = _Conexion
        Dim DA As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable()
        DA.Fill(Dt)
        CargarLista(Dt, Lista)
      End With
      Return Lista
    End Using
  End Function

  Public Shared Function FillListByTarjeta_liquidacion(tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
    Using Comm As New MySqlCommand
      Dim Lista As New List(Of tarjeta_liquidacion_gastos)()
      With Comm
        .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t" & vbNewLine

        .CommandText &= "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
        .Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
        .Connection = _Conexion
        Dim DA As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable()
        DA.Fill(Dt)
        CargarLista(Dt, Lista)
      End With
      Return Lista
    End Using
  End Function

  ''' <summary>
  ''' Appends to the list the caller passes in, in DataTable row order; with zero rows the list is
  ''' left as it was.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_gastos))
    If Dt.Rows.Count > 0 Then
      For Each Fila As DataRow In Dt.Rows
        Dim O As New tarjeta_liquidacion_gastos()
        CargarFila(Fila, O)
        Lista.Add(O)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Each column is checked for DBNull before conversion, so a null importe becomes 0.00D and a
  ''' null formula becomes "", never Nothing.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_gastos)
    If Fila("id") IsNot DBNull.Value Then
      O.id = CInt(Fila("id"))
    Else
      O.id = 0
    End If
    If Fila("importe") IsNot DBNull.Value Then
      O.importe = CDec(Fila("importe"))
    Else
      O.importe = 0.00D
    End If
    If Fila("formula") IsNot DBNull.Value Then
      O.formula = CStr(Fila("formula"))
    Else
      O.formula = ""
    End If
    If Fila("tarjeta_liquidacion_id") IsNot DBNull.Value Then
      O.tarjeta_liquidacion_id = CInt(Fila("tarjeta_liquidacion_id"))
    Else
      O.tarjeta_liquidacion_id = 0
    End If
    If Fila("tarjeta_percepcion_id") IsNot DBNull.Value Then
      O.tarjeta_percepcion_id = CInt(Fila("tarjeta_percepcion_id"))
    Else
      O.tarjeta_percepcion_id = 0
    End If

  End Sub


  ''' <summary>
  ''' Loads the matching row into this instance. If no row has that id, every property keeps its
  ''' current value, so callers cannot tell a miss from a hit by the return value.
  ''' </summary>
  Public Sub FillBytarjeta_liquidacion_gastos(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
    Using Comm As New MySqlCommand
      With Comm
        .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim DA As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable()
        DA.Fill(Dt)
        If Dt.Rows.Count > 0 Then
          CargarFila(Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub


  ''' <summary>
  ''' Copies the five column values and EstadoFila but not the cached Tarjeta_percepcion or
  ''' Tarjeta_liquidacion objects, so the clone loads its own on first access.
  ''' </summary>
  Public Function Clone() As tarjeta_liquidacion_gastos
    Dim Resultado As New tarjeta_liquidacion_gastos
    With Resultado
      .id = id
      .importe = importe
      .formula = formula
      .tarjeta_liquidacion_id = tarjeta_liquidacion_id
      .tarjeta_percepcion_id = tarjeta_percepcion_id

      .EstadoFila = EstadoFila
    End With
    Return Resultado
  End Function


  ''' <summary>
  ''' The id column is left out so the database assigns it. When _tran is Nothing this method
  ''' commits its own transaction; when one is passed, committing or rolling back is left to the
  ''' caller.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim myParam As New MySqlParameter
    Dim _Trans As MySqlTransaction

    Using Comm As New MySqlCommand
      ' The connection is opened here if needed but never closed by this method, so it stays open
      ' for the caller.
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        _Trans = _Conexion.BeginTransaction()
      Else
        _Trans = _tran
      End If

      With Comm
        .Transaction = _Trans
        .Connection = _Conexion
        Try

          .CommandText = "INSERT INTO tarjeta_liquidacion_gastos (importe,formula,tarjeta_liquidacion_id,tarjeta_percepcion_id) " &
                            "VALUES (?importe,?formula,?tarjeta_liquidacion_id,?tarjeta_percepcion_id)"


          myParam = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
          myParam.Value = importe
          myParam = .Parameters.Add("?formula", MySqlDbType.String, 250)
          myParam.Value = formula
          myParam = .Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
          myParam.Value = tarjeta_liquidacion_id
          myParam = .Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
          myParam.Value = tarjeta_percepcion_id

          .ExecuteNonQuery()

          If (_tran Is Nothing) Then
            _Trans.Commit()
          End If
        Catch ex As Exception
          If (_tran Is Nothing) Then
            _Trans.Rollback()
          End If
          ' The original exception is replaced by a plain Exception carrying only its message, so
          ' callers cannot catch specific MySqlException types from here.
          Throw New Exception(ex.Message)
        End Try


        ' LastInsertedId is read from the command after the commit, and the new key is both stored
        ' in id and returned, so a following Update or Delete on this instance targets the new
        ' row.
        id = CInt(.LastInsertedId)
        Return CInt(.LastInsertedId)
      End With
    End Using
  End Function


  ''' <summary>
  ''' Updates the row whose key equals id. It returns True whenever no exception occurs, even if no
  ''' row matched, for example when id is still 0.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim myParam As New MySqlParameter
    Dim _Trans As MySqlTransaction

    Using Comm As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        _Trans = _Conexion.BeginTransaction()
      Else
        _Trans = _tran
      End If

      With Comm
        .Transaction = _Trans
        .Connection = _Conexion
        Try
          .CommandText = "UPDATE tarjeta_liquidacion_gastos SET importe=?importe,formula=?formula,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,tarjeta_percepcion_id=?tarjeta_percepcion_id WHERE id=?id"


          myParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
          myParam.Value = id
          myParam = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
          myParam.Value = importe
          myParam = .Parameters.Add("?formula", MySqlDbType.String, 250)
          myParam.Value = formula
          myParam = .Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
          myParam.Value = tarjeta_liquidacion_id
          myParam = .Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
          myParam.Value = tarjeta_percepcion_id

          .ExecuteNonQuery()

          If (_tran Is Nothing) Then
            _Trans.Commit()
          End If
        Catch ex As Exception
          If (_tran Is Nothing) Then
            _Trans.Rollback()
          End If
          Throw New Exception(ex.Message)
        End Try

        Return True
      End With
    End Using
  End Function


  ''' <summary>
  ''' Inserts or updates in one statement depending on whether the key already exists. With id 0 the
  ''' key is sent as NULL, so the database generates one and the row is inserted; with an existing
  ''' id such as 15, the ON DUPLICATE KEY UPDATE branch rewrites that row.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim myParam As New MySqlParameter
    Dim _Trans As MySqlTransaction

    Using Comm As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        _Trans = _Conexion.BeginTransaction()
      Else
        _Trans = _tran
      End If

      With Comm
        .Transaction = _Trans
        .Connection = _Conexion
        Try
          ' la clave primaria debe estar contemplada en la consulta, de lo contrario siempre vas a insertar un duplicado
          .CommandText = "INSERT INTO tarjeta_liquidacion_gastos (id,importe,formula,tarjeta_liquidacion_id,tarjeta_percepcion_id) " &
                            "VALUES (?id,?importe,?formula,?tarjeta_liquidacion_id,?tarjeta_percepcion_id)" & vbNewLine &
                            " ON DUPLICATE KEY UPDATE importe=?importe,formula=?formula,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,tarjeta_percepcion_id=?tarjeta_percepcion_id"

          myParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
          If Me.id = 0 Then
            myParam.Value = DBNull.Value
          Else
            myParam.Value = Me.id
          End If

          myParam = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
          myParam.Value = importe
          myParam = .Parameters.Add("?formula", MySqlDbType.String, 250)
          myParam.Value = formula
          myParam = .Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
          myParam.Value = tarjeta_liquidacion_id
          myParam = .Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
          myParam.Value = tarjeta_percepcion_id

          .ExecuteNonQuery()
          If (_tran Is Nothing) Then
            _Trans.Commit()
          End If
        Catch ex As Exception
          If (_tran Is Nothing) Then
            _Trans.Rollback()
          End If
          Throw New Exception(ex.Message)
        End Try
        ' id is overwritten only when the command reports a positive key. If it reports 0, the
        ' current id is kept, but the raw 0 is still returned to the caller.
        If .LastInsertedId > 0 Then
          id = CInt(.LastInsertedId)
        End If

        Return CInt(.LastInsertedId)
      End With
    End Using
  End Function


  ''' <summary>
  ''' Deletes by id and returns True whenever no exception occurs, including when no row had that
  ''' id.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim myParam As New MySqlParameter
    Dim _Trans As MySqlTransaction

    Using Comm As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        _Trans = _Conexion.BeginTransaction()
      Else
        _Trans = _tran
      End If

      With Comm
        .Transaction = _Trans
        .Connection = _Conexion
        Try
          .CommandText = "DELETE FROM tarjeta_liquidacion_gastos WHERE id=?id"


          myParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
          myParam.Value = id
          .ExecuteNonQuery()
          If (_tran Is Nothing) Then
            _Trans.Commit()
          End If
        Catch ex As Exception
          If (_tran Is Nothing) Then
            _Trans.Rollback()
          End If
          Throw New Exception(ex.Message)
        End Try

        Return True
      End With
    End Using
  End Function

  ''' <summary>
  ''' Returns "" without touching the lazy property when tarjeta_percepcion_id is not positive. If
  ''' the id is positive but absent from the shared list, it returns the description of a freshly
  ''' constructed tarjeta_percepcion.
  ''' </summary>
  Public ReadOnly Property v_percepcion As String
    Get
      If Me.tarjeta_percepcion_id > 0 Then
        Return Me.Tarjeta_percepcion.descripcion
      Else
        Return ""
      End If
    End Get
  End Property


  Public ReadOnly Property v_formula As String
    Get
      Return Me.formula.Replace("@", "Σ")
    End Get
  End Property


  ''' <summary>
  ''' Unlike the other list loaders, it returns Nothing rather than an empty list when no ids are
  ''' given. The integer ids are joined straight into an IN clause, so the ids 3 and 7 give "IN
  ''' (3,7)".
  ''' </summary>
  Public Shared Function FillListByTarjetaLiquidacionIds(TarjetaLiquidacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
    If TarjetaLiquidacionIds.Count > 0 Then
      Using Comm As New MySqlCommand
        Dim Lista As New List(Of tarjeta_liquidacion_gastos)()
        With Comm
          Dim tarjeta_liquidacionIds As String = ""
          For Each tarjetaId As Integer In TarjetaLiquidacionIds
            tarjeta_liquidacionIds &= CStr(tarjetaId) & ","
          Next
          ' Count > 0 means at least one id was appended, so the string always ends with a
          ' trailing comma that is removed here: "3,7," becomes "3,7".
          tarjeta_liquidacionIds = tarjeta_liquidacionIds.Remove(tarjeta_liquidacionIds.Length - 1)

          .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t" & vbNewLine

          .CommandText &= "WHERE tarjeta_liquidacion_id IN (" & tarjeta_liquidacionIds & ")"
          .Connection = _Conexion
          Dim DA As New MySqlDataAdapter(Comm)
          Dim Dt As New DataTable()
          DA.Fill(Dt)
          CargarLista(Dt, Lista)
        End With
        Return Lista
      End Using
    Else
      Return Nothing
    End If
  End Function


End Class
