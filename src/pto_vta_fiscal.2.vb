' Maps rows of the MySQL table pto_vta_fiscal to objects that hold a point-of-sale id plus marca,
' modelo, baudios, transporte and puerto, and writes them back. The readers (FillList,
' FillListByPto_vta and FillBypto_vta_fiscal) build a SELECT from CAMPOS, fill a DataTable and
' pass its rows to CargarLista and CargarFila, which turn DBNull into 0 or "". The writers
' (Insert, Update, InsertUpdate and Delete) share one pattern: open the connection if it is
' closed, use the caller's transaction or start one, and commit or roll back only a transaction
' they started. Empty strings and zeros are written as NULL, so a saved object reads back with the
' same defaults. The Pto_vta property loads the related pto_vta on first access through the
' session connection.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Each instance stands for one row. pto_vta_id is the key in every WHERE clause below and is also
''' the link used to load Pto_vta.
''' </summary>
Public Class pto_vta_fiscal
    Private _pto_vta_id As Integer
    Public Property pto_vta_id() As Integer
        Get
            Return Me._pto_vta_id
        End Get
        Set(ByVal Value As Integer)
            Me._pto_vta_id = Value
        End Set
    End Property

    Private _marca As String
    Public Property marca() As String
        Get
            Return Me._marca
        End Get
        Set(ByVal Value As String)
            Me._marca = Value
        End Set
    End Property

    Private _modelo As Integer
    Public Property modelo() As Integer
        Get
            Return Me._modelo
        End Get
        Set(ByVal Value As Integer)
            Me._modelo = Value
        End Set
    End Property

    Private _baudios As Integer
    Public Property baudios() As Integer
        Get
            Return Me._baudios
        End Get
        Set(ByVal Value As Integer)
            Me._baudios = Value
        End Set
    End Property

    Private _transporte As String
    Public Property transporte() As String
        Get
            Return Me._transporte
        End Get
        Set(ByVal Value As String)
            Me._transporte = Value
        End Set
    End Property

    Private _puerto As Integer
    Public Property puerto() As Integer
        Get
            Return Me._puerto
        End Get
        Set(ByVal Value As Integer)
            Me._puerto = Value
        End Set
    End Property

    ''' <summary>
    ''' No query in this class reads or writes this value. Only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property

    Private _Pto_vta As pto_vta
    Public Property Pto_vta() As pto_vta
        Get
            ' The related object is created on the first get and then cached. If pto_vta_id is
            ' later changed, the cached object is not reloaded unless Pto_vta is first set to
            ' Nothing.
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta
                ' When the id is 0 or negative, the caller gets an empty pto_vta and no query
                ' runs.
                If _pto_vta_id > 0 Then
                    ' This uses the session's shared connection, not a connection passed in by the
                    ' caller of this class.
                    _Pto_vta.FillBypto_vta(_pto_vta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Pto_vta
        End Get
        Set(ByVal Value As pto_vta)
            Me._Pto_vta = Value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here aliases the table as p, so these names only work with that alias.
    ''' CargarFila reads the same six column names, so adding a column means changing both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.pto_vta_id,p.marca,p.modelo,p.baudios,p.transporte,p.puerto"
        End Get
    End Property


    ''' <summary>
    ''' These defaults match the values CargarFila uses for NULL columns. They are also the values
    ''' the writers send as NULL. EstadoFila keeps the Char default.
    ''' </summary>
    Public Sub New()
        Me.pto_vta_id = 0
        Me.marca = ""
        Me.modelo = 0
        Me.baudios = 0
        Me.transporte = ""
        Me.puerto = 0
    End Sub

    ''' <summary>
    ''' All six data fields and EstadoFila are copied, but the cached Pto_vta is not. The clone
    ''' loads its own related object the first time it is accessed.
    ''' </summary>
    Public Function Clone() As pto_vta_fiscal
        Dim o As New pto_vta_fiscal
        With o
            .pto_vta_id = Me.pto_vta_id
            .marca = Me.marca
            .modelo = Me.modelo
            .baudios = Me.baudios
            .transporte = Me.transporte
            .puerto = Me.puerto
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Returns every row in the table, or an empty list when the table is empty. The data adapter
    ''' opens and closes the connection itself if the connection is closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pto_vta_fiscal)
        Using Comm As New MySqlCommand
            Dim ResultList As New List(Of pto_vta_fiscal)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM pto_vta_fiscal p"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, ResultList)
            End With
            Return ResultList
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows whose pto_vta_id matches the argument. The list is empty when no row
    ''' matches.
    ''' </summary>
    Public Shared Function FillListByPto_vta(ByVal pto_vta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pto_vta_fiscal)
        Using Comm As New MySqlCommand
            Dim ResultList As New List(Of pto_vta_fiscal)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM pto_vta_fiscal p" & vbNewLine
                .CommandText &= "WHERE pto_vta_id = ?pto_vta_id"
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, ResultList)
            End With
            Return ResultList
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pto_vta_fiscal))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New pto_vta_fiscal
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull before assignment, and NULL becomes 0 or "". Non-null
    ''' values go through implicit conversion from Object. For example, a baudios value above
    ''' 2147483647 cannot fit in Integer and the assignment throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pto_vta_fiscal)
        If Not Fila.Item("pto_vta_id") Is DBNull.Value Then
            O.pto_vta_id = Fila.Item("pto_vta_id")
        Else
            O.pto_vta_id = 0
        End If
        If Not Fila.Item("marca") Is DBNull.Value Then
            O.marca = Fila.Item("marca")
        Else
            O.marca = ""
        End If
        If Not Fila.Item("modelo") Is DBNull.Value Then
            O.modelo = Fila.Item("modelo")
        Else
            O.modelo = 0
        End If
        If Not Fila.Item("baudios") Is DBNull.Value Then
            O.baudios = Fila.Item("baudios")
        Else
            O.baudios = 0
        End If
        If Not Fila.Item("transporte") Is DBNull.Value Then
            O.transporte = Fila.Item("transporte")
        Else
            O.transporte = ""
        End If
        If Not Fila.Item("puerto") Is DBNull.Value Then
            O.puerto = Fila.Item("puerto")
        Else
            O.puerto = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into the current instance instead of returning a new one.
    ''' </summary>
    Public Sub FillBypto_vta_fiscal(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM pto_vta_fiscal p WHERE p.pto_vta_id=?pto_vta_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?pto_vta_id", Id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' Only the first matching row is used. When nothing matches, every field keeps its
                ' previous value.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns the resulting pto_vta_id. When a transaction is passed in, committing it is left to
    ''' the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            ' A connection that was closed is opened here and left open after the call.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Without a caller transaction, this method starts, commits and rolls back its own
            ' transaction.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "INSERT INTO pto_vta_fiscal (pto_vta_id,marca,modelo,baudios,transporte,puerto) VALUES (?pto_vta_id,?marca,?modelo,?baudios,?transporte,?puerto)"
                    ' The id is sent as an unsigned 16-bit value, unlike the Integer property that
                    ' holds it.
                    Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    Param.Value = Me.pto_vta_id
                    Param = .Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                    ' An empty marca is stored as NULL rather than as an empty string, matching
                    ' the read-back default. The same rule turns zero modelo, baudios and puerto,
                    ' and an empty transporte, into NULL.
                    If Me.marca = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.marca
                    End If
                    Param = .Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                    If Me.modelo = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.modelo
                    End If
                    Param = .Parameters.Add("?baudios", MySqlDbType.UInt32, 10)
                    If Me.baudios = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.baudios
                    End If
                    Param = .Parameters.Add("?transporte", MySqlDbType.VarChar, 30)
                    If Me.transporte = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.transporte
                    End If
                    Param = .Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                    If Me.puerto = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.puerto
                    End If
                    .ExecuteNonQuery()
                    ' Commits only a transaction this method began, so a shared transaction stays
                    ' open for further statements.
                    If _tran Is Nothing Then tran.Commit()
                End With
            Catch ex As Exception
                ' After rolling back its own transaction, the method rethrows a plain Exception
                ' that carries only the message. Callers therefore cannot catch the original
                ' exception type.
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' When the insert produced a generated id, that id replaces pto_vta_id. Otherwise the
            ' id already set on the object is returned.
            If Comm.LastInsertedId > 0 Then Me.pto_vta_id = CInt(Comm.LastInsertedId)
            Return Me.pto_vta_id
        End Using
    End Function

    ''' <summary>
    ''' Overwrites the five data columns of the row matching pto_vta_id, with zeros and empty
    ''' strings written as NULL. It returns True whenever no exception occurs, even if no row
    ''' matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "UPDATE pto_vta_fiscal SET marca=?marca,modelo=?modelo,baudios=?baudios,transporte=?transporte,puerto=?puerto WHERE pto_vta_id=?pto_vta_id"
                    ' Parameters can be added in any order because MySQL binds them by name, which
                    ' is why the WHERE id comes first here.
                    Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    Param.Value = Me.pto_vta_id
                    Param = .Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                    If Me.marca = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.marca
                    End If
                    Param = .Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                    If Me.modelo = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.modelo
                    End If
                    Param = .Parameters.Add("?baudios", MySqlDbType.UInt32, 10)
                    If Me.baudios = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.baudios
                    End If
                    Param = .Parameters.Add("?transporte", MySqlDbType.VarChar, 30)
                    If Me.transporte = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.transporte
                    End If
                    Param = .Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                    If Me.puerto = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.puerto
                    End If
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts a new row, or, when the insert hits a duplicate key, updates the five data columns
    ''' of the existing row instead. The same named parameters feed both the VALUES list and the
    ''' UPDATE list.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "INSERT INTO pto_vta_fiscal (pto_vta_id,marca,modelo,baudios,transporte,puerto) VALUES (?pto_vta_id,?marca,?modelo,?baudios,?transporte,?puerto)" & vbCrLf & " ON DUPLICATE KEY UPDATE marca=?marca,modelo=?modelo,baudios=?baudios,transporte=?transporte,puerto=?puerto"
                    Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    Param.Value = Me.pto_vta_id
                    Param = .Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                    If Me.marca = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.marca
                    End If
                    Param = .Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                    If Me.modelo = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.modelo
                    End If
                    Param = .Parameters.Add("?baudios", MySqlDbType.UInt32, 10)
                    If Me.baudios = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.baudios
                    End If
                    Param = .Parameters.Add("?transporte", MySqlDbType.VarChar, 30)
                    If Me.transporte = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.transporte
                    End If
                    Param = .Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                    If Me.puerto = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.puerto
                    End If
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' pto_vta_id changes only when a positive generated id comes back.
            If Comm.LastInsertedId > 0 Then
                Me.pto_vta_id = CInt(Comm.LastInsertedId)
            End If
            ' Unlike Insert, this returns the raw LastInsertedId rather than pto_vta_id. When the
            ' statement produced no generated id, the caller receives that value, which is not the
            ' object's id.
            Return CInt(Comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the rows matching pto_vta_id and returns True even when none existed. The same
    ''' ownership rule applies: a caller's transaction is neither committed nor rolled back here.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                With Comm
                    .CommandText = "DELETE FROM pto_vta_fiscal WHERE pto_vta_id=?pto_vta_id"
                    ' Only pto_vta_id is needed, so the data fields of the object play no part in
                    ' the delete.
                    Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    Param.Value = Me.pto_vta_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                End With
            Catch ex As Exception
                ' A transaction started here is rolled back, and the error is rethrown as a plain
                ' Exception with the original message.
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
