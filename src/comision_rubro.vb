''' <summary>
''' Maps the comision_rubro table, each row pairing a rubro_id with a comision_id, to objects and
''' persists them with MySQL commands. Reads build a SELECT from CAMPOS, fill a DataTable through a
''' data adapter and pass it to CargarLista, which builds one object per row through CargarFila,
''' reading NULL ids as 0. Writes run on the caller's transaction when one is passed, otherwise on
''' one the method begins and then commits or rolls back. The Rubro and Comision properties resolve
''' related objects from in-memory lists held by ClsEnumerados.Instancia rather than from the
''' database.
''' </summary>
Public Class comision_rubro
    Public Property rubro_id As Integer
    Public Property comision_id As Integer
    ''' <summary>
    ''' Row-state flag copied by Clone; no query or write in this class reads or sets it.
    ''' </summary>
    Public Property EstadoFila As Char
    Private _Rubro As rubro
    Public Property Rubro As rubro
        Get
            ' First read only: starts from a blank rubro, then, when rubro_id is positive,
            ' searches the cached lst_Rubro for an entry with that id. A missing id leaves the
            ' blank rubro, never Nothing, and no database query runs.
            If _Rubro Is Nothing Then
                _Rubro = New rubro
                If rubro_id > 0 Then
                    Dim oRubro As rubro
                    oRubro = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = rubro_id)
                    If Not oRubro Is Nothing Then
                        ' The list's own instance is kept, so changes made through Rubro are
                        ' visible to every other reader of lst_Rubro.
                        _Rubro = oRubro
                    End If
                End If
            End If
            Return _Rubro
        End Get
        Set(ByVal value As rubro)
            _Rubro = Value
        End Set
    End Property
    Private _Comision As comision
    Public Property Comision As comision
        Get
            ' Same lookup against lstComision. The result is cached, so later changes to
            ' comision_id do not refresh it until Comision is set again, for example to Nothing.
            If _Comision Is Nothing Then
                _Comision = New comision
                If comision_id > 0 Then
                    Dim oComision As comision
                    oComision = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = comision_id)
                    If Not oComision Is Nothing Then
                        _Comision = oComision
                    End If
                End If
            End If
            Return _Comision
        End Get
        Set(ByVal value As comision)
            _Comision = Value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here; the alias c means each query must name the table as
    ''' c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.rubro_id,c.comision_id"
        End Get
    End Property
    Public Sub New()
        Me.rubro_id = 0
        Me.comision_id = 0
    End Sub
    ''' <summary>
    ''' Copies the ids and EstadoFila only; the clone resolves its own Rubro and Comision on first
    ''' read.
    ''' </summary>
    Public Function Clone() As comision_rubro
        Dim Nvo As New comision_rubro
        Nvo.rubro_id = Me.rubro_id
        Nvo.comision_id = Me.comision_id
        Nvo.EstadoFila = Me.EstadoFila
        Return Nvo
    End Function
    ''' <summary>
    ''' Returns all rows of the table; no rows gives an empty list. The adapter opens a closed
    ''' connection for the fill and restores its state.
    ''' </summary>
    Public Overloads Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_rubro)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_rubro)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_rubro c"
            Cmd.Connection = _Conexion
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            comision_rubro.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Adds to the caller's list instead of creating one, so a fresh list keeps results separate.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_rubro))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim nObj As New comision_rubro
                CargarFila(Fila, nObj)
                Lista.Add(nObj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' NULL becomes 0, as in the constructor; a row with rubro_id NULL and comision_id 7 gives
    ''' rubro_id 0 and comision_id 7.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_rubro)
        If Not Fila.Item("rubro_id") Is DBNull.Value Then
            O.rubro_id = Fila.Item("rubro_id")
        Else
            O.rubro_id = 0
        End If
        If Not Fila.Item("comision_id") Is DBNull.Value Then
            O.comision_id = Fila.Item("comision_id")
        Else
            O.comision_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Refreshes this instance from the row matching its current rubro_id and comision_id; with no
    ''' match the fields stay unchanged.
    ''' </summary>
    Public Sub FillBycomision_rubro(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_rubro c WHERE rubro_id=?rubro_id AND comision_id=?comision_id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("rubro_id", rubro_id)
            Cmd.Parameters.AddWithValue("comision_id", comision_id)
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The newline after the alias c separates it from the appended WHERE clause. Returns every
    ''' comision linked to one rubro, or an empty list.
    ''' </summary>
    Public Overloads Shared Function FillListByRubro(rubro_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_rubro)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_rubro)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_rubro c" & vbNewLine
            With Cmd
                .CommandText += "WHERE  rubro_id=?rubro_id"
                .Parameters.AddWithValue("?rubro_id", rubro_id)
                .Connection = _Conexion
            End With
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            comision_rubro.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same shape as FillListByRubro, filtered by comision_id, listing every rubro linked to one
    ''' comision.
    ''' </summary>
    Public Overloads Shared Function FillListByComision(comision_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_rubro)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_rubro)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM comision_rubro c" & vbNewLine
            With Cmd
                .CommandText += "WHERE  comision_id=?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
            End With
            Dim Dt As New DataTable
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Da.Fill(Dt)
            comision_rubro.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The connection is opened only when its State is Closed; any other state is used as it is.
    ''' Without _tran the method owns its transaction; with one, commit and rollback are left to the
    ''' caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Id As Integer = 0
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO comision_rubro (rubro_id,comision_id) VALUES (?rubro_id,?comision_id)"
                Cmd.Parameters.Add("?rubro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.rubro_id
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Taken after the commit from the driver's last inserted id for this command and
            ' returned unchanged.
            Id = Cmd.LastInsertedId
        End Using
        Return Id
    End Function
    ''' <summary>
    ''' Both key columns are set to the same values the WHERE clause matches on. Returns True
    ''' whenever no exception is raised, whatever the affected row count.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Resultado As Boolean
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE comision_rubro SET rubro_id=?rubro_id, comision_id=?comision_id WHERE rubro_id=?rubro_id AND comision_id=?comision_id"
                Cmd.Parameters.Add("?rubro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.rubro_id
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Resultado = True
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Upsert: on a duplicate unique key the clause rewrites rubro_id with the same value, so the
    ''' statement succeeds instead of failing.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim IdResultado As Integer = 0
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO comision_rubro (rubro_id,comision_id) VALUES (?rubro_id,?comision_id)" & vbNewLine
                Cmd.CommandText += " ON DUPLICATE KEY UPDATE rubro_id=VALUES(rubro_id)"
                Cmd.Parameters.Add("?rubro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.rubro_id
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' A positive last-inserted id is written into rubro_id; otherwise rubro_id is kept.
            ' The id, or 0, is returned.
            If Cmd.LastInsertedId > 0 Then
                Me.rubro_id = Cmd.LastInsertedId
            End If
            IdResultado = Cmd.LastInsertedId
        End Using
        Return IdResultado
    End Function
    ''' <summary>
    ''' Deletes the row matching both ids; returns True whenever no exception occurs, even when
    ''' nothing was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Resultado As Boolean
        Dim oParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM comision_rubro WHERE rubro_id=?rubro_id AND comision_id=?comision_id"
                Cmd.Parameters.Add("?rubro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.rubro_id
                Cmd.Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.comision_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Resultado = True
        End Using
        Return Resultado
    End Function

End Class
