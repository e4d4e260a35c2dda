' Maps rows of the comision_rubro table, which pairs a rubro_id with a comision_id, to objects and
' back through MySQL commands. Reads build a SELECT from CAMPOS, fill a DataTable and convert each
' row with CargarLista and CargarFila, turning NULL ids into 0. Writes key on both ids and run
' either inside the caller's transaction or inside one they begin and finish themselves. Rubro and
' Comision are not read from the database here; they are resolved from lists held by
' ClsEnumerados.Instancia, so those lists must already be loaded for the related objects to be
' found.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class comision_rubro

   Public Property rubro_id As Integer
   Public Property comision_id As Integer

   ''' <summary>
   ''' EstadoFila is copied by Clone but is not set by CargarFila and not used by any SQL in this
   ''' class.
   ''' </summary>
   Public Property EstadoFila As Char
   ''' <summary>
   ''' Backing field for Rubro; it stays Nothing until the first read or an explicit set.
   ''' </summary>
   Private _Rubro As rubro
   Public Property Rubro As rubro
      Get
         ' On the first read an empty rubro is cached; when rubro_id is positive, lst_Rubro is
         ' searched for a matching id and a hit replaces it. A miss leaves the empty rubro cached,
         ' so later reads keep returning it. With rubro_id 0 no search runs at all.
         If _Rubro Is Nothing Then
            _Rubro = New rubro()
            If Me.rubro_id > 0 Then
               Dim gen = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = Me.rubro_id)
               If gen IsNot Nothing Then _Rubro = gen
            End If
         End If
         Return _Rubro
      End Get
      Set(ByVal value As rubro)
         _Rubro = value
      End Set
   End Property
   Private _Comision As comision
   Public Property Comision As comision
      Get
         ' Same lookup against lstComision. The matched list entry itself is returned, not a copy,
         ' so changes made through it are seen by other code holding that entry.
         If _Comision Is Nothing Then
            _Comision = New comision()
            If Me.comision_id > 0 Then
               Dim gen = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = Me.comision_id)
               If gen IsNot Nothing Then _Comision = gen
            End If
         End If
         Return _Comision
      End Get
      Set(ByVal value As comision)
         _Comision = value
      End Set
   End Property
   Public Sub New()
      Me.rubro_id = 0
      Me.comision_id = 0
   End Sub

   ''' <summary>
   ''' Column list shared by every SELECT in this class; it uses the alias c, so each query must
   ''' alias the table as c.
   ''' </summary>
   Public Shared ReadOnly Property CAMPOS() As String
      Get
         Return "c.rubro_id,c.comision_id"
      End Get
   End Property

   ''' <summary>
   ''' Copies only the two ids and EstadoFila; the cached Rubro and Comision are not carried over
   ''' and are resolved again on first read.
   ''' </summary>
   Public Function Clone() As comision_rubro
      Dim nueva = New comision_rubro()
      With nueva
         .rubro_id = Me.rubro_id
         .comision_id = Me.comision_id
         .EstadoFila = Me.EstadoFila
      End With
      Return nueva
   End Function
   ''' <summary>
   ''' Reads the whole table with no filter. If the connection is closed, the adapter's Fill opens
   ''' it for the query and closes it again afterwards.
   ''' </summary>
   Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_rubro)
      Using cmdFill As New MySqlCommand()
         Dim Lista As New List(Of comision_rubro)
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_rubro c"
            .Connection = _Conexion
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
         End With
         Return Lista
      End Using
   End Function

   ''' <summary>
   ''' Appends one new object per row to the list passed in, keeping whatever it already held; an
   ''' empty table adds nothing.
   ''' </summary>
   Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_rubro))
      If Dt.Rows.Count > 0 Then
         For Each Fila As DataRow In Dt.Rows
            Dim O As New comision_rubro()
            CargarFila(Fila, O)
            Lista.Add(O)
         Next
      End If
   End Sub
   ''' <summary>
   ''' Copies each id column into O, using 0 when the column is NULL; the value is converted
   ''' implicitly to Integer.
   ''' </summary>
   Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_rubro)
      If Fila.Item("rubro_id") IsNot DBNull.Value Then
         O.rubro_id = Fila.Item("rubro_id")
      Else
         O.rubro_id = 0
      End If
      If Fila.Item("comision_id") IsNot DBNull.Value Then
         O.comision_id = Fila.Item("comision_id")
      Else
         O.comision_id = 0
      End If

   End Sub
   ''' <summary>
   ''' Looks up the row by the object's own rubro_id and comision_id, so both must be set before
   ''' calling; when no row matches, the object keeps its current values.
   ''' </summary>
   Public Sub FillBycomision_rubro(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
      Using cmdFill As New MySqlCommand()
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_rubro c WHERE rubro_id=?rubro_id AND comision_id=?comision_id"
            .Connection = _Conexion
            .Parameters.AddWithValue("?rubro_id", Me.rubro_id)
            .Parameters.AddWithValue("?comision_id", Me.comision_id)
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
               CargarFila(dt.Rows(0), Me)
            End If
         End With
      End Using
   End Sub
   ''' <summary>
   ''' Returns every pairing for one rubro. The first string ends with a newline, so the appended
   ''' WHERE clause is kept apart from the alias.
   ''' </summary>
   Public Shared Function FillListByRubro(ByVal rubro_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_rubro)
      Using cmdFill As New MySqlCommand()
         Dim Lista As New List(Of comision_rubro)
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_rubro c
"
            .CommandText += "WHERE  rubro_id=?rubro_id"
            .Parameters.AddWithValue("?rubro_id", rubro_id)
            .Connection = _Conexion
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
         End With
         Return Lista
      End Using
   End Function
   ''' <summary>
   ''' Same as FillListByRubro but filtered on comision_id, giving every pairing for one comision.
   ''' </summary>
   Public Shared Function FillListByComision(ByVal comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_rubro)
      Using cmdFill As New MySqlCommand()
         Dim Lista As New List(Of comision_rubro)
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_rubro c
"
            .CommandText += "WHERE  comision_id=?comision_id"
            .Parameters.AddWithValue("?comision_id", comision_id)
            .Connection = _Conexion
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
         End With
         Return Lista
      End Using
   End Function

   ''' <summary>
   ''' Adds the pair as a new row. With no _tran the method begins its own transaction and commits
   ''' or rolls it back; with one supplied it only joins it and leaves the outcome to the caller.
   ''' Failures are rethrown as a new Exception carrying only the original message. The command's
   ''' LastInsertedId is returned as Integer.
   ''' </summary>
   Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
      Dim NewParameter As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using cmd As New MySqlCommand
         ' BeginTransaction needs an open connection, so it is opened here when needed and left
         ' open afterwards.
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
         cmd.Transaction = Tran
         cmd.Connection = _Conexion
         Try
            cmd.CommandText = "INSERT INTO comision_rubro (rubro_id,comision_id) VALUES (?rubro_id,?comision_id)"
            ' rubro_id is declared as an unsigned 24-bit parameter and comision_id as unsigned
            ' 16-bit, the same types used by every write in this class.
            NewParameter = cmd.Parameters.Add("?rubro_id", MySqlDbType.UInt24, 5)
            NewParameter.Value = Me.rubro_id
            NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
            NewParameter.Value = Me.comision_id
            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Tran.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
         End Try
         Return cmd.LastInsertedId
      End Using
   End Function
   ''' <summary>
   ''' Uses the same two ids in SET and WHERE, so the row is matched by the object's current ids. It
   ''' returns True whenever no exception is raised, whatever the number of rows matched.
   ''' </summary>
   Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim NewParameter As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using cmd As New MySqlCommand
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
         cmd.Transaction = Tran
         cmd.Connection = _Conexion
         Try
            cmd.CommandText = "UPDATE comision_rubro SET rubro_id=?rubro_id, comision_id=?comision_id WHERE rubro_id=?rubro_id AND comision_id=?comision_id"
            NewParameter = cmd.Parameters.Add("?rubro_id", MySqlDbType.UInt24, 5)
            NewParameter.Value = Me.rubro_id
            NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
            NewParameter.Value = Me.comision_id
            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Tran.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
         End Try
         Return True
      End Using
   End Function
    ''' <summary>
    ''' Inserts the pair. On a duplicate key, the row's rubro_id is set to the value just sent, so
    ''' the statement completes without raising a key error. Transaction handling is the same as in
    ''' Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim NewParameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO comision_rubro (rubro_id,comision_id) VALUES (?rubro_id,?comision_id)
 ON DUPLICATE KEY UPDATE rubro_id=?rubro_id"
                NewParameter = cmd.Parameters.Add("?rubro_id", MySqlDbType.UInt24, 5)
                NewParameter.Value = Me.rubro_id
                NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                NewParameter.Value = Me.comision_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' When the server reports a positive inserted id, it is copied into rubro_id before
            ' being returned; otherwise rubro_id keeps its value.
            If cmd.LastInsertedId > 0 Then
                Me.rubro_id = cmd.LastInsertedId()
            End If
            Return cmd.LastInsertedId
        End Using
    End Function


   ''' <summary>
   ''' Removes the row matching both ids. Like Update, it returns True whenever no exception is
   ''' raised, even if nothing was deleted.
   ''' </summary>
   Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim NewParameter As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using cmd As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
      cmd.Transaction = Tran
      cmd.Connection = _Conexion
      Try
         cmd.CommandText = "DELETE FROM comision_rubro WHERE rubro_id=?rubro_id AND comision_id=?comision_id"
         NewParameter = cmd.Parameters.Add("?rubro_id", MySqlDbType.UInt24, 5)
         NewParameter.Value = Me.rubro_id
         NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
         NewParameter.Value = Me.comision_id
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
