' Maps rows of the MySQL table tarjeta_empresa_banco, each holding a tarjeta_id, a
' banco_sucursal_cuenta_id and an empresa_id, to objects and writes them back. The shared FillList
' functions run a SELECT built from CAMPOS, fill a DataTable and pass it through CargarLista and
' CargarFila, which turn each row into a new instance. FillBytarjeta_empresa_banco loads a row
' into the current instance instead. Insert, Update, InsertUpdate and Delete share one pattern:
' open the connection if it is closed, join the caller's transaction or start their own, run one
' parameterised statement, and commit or roll back only a transaction they started. The Empresa,
' Banco_sucursal_cuenta and Tarjeta properties load related objects on demand through the session
' connection.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Public Class tarjeta_empresa_banco
    Private _tarjeta_id As Integer
    Public Property tarjeta_id() As Integer
        Get
            Return _tarjeta_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_id = Value
        End Set
    End Property
    Private _banco_sucursal_cuenta_id As Integer
    Public Property banco_sucursal_cuenta_id() As Integer
        Get
            Return _banco_sucursal_cuenta_id
        End Get
        Set(ByVal Value As Integer)
            _banco_sucursal_cuenta_id = Value
        End Set
    End Property
    Private _empresa_id As Integer
    Public Property empresa_id() As Integer
        Get
            Return _empresa_id
        End Get
        Set(ByVal Value As Integer)
            _empresa_id = Value
        End Set
    End Property

    ''' <summary>
    ''' No query here reads or writes this value. Only Clone copies it, and the constructor leaves
    ''' it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Private _Empresa As empresa
    Public Property Empresa() As empresa
        Get
            ' The object is created on the first read and then cached. The id is checked only at
            ' that moment, so changing empresa_id later does not reload it. With an id of 0 or
            ' less the result is an empty empresa that was never filled. Setting the property to
            ' Nothing makes the next read load it again.
            If IsNothing(_Empresa) Then
                _Empresa = New empresa()
                If _empresa_id > 0 Then _Empresa.FillByempresa(_empresa_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Empresa
        End Get
        Set(ByVal Value As empresa)
            _Empresa = Value
        End Set
    End Property
    Private _Banco_sucursal_cuenta As banco_sucursal_cuenta
    Public Property Banco_sucursal_cuenta() As banco_sucursal_cuenta
        Get
            ' Follows the same lazy, cached rule as Empresa, keyed on banco_sucursal_cuenta_id at
            ' the time of the first read.
            If IsNothing(_Banco_sucursal_cuenta) Then
                _Banco_sucursal_cuenta = New banco_sucursal_cuenta()
                If _banco_sucursal_cuenta_id > 0 Then _Banco_sucursal_cuenta.FillBybanco_sucursal_cuenta(_banco_sucursal_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Banco_sucursal_cuenta
        End Get
        Set(ByVal Value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta = Value
        End Set
    End Property
    Private _Tarjeta As tarjeta
    Public Property Tarjeta() As tarjeta
        Get
            ' Follows the same lazy, cached rule as Empresa, keyed on tarjeta_id at the time of
            ' the first read.
            If IsNothing(_Tarjeta) Then
                _Tarjeta = New tarjeta()
                If _tarjeta_id > 0 Then _Tarjeta.FillBytarjeta(_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta
        End Get
        Set(ByVal Value As tarjeta)
            _Tarjeta = Value
        End Set
    End Property
    ''' <summary>
    ''' Every SELECT here shares this column list with alias t. The result columns come back without
    ''' the alias, and those are the names CargarFila looks up, so a column added here must also be
    ''' read there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.tarjeta_id,t.banco_sucursal_cuenta_id,t.empresa_id"
        End Get
    End Property
    ''' <summary>
    ''' Zero ids mark "no related row". The lazy getters skip filling for any id that is not
    ''' positive.
    ''' </summary>
    Sub New()
        tarjeta_id = 0
        banco_sucursal_cuenta_id = 0
        empresa_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row with no filter. An empty table gives an empty list, not Nothing. The data
    ''' adapter opens a closed connection for the fill and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_empresa_banco)
        Using Comm As New MySqlCommand()
            Dim lista As New List(Of tarjeta_empresa_banco)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_empresa_banco t"
                .Connection = _Conexion
                Dim Ad As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Ad.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByEmpresa(empresa_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_empresa_banco)
         Using Comm As New MySqlCommand()
             Dim lista As New List(Of tarjeta_empresa_banco)
             With Comm
                  .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_empresa_banco t" & vbCrLf
                  ' The vbCrLf added on the previous line separates the table alias from WHERE.
                  .CommandText = System.String.Concat(.CommandText, "WHERE empresa_id = ?empresa_id")
                  ' The id is bound as a parameter rather than joined into the SQL text. Each
                  ' matching row becomes its own object in the returned list.
                  .Parameters.AddWithValue("?empresa_id", empresa_id)
                  .Connection = _Conexion
                 Dim Ad As New MySqlDataAdapter(Comm)
                 Dim Dt As New DataTable()
                 Ad.Fill(Dt)
                 CargarLista(Dt, lista)
             End With
             Return lista
         End Using
     End Function

    Public Shared Function FillListByBanco_sucursal_cuenta(banco_sucursal_cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_empresa_banco)
         Using Comm As New MySqlCommand()
             Dim lista As New List(Of tarjeta_empresa_banco)
             With Comm
                  .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_empresa_banco t" & vbCrLf
                  ' Has the same shape as FillListByEmpresa, filtered on the account id instead.
                  .CommandText = System.String.Concat(.CommandText, "WHERE banco_sucursal_cuenta_id = ?banco_sucursal_cuenta_id")
                  .Parameters.AddWithValue("?banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
                  .Connection = _Conexion
                 Dim Ad As New MySqlDataAdapter(Comm)
                 Dim Dt As New DataTable()
                 Ad.Fill(Dt)
                 CargarLista(Dt, lista)
             End With
             Return lista
         End Using
     End Function

    Public Shared Function FillListByTarjeta(tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_empresa_banco)
         Using Comm As New MySqlCommand()
             Dim lista As New List(Of tarjeta_empresa_banco)
             With Comm
                  .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_empresa_banco t" & vbCrLf
                  ' Has the same shape as FillListByEmpresa, filtered on tarjeta_id.
                  .CommandText = System.String.Concat(.CommandText, "WHERE tarjeta_id = ?tarjeta_id")
                  .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                  .Connection = _Conexion
                 Dim Ad As New MySqlDataAdapter(Comm)
                 Dim Dt As New DataTable()
                 Ad.Fill(Dt)
                 CargarLista(Dt, lista)
             End With
             Return lista
         End Using
     End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it. The row count check only skips the
    ''' loop when there are no rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_empresa_banco))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim New_tarjeta_empresa_banco As New tarjeta_empresa_banco()
                CargarFila(Fila, New_tarjeta_empresa_banco)
                Lista.Add(New_tarjeta_empresa_banco)
            Next
        End If
    End Sub


    ''' <summary>
    ''' A DBNull column becomes 0, which the lazy getters treat as no related row. CInt throws if a
    ''' value cannot be converted to Integer.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_empresa_banco)
        If Not Fila.Item("tarjeta_id") Is DBNull.Value Then
            O.tarjeta_id = CInt(Fila.Item("tarjeta_id"))
        Else
            O.tarjeta_id = 0
        End If

        If Not Fila.Item("banco_sucursal_cuenta_id") Is DBNull.Value Then
            O.banco_sucursal_cuenta_id = CInt(Fila.Item("banco_sucursal_cuenta_id"))
        Else
            O.banco_sucursal_cuenta_id = 0
        End If

        If Not Fila.Item("empresa_id") Is DBNull.Value Then
            O.empresa_id = CInt(Fila.Item("empresa_id"))
        Else
            O.empresa_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Filters on tarjeta_id only and copies the first returned row into this instance. If nothing
    ''' matches, the fields keep their previous values. Cached Empresa, Banco_sucursal_cuenta and
    ''' Tarjeta objects are left as they were.
    ''' </summary>
    Public Sub FillBytarjeta_empresa_banco(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand()
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_empresa_banco t WHERE tarjeta_id=?id"
                .Connection = _Conexion

                .Parameters.AddWithValue("id", Id)
                Dim Ad As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Ad.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Copies the three ids and EstadoFila but not the cached related objects. The clone therefore
    ''' loads its own related objects on first read.
    ''' </summary>
    Public Function Clone() As tarjeta_empresa_banco
        Dim Nuevo_mt_tarjeta_empresa_banco As New tarjeta_empresa_banco()
        With Nuevo_mt_tarjeta_empresa_banco
            .tarjeta_id = Me.tarjeta_id
            .banco_sucursal_cuenta_id = Me.banco_sucursal_cuenta_id
            .empresa_id = Me.empresa_id
            .EstadoFila = Me.EstadoFila

        End With
        Return Nuevo_mt_tarjeta_empresa_banco
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Campo As New MySqlParameter()
        Dim Comm_local As MySqlTransaction
        Using Comm As New MySqlCommand()
            ' This method opens the connection but never closes it, so the connection stays open
            ' for the caller afterwards.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' With no caller transaction, the method owns a new one and commits or rolls it back
            ' itself. With a caller transaction, it only runs the statement and leaves commit or
            ' rollback to the caller.
            If IsNothing(_tran) Then
                Comm_local = _Conexion.BeginTransaction
            Else
                Comm_local = _tran
            End If
            ' The command must be tied to the active transaction, because MySqlCommand refuses to
            ' run on a connection with an open transaction it is not part of.
            Comm.Transaction = Comm_local
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "INSERT INTO tarjeta_empresa_banco (tarjeta_id,banco_sucursal_cuenta_id,empresa_id) VALUES (?tarjeta_id,?banco_sucursal_cuenta_id,?empresa_id)"
                    Campo = .Parameters.Add("?tarjeta_id", MySqlDbType.Int32, 10)
                    Campo.Value = Me.tarjeta_id
                    Campo = .Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.banco_sucursal_cuenta_id
                    Campo = .Parameters.Add("?empresa_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.empresa_id

                    .ExecuteNonQuery()
                    If IsNothing(_tran) Then
                        Comm_local.Commit()
                    End If
                End With
            Catch ex As Exception
                ' Only a transaction started here is rolled back. The error is rethrown as a plain
                ' Exception carrying only the message, so the original exception type and stack
                ' trace do not reach the caller.
                If IsNothing(_tran) Then Comm_local.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' tarjeta_id is replaced only when MySQL reports a positive id for this insert. The
            ' reported value is returned.
            If Comm.LastInsertedId > 0 Then tarjeta_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Only banco_sucursal_cuenta_id changes. The row is found by the pair tarjeta_id and
    ''' empresa_id, so neither of those can be changed through this method.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Campo As New MySqlParameter()
        Dim Comm_local As MySqlTransaction
        Using Comm As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If IsNothing(_tran) Then
                Comm_local = _Conexion.BeginTransaction
            Else
                Comm_local = _tran
            End If
            Comm.Transaction = Comm_local
            Comm.Connection = _Conexion
            Try
                With Comm
                    ' The transaction and connection handling before this point matches Insert.
                    .CommandText = "UPDATE tarjeta_empresa_banco SET banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id" &
                        " WHERE tarjeta_id=?tarjeta_id AND empresa_id=?empresa_id "
                    Campo = .Parameters.Add("?tarjeta_id", MySqlDbType.Int32, 10)
                    Campo.Value = Me.tarjeta_id
                    Campo = .Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.banco_sucursal_cuenta_id
                    Campo = .Parameters.Add("?empresa_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.empresa_id

                    .ExecuteNonQuery()
                    If IsNothing(_tran) Then
                        Comm_local.Commit()
                    End If
                End With
            Catch ex As Exception
                If IsNothing(_tran) Then Comm_local.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception is thrown, even if no row matched the WHERE
            ' clause.
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Writes the row whether or not it already exists. The return value and the tarjeta_id update
    ''' follow the same rule as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Campo As New MySqlParameter()
        Dim Comm_local As MySqlTransaction
        Using Comm As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If IsNothing(_tran) Then
                Comm_local = _Conexion.BeginTransaction
            Else
                Comm_local = _tran
            End If
            Comm.Transaction = Comm_local
            Comm.Connection = _Conexion
            Try
                With Comm
                    ' ON DUPLICATE KEY UPDATE turns this into an upsert. When the insert collides
                    ' with an existing primary or unique key, only banco_sucursal_cuenta_id is
                    ' overwritten, the same column Update changes.
                    .CommandText = "INSERT INTO tarjeta_empresa_banco (tarjeta_id,banco_sucursal_cuenta_id,empresa_id) VALUES (?tarjeta_id,?banco_sucursal_cuenta_id,?empresa_id)" & vbCrLf &
                     " ON DUPLICATE KEY UPDATE banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id"

                    Campo = .Parameters.Add("?tarjeta_id", MySqlDbType.Int32, 10)
                    Campo.Value = Me.tarjeta_id
                    Campo = .Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.banco_sucursal_cuenta_id
                    Campo = .Parameters.Add("?empresa_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.empresa_id

                    .ExecuteNonQuery()
                    If IsNothing(_tran) Then
                        Comm_local.Commit()
                    End If
                End With
            Catch ex As Exception
                ' Only a transaction started here is rolled back. As in Insert, just the message
                ' is passed on.
                If IsNothing(_tran) Then Comm_local.Rollback()
                Throw New Exception(ex.Message)
            End Try
            If Comm.LastInsertedId > 0 Then tarjeta_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Campo As New MySqlParameter()
        Dim Comm_local As MySqlTransaction

        ' Opening the connection and choosing the transaction follow the same rules as Insert.
        Using Comm As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If IsNothing(_tran) Then
                Comm_local = _Conexion.BeginTransaction
            Else
                Comm_local = _tran
            End If
            Comm.Transaction = Comm_local
            Comm.Connection = _Conexion
            Try
                With Comm
                    ' Deletes the row for this card and company. The account parameter is not
                    ' referenced by the statement.
                    .CommandText = "DELETE FROM tarjeta_empresa_banco WHERE tarjeta_id=?tarjeta_id AND empresa_id=?empresa_id"

                    Campo = .Parameters.Add("?tarjeta_id", MySqlDbType.Int32, 10)
                    Campo.Value = Me.tarjeta_id
                    Campo = .Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.banco_sucursal_cuenta_id
                    Campo = .Parameters.Add("?empresa_id", MySqlDbType.Int16, 5)
                    Campo.Value = Me.empresa_id

                    .ExecuteNonQuery()
                    If IsNothing(_tran) Then
                        Comm_local.Commit()
                    End If
                End With
            Catch ex As Exception
                ' Only a transaction started here is rolled back before the message is rethrown.
                If IsNothing(_tran) Then Comm_local.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever the statement runs without error, whether or not a row was
            ' removed.
            Return True
        End Using
    End Function
End Class
