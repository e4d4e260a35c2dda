''' <summary>
''' Reads and writes rows of the tarjeta_promocion_percepcion table, each of which pairs a
''' tarjeta_promocion_id with a tarjeta_percepcion_id. The shared Fill methods run a SELECT built
''' from CAMPOS into a DataTable. CargarLista then creates one object per row and fills it through
''' CargarFila. The instance write methods open the connection if needed and either join a
''' transaction passed in by the caller or start their own, and they commit or roll back only a
''' transaction they started. The two navigation properties resolve their related objects lazily
''' from the ids on first access and keep the result.
''' </summary>
Public Class tarjeta_promocion_percepcion
    Public Property tarjeta_promocion_id As Integer
    Public Property tarjeta_percepcion_id As Integer
    ''' <summary>
    ''' The database methods never read or write this field; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    Private _Tarjeta_percepcion As tarjeta_percepcion
    Public Property Tarjeta_percepcion As tarjeta_percepcion
        Get
            ' On first access an empty tarjeta_percepcion is created. When the id is positive, the
            ' shared in-memory list is searched instead of the database. If the id is 0 or no
            ' match is found, the empty object stays cached, so later changes to
            ' tarjeta_percepcion_id have no effect until the property is set to Nothing.
            If _Tarjeta_percepcion Is Nothing Then
                _Tarjeta_percepcion = New tarjeta_percepcion
                If (_tarjeta_percepcion_id > 0) Then
                    Dim oFind = ClsEnumerados.Instancia.lst_tarjeta_percepcion.Find(Function(x) x.id = _tarjeta_percepcion_id)
                    If oFind IsNot Nothing Then _Tarjeta_percepcion = oFind
                End If
            End If

            Return _Tarjeta_percepcion
        End Get
        Set(ByVal Value As tarjeta_percepcion)
            _Tarjeta_percepcion = Value
        End Set
    End Property
    Private _Tarjeta_promocion As tarjeta_promocion
    Public Property Tarjeta_promocion As tarjeta_promocion
        Get
            ' On first access the related promotion is loaded from the database on the session
            ' connection, but only when the id is positive; otherwise an empty object is kept. The
            ' result is cached, so changing tarjeta_promocion_id afterwards does not reload it.
            If _Tarjeta_promocion Is Nothing Then
                _Tarjeta_promocion = New tarjeta_promocion
                If (_tarjeta_promocion_id > 0) Then _Tarjeta_promocion.FillBytarjeta_promocion(_tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)

            End If

            Return _Tarjeta_promocion
        End Get
        Set(ByVal Value As tarjeta_promocion)
            _Tarjeta_promocion = Value
        End Set
    End Property


    ''' <summary>
    ''' The columns carry the alias t, so every query that uses this list must alias the table as t.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.tarjeta_promocion_id,t.tarjeta_percepcion_id"
        End Get
    End Property
    ''' <summary>
    ''' Ids start at 0, which the lazy properties and CargarFila both treat as "no value".
    ''' </summary>
    Public Sub New()
        tarjeta_promocion_id = 0
        tarjeta_percepcion_id = 0

    End Sub
    ''' <summary>
    ''' Returns every row in the table. An empty table gives an empty list, not Nothing. The data
    ''' adapter opens the connection for the fill if it is closed, and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_percepcion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_percepcion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_percepcion t"
            cmd.Connection = _Conexion

            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

            Dim dt = New DataTable
            da.Fill(dt)

            CargarLista(dt, Lista)

            FillList = Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta_percepcion(ByVal tarjeta_percepcion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_percepcion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_percepcion)
            ' The NewLine keeps the table alias and the WHERE clause apart when the second line is
            ' appended.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_percepcion t" & ControlChars.NewLine
            cmd.CommandText += "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
            ' The id is bound as a parameter rather than concatenated into the SQL text.
            cmd.Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
            cmd.Connection = _Conexion

            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

            Dim dt = New DataTable
            da.Fill(dt)

            CargarLista(dt, Lista)

            FillListByTarjeta_percepcion = Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta_promocion(ByVal tarjeta_promocion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_percepcion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_percepcion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_percepcion t" & ControlChars.NewLine
            cmd.CommandText += "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
            cmd.Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
            cmd.Connection = _Conexion

            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

            Dim dt = New DataTable
            da.Fill(dt)

            CargarLista(dt, Lista)

            FillListByTarjeta_promocion = Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it. The count check only skips the
    ''' loop when there are no rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion_percepcion))
        If Dt.Rows.Count > 0 Then
            'Recorrer con for each
            For Each r As DataRow In Dt.Rows
                Dim E As New tarjeta_promocion_percepcion
                CargarFila(r, E)
                Lista.Add(E)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A DBNull column becomes 0, which matches the "&gt; 0" guards used elsewhere to mean "not
    ''' set".
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion_percepcion)
        If (Fila("tarjeta_promocion_id") IsNot DBNull.Value) Then
            O.tarjeta_promocion_id = CInt(Fila("tarjeta_promocion_id"))
        Else
            O.tarjeta_promocion_id = 0
        End If
        If (Fila("tarjeta_percepcion_id") IsNot DBNull.Value) Then
            O.tarjeta_percepcion_id = CInt(Fila("tarjeta_percepcion_id"))
        Else
            O.tarjeta_percepcion_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Filters on tarjeta_promocion_id only. If several rows share that id, only the first row
    ''' returned is loaded. If none match, the object keeps its current values.
    ''' </summary>
    Public Sub FillBytarjeta_promocion_percepcion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_percepcion t WHERE tarjeta_promocion_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            If (dt.Rows.Count > 0) Then CargarFila(dt.Rows(0), Me)
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the two ids and EstadoFila. The cached related objects are not copied, so the
    ''' clone loads them again lazily.
    ''' </summary>
    Public Function Clone() As tarjeta_promocion_percepcion
        Dim oNew As New tarjeta_promocion_percepcion
        oNew.tarjeta_promocion_id = Me.tarjeta_promocion_id
        oNew.tarjeta_percepcion_id = Me.tarjeta_percepcion_id
        oNew.EstadoFila = Me.EstadoFila
        Return oNew
    End Function
    ''' <summary>
    ''' When no transaction is given, this method begins, commits or rolls back its own; with a
    ''' caller's transaction it leaves commit and rollback to the caller. Errors are rethrown as a
    ''' plain Exception that carries only the message, so the original type and stack trace are
    ''' lost.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim trans As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd = New MySql.Data.MySqlClient.MySqlCommand

            ' A connection opened here is not closed by this method; it stays open for the caller.
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If
            ' The command must be enlisted in the transaction before it executes, or it would run
            ' outside it.
            cmd.Transaction = trans

            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "INSERT INTO tarjeta_promocion_percepcion (tarjeta_promocion_id,tarjeta_percepcion_id) VALUES (?tarjeta_promocion_id,?tarjeta_percepcion_id)"
                cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_promocion_id
                cmd.Parameters.Add("?tarjeta_percepcion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_percepcion_id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    trans.Commit()
                End If
            Catch sqlex As Exception
                If (_tran Is Nothing) Then
                    trans.Rollback()
                End If
                Throw New Exception(sqlex.Message)

            End Try
            ' This is read after the commit. A positive LastInsertedId overwrites
            ' tarjeta_promocion_id; otherwise the field keeps the value that was inserted. Either
            ' way the raw id is returned.
            Dim _Id As Integer = CInt(cmd.LastInsertedId)
            If _Id > 0 Then tarjeta_promocion_id = _Id
            Insert = _Id

        End Using

    End Function
    ''' <summary>
    ''' Returns True whenever the statement runs without error, whatever the number of rows
    ''' affected; failures surface as exceptions, never as False.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim trans As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd = New MySql.Data.MySqlClient.MySqlCommand

            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If
            cmd.Transaction = trans

            cmd.Connection = _Conexion

            Try

                ' The statement names only ?tarjeta_promocion_id, so only that bound value takes
                ' part in the match and the assignment.
                cmd.CommandText = "UPDATE tarjeta_promocion_percepcion SET tarjeta_promocion_id=?tarjeta_promocion_id WHERE tarjeta_promocion_id=?tarjeta_promocion_id"
                cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_promocion_id
                cmd.Parameters.Add("?tarjeta_percepcion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_percepcion_id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    trans.Commit()
                End If
            Catch sqlex As Exception
                If (_tran Is Nothing) Then
                    trans.Rollback()
                End If
                Throw New Exception(sqlex.Message)

            End Try

            Update = True
        End Using
    End Function

    ''' <summary>
    ''' Follows the same transaction and error rules as Insert, but a key collision updates the
    ''' existing row instead of failing.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim trans As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd = New MySql.Data.MySqlClient.MySqlCommand

            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If
            cmd.Transaction = trans

            cmd.Connection = _Conexion

            Try

                ' When the new row collides with an existing key, MySQL runs the update clause
                ' instead of failing. For example, inserting (5, 9) when a row with the same key
                ' already exists leaves that row with tarjeta_percepcion_id 9.
                cmd.CommandText = "INSERT INTO tarjeta_promocion_percepcion (tarjeta_promocion_id,tarjeta_percepcion_id) VALUES (?tarjeta_promocion_id,?tarjeta_percepcion_id)" & ControlChars.NewLine
                cmd.CommandText += " ON DUPLICATE KEY UPDATE tarjeta_percepcion_id=?tarjeta_percepcion_id"

                cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_promocion_id
                cmd.Parameters.Add("?tarjeta_percepcion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_percepcion_id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    trans.Commit()
                End If
            Catch sqlex As Exception
                If (_tran Is Nothing) Then
                    trans.Rollback()
                End If
                Throw New Exception(sqlex.Message)

            End Try
            'Al ser clave compuesta no se puede recuperar un ultimo autonumerico
            If (cmd.LastInsertedId > 0) Then tarjeta_promocion_id = CInt(cmd.LastInsertedId)
            ' The caller gets the driver's last-insert id converted to Integer, not a row count.
            InsertUpdate = CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Both ids must match, so only the exact pair held by this object is removed. It returns True
    ''' even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim trans As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd = New MySql.Data.MySqlClient.MySqlCommand

            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If
            cmd.Transaction = trans
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM tarjeta_promocion_percepcion WHERE tarjeta_promocion_id=?tarjeta_promocion_id AND tarjeta_percepcion_id=?tarjeta_percepcion_id"
                cmd.Parameters.Add("?tarjeta_promocion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_promocion_id
                cmd.Parameters.Add("?tarjeta_percepcion_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 5).Value = tarjeta_percepcion_id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    trans.Commit()
                End If
            Catch sqlex As Exception
                If (_tran Is Nothing) Then
                    trans.Rollback()
                End If
                Throw New Exception(sqlex.Message)

            End Try
            Delete = True
        End Using
    End Function
End Class
