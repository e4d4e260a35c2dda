' Maps rows of the concesionario_cliente link table to objects and writes them back through MySQL;
' each row pairs a concesionario_id with a cliente_id. Reads build a SELECT from CAMPOS and fill a
' DataTable. CargarLista then turns each row into an object through CargarFila, where NULL ids
' become 0. Insert, Update, InsertUpdate and Delete open the connection if needed and run either
' inside a transaction the caller passes in or one they start, commit and roll back themselves.
' The Concesionario and Cliente properties load related records lazily through the session
' connection, and the v-prefixed properties read through Cliente.
Option Explicit On
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient
Public Class concesionario_cliente
    Private _concesionario_id As Int32
    Public Property concesionario_id As Int32
        Get
            Return _concesionario_id
        End Get
        Set(value As Int32)
            _concesionario_id = value
        End Set
    End Property
    Private _cliente_id As Int32
    Public Property cliente_id As Int32
        Get
            Return _cliente_id
        End Get
        Set(value As Int32)
            _cliente_id = value
        End Set
    End Property
    ''' <summary>
    ''' Copied by Clone but not read or written by any query in this class.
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
    Private _Concesionario As concesionario
    Public Property Concesionario() As concesionario
        Get
            ' Loaded once, on first read. A positive concesionario_id triggers FillByconcesionario
            ' on the session connection; otherwise an empty concesionario is kept. The cached
            ' object is returned from then on, so changing concesionario_id later does not reload
            ' it unless the property is first set to Nothing.
            If _Concesionario Is Nothing Then
                _Concesionario = New concesionario

                If (_concesionario_id > 0) Then
                    _Concesionario.FillByconcesionario(_concesionario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Concesionario
        End Get
        Set(value As concesionario)
            _Concesionario = value
        End Set
    End Property
    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            ' Same lazy pattern as Concesionario: loaded through FillBycliente only when
            ' cliente_id is positive, then cached even if cliente_id changes afterwards.
            If _Cliente Is Nothing Then
                _Cliente = New cliente

                If (_cliente_id > 0) Then
                    _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here; the c prefix works only because each query aliases
    ''' the table as c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.concesionario_id,c.cliente_id"
        End Get
    End Property
    Public Sub New()
        Me.concesionario_id = 0
        Me.cliente_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row of the table. An empty table gives an empty list, never Nothing.
    ''' MySqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of concesionario_cliente)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of concesionario_cliente)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns all links for one concesionario. For example, concesionario_id 3 yields one object
    ''' for each client row stored with 3, or an empty list if there are none.
    ''' </summary>
    Public Shared Function FillListByConcesionario(ByVal concesionario_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of concesionario_cliente)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of concesionario_cliente)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c" & vbCrLf
                .CommandText &= "WHERE concesionario_id = ?concesionario_id"
                Cmd.Parameters.AddWithValue("?concesionario_id", concesionario_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Mirror of FillListByConcesionario that filters on cliente_id, giving every concesionario
    ''' linked to that client.
    ''' </summary>
    Public Shared Function FillListByCliente(ByVal cliente_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of concesionario_cliente)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of concesionario_cliente)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c" & vbCrLf
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                Cmd.Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends a new object for each row to the caller's list, in the order the rows were returned.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of concesionario_cliente))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New concesionario_cliente
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies both ids from a row, and a NULL column becomes 0. The lazy Concesionario and Cliente
    ''' properties treat 0 as having no record to load.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As concesionario_cliente)
        If Fila.Item("concesionario_id") IsNot DBNull.Value Then
            O.concesionario_id = CType(Fila.Item("concesionario_id"), Int32)
        Else
            O.concesionario_id = 0
        End If
        If Fila.Item("cliente_id") IsNot DBNull.Value Then
            O.cliente_id = CType(Fila.Item("cliente_id"), Int32)
        Else
            O.cliente_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into this instance the first returned row whose concesionario_id equals Id. With no
    ''' match, the current values stay as they were. The lookup uses only concesionario_id and has
    ''' no ORDER BY, so when several clients share it, which row comes first depends on the
    ''' database's result order.
    ''' </summary>
    Public Overloads Sub FillByconcesionario_cliente(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c WHERE concesionario_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the ids and EstadoFila but not the cached Concesionario or Cliente objects, so the
    ''' copy loads its own on first access.
    ''' </summary>
    Public Function Clone() As concesionario_cliente
        Dim Nuevo As New concesionario_cliente
        With Nuevo
            .concesionario_id = Me.concesionario_id
            .cliente_id = Me.cliente_id
            .EstadoFila = Me.EstadoFila
        End With
        Return Nuevo
    End Function

    ''' <summary>
    ''' Writes both ids as a new row and returns the id the driver reports for the insert. The
    ''' connection is opened if needed and is left open afterwards.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Transaction ownership: with no _tran, the method starts its own transaction and is
            ' responsible for committing or rolling it back. With a _tran, commit and rollback are
            ' left to the caller, so several writes can be grouped.
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO concesionario_cliente " & _
                "(concesionario_id,cliente_id) " & _
                "VALUES (?concesionario_id,?cliente_id)"
                param = comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10)
                param.Value = Me.concesionario_id
                param = comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
                param.Value = Me.cliente_id


                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                ' Only a transaction this method began is rolled back. The error is rethrown as a
                ' plain Exception carrying just the message, so callers do not receive the
                ' original exception type or stack trace.
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' The driver's last-insert id replaces concesionario_id and is also the return value.
            Me.concesionario_id = comm.LastInsertedId
            Return comm.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, whether or not a row matched the pair of ids.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "UPDATE concesionario_cliente SET cliente_id=?cliente_id WHERE concesionario_id=?concesionario_id AND cliente_id=?cliente_id"
                param = comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10)
                param.Value = Me.concesionario_id
                param = comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
                param.Value = Me.cliente_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using

    End Function
    ''' <summary>
    ''' Inserts the pair in a single statement. If the key already exists, ON DUPLICATE KEY UPDATE
    ''' sets cliente_id to the supplied value instead. Transaction and error handling follow the
    ''' same rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO concesionario_cliente " & _
                "(concesionario_id,cliente_id) " & _
                "VALUES (?concesionario_id,?cliente_id)" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE cliente_id=VALUES(cliente_id)"
                param = comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10)
                param.Value = Me.concesionario_id

                param = comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
                param.Value = Me.cliente_id


                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' concesionario_id is overwritten only when the driver reports a positive id. The
            ' returned value is that reported id, which may be 0 while the object keeps its own
            ' concesionario_id.
            If comm.LastInsertedId > 0 Then
                Me.concesionario_id = comm.LastInsertedId
            End If

            Return comm.LastInsertedId
        End Using

    End Function
    ''' <summary>
    ''' Removes the row that matches both ids and returns True even when no row matched.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "DELETE FROM concesionario_cliente WHERE concesionario_id=?concesionario_id and cliente_id=?cliente_id"
                param = comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10)
                param.Value = Me.concesionario_id
                param = comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
                param.Value = Me.cliente_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using

    End Function
    ''' <summary>
    ''' Reading this, vNombreLocalidad or vCuit triggers the lazy Cliente load. With cliente_id 0,
    ''' they read from an empty cliente object.
    ''' </summary>
    Public ReadOnly Property vAyN() As String
        Get
            Return Cliente.vAyN
        End Get
    End Property

    Public ReadOnly Property vNombreLocalidad() As String
        Get
            Return Cliente.vCiudad
        End Get
    End Property
    Public ReadOnly Property vCuit() As String
        Get
            Return Cliente.cuil
        End Get
    End Property
End Class
