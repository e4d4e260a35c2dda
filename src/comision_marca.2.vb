' Represents one link between a commission and a marca, keyed by the pair comision_id and
' marca_id, and reads or writes it in the comision_marca table with hand-written SQL. Reads fill a
' DataTable and convert the rows with the private CargarLista and CargarFila. Each write method
' follows the same steps: open the connection if it is closed, start its own transaction unless
' one is passed, run one statement, and commit or roll back only a transaction it started itself.
' The related marca and comision objects are resolved lazily from the cached lists in
' ClsEnumerados, never from the database.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class comision_marca
    Public Property comision_id As Integer
    Public Property marca_id As Integer
	Public Property EstadoFila As Char

    ''' <summary>
    ''' Zero in both keys means no link; the lazy lookups below skip the search for any id that
    ''' isn't above zero.
    ''' </summary>
    Public Sub New()
        comision_id = 0
        marca_id = 0
    End Sub
    Private _Marca As marca
    ''' <summary>
    ''' Searched once in lstMarca on first read and then cached. If marca_id is zero or isn't in the
    ''' list, an empty marca is kept, and later changes to marca_id don't refresh it.
    ''' </summary>
    Public Property Marca As marca
        Get
            If _Marca Is Nothing Then
                _Marca = New marca
                If marca_id > 0 Then
                    Dim findedMarca = ClsEnumerados.Instancia.lstMarca.Find(Function(x) x.id = marca_id)
                    If findedMarca IsNot Nothing Then _Marca = findedMarca
                End If
            End If
            Return _Marca
        End Get
        Set(value As marca)
            _Marca = value
        End Set
    End Property

    Private _Comision As comision
    ''' <summary>
    ''' Same lazy pattern as Marca, searching lstComision by comision_id.
    ''' </summary>
    Public Property Comision As comision
        Get
            If _Comision Is Nothing Then
                _Comision = New comision
                If comision_id > 0 Then
                    Dim findedComision = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = comision_id)
                    If findedComision IsNot Nothing Then _Comision = findedComision
                End If
            End If
            Return _Comision
        End Get
        Set(value As comision)
            _Comision = value
        End Set
    End Property

    ''' <summary>
    ''' Columns are qualified with c, the alias every SELECT in this class gives the table, while
    ''' CargarFila reads them back by their bare names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.comision_id,c.marca_id"
        End Get
    End Property
    ''' <summary>
    ''' Copies only the two keys and EstadoFila. The cached Marca and Comision aren't carried over,
    ''' so the copy looks them up again on first read.
    ''' </summary>
    Public Function Clone() As comision_marca
        Dim duplicado As New comision_marca
        With duplicado
            .comision_id = comision_id
            .marca_id = marca_id
            .EstadoFila = EstadoFila
        End With
        Return duplicado
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_marca)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_marca)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM comision_marca c"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one object per row to the given list without clearing it; an empty table leaves the
    ''' list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_marca))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New comision_marca
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column becomes 0, which the lazy Marca and Comision properties treat as having no
    ''' link.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_marca)
        If Not Fila("comision_id") Is DBNull.Value Then O.comision_id = Fila("comision_id") Else O.comision_id = 0
        If Not Fila("marca_id") Is DBNull.Value Then O.marca_id = Fila("marca_id") Else O.marca_id = 0
    End Sub
    ''' <summary>
    ''' The query uses the object's current comision_id and marca_id, so both must be set before the
    ''' call; the Id argument plays no part in it. If the pair isn't found, the object is left
    ''' unchanged.
    ''' </summary>
    Public Sub FillBycomision_marca(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM comision_marca c WHERE comision_id=?comision_id AND marca_id=?marca_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Parameters.AddWithValue("?marca_id", marca_id)

                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    Public Shared Function FillListByMarca(ByVal marca_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_marca)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_marca)
            With comm
                ' The literal's line break keeps the appended WHERE apart from the alias c.
                .CommandText = "SELECT " & CAMPOS & " FROM comision_marca c
"
                .CommandText &= "WHERE marca_id=?marca_id"
                .Parameters.AddWithValue("?marca_id", marca_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    Public Shared Function FillListByComision(ByVal comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_marca)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_marca)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM comision_marca c
"
                .CommandText &= "WHERE  comision_id=?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim sql_param As New MySqlParameter

        Dim cmd_tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' A closed connection is opened here and left open afterwards. With no transaction
            ' passed, one is started and finished inside this call; with one passed, committing or
            ' rolling back is up to the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then cmd_tran = _Conexion.BeginTransaction Else cmd_tran = _tran

            cmd.Transaction = cmd_tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO comision_marca (comision_id,marca_id) VALUES "
                cmd.CommandText &= "(?comision_id,?marca_id)"

                sql_param = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                sql_param.Value = Me.comision_id
                sql_param = cmd.Parameters.Add("?marca_id", MySqlDbType.UInt32, 10)
                sql_param.Value = Me.marca_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then cmd_tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then cmd_tran.Rollback()
                ' The error is rethrown as a plain Exception carrying only the original message,
                ' so the original exception type and stack trace are not passed on.
                Throw New Exception(ex.Message)
            End Try
            Return cmd.LastInsertedId
        End Using
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim sql_param As New MySqlParameter

        Dim cmd_tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then cmd_tran = _Conexion.BeginTransaction Else cmd_tran = _tran

            cmd.Transaction = cmd_tran
            cmd.Connection = _Conexion
            Try
                ' The same two parameters feed both SET and WHERE, so the statement matches the
                ' row whose key equals the object's current pair and writes those same values
                ' back.
                cmd.CommandText = "UPDATE comision_marca SET comision_id=?comision_id, marca_id=?marca_id WHERE comision_id=?comision_id AND marca_id=?marca_id"

                sql_param = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                sql_param.Value = comision_id
                sql_param = cmd.Parameters.Add("?marca_id", MySqlDbType.UInt32, 10)
                sql_param.Value = marca_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then cmd_tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then cmd_tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurs, whatever number of rows was affected.
            Return True
        End Using
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim sql_param As New MySqlParameter

        Dim cmd_tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then cmd_tran = _Conexion.BeginTransaction Else cmd_tran = _tran

            cmd.Transaction = cmd_tran
            cmd.Connection = _Conexion
            Try
                ' When the insert collides with an existing key, ON DUPLICATE KEY UPDATE rewrites
                ' marca_id with the inserted value instead of raising a duplicate-key error, so
                ' the call succeeds for both new and existing links.
                cmd.CommandText = "INSERT INTO comision_marca (comision_id,marca_id) VALUES "
                cmd.CommandText &= "(?comision_id,?marca_id)
 ON DUPLICATE KEY UPDATE marca_id=VALUES(marca_id)"
                sql_param = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                sql_param.Value = comision_id
                sql_param = cmd.Parameters.Add("?marca_id", MySqlDbType.UInt32, 10)
                sql_param.Value = marca_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then cmd_tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then cmd_tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' When the server reports a positive LastInsertedId, that value is copied into
            ' comision_id; otherwise comision_id keeps its value.
            If cmd.LastInsertedId > 0 Then comision_id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim sql_param As New MySqlParameter

        Dim cmd_tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then cmd_tran = _Conexion.BeginTransaction Else cmd_tran = _tran

            cmd.Transaction = cmd_tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM comision_marca WHERE comision_id=?comision_id AND marca_id=?marca_id"

                sql_param = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                sql_param.Value = comision_id
                sql_param = cmd.Parameters.Add("?marca_id", MySqlDbType.UInt32, 10)
                sql_param.Value = marca_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then cmd_tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then cmd_tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' As in Update, True only means no exception occurred; a pair that matches no row
            ' still returns True.
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Reads through the lazy Marca, so an unknown marca_id gives the description of an empty
    ''' marca.
    ''' </summary>
    Public ReadOnly Property v_MarcaNombre As String
        Get
            Return Marca.descripcion
        End Get
    End Property
End Class
