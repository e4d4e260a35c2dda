''' <summary>
''' Maps rows of the tarjeta_banco_promocion table, which pairs a tarjeta_banco id with a
''' tarjeta_promocion id, to objects and writes them back. The shared FillList methods build a
''' SELECT from CAMPOS, fill a DataTable and pass it to CargarLista, which turns each row into an
''' instance through CargarFila. FillBytarjeta_banco_promocion reuses CargarFila to load a row into
''' the current instance. Insert, Update, InsertUpdate and Delete each run one parameterised
''' statement, either inside a transaction supplied by the caller or in one they open and finish
''' themselves. The two navigation properties load their related objects lazily over the session
''' connection and keep them after the first read.
''' </summary>
Public Class tarjeta_banco_promocion
    Public Property tarjeta_banco_id() As Integer
    Public Property tarjeta_promocion_id() As Integer

    ''' <summary>
    ''' No query here reads or writes this value; only Clone copies it, along with the two ids.
    ''' </summary>
    Public Property EstadoFila As Char

    Public Property Tarjeta_promocion As tarjeta_promocion
        Get
            ' Loaded once: after the first read the cached object is returned even if
            ' tarjeta_promocion_id changes later, until the setter replaces it.
            If _Tarjeta_promocion Is Nothing Then
                _Tarjeta_promocion = New tarjeta_promocion
                ' With an id of 0 or less no query runs, and callers get an empty
                ' tarjeta_promocion rather than Nothing, so property access on the result never
                ' hits a null reference.
                If tarjeta_promocion_id > 0 Then
                    _Tarjeta_promocion.FillBytarjeta_promocion(tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_promocion
        End Get
        Set(value As tarjeta_promocion)
            _Tarjeta_promocion = value
        End Set
    End Property
    Public Property Tarjeta_banco As tarjeta_banco
        Get
            ' Same lazy rule as Tarjeta_promocion: built on the first read, filled from the
            ' database only when tarjeta_banco_id is positive, then cached.
            If _Tarjeta_banco Is Nothing Then
                _Tarjeta_banco = New tarjeta_banco
                If tarjeta_banco_id > 0 Then
                    _Tarjeta_banco.FillBytarjeta_banco(tarjeta_banco_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_banco
        End Get
        Set(value As tarjeta_banco)
            _Tarjeta_banco = value
        End Set
    End Property

    Private _Tarjeta_promocion As tarjeta_promocion
    Private _Tarjeta_banco As tarjeta_banco
    Shared ReadOnly Property CAMPOS As String
        Get
            ' Column list shared by every SELECT in this class. The t prefix must match the alias
            ' in each FROM clause, and CargarFila expects exactly these two column names in the
            ' result.
            Return "t.tarjeta_banco_id,t.tarjeta_promocion_id"
        End Get
    End Property


    Sub New()
        ' Both ids start at 0, which the lazy properties treat as having no related row.
        tarjeta_banco_id = 0
        tarjeta_promocion_id = 0
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_banco_promocion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_banco_promocion)
            With cmd
                ' No filter is applied, so this returns one object per row in the table, or an
                ' empty list when the table is empty.
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_banco_promocion t"
                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                ' Fill opens the connection if it is closed and returns it to its earlier state
                ' afterwards, so these readers work with either an open or a closed connection.
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByTarjeta_promocion(tarjeta_promocion_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_banco_promocion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_banco_promocion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_banco_promocion t" & vbCrLf
                .CommandText &= "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
                ' The value goes in as a parameter rather than being concatenated into the SQL
                ' text; the same pattern is used in FillListByTarjeta_banco.
                .Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByTarjeta_banco(tarjeta_banco_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_banco_promocion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_banco_promocion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_banco_promocion t" & vbCrLf
                .CommandText &= "WHERE tarjeta_banco_id = ?tarjeta_banco_id"
                .Parameters.AddWithValue("?tarjeta_banco_id", tarjeta_banco_id)
                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_banco_promocion))
        ' An empty table leaves Lista unchanged. Rows are appended, so anything the caller already
        ' put in Lista is kept.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_banco_promocion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_banco_promocion)
        ' A NULL column becomes 0, the same value the constructor sets. A non-null value is
        ' converted to Integer on assignment.
        If Fila("tarjeta_banco_id") IsNot DBNull.Value Then
            O.tarjeta_banco_id = Fila("tarjeta_banco_id")
        Else
            O.tarjeta_banco_id = 0
        End If
        If Fila("tarjeta_promocion_id") IsNot DBNull.Value Then
            O.tarjeta_promocion_id = Fila("tarjeta_promocion_id")
        Else
            O.tarjeta_promocion_id = 0
        End If

    End Sub

    Public Sub FillBytarjeta_banco_promocion(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                ' The filter is on tarjeta_banco_id only, so when a bank card has several
                ' promotions, only the first row returned is loaded.
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_banco_promocion t WHERE tarjeta_banco_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                ' With no matching row the instance keeps its current values.
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Clone() As tarjeta_banco_promocion
        ' Only the two ids and EstadoFila are copied; the cached related objects and
        ' v_seleccionado start fresh on the copy and reload on first access.
        Dim O As New tarjeta_banco_promocion
        With O
            .tarjeta_banco_id = tarjeta_banco_id
            .tarjeta_promocion_id = tarjeta_promocion_id
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' The connection is opened when closed but not closed again here, so it stays open for
            ' the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Ownership rule: without a caller transaction the method begins, commits and rolls
            ' back its own. With one, it only enlists the command and leaves commit or rollback to
            ' the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO tarjeta_banco_promocion (tarjeta_banco_id,tarjeta_promocion_id) VALUES (?tarjeta_banco_id,?tarjeta_promocion_id)"
                param = cmd.Parameters.Add("?tarjeta_banco_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_banco_id
                param = cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_promocion_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The error is rethrown as a plain Exception carrying only the message, so callers
                ' cannot catch MySqlException by type and the original stack trace is not kept.
                Throw New Exception(ex.Message)

            End Try
            ' LastInsertedId is read after the transaction has finished. When it is positive it is
            ' copied into tarjeta_banco_id, and the raw value is returned either way.
            If cmd.LastInsertedId > 0 Then Me.tarjeta_banco_id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE tarjeta_banco_promocion SET tarjeta_banco_id=?tarjeta_banco_id WHERE tarjeta_banco_id=?tarjeta_banco_id"
                param = cmd.Parameters.Add("?tarjeta_banco_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_banco_id
                param = cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_promocion_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception was raised, however many rows were affected.
            Return True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' When the insert hits an existing key, that row's tarjeta_promocion_id is
                ' overwritten with this instance's value instead of the statement failing.
                cmd.CommandText = "INSERT INTO tarjeta_banco_promocion (tarjeta_banco_id,tarjeta_promocion_id) VALUES (?tarjeta_banco_id,?tarjeta_promocion_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE tarjeta_promocion_id=?tarjeta_promocion_id"
                param = cmd.Parameters.Add("?tarjeta_banco_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_banco_id
                param = cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_promocion_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)

            End Try
            ' Same rule as Insert: a positive LastInsertedId replaces tarjeta_banco_id, and the
            ' raw value is returned.
            If cmd.LastInsertedId > 0 Then
                Me.tarjeta_banco_id = cmd.LastInsertedId
            End If

            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' Both ids must match, so only this one pairing is removed; other promotions of
                ' the same bank card stay.
                cmd.CommandText = "DELETE FROM tarjeta_banco_promocion WHERE tarjeta_banco_id=?tarjeta_banco_id AND tarjeta_promocion_id=?tarjeta_promocion_id"
                param = cmd.Parameters.Add("?tarjeta_banco_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_banco_id
                param = cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                param.Value = tarjeta_promocion_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True means the statement ran without error, even if no row matched.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Held only in memory; no query reads or writes it, and Clone does not copy it.
    ''' </summary>
    Public Property v_seleccionado As Boolean
        Get
            Return _v_seleccionado
        End Get
        Set(value As Boolean)
            _v_seleccionado = value
        End Set
    End Property

    Private _v_seleccionado As Boolean
End Class
