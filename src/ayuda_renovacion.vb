' Maps rows of the ayuda_renovacion table to objects and writes them back through MySQL commands.
' The readers (FillList, FillListByAyuda_economica, FillListByAyudaIds and FillByayuda_renovacion)
' select the CAMPOS column list and pass each DataRow through CargarLista and CargarFila, where a
' null column becomes zero. Insert, Update, InsertUpdate and Delete share one pattern: open a
' closed connection, either join the caller's transaction or run their own, and rethrow any
' failure as a plain Exception. The related ayuda_economica, recibo and line list load lazily on
' first read through the session connection. ayuda_economica_id is the row key in every query and
' write.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modEntities.Validaciones

Public Class ayuda_renovacion
    Private _ayuda_economica_id As Integer
    Private _quita As Decimal
    Private _gastos As Decimal
    Private _recibo_id As Integer

    ''' <summary>
    ''' Held only in memory: no query or write here reads or stores it, and Clone is the only method
    ''' here that copies it.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Caches for the related objects. Each stays Nothing until its property is first read, and is
    ''' then reused.
    ''' </summary>
    Private _Ayuda_economica As ayuda_economica
    Private _Recibo As recibo
    Private _lst_AyudaRenovacionLinea As List(Of ayuda_renovacion_linea)

    Public Property ayuda_economica_id As Integer
        Get
            Return _ayuda_economica_id
        End Get
        Set(ByVal value As Integer)
            _ayuda_economica_id = value
        End Set
    End Property

    Public Property quita As Decimal
        Get
            Return _quita
        End Get
        Set(ByVal value As Decimal)
            _quita = value
        End Set
    End Property

    Public Property gastos As Decimal
        Get
            Return _gastos
        End Get
        Set(ByVal value As Decimal)
            _gastos = value
        End Set
    End Property

    Public Property recibo_id As Integer
        Get
            Return _recibo_id
        End Get
        Set(ByVal value As Integer)
            _recibo_id = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' On first read this creates an empty ayuda_economica and fills it only when
    ''' ayuda_economica_id is above zero. With id 0 the caller gets a blank object, never Nothing.
    ''' Once cached, a later change to ayuda_economica_id does not reload it unless the property is
    ''' first set to Nothing.
    ''' </summary>
    Public Property Ayuda_economica As ayuda_economica
        Get
            If _Ayuda_economica Is Nothing Then
                _Ayuda_economica = New ayuda_economica
                If _ayuda_economica_id > 0 Then
                    _Ayuda_economica.FillByayuda_economica(_ayuda_economica_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Ayuda_economica
        End Get
        Set(ByVal value As ayuda_economica)
            _Ayuda_economica = value
        End Set
    End Property

    ''' <summary>
    ''' Works like Ayuda_economica: with recibo_id 0 it returns an empty recibo without querying.
    ''' Once cached, the recibo does not follow later changes to recibo_id.
    ''' </summary>
    Public Property Recibo As recibo
        Get
            If _Recibo Is Nothing Then
                _Recibo = New recibo
                If _recibo_id > 0 Then
                    _Recibo.FillByrecibo(_recibo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Recibo
        End Get
        Set(ByVal value As recibo)
            _Recibo = value
        End Set
    End Property

    Public Property lst_AyudaRenovacionLinea As List(Of ayuda_renovacion_linea)
        Get
            If _lst_AyudaRenovacionLinea Is Nothing Then
                ' There is no check for a positive id here, so the query runs even when
                ' ayuda_economica_id is 0. The result is cached, so lines saved later are not seen
                ' until the property is reset to Nothing.
                _lst_AyudaRenovacionLinea = (ayuda_renovacion_linea.FillListByAyuda_renovacion(Me.ayuda_economica_id, ClsVariablesSesion.Instancia.getConn))
            End If
            Return _lst_AyudaRenovacionLinea
        End Get
        Set(ByVal value As List(Of ayuda_renovacion_linea))
            _lst_AyudaRenovacionLinea = value
        End Set
    End Property

    ''' <summary>
    ''' Each column carries the alias a, so every SELECT that uses this list must alias the table as
    ''' a. The names must match the columns read in CargarFila.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.ayuda_economica_id,a.quita,a.gastos,a.recibo_id"
        End Get
    End Property

    ''' <summary>
    ''' Zero is the "not set" value throughout: lazy loaders skip the fill for a zero id, and the
    ''' write methods store a zero recibo_id as NULL.
    ''' </summary>
    Public Sub New()
        ayuda_economica_id = 0
        quita = 0
        gastos = 0
        recibo_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table, unfiltered. If the table is empty, the list comes back empty
    ''' but not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ayuda_renovacion)
        Using cmd As New MySqlCommand
            Dim _Lista As New List(Of ayuda_renovacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM ayuda_renovacion a"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Lista)

            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters on the key column through a bound parameter. If nothing matches, it returns an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillListByAyuda_economica(ByVal ayuda_economica_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ayuda_renovacion)
        Using cmd As New MySqlCommand
            Dim _Lista As New List(Of ayuda_renovacion)
            Dim Dt As DataTable
            cmd.CommandText = "SELECT " & CAMPOS & " FROM ayuda_renovacion a" & vbNewLine &
                            "WHERE ayuda_economica_id = ?ayuda_economica_id"
            cmd.Parameters.AddWithValue("?ayuda_economica_id", ayuda_economica_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dt = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list the caller passes in and does not clear it first, so rows add to any
    ''' items already there.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ayuda_renovacion))
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim _O As New ayuda_renovacion
                CargarFila(_Fila, _O)
                Lista.Add(_O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is read by name, and a DBNull becomes 0. For example, a NULL recibo_id loads as
    ''' 0, and Insert or Update writes it back as NULL. A NULL quita or gastos, however, loads as 0
    ''' and is written back as 0.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ayuda_renovacion)
        'organiza la fila
        If Fila("ayuda_economica_id") IsNot DBNull.Value Then
            O.ayuda_economica_id = CInt(Fila("ayuda_economica_id"))
        Else
            O.ayuda_economica_id = 0
        End If

        If Fila("quita") IsNot DBNull.Value Then
            O.quita = CDec(Fila("quita"))
        Else
            O.quita = 0
        End If

        If Fila("gastos") IsNot DBNull.Value Then
            O.gastos = CDec(Fila("gastos"))
        Else
            O.gastos = 0
        End If

        If Fila("recibo_id") IsNot DBNull.Value Then
            O.recibo_id = CInt(Fila("recibo_id"))
        Else
            O.recibo_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Despite its name, this looks the row up by ayuda_economica_id and fills the current instance
    ''' from the first row. If no row matches, every property keeps its previous value, so a caller
    ''' cannot tell a miss from a hit by the fields alone.
    ''' </summary>
    Public Sub FillByayuda_renovacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            cmd.CommandText = "SELECT " & CAMPOS & " FROM ayuda_renovacion a WHERE ayuda_economica_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim _da As New MySqlDataAdapter(cmd)
            Dim _Dt As New DataTable
            _da.Fill(_Dt)
            If _Dt.Rows.Count > 0 Then
                CargarFila(_Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ' para propositos de descartar renglones sin eliminarlos del control en sistema de escritorio
    Public Function Clone() As ayuda_renovacion
        ' Copies only the scalar fields and EstadoFila. The clone's cached related objects start
        ' as Nothing and load again on first access, using the copied ids.
        Dim _Clon As New ayuda_renovacion
        _Clon.ayuda_economica_id = Me.ayuda_economica_id
        _Clon.quita = Me.quita
        _Clon.gastos = Me.gastos
        _Clon.recibo_id = Me.recibo_id

        _Clon.EstadoFila = Me.EstadoFila
        Return _Clon
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Err As New MySqlParameter
        Dim _Rst As Integer
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here if it is closed but is not closed afterwards, so it
            ' stays open for the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            ' Transaction ownership: when the caller passes a transaction, this method never
            ' commits or rolls it back, and the caller decides the outcome. Otherwise it starts
            ' its own and finishes it below.
            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO ayuda_renovacion " &
                                "(ayuda_economica_id,quita,gastos,recibo_id) " &
                                "VALUES " &
                                "(?ayuda_economica_id,?quita,?gastos,?recibo_id)"
                ' The key is sent explicitly, so the row is stored under whatever
                ' ayuda_economica_id the object already holds.
                _Err = cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10) : _Err.Value = Me.ayuda_economica_id
                _Err = cmd.Parameters.Add("?quita", MySqlDbType.Decimal, 10) : _Err.Value = Me.quita
                _Err = cmd.Parameters.Add("?gastos", MySqlDbType.Decimal, 10) : _Err.Value = Me.gastos
                _Err = cmd.Parameters.Add("?recibo_id", MySqlDbType.Int32, 10)
                ' A recibo_id of 0 means "no receipt" and is stored as NULL, which matches the
                ' NULL-to-0 mapping in CargarFila.
                If Me.recibo_id = 0 Then _Err.Value = DBNull.Value Else _Err.Value = Me.recibo_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                ' Only the message is carried over. Callers receive a plain Exception without the
                ' original exception type or inner exception.
                Throw New Exception(ex.Message)
            End Try
            ' The id is replaced only when the connector reports a positive last inserted id.
            ' Otherwise the id set before the insert stays, and the method returns that reported
            ' value, which may be 0.
            If cmd.LastInsertedId > 0 Then Me.ayuda_economica_id = cmd.LastInsertedId
            _Rst = cmd.LastInsertedId()
        End Using
        Return _Rst
    End Function

    ''' <summary>
    ''' Rewrites quita, gastos and recibo_id for the row matching ayuda_economica_id. It returns
    ''' True whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Err As New MySqlParameter
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE ayuda_renovacion " &
                                "SET " &
                                "quita=?quita," &
                                "gastos=?gastos," &
                                "recibo_id=?recibo_id " &
                                "WHERE ayuda_economica_id=?ayuda_economica_id"
                _Err = cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10) : _Err.Value = Me.ayuda_economica_id
                _Err = cmd.Parameters.Add("?quita", MySqlDbType.Decimal, 10) : _Err.Value = Me.quita
                _Err = cmd.Parameters.Add("?gastos", MySqlDbType.Decimal, 10) : _Err.Value = Me.gastos
                _Err = cmd.Parameters.Add("?recibo_id", MySqlDbType.Int32, 10)
                If Me.recibo_id = 0 Then _Err.Value = DBNull.Value Else _Err.Value = Me.recibo_id


                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return True
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Err As New MySqlParameter
        Dim _Rst As Integer
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion

            Try
                ' If the key already exists, the insert becomes an update of the other three
                ' columns. This lets a caller save without knowing whether the row exists.
                cmd.CommandText = "INSERT INTO ayuda_renovacion " &
                                "(ayuda_economica_id,quita,gastos,recibo_id) " &
                                "VALUES " &
                                "(?ayuda_economica_id,?quita,?gastos,?recibo_id)" & vbNewLine &
                                " ON DUPLICATE KEY UPDATE quita=?quita,gastos=?gastos,recibo_id=?recibo_id"
                _Err = cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10) : _Err.Value = Me.ayuda_economica_id
                _Err = cmd.Parameters.Add("?quita", MySqlDbType.Decimal, 10) : _Err.Value = Me.quita
                _Err = cmd.Parameters.Add("?gastos", MySqlDbType.Decimal, 10) : _Err.Value = Me.gastos
                _Err = cmd.Parameters.Add("?recibo_id", MySqlDbType.Int32, 10)
                If Me.recibo_id = 0 Then _Err.Value = DBNull.Value Else _Err.Value = Me.recibo_id


                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Same id handling as Insert: ayuda_economica_id changes only when the connector
            ' reports a positive id, and the reported value is returned.
            If cmd.LastInsertedId > 0 Then Me.ayuda_economica_id = cmd.LastInsertedId
            _Rst = cmd.LastInsertedId
        End Using
        Return _Rst
    End Function

    ''' <summary>
    ''' Deletes the row matching the current ayuda_economica_id. It returns True whenever no error
    ''' is raised, including when no row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Err As New MySqlParameter
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "DELETE FROM ayuda_renovacion WHERE ayuda_economica_id=?ayuda_economica_id"
                cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10).Value = Me.ayuda_economica_id
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Builds one parameter per id instead of joining the values into the SQL. For example, ids {7,
    ''' 9, 12} produce "?ayuda_id0,?ayuda_id1,?ayuda_id2", each bound to its id. An empty input
    ''' skips the query, because "IN ()" would not be valid SQL, and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByAyudaIds(ByVal AyudasIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of ayuda_renovacion)
        Using cmd As New MySqlCommand
            Dim _Lista As New List(Of ayuda_renovacion)
            Dim Dt As DataTable
            If AyudasIds.Count > 0 Then
                Dim _AyudasIdsString As String = ""
                Dim _Indice As Integer = 0
                For Each ayuda_economica_id As Integer In AyudasIds
                    _AyudasIdsString &= "?ayuda_id" & _Indice & ","
                    cmd.Parameters.AddWithValue("?ayuda_id" & _Indice, ayuda_economica_id)
                    _Indice += 1
                Next
                ' Drops the trailing comma left by the loop. This is reached only when at least
                ' one id was added, so the string is never empty here.
                _AyudasIdsString = _AyudasIdsString.Remove(_AyudasIdsString.Length - 1)

                cmd.CommandText = "SELECT " & CAMPOS & " FROM ayuda_renovacion a " & vbNewLine &
                                    " where a.ayuda_economica_id IN (" & _AyudasIdsString & ")"
                cmd.Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dt = New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End If

            Return _Lista
        End Using
    End Function

End Class
