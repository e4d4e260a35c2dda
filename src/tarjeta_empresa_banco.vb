' Maps rows of the MySQL table tarjeta_empresa_banco, each linking a card id, a bank branch
' account id and a company id, to objects and writes them back. Reads build a SELECT over CAMPOS,
' fill a DataTable through a MySqlDataAdapter and turn each row into an object with CargarLista
' and CargarFila, where NULL ids become 0. Related empresa, banco_sucursal_cuenta and tarjeta
' objects are loaded on first access through the session connection and then cached. Insert,
' Update, InsertUpdate and Delete open the connection if it is closed, use the caller's
' transaction or their own, and commit or roll back only a transaction they began.
Imports MySql.Data.MySqlClient

''' <summary>
''' One link row; an id of 0 means unset, and the lazy getters below then skip loading from the
''' database.
''' </summary>
Public Class tarjeta_empresa_banco
    Private _tarjeta_id As Integer
    Private _banco_sucursal_cuenta_id As Integer
    Private _empresa_id As Integer
    Public Property tarjeta_id() As Integer
        Get
            Return _tarjeta_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_id = value
        End Set
    End Property
    Public Property banco_sucursal_cuenta_id() As Integer
        Get
            Return _banco_sucursal_cuenta_id
        End Get
        Set(ByVal value As Integer)
            _banco_sucursal_cuenta_id = value
        End Set
    End Property
    Public Property empresa_id() As Integer
        Get
            Return _empresa_id
        End Get
        Set(ByVal value As Integer)
            _empresa_id = value
        End Set
    End Property
    ''' <summary>
    ''' Only Clone copies this value; no method here sets or reads it otherwise.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Empresa As empresa
    Public Property Empresa As empresa
        Get
            ' The object is built once and cached, so changing empresa_id after the first read
            ' does not reload it; set Empresa to Nothing to force a fresh load.
            If _Empresa Is Nothing Then
                _Empresa = New empresa
                ' With empresa_id at 0 the caller gets an empty empresa instead of a query, for
                ' example on a newly constructed link.
                If _empresa_id > 0 Then _Empresa.FillByempresa(_empresa_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Empresa
        End Get
        Set(ByVal value As empresa)
            _Empresa = value
        End Set
    End Property

    Private _Banco_sucursal_cuenta As banco_sucursal_cuenta
    Public Property Banco_sucursal_cuenta As banco_sucursal_cuenta
        Get
            ' Same caching rule as Empresa: a later change to banco_sucursal_cuenta_id is not
            ' reflected until this field is cleared.
            If _Banco_sucursal_cuenta Is Nothing Then
                _Banco_sucursal_cuenta = New banco_sucursal_cuenta
                ' Loads through the connection from ClsVariablesSesion.Instancia.getConn, not
                ' through a connection passed by the caller.
                If _banco_sucursal_cuenta_id > 0 Then _Banco_sucursal_cuenta.FillBybanco_sucursal_cuenta(_banco_sucursal_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Banco_sucursal_cuenta
        End Get
        Set(ByVal value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta = value
        End Set
    End Property

    Private _Tarjeta As tarjeta
    Public Property Tarjeta As tarjeta
        Get
            ' Cached like the other related objects; an id of 0 yields an empty tarjeta.
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                If _tarjeta_id > 0 Then _Tarjeta.FillBytarjeta(_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta
        End Get
        Set(ByVal value As tarjeta)
            _Tarjeta = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here uses this list with the alias t, while CargarFila reads the columns by
    ''' their bare names, so renaming a column means changing both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.tarjeta_id,t.banco_sucursal_cuenta_id,t.empresa_id"
        End Get
    End Property


    ''' <summary>
    ''' Starting every id at 0 keeps the lazy getters from querying until real ids are assigned.
    ''' </summary>
    Public Sub New()
        tarjeta_id = 0
        banco_sucursal_cuenta_id = 0
        empresa_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table, unfiltered; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_empresa_banco)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_empresa_banco)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_empresa_banco t"
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            ' Fill opens a closed connection for the read and closes it again, so no explicit Open
            ' is needed on these read paths.
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lists every link of one company; the id is sent as a parameter, not spliced into the SQL.
    ''' </summary>
    Public Shared Function FillListByEmpresa(ByVal empresa_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_empresa_banco)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_empresa_banco)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_empresa_banco t" + vbCrLf
            Cmd.CommandText += "WHERE empresa_id = ?empresa_id"
            Cmd.Parameters.AddWithValue("?empresa_id", empresa_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lists every link that points at one bank branch account.
    ''' </summary>
    Public Shared Function FillListByBanco_sucursal_cuenta(ByVal banco_sucursal_cuenta_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_empresa_banco)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_empresa_banco)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_empresa_banco t" + vbCrLf
            Cmd.CommandText += "WHERE banco_sucursal_cuenta_id = ?banco_sucursal_cuenta_id"
            Cmd.Parameters.AddWithValue("?banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lists every link of one card, which may cover several companies.
    ''' </summary>
    Public Shared Function FillListByTarjeta(ByVal tarjeta_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_empresa_banco)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_empresa_banco)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_empresa_banco t" + vbCrLf
            Cmd.CommandText += "WHERE tarjeta_id = ?tarjeta_id"
            Cmd.Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it receives; with zero rows the list is left as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_empresa_banco))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New tarjeta_empresa_banco
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each NULL column becomes 0, which also turns off lazy loading of the matching related
    ''' object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_empresa_banco)

        ' The DBNull check must come before CInt, which would throw on a NULL value.
        If Fila("tarjeta_id") IsNot DBNull.Value Then
            O.tarjeta_id = CInt(Fila("tarjeta_id"))
        Else
            O.tarjeta_id = 0
        End If
        If Fila("banco_sucursal_cuenta_id") IsNot DBNull.Value Then
            O.banco_sucursal_cuenta_id = CInt(Fila("banco_sucursal_cuenta_id"))
        Else
            O.banco_sucursal_cuenta_id = 0
        End If
        If Fila("empresa_id") IsNot DBNull.Value Then
            O.empresa_id = CInt(Fila("empresa_id"))
        Else
            O.empresa_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Filters only on tarjeta_id, so when the card is linked to several companies the first
    ''' returned row wins and the caller cannot pick which one.
    ''' </summary>
    Public Sub FillBytarjeta_empresa_banco(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_empresa_banco t WHERE tarjeta_id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            ' When no row matches, the object keeps its current values rather than being reset.
            If Dt.Rows.Count > 0 Then
                Dim row As DataRow = Dt.Rows(0)
                CargarFila(row, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the three ids and EstadoFila but not the cached related objects, so the copy loads
    ''' its own on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_empresa_banco
        Dim Znew As New tarjeta_empresa_banco
        Znew.tarjeta_id = tarjeta_id
        Znew.banco_sucursal_cuenta_id = banco_sucursal_cuenta_id
        Znew.empresa_id = empresa_id
        Znew.EstadoFila = EstadoFila
        Return Znew
    End Function

    ''' <summary>
    ''' Returns the id the server reports for the insert and may also update tarjeta_id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            ' Opens a closed connection but leaves it open afterwards; closing it is up to the
            ' caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            ' Without a caller transaction the insert runs in its own and is committed here; with
            ' one, commit and rollback stay with the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO tarjeta_empresa_banco (tarjeta_id,banco_sucursal_cuenta_id,empresa_id) VALUES (?tarjeta_id,?banco_sucursal_cuenta_id,?empresa_id)"
                ' These are MySQL unsigned types, so negative ids cannot be stored; UInt24 columns
                ' hold up to 16777215.
                Cmd.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10).Value = tarjeta_id
                Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5).Value = banco_sucursal_cuenta_id
                Cmd.Parameters.Add("?empresa_id", MySqlDbType.UInt24, 5).Value = empresa_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers receive a plain Exception carrying only the original message, after any
                ' rollback of a transaction begun here.
                Throw New Exception(ex.Message)
            End Try
            ' tarjeta_id is overwritten only by a positive id the server reports for this insert.
            If Cmd.LastInsertedId > 0 Then tarjeta_id = CInt(Cmd.LastInsertedId)
            ' The raw value is returned even when it is 0, in which case tarjeta_id keeps the
            ' value it had before the insert.
            Return CInt(Cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Only banco_sucursal_cuenta_id can change; tarjeta_id and empresa_id pick the row to change.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                ' If no row has this card and company pair, nothing is changed and no error is
                ' raised.
                Cmd.CommandText = "UPDATE tarjeta_empresa_banco SET banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id WHERE tarjeta_id=?tarjeta_id AND empresa_id=?empresa_id "
                Cmd.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10).Value = tarjeta_id
                Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5).Value = banco_sucursal_cuenta_id
                Cmd.Parameters.Add("?empresa_id", MySqlDbType.UInt24, 5).Value = empresa_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever the statement runs without error, including when zero rows
            ' matched.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the link, or updates the bank account of the existing row when the insert hits a
    ''' duplicate key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                ' On a duplicate key only banco_sucursal_cuenta_id is rewritten; the existing
                ' tarjeta_id and empresa_id stay as they are.
                Cmd.CommandText = "INSERT INTO tarjeta_empresa_banco (tarjeta_id,banco_sucursal_cuenta_id,empresa_id) VALUES (?tarjeta_id,?banco_sucursal_cuenta_id,?empresa_id)" + vbCrLf + " ON DUPLICATE KEY UPDATE banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id"
                Cmd.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10).Value = tarjeta_id
                Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5).Value = banco_sucursal_cuenta_id
                Cmd.Parameters.Add("?empresa_id", MySqlDbType.UInt24, 5).Value = empresa_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' As in Insert, tarjeta_id changes only when the server reports a positive id.
            If Cmd.LastInsertedId > 0 Then
                tarjeta_id = CInt(Cmd.LastInsertedId)
            End If
            Return CInt(Cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Runs under the same transaction rules as Insert and Update.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                ' Removes the link of this card and company, as Update matches it.
                Cmd.CommandText = "DELETE FROM tarjeta_empresa_banco WHERE tarjeta_id=?tarjeta_id AND empresa_id=?empresa_id"
                Cmd.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10).Value = tarjeta_id
                Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5).Value = banco_sucursal_cuenta_id
                Cmd.Parameters.Add("?empresa_id", MySqlDbType.UInt24, 5).Value = empresa_id
                ' Zero matching rows still counts as success.
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True means the statement ran, not that a row was removed.
            Return True
        End Using
    End Function

End Class
