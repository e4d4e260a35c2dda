' Maps rows of the comision_forma_pago table, each a pair of comision_id and forma_pago_id, to
' objects and writes them back through MySQL commands. The shared FillList methods run a SELECT,
' fill a DataTable and pass it to CargarLista, which builds one object per row through CargarFila.
' FillBycomision_forma_pago reuses CargarFila to load the current instance. Insert, Update,
' InsertUpdate and Delete share one transaction pattern: they open the connection if it is closed,
' and they commit or roll back only a transaction they started. Forma_pago and Comision resolve
' the two ids lazily against lists cached in ClsEnumerados.Instancia.
Imports modFunciones
Imports MySql.Data.MySqlClient
Public Class comision_forma_pago
    Private _comision_id As Integer
    Private _forma_pago_id As Integer
    ''' <summary>
    ''' EstadoFila is only stored here and copied by Clone; no method in this class reads it.
    ''' </summary>
    Private _EstadoFila As Char

    Private _Forma_pago As forma_pago
    Private _Comision As comision

    ''' <summary>
    ''' Reads through Forma_pago, so the first call runs its lazy lookup; a zero or unknown
    ''' forma_pago_id gives the nombre of an empty forma_pago.
    ''' </summary>
    Public ReadOnly Property v_FormaPagoNombre() As String
        Get
            Return Forma_pago.nombre
        End Get
    End Property
    Property comision_id() As Integer
        Get
            Return _comision_id
        End Get
        Set(ByVal Value As Integer)
            _comision_id = Value
        End Set
    End Property
    Property forma_pago_id() As Integer
        Get
            Return _forma_pago_id
        End Get
        Set(ByVal Value As Integer)
            _forma_pago_id = Value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' The first Get fixes the cached object. With forma_pago_id 0, or an id absent from
    ''' Formas_Pago, an empty forma_pago is stored and returned on every later Get, even after
    ''' forma_pago_id changes. Assigning Nothing clears the cache, so the next Get looks the id up
    ''' again.
    ''' </summary>
    Public Property Forma_pago() As forma_pago
        Get
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                If forma_pago_id > 0 Then
                    Dim Padre = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.id = forma_pago_id)
                    If Padre IsNot Nothing Then
                        _Forma_pago = Padre
                    End If
                End If
            End If
            Return _Forma_pago
        End Get
        Set(ByVal value As forma_pago)
            _Forma_pago = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy rule as Forma_pago, against lstComision and comision_id. For example, comision_id
    ''' 5 with a cached comision whose id is 5 returns the object held in that list, so changes made
    ''' to it are visible there.
    ''' </summary>
    Public Property Comision() As comision
        Get
            If _Comision Is Nothing Then
                _Comision = New comision
                If comision_id > 0 Then
                    Dim Padre = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = comision_id)
                    If Padre IsNot Nothing Then
                        _Comision = Padre
                    End If
                End If
            End If
            Return _Comision
        End Get
        Set(ByVal value As comision)
            _Comision = value
        End Set
    End Property

    ''' <summary>
    ''' The column list is qualified with the alias c, so every query that uses it must name the
    ''' table as c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.comision_id,c.forma_pago_id"
        End Get
    End Property

    Public Sub New()
        comision_id = 0
        forma_pago_id = 0
    End Sub
    ''' <summary>
    ''' Copies the two ids and EstadoFila only; the cached Forma_pago and Comision are not carried
    ''' over, so the clone resolves them again on first access.
    ''' </summary>
    Public Function Clone() As comision_forma_pago
        Dim _Campos As New comision_forma_pago
        _Campos.comision_id = comision_id
        _Campos.forma_pago_id = forma_pago_id
        _Campos.EstadoFila = EstadoFila
        Return _Campos
    End Function


    ''' <summary>
    ''' Loads every row without filtering; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_forma_pago)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of comision_forma_pago)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c"
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' The vbNewLine keeps the appended WHERE apart from the table alias, and the id is bound as a
    ''' parameter rather than concatenated.
    ''' </summary>
    Public Shared Function FillListByForma_pago(ByVal forma_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_forma_pago)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of comision_forma_pago)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c" & vbNewLine
            With Comando
                .CommandText &= "WHERE forma_pago_id = ?forma_pago_id"
                .Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
                .Connection = _Conexion

            End With
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    Public Shared Function FillListByComision(ByVal comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_forma_pago)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of comision_forma_pago)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c" & vbNewLine
            With Comando
                .CommandText &= "WHERE comision_id = ?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion

            End With
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The Rows.Count check only skips the loop; Lista is filled in place, in DataTable row order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_forma_pago))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Temp As New comision_forma_pago
                CargarFila(Fila, Temp)
                Lista.Add(Temp)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column maps to 0, the same value the constructor gives an unset id; CInt throws if a
    ''' non-null value cannot convert.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_forma_pago)
        If Fila("comision_id") IsNot DBNull.Value Then
            O.comision_id = CInt(Fila("comision_id"))
        Else
            O.comision_id = 0
        End If
        If Fila("forma_pago_id") IsNot DBNull.Value Then
            O.forma_pago_id = CInt(Fila("forma_pago_id"))
        Else
            O.forma_pago_id = 0
        End If

    End Sub
    ''' <summary>
    ''' The Id argument takes no part in the query. The row is matched on this instance's current
    ''' comision_id and forma_pago_id, so both must be set before the call. With no matching row,
    ''' the instance keeps its values.
    ''' </summary>
    Public Sub FillBycomision_forma_pago(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c WHERE comision_id=?comision_id AND forma_pago_id=?forma_pago_id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("comision_id", comision_id)
            Comando.Parameters.AddWithValue("forma_pago_id", forma_pago_id)
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' When _tran is given, the command runs inside the caller's transaction and commit and
    ''' rollback are left to the caller; otherwise the method starts, commits or rolls back its own.
    ''' The connection is opened if closed but is not closed here. Failures are rethrown as a plain
    ''' Exception carrying only the message. Returns Comando.LastInsertedId, read after the command
    ''' has run.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                With Comando
                    .CommandText = "INSERT INTO comision_forma_pago " & _
                         "(comision_id,forma_pago_id) " & _
                         "VALUES " & _
                         "(?comision_id,?forma_pago_id)"
                    With .Parameters
                        ' comision_id is bound as an unsigned 16-bit value and forma_pago_id as an
                        ' unsigned 32-bit value.
                        .Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                        .Add("?forma_pago_id", MySqlDbType.UInt32, 10).Value = forma_pago_id

                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If


                End With

            Catch ex As Exception
                ' Only a transaction started here is rolled back; a caller's transaction stays
                ' open for the caller to end.
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Insert = Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' SET and WHERE take the same two parameters, so a matching row is rewritten with the values
    ''' it already holds and cannot change its pair. Returns True whenever no exception occurs,
    ''' whether or not a row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                With Comando
                    .CommandText = "UPDATE comision_forma_pago " & _
                         "SET comision_id=?comision_id, forma_pago_id=?forma_pago_id " & _
                         "WHERE comision_id=?comision_id AND forma_pago_id=?forma_pago_id"
                    With .Parameters
                        .Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                        .Add("?forma_pago_id", MySqlDbType.UInt32, 10).Value = forma_pago_id

                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If


                End With

            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' If the pair collides with an existing key, ON DUPLICATE KEY UPDATE rewrites comision_id with
    ''' the value just sent, so the call completes instead of raising a duplicate-key error.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                With Comando
                    .CommandText = "INSERT INTO comision_forma_pago " & _
                         "(comision_id,forma_pago_id) " & _
                         "VALUES " & _
                         "(?comision_id,?forma_pago_id)" & vbNewLine & _
                         " ON DUPLICATE KEY UPDATE comision_id=VALUES(comision_id)"
                    With .Parameters
                        .Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                        .Add("?forma_pago_id", MySqlDbType.UInt32, 10).Value = forma_pago_id

                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If


                End With

            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId overwrites comision_id; the method returns
            ' LastInsertedId either way.
            If Comando.LastInsertedId > 0 Then
                Me.comision_id = Comando.LastInsertedId
            End If
            InsertUpdate = Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Returns True even when no row matched, because the affected-row count is not checked.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                With Comando
                    .CommandText = "DELETE FROM comision_forma_pago WHERE comision_id=?comision_id AND forma_pago_id=?forma_pago_id"
                    With .Parameters
                        .Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                        .Add("?forma_pago_id", MySqlDbType.UInt32, 10).Value = forma_pago_id

                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If


                End With

            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
