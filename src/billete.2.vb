' Maps rows of the billete table to objects and writes them back through MySQL commands. Every
' read builds a SELECT from the shared CAMPOS column list, fills a DataTable, and converts rows
' through CargarLista and CargarFila. The static fill methods return new lists, while
' FillBybillete and FillByDatosBillete load into the current instance. Insert, Update,
' InsertUpdate and Delete open the connection if needed and either join the caller's transaction
' or run and finish their own. Lazy properties load the currency, the note's movements and the
' notes available at the session branch on first read, then keep them cached.
Imports modFunciones
Imports MySql.Data.MySqlClient
Public Class billete

  Public Property id As Integer
  Public Property nro_serie As String
  Public Property denominacion As Integer
  Public Property moneda_id As Integer
  ''' <summary>
  ''' Never read from or written to the database by this class; only Clone copies it.
  ''' </summary>
  Public Property EstadoFila As Char

  ''' <summary>
  ''' The lookup runs once and is cached. Changing moneda_id afterwards does not refresh it. A
  ''' moneda_id of 0, or an id missing from lst_Moneda, yields an empty moneda.
  ''' </summary>
  Public Overloads Property Moneda As moneda
    Get
      If _Moneda Is Nothing Then
        _Moneda = New moneda
        If _moneda_id > 0 Then
          _Moneda = If(ClsEnumerados.Instancia.lst_Moneda.FirstOrDefault(Function(m) m.id = moneda_id), _Moneda)
        End If
      End If
      Return _Moneda
    End Get
    Set(value As moneda)
      _Moneda = value
    End Set
  End Property
  Private _Moneda As moneda

  ''' <summary>
  ''' Loads on first read using the session connection and the id held at that moment. Later changes
  ''' to id, such as after Insert, do not reload it; assign Nothing through the setter to force a
  ''' fresh query.
  ''' </summary>
  Public Overloads Property lst_BilleteMovimiento As List(Of billete_movimiento)
    Get
      If _lst_BilleteMovimiento Is Nothing Then
        _lst_BilleteMovimiento = New List(Of billete_movimiento)
        _lst_BilleteMovimiento = billete_movimiento.FillListByBillete(_id, ClsVariablesSesion.Instancia.getConn)
      End If
      Return _lst_BilleteMovimiento
    End Get
    Set(value As List(Of billete_movimiento))
      _lst_BilleteMovimiento = value
    End Set
  End Property
  Private _lst_BilleteMovimiento As List(Of billete_movimiento)

  ''' <summary>
  ''' Not tied to this note's own fields: it holds every note available at the session branch,
  ''' unfiltered, via FillListDisponibles. CargarBilletes replaces it using an explicit connection.
  ''' </summary>
  Public Overloads Property lstBilletes As List(Of billete)
    Get
      If _lstBillete Is Nothing Then
        _lstBillete = New List(Of billete)
        _lstBillete = FillListDisponibles(ClsVariablesSesion.Instancia.getConn)
      End If
      Return _lstBillete
    End Get
    Set(value As List(Of billete))
      _lstBillete = value
    End Set
  End Property
  Private _lstBillete As List(Of billete)


  ''' <summary>
  ''' Columns carry the alias b, so every query using CAMPOS must alias billete as b. In
  ''' FillListByProceso and FillListDisponibles the prefix also keeps b.id distinct from the joined
  ''' bm.id. The column names must match those CargarFila reads.
  ''' </summary>
  Public Shared ReadOnly Property CAMPOS As String
    Get
      Return "b.id,b.nro_serie,b.denominacion,b.moneda_id"
    End Get
  End Property

  Public Sub New()
    id = 0
    nro_serie = ""
    denominacion = 0
    moneda_id = 0
  End Sub

  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of billete)
    Using cmd = New MySqlCommand()
      Dim resp As New List(Of billete)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM billete b"
        .Connection = _Conexion
        Dim SqlData As New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable
        SqlData.Fill(Dt)
        CargarLista(Dt, resp)
      End With
      Return resp
    End Using
  End Function

  Public Shared Function FillListByMoneda(moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of billete)
    Using cmd = New MySqlCommand()
      Dim resp As New List(Of billete)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM billete b" & vbCrLf
        .CommandText &= "WHERE moneda_id = ?moneda_id"
        .Parameters.AddWithValue("?moneda_id", moneda_id)
        .Connection = _Conexion
        Dim SqlData As New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable
        SqlData.Fill(Dt)
        CargarLista(Dt, resp)
      End With
      Return resp
    End Using
  End Function


  ''' <summary>
  ''' Appends to Lista without clearing it, so an empty table leaves the list as it was.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of billete))
    Dim O As billete
    Dim Fila As DataRow
    If Dt.Rows.Count > 0 Then
      For Each Fila In Dt.Rows
        O = New billete
        CargarFila(Fila, O)
        Lista.Add(O)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Each column that is DBNull falls back to 0 or "". A result set lacking any of the four named
  ''' columns makes the row lookup throw. EstadoFila is left untouched.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As billete)
    'id,nro_serie,denominacion,moneda_id
    If Not Fila("id") Is DBNull.Value Then
      O.id = Fila("id")
    Else
      O.id = 0
    End If

    If Not Fila("nro_serie") Is DBNull.Value Then
      O.nro_serie = Fila("nro_serie")
    Else
      O.nro_serie = ""
    End If

    If Not Fila("denominacion") Is DBNull.Value Then
      O.denominacion = Fila("denominacion")
    Else
      O.denominacion = 0
    End If

    If Not Fila("moneda_id") Is DBNull.Value Then
      O.moneda_id = Fila("moneda_id")
    Else
      O.moneda_id = 0
    End If

  End Sub
  ''' <summary>
  ''' Only the first row is used. When no row matches, the instance keeps whatever values it already
  ''' had.
  ''' </summary>
  Public Sub FillBybillete(Id As Integer, ByRef _Conexion As MySqlConnection)
    Using cmd = New MySqlCommand()
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM billete b WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim SqlData As New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable
        SqlData.Fill(Dt)
        If Dt.Rows.Count > 0 Then
          CargarFila(Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub

  ''' <summary>
  ''' Copies the scalar fields only. The cached currency and lists are not carried over, so the
  ''' clone loads them again lazily on first access.
  ''' </summary>
  Public Function Clone() As billete

    Dim billete_clone As New billete
    With billete_clone
      .id = id
      .nro_serie = nro_serie
      .denominacion = denominacion
      .moneda_id = moneda_id
      .EstadoFila = EstadoFila
    End With
    Return billete_clone

  End Function


  ''' <summary>
  ''' The id column is left out so the database assigns the key, which is then read back from
  ''' LastInsertedId. With a caller transaction, this method neither commits nor rolls back; the
  ''' caller owns both.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim Prm As New MySqlParameter
    Dim tran As MySqlTransaction
    Dim cmd As New MySqlCommand()
    Try
      ' A connection opened here is left open when the method returns.
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction
      Else
        tran = _tran
      End If
      cmd.Transaction = tran
      cmd.Connection = _Conexion
      Try
        cmd.CommandText = "INSERT INTO billete (nro_serie,denominacion,moneda_id) VALUES (?nro_serie,?denominacion,?moneda_id)"

        Prm = cmd.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 18)
        Prm.Value = nro_serie

        Prm = cmd.Parameters.Add("?denominacion", MySqlDbType.UInt24, 5)
        Prm.Value = denominacion

        Prm = cmd.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
        Prm.Value = moneda_id

        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        ' Rethrown as a plain Exception carrying only the message, so callers cannot catch the
        ' original exception type.
        Throw New Exception(ex.Message)
      End Try
      ' Read after the commit. This sets id to the generated key and returns it narrowed from Long
      ' to Integer.
      id = cmd.LastInsertedId
      Return cmd.LastInsertedId
    Finally
      If Not cmd Is Nothing Then DirectCast(cmd, System.IDisposable).Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns True whenever no exception occurs, including when no row has this id, because the
  ''' ExecuteNonQuery count is ignored.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim Prm As New MySqlParameter
    Dim tran As MySqlTransaction
    Dim cmd As New MySqlCommand()
    Try
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction
      Else
        tran = _tran
      End If
      cmd.Transaction = tran
      cmd.Connection = _Conexion
      Try
        cmd.CommandText = "UPDATE billete SET nro_serie=?nro_serie,denominacion=?denominacion,moneda_id=?moneda_id WHERE id=?id"

        Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        Prm.Value = id

        Prm = cmd.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 18)
        Prm.Value = nro_serie

        Prm = cmd.Parameters.Add("?denominacion", MySqlDbType.UInt24, 5)
        Prm.Value = denominacion

        Prm = cmd.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
        Prm.Value = moneda_id

        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      Return True
    Finally
      If Not cmd Is Nothing Then DirectCast(cmd, System.IDisposable).Dispose()
    End Try
  End Function
  ''' <summary>
  ''' An id of 0 is sent as NULL so the database generates a key. A nonzero id either inserts with
  ''' that key or, if the key exists, updates nro_serie, denominacion and moneda_id of that row.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim Prm As New MySqlParameter
    Dim tran As MySqlTransaction
    Dim cmd As New MySqlCommand()
    Try
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction
      Else
        tran = _tran
      End If
      cmd.Transaction = tran
      cmd.Connection = _Conexion
      Try
        cmd.CommandText = "INSERT INTO billete (id,nro_serie,denominacion,moneda_id) VALUES (?id,?nro_serie,?denominacion,?moneda_id)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE nro_serie=?nro_serie,denominacion=?denominacion,moneda_id=?moneda_id"
        Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        If id = 0 Then
          Prm.Value = DBNull.Value
        Else
          Prm.Value = id
        End If

        Prm = cmd.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 18)
        Prm.Value = nro_serie

        Prm = cmd.Parameters.Add("?denominacion", MySqlDbType.UInt24, 5)
        Prm.Value = denominacion

        Prm = cmd.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
        Prm.Value = moneda_id

        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      ' id is only overwritten when the command reports a generated key, so a row updated through
      ' the duplicate-key path keeps its id even when the returned value is 0. Example: id 0 and a
      ' new key 57 gives id 57 and returns 57.
      If cmd.LastInsertedId > 0 Then
        id = cmd.LastInsertedId
      End If
      Return cmd.LastInsertedId
    Finally
      If Not cmd Is Nothing Then DirectCast(cmd, System.IDisposable).Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns True even when no row matched. Cached lists elsewhere are not refreshed.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim Prm As New MySqlParameter
    Dim tran As MySqlTransaction
    Dim cmd As New MySqlCommand()
    Try
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction
      Else
        tran = _tran
      End If
      cmd.Transaction = tran
      cmd.Connection = _Conexion
      Try
        cmd.CommandText = "DELETE FROM billete WHERE id=?id"
        Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        Prm.Value = id

        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      Return True
    Finally
      If Not cmd Is Nothing Then DirectCast(cmd, System.IDisposable).Dispose()
    End Try
  End Function
  Public Sub CargarBilletes(conexion As MySqlConnection)
    _lstBillete = FillListDisponibles(conexion)
  End Sub

  ''' <summary>
  ''' Each v_ property goes through Moneda, so the first access triggers the cached lookup. An
  ''' unknown moneda_id yields values from an empty moneda.
  ''' </summary>
  Public ReadOnly Property v_BaseOmonedaId As String
    Get
      Return Moneda.v_Base_o_Moneda.id
    End Get
  End Property

  Public ReadOnly Property v_monedaNombre As String
    Get
      Return Moneda.nombre
    End Get
  End Property
  Public ReadOnly Property v_monedaBaseNombre As String
    Get
      Return Moneda.v_Base_o_Moneda.nombre
    End Get
  End Property
  Public ReadOnly Property v_monedaBaseSimbolo As String
    Get
      Return Moneda.v_Base_o_Moneda.simbolo
    End Get
  End Property
