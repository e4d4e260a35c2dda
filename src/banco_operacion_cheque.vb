' Maps rows of the banco_operacion_cheque table, each pairing a bank operation id with a cheque
' id, to objects and writes them back through MySQL. Read methods build a SELECT from CAMPOS, fill
' a DataTable and pass its rows through CargarLista and CargarFila, which turn DBNull into 0.
' Insert, Update, InsertUpdate and Delete open the connection if it is closed and either join the
' caller's transaction or begin, commit and roll back their own. The related cheque, operation and
' movement are loaded on first access with the session connection, and the calculated properties
' at the end read through them.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class banco_operacion_cheque
    Private _banco_operacion_id As Integer
    Private _cheque_id As Integer
    ''' <summary>
    ''' Copied by Clone; no query or row load in this class sets it, so it stays at its default
    ''' unless a caller assigns it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property banco_operacion_id() As Integer
        Get
            Return _banco_operacion_id
        End Get
        Set(value As Integer)
            _banco_operacion_id = value
        End Set
    End Property
    Public Property cheque_id() As Integer
        Get
            Return _cheque_id
        End Get
        Set(value As Integer)
            _cheque_id = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    'Campos Relacionados.
    Private _Cheque As cheque
    ''' <summary>
    ''' The first read creates an empty cheque and fills it from the session connection only when
    ''' cheque_id is positive. Later reads return that cached object even if cheque_id has changed
    ''' since, so set this property to Nothing before reading it again after changing the id.
    ''' </summary>
    Public Property Cheque As cheque
        Get
            If _Cheque Is Nothing Then
                _Cheque = New cheque
                If _cheque_id > 0 Then
                    _Cheque.FillBycheque(_cheque_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cheque
        End Get
        Set(value As cheque)
            _Cheque = value
        End Set
    End Property

    Private _Banco_operacion As banco_operacion
    ''' <summary>
    ''' Same lazy pattern as Cheque: with banco_operacion_id at 0 an empty, unfilled banco_operacion
    ''' is cached and returned from then on.
    ''' </summary>
    Public Property Banco_operacion As banco_operacion
        Get
            If _Banco_operacion Is Nothing Then
                _Banco_operacion = New banco_operacion
                If _banco_operacion_id > 0 Then
                    _Banco_operacion.FillBybanco_operacion(_banco_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Banco_operacion
        End Get
        Set(value As banco_operacion)
            _Banco_operacion = value
        End Set
    End Property

    Private _ChequeMovimiento As cheque_movimiento
    ''' <summary>
    ''' The movement is looked up only when both ids are positive. If either is 0, an empty
    ''' cheque_movimiento is cached and no query runs, even if the ids are set later.
    ''' </summary>
    Public Property ChequeMovimiento As cheque_movimiento
        Get
            If _ChequeMovimiento Is Nothing Then
                _ChequeMovimiento = New cheque_movimiento
                If cheque_id > 0 And banco_operacion_id > 0 Then
                    _ChequeMovimiento.FillByChequeOperacion(cheque_id, banco_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ChequeMovimiento
        End Get
        Set(value As cheque_movimiento)
            _ChequeMovimiento = value
        End Set
    End Property


    'Metodos Habituales
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' The column list uses the alias b, so every SELECT that uses CAMPOS must alias the
            ' table as b.
            Return "b.banco_operacion_id,b.cheque_id"
        End Get
    End Property
    ''' <summary>
    ''' Both ids start at 0, which the lazy getters read as no related row to load.
    ''' </summary>
    Sub New()
        Me.banco_operacion_id = 0
        Me.cheque_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row with no filter; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_cheque)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of banco_operacion_cheque)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b"

            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Only the first matching row is copied into Me. If nothing matches, the current ids are left
    ''' unchanged, so the caller cannot tell a miss from a hit by the object alone.
    ''' </summary>
    Public Sub FillByCheque(cheque_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b" & vbCrLf
            Comando.CommandText &= "WHERE cheque_id = ?cheque_id"
            Comando.Parameters.AddWithValue("?cheque_id", cheque_id)
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' All cheques linked to one operation; no match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByBanco_operacion(banco_operacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_cheque)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of banco_operacion_cheque)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b" & vbCrLf
            Comando.CommandText &= "WHERE banco_operacion_id = ?banco_operacion_id"
            Comando.Parameters.AddWithValue("?banco_operacion_id", banco_operacion_id)
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list the caller passes in rather than replacing it, one new object per row,
    ''' in the order the DataTable holds them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_operacion_cheque))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New banco_operacion_cheque
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column becomes 0. For example, a row with cheque_id NULL loads as cheque_id 0, and
    ''' the Cheque getter then returns an empty cheque without querying.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_operacion_cheque)
        If Fila("banco_operacion_id") IsNot DBNull.Value Then
            O.banco_operacion_id = CInt(Fila("banco_operacion_id"))
        Else
            O.banco_operacion_id = 0
        End If
        If Fila("cheque_id") IsNot DBNull.Value Then
            O.cheque_id = CInt(Fila("cheque_id"))
        Else
            O.cheque_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Filters on banco_operacion_id alone, so when one operation has several cheques, only the
    ''' first returned row is copied into Me; no row leaves Me unchanged.
    ''' </summary>
    Public Sub FillBybanco_operacion_cheque(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b WHERE banco_operacion_id=?id"

            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(Comando)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Only the scalar fields are copied. The cached related objects are not, so the clone loads
    ''' its own on first access.
    ''' </summary>
    Function Clone() As banco_operacion_cheque
        Dim Nuevo As New banco_operacion_cheque
        Nuevo.banco_operacion_id = Me.banco_operacion_id
        Nuevo.cheque_id = Me.cheque_id
        Nuevo.EstadoFila = Me.EstadoFila
        Return Nuevo
    End Function

    ''' <summary>
    ''' With no _tran, this method begins, commits or rolls back its own transaction. With a
    ''' caller's _tran, it only executes the command and leaves commit and rollback to the caller.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim msj As New MySqlParameter
        Using comm As New MySqlCommand()
            Dim myTrans As MySqlTransaction
            ' The connection is opened when closed and left open afterwards for the caller to
            ' manage.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            comm.Transaction = myTrans
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO banco_operacion_cheque (banco_operacion_id,cheque_id) VALUES (?banco_operacion_id,?cheque_id)"
                comm.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10).Value = Me.banco_operacion_id
                comm.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10).Value = Me.cheque_id
                comm.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    myTrans.Rollback()
                End If
                ' The new Exception carries only the message, so the original exception type and
                ' stack trace do not reach the caller.
                Throw New Exception(ex.Message)
            End Try
            ' banco_operacion_id is replaced by LastInsertedId only when that value is positive.
            ' When it is 0, the inserted id stays and 0 is still returned.
            If comm.LastInsertedId > 0 Then
                Me.banco_operacion_id = CInt(comm.LastInsertedId)
            End If
            Return CInt(comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' The transaction handling matches Insert. It returns True whenever no exception is thrown,
    ''' whether or not any row matched the WHERE clause.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim msj As New MySqlParameter
        Using comm As New MySqlCommand()
            Dim myTrans As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If

            comm.Transaction = myTrans
            comm.Connection = _Conexion
            Try

                comm.CommandText = "UPDATE banco_operacion_cheque SET cheque_id=?cheque_id WHERE banco_operacion_id=?banco_operacion_id AND cheque_id=?cheque_id"
                comm.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10).Value = Me.banco_operacion_id
                comm.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10).Value = Me.cheque_id
                comm.ExecuteNonQuery()


                If (_tran Is Nothing) Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function


    ''' <summary>
    ''' If the insert hits an existing key, MySQL updates cheque_id on that row instead of raising a
    ''' duplicate error. The id handling and return value match Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim msj As New MySqlParameter
        Using comm As New MySqlCommand()
            Dim myTrans As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If

            comm.Transaction = myTrans
            comm.Connection = _Conexion
            Try

                comm.CommandText = "INSERT INTO banco_operacion_cheque (banco_operacion_id,cheque_id) VALUES (?banco_operacion_id,?cheque_id)" & vbCrLf &
                                   " ON DUPLICATE KEY UPDATE cheque_id=?cheque_id"
                comm.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10).Value = Me.banco_operacion_id
                comm.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10).Value = Me.cheque_id
                comm.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            If comm.LastInsertedId() > 0 Then
                Me.banco_operacion_id = CInt(comm.LastInsertedId())
            End If

            Return CInt(comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Removes this pair of operation and cheque. Commit ownership follows the same rules as Insert.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim msj As New MySqlParameter
        Using comm As New MySqlCommand()
            Dim myTrans As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            comm.Transaction = myTrans
            comm.Connection = _Conexion
            Try

                comm.CommandText = "DELETE FROM banco_operacion_cheque WHERE banco_operacion_id=?banco_operacion_id AND cheque_id=?cheque_id"
                comm.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10).Value = Me.banco_operacion_id
                comm.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10).Value = Me.cheque_id
                comm.ExecuteNonQuery()


                If (_tran Is Nothing) Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' True means only that the statement ran; it is also returned when no row matched both
            ' ids.
            Return True
        End Using
    End Function

    'Fin Metodos Habituales

