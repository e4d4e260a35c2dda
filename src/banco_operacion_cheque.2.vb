' Maps rows of the banco_operacion_cheque table to objects and writes them back with MySQL
' commands. Each row pairs a banco_operacion_id with a cheque_id. The list loaders fill a
' DataTable through a MySqlDataAdapter and hand it to CargarLista, which builds one object per row
' through CargarFila; the instance loaders copy only the first matching row into the current
' object. The related cheque, banco_operacion and cheque_movimiento objects are loaded lazily on
' first read through the session connection, so the ids must be set before those properties or the
' v_ display properties are read. Insert, Update, InsertUpdate and Delete share one transaction
' pattern: they open a closed connection, and they commit or roll back only a transaction they
' started themselves.
Imports MySql.Data.MySqlClient

Public Class banco_operacion_cheque

    Private _banco_operacion_id As Integer
    Property banco_operacion_id As Integer
        Get
            Return Me._banco_operacion_id
        End Get
        Set(value As Integer)
            Me._banco_operacion_id = value
        End Set
    End Property
    Private _cheque_id As Integer
    Property cheque_id As Integer
        Get
            Return Me._cheque_id
        End Get
        Set(value As Integer)
            Me._cheque_id = value
        End Set
    End Property


    ''' <summary>
    ''' Row-state marker that is only carried along by Clone; none of the shown methods read or set
    ''' it otherwise.
    ''' </summary>
    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    Private _Cheque As cheque
    Property Cheque() As cheque
        Get
            ' On first read this creates an empty cheque and fills it from the database only when
            ' _cheque_id is above 0. The object is then cached, so changing cheque_id later does
            ' not reload it unless Nothing is assigned through the setter first.
            If Me._Cheque Is Nothing Then
                Me._Cheque = New cheque
                If Me._cheque_id > 0 Then Me._Cheque.FillBycheque(Me._cheque_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Cheque
        End Get
        Set(value As cheque)
            Me._Cheque = value
        End Set
    End Property
    Private _Banco_operacion As banco_operacion
    Property Banco_operacion() As banco_operacion
        Get
            ' The same lazy pattern as Cheque applies here: with banco_operacion_id 0 the caller
            ' gets an empty banco_operacion and no query runs.
            If Me._Banco_operacion Is Nothing Then
                Me._Banco_operacion = New banco_operacion
                If Me._banco_operacion_id > 0 Then Me._Banco_operacion.FillBybanco_operacion(Me._banco_operacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Banco_operacion
        End Get
        Set(value As banco_operacion)
            Me._Banco_operacion = value
        End Set
    End Property
    Private _ChequeMovimiento As cheque_movimiento
    Property ChequeMovimiento() As cheque_movimiento
        Get
            If Me._ChequeMovimiento Is Nothing Then
                Me._ChequeMovimiento = New cheque_movimiento
                ' The movement is looked up by the pair of ids, so both must be positive.
                ' Otherwise an empty cheque_movimiento is cached and returned.
                If Me.cheque_id > 0 And Me.banco_operacion_id > 0 Then
                    Me._ChequeMovimiento.FillByChequeOperacion(Me.cheque_id,
                                                              Me.banco_operacion_id,
                                                              ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._ChequeMovimiento
        End Get
        Set(value As cheque_movimiento)
            Me._ChequeMovimiento = value
        End Set
    End Property

    ''' <summary>
    ''' The columns are qualified with the alias b, so every query that uses this list must alias
    ''' the table as b.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "b.banco_operacion_id,b.cheque_id"
        End Get
    End Property

    ''' <summary>
    ''' Zeroed ids mean "unset" throughout the class and keep the lazy loaders from querying.
    ''' </summary>
    Sub New()
        Me.banco_operacion_id = 0
        Me.cheque_id = 0
    End Sub

    ''' <summary>
    ''' Reads the whole table without a filter. An empty table yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_cheque)
        Using cmd As New MySqlCommand
            Dim objetos As New List(Of banco_operacion_cheque)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, objetos)
            End With
            Return objetos
        End Using
    End Function
    ''' <summary>
    ''' Copies the first row for this cheque_id into the current instance. If no row matches, the
    ''' fields keep whatever values they already had.
    ''' </summary>
    Public Sub FillByCheque(cheque_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & Me.CAMPOS & " FROM banco_operacion_cheque b" & vbCrLf
                .CommandText += "WHERE cheque_id = ?cheque_id"
                .Parameters.AddWithValue("?cheque_id", cheque_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Returns every cheque linked to one bank operation, in the order the server returns them.
    ''' </summary>
    Public Shared Function FillListByBanco_operacion(banco_operacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_cheque)
        Using cmd As New MySqlCommand
            Dim objetos As New List(Of banco_operacion_cheque)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b" & vbCrLf
                .CommandText += "WHERE banco_operacion_id = ?banco_operacion_id"
                .Parameters.AddWithValue("?banco_operacion_id", banco_operacion_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, objetos)
            End With
            Return objetos
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and never clears it, so the loaders always pass a fresh
    ''' list.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_operacion_cheque))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim N As New banco_operacion_cheque
                CargarFila(Fila, N)
                Lista.Add(N)
            Next
        End If
    End Sub

    ''' <summary>
    ''' DBNull becomes 0, the same "unset" value the lazy properties test against. Non-null values
    ''' are converted implicitly to Integer.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_operacion_cheque)
        If Fila("banco_operacion_id") IsNot DBNull.Value Then
            O.banco_operacion_id = Fila("banco_operacion_id")
        Else
            O.banco_operacion_id = 0
        End If
        If Fila("cheque_id") IsNot DBNull.Value Then
            O.cheque_id = Fila("cheque_id")
        Else
            O.cheque_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Filters on banco_operacion_id alone. When an operation has several cheques, only the first
    ''' returned row is loaded into this instance.
    ''' </summary>
    Public Sub FillBybanco_operacion_cheque(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & Me.CAMPOS & " FROM banco_operacion_cheque b WHERE banco_operacion_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the ids and EstadoFila but not the cached related objects. The copy therefore loads
    ''' its own Cheque, Banco_operacion and ChequeMovimiento on first read.
    ''' </summary>
    Public Function Clone() As banco_operacion_cheque
        Dim Copiado As New banco_operacion_cheque
        With Copiado
            .banco_operacion_id = Me.banco_operacion_id
            .cheque_id = Me.cheque_id
            .EstadoFila = Me.EstadoFila
        End With
        Return Copiado
    End Function

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim MyTrans As MySqlTransaction
            ' A closed connection is opened here and left open afterwards; closing it is up to the
            ' caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Without a caller transaction the method runs in its own and commits it. With one,
            ' the commit and rollback are left to the caller, so the insert only persists when
            ' that outer transaction commits.
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction()
            Else
                MyTrans = _tran
            End If
            cmd.Transaction = MyTrans
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO banco_operacion_cheque (banco_operacion_id,cheque_id) VALUES (?banco_operacion_id,?cheque_id)"
                parameter = cmd.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.banco_operacion_id
                parameter = cmd.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.cheque_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then MyTrans.Commit()
            Catch ex As Exception
                ' Only a transaction this method began is rolled back. Callers receive a plain
                ' Exception carrying just the original message.
                If _tran Is Nothing Then MyTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' A positive LastInsertedId overwrites banco_operacion_id; otherwise the field keeps
            ' its value. The same LastInsertedId is returned in either case.
            If cmd.LastInsertedId > 0 Then Me.banco_operacion_id = cmd.LastInsertedId
            Insert = cmd.LastInsertedId
        End Using
    End Function
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim MyTrans As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction()
            Else
                MyTrans = _tran
            End If
            cmd.Transaction = MyTrans
            cmd.Connection = _Conexion
            Try
                ' The row is identified by the pair of ids, and both parameters take their values
                ' from the current fields.
                cmd.CommandText = "UPDATE banco_operacion_cheque SET cheque_id=?cheque_id WHERE banco_operacion_id=?banco_operacion_id AND cheque_id=?cheque_id"
                parameter = cmd.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.banco_operacion_id
                parameter = cmd.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.cheque_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then MyTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then MyTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception occurs, whether or not a row matched.
            Return True
        End Using
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim MyTrans As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction()
            Else
                MyTrans = _tran
            End If
            cmd.Transaction = MyTrans
            cmd.Connection = _Conexion
            Try
                ' With ON DUPLICATE KEY UPDATE, an insert that clashes with an existing unique key
                ' sets that row's cheque_id instead of failing. Which columns form the key is
                ' defined by the table.
                cmd.CommandText = "INSERT INTO banco_operacion_cheque (banco_operacion_id,cheque_id) VALUES (?banco_operacion_id,?cheque_id)" & vbCrLf &
                 " ON DUPLICATE KEY UPDATE cheque_id=?cheque_id"
                parameter = cmd.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.banco_operacion_id
                parameter = cmd.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.cheque_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then MyTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then MyTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' This step follows the same rule as Insert: a positive generated id replaces
            ' banco_operacion_id and is returned.
            If cmd.LastInsertedId > 0 Then Me.banco_operacion_id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim MyTrans As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction()
            Else
                MyTrans = _tran
            End If
            cmd.Transaction = MyTrans
            cmd.Connection = _Conexion
            Try
                ' Only the row matching both ids is removed. The method returns True even when
                ' nothing matched.
                cmd.CommandText = "DELETE FROM banco_operacion_cheque WHERE banco_operacion_id=?banco_operacion_id AND cheque_id=?cheque_id"
                parameter = cmd.Parameters.Add("?banco_operacion_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.banco_operacion_id
                parameter = cmd.Parameters.Add("?cheque_id", MySqlDbType.Int32, 10)
                parameter.Value = Me.cheque_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then MyTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then MyTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


    ''' <summary>
    ''' Every v_ property reads through Cheque, so the first read of any of them may query the
    ''' database on the session connection.
    ''' </summary>
    Public ReadOnly Property v_comprobante() As String
        Get
            Return Me.Cheque.nro_cheque
        End Get
    End Property

    Public ReadOnly Property v_importe() As Decimal
        Get
            Return Me.Cheque.importe
        End Get
    End Property

    Public ReadOnly Property v_banco() As String
        Get
            Return Me.Cheque.v_Banco
        End Get
    End Property

    Public ReadOnly Property vPertenece() As String
        Get
            Return Me.Cheque.pertenece
        End Get
    End Property
    ''' <summary>
    ''' The symbol comes through vMoneda, so each read for a cheque that is not PROPIO builds a
    ''' fresh moneda.
    ''' </summary>
    Public ReadOnly Property vMonedaSimbolo() As String
        Get
            Return Me.vMoneda.v_Base_o_Moneda.simbolo
        End Get
    End Property
    ''' <summary>
    ''' Only a cheque whose pertenece equals "PROPIO" takes its currency from its bank account. Any
    ''' other value returns a new moneda built with the argument 1.
    ''' </summary>
    Public ReadOnly Property vMoneda() As moneda
        Get
            With Me.Cheque
                If .pertenece = "PROPIO" Then
                    Return .Banco_Sucursal_Cuenta.Moneda
                Else
                    Return New moneda(1)
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' An empty id list skips the query and returns an empty list, which avoids sending an empty IN
    ''' (). Otherwise the ids are joined as text; for example, {4, 7} becomes "IN (4,7)".
    ''' </summary>
    Public Shared Function FillListByBancoOperacionIds(BancoOperacionIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_cheque)
        Using cmd As New MySqlCommand
            Dim objetos As New List(Of banco_operacion_cheque)
            If BancoOperacionIDs.Count > 0 Then
                With cmd
                    Dim idsString As String = String.Join(",", BancoOperacionIDs)
                    .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_cheque b " & vbCrLf &
                               " WHERE banco_operacion_id IN (" & idsString & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, objetos)
                End With
            End If

            Return objetos
        End Using
    End Function
End Class