#Region "FUNCIONES PERSONALIZADAS"
  ''' <summary>
  ''' A plain JOIN without DISTINCT, so a note with several movements in the same process appears
  ''' once per movement.
  ''' </summary>
  Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of billete)
    Using cmd = New MySqlCommand()
      Dim resp As New List(Of billete)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM billete b" & vbCrLf
        .CommandText &= "JOIN billete_movimiento bm ON bm.billete_id=b.id AND bm.proceso_id=?proceso_id" & vbCrLf
        .Parameters.AddWithValue("?proceso_id", proceso_id)
        .Connection = _Conexion
        Dim SqlData As New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable
        SqlData.Fill(Dt)
        CargarLista(Dt, resp)
      End With
      Return resp
    End Using
  End Function


  ''' <summary>
  ''' Returns notes whose most recent movement, taken as the highest billete_movimiento id for that
  ''' note, is an INGRESO at the session branch. Example: a note with movement 5 (INGRESO) and
  ''' movement 9 (another tipo) is excluded because 9 is latest. A value of 0 or "" skips that
  ''' filter.
  ''' </summary>
  Public Shared Function FillListDisponibles(ByRef _Conexion As MySqlConnection, Optional moneda_id As Integer = 0, Optional odenominacion As Integer = 0, Optional nro_serie As String = "") As List(Of billete)
    Using cmd = New MySqlCommand()
      Dim resp As New List(Of billete)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM billete b" & vbCrLf
        .CommandText &= "JOIN billete_movimiento bm ON bm.billete_id=b.id AND bm.id = (SELECT id FROM billete_movimiento bm WHERE bm.billete_id=b.id ORDER BY id DESC LIMIT 1)" & vbCrLf
        ' This fixed condition comes before the optional filters, which each append a leading "
        ' AND".
        .CommandText &= "WHERE  bm.tipo ='INGRESO' AND bm.sucursal_id=?sucursal_id"
        If moneda_id <> 0 Then
          .CommandText &= " AND moneda_id=?moneda_id" & vbCrLf
          .Parameters.AddWithValue("?moneda_id", moneda_id)
        End If
        If odenominacion <> 0 Then
          .CommandText &= " AND denominacion=?denominacion" & vbCrLf
          .Parameters.AddWithValue("?denominacion", odenominacion)
        End If
        If nro_serie <> "" Then
          .CommandText &= " AND nro_serie LIKE ?nro_serie" & vbCrLf
          ' Prefix match: "AB12" becomes LIKE 'AB12%'. Any % or _ typed in nro_serie also acts as
          ' a wildcard.
          .Parameters.AddWithValue("?nro_serie", nro_serie & "%")
        End If
        ' Read from session state on every call, so the session's Sucursal must be set before this
        ' runs.
        .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
        .Connection = _Conexion
        Dim SqlData As New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable
        SqlData.Fill(Dt)
        CargarLista(Dt, resp)
      End With
      Return resp
    End Using
  End Function

  ''' <summary>
  ''' Produces one object per denomination of the currency. Their id and nro_serie are separate MIN
  ''' values that may come from different rows. Example: (3,'B7',100) and (8,'A2',100) give id 3,
  ''' 'A2', 100. The aliases keep the column names CargarFila expects.
  ''' </summary>
  Public Shared Function FillListDenominaciones(ByRef _Conexion As MySqlConnection, moneda_id As Integer) As List(Of billete)
    Using cmd = New MySqlCommand()
      Dim resp As New List(Of billete)
      With cmd
        .CommandText = "SELECT MIN(b.id) AS id,MIN(b.nro_serie) AS nro_serie,b.denominacion,b.moneda_id FROM billete b" & vbCrLf
        .CommandText &= "WHERE moneda_id = ?moneda_id GROUP BY b.denominacion,b.moneda_id "
        .Parameters.AddWithValue("?moneda_id", moneda_id)
        .Connection = _Conexion
        Dim SqlData As New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable
        SqlData.Fill(Dt)
        CargarLista(Dt, resp)
      End With
      Return resp
    End Using
  End Function

  ''' <summary>
  ''' Requires an exact match on all three values and loads the first matching row. When nothing
  ''' matches, the instance is left unchanged, so an id of 0 signals "not found" only if the
  ''' instance started fresh.
  ''' </summary>
  Public Sub FillByDatosBillete(moneda_id As Integer, denominacion As Integer, nro_serie As String, ByRef _Conexion As MySqlConnection)
    Using cmd = New MySqlCommand()
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM billete b WHERE moneda_id=?moneda_id AND denominacion=?denominacion AND nro_serie=?nro_serie"
        .Connection = _Conexion
        .Parameters.AddWithValue("moneda_id", moneda_id)
        .Parameters.AddWithValue("denominacion", denominacion)
        .Parameters.AddWithValue("nro_serie", nro_serie)
        Dim SqlData As New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable
        SqlData.Fill(Dt)
        If Dt.Rows.Count > 0 Then
          CargarFila(Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub
#End Region
End Class