#Region "Calculados Modelo"

    ''' <summary>
    ''' Each of these calculated properties reads through Cheque, so the first one read may query
    ''' the database with the session connection.
    ''' </summary>
    Public ReadOnly Property v_comprobante As String
        Get
            Return Cheque.nro_cheque
        End Get
    End Property

    Public ReadOnly Property v_importe As Decimal
        Get
            Return Cheque.importe
        End Get
    End Property


    Public ReadOnly Property v_banco As String
        Get
            Return Cheque.v_Banco
        End Get
    End Property

    Public ReadOnly Property vPertenece As String
        Get
            Return Cheque.pertenece
        End Get
    End Property

    Public ReadOnly Property vMonedaSimbolo As String
        Get
            Return vMoneda.v_Base_o_Moneda.simbolo
        End Get
    End Property

    ''' <summary>
    ''' A cheque whose pertenece equals "PROPIO" uses its bank account's currency. Any other value
    ''' gets a new moneda(1) on every read, so callers should not rely on reference equality between
    ''' reads.
    ''' </summary>
    Public ReadOnly Property vMoneda As moneda
        Get
            With Cheque
                If .pertenece = "PROPIO" Then
                    Return .Banco_Sucursal_Cuenta.Moneda
                Else
                    Return New moneda(1)
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' The integer ids are joined straight into an IN list. For example, {4, 9} gives "IN (4,9)".
    ''' An empty list skips the query and returns an empty list, which also avoids an empty IN ().
    ''' </summary>
    Public Shared Function FillListByBancoOperacionIds(BancoOperacionIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_cheque)
        Using Comando As New MySqlCommand()
            Dim Lista As New List(Of banco_operacion_cheque)
            If BancoOperacionIDs.Count > 0 Then
                With Comando
                    .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b " & vbCrLf &
                                   " WHERE banco_operacion_id IN (" & String.Join(",", BancoOperacionIDs) & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comando)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

#End Region

End Class
