' Maps rows of the tarjeta_promocion_comercio MySQL table, each pairing a tarjeta_comercio_id with
' a tarjeta_promocion_id, to objects and writes them back. The shared Fill functions build a
' SELECT from CAMPOS, fill a DataTable through a MySqlDataAdapter and turn each row into an
' instance through CargarLista and CargarFila. Insert, Update, InsertUpdate and Delete each send
' one parameterized statement, opening the connection if it is closed and either joining the
' caller's transaction or opening and ending their own. The two related objects load lazily
' through the session connection from ClsVariablesSesion.
Imports MySql.Data.MySqlClient
Public Class tarjeta_promocion_comercio

    Public Property tarjeta_comercio_id As Int32
    Public Property tarjeta_promocion_id As Int32
    ''' <summary>
    ''' No loader or writer here sets this; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Tarjeta_promocion As tarjeta_promocion
    ''' <summary>
    ''' Lazily created on first read: an empty tarjeta_promocion is cached, then filled from the
    ''' database only when tarjeta_promocion_id is above zero. The cached object is kept afterwards,
    ''' so changing tarjeta_promocion_id later does not reload it; only assigning through the setter
    ''' replaces it.
    ''' </summary>
    Public Property Tarjeta_promocion() As tarjeta_promocion
        Get
            If _Tarjeta_promocion Is Nothing Then
                _Tarjeta_promocion = New tarjeta_promocion()
                If _tarjeta_promocion_id > 0 Then
                    _Tarjeta_promocion.FillBytarjeta_promocion(_tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_promocion
        End Get
        Set(value As tarjeta_promocion)
            _Tarjeta_promocion = value
        End Set
    End Property

    Private _Tarjeta_comercio As tarjeta_comercio
    ''' <summary>
    ''' Same lazy pattern as Tarjeta_promocion, keyed by tarjeta_comercio_id; with an id of 0 an
    ''' empty, unfilled tarjeta_comercio is cached and returned on every later read.
    ''' </summary>
    Public Property Tarjeta_comercio() As tarjeta_comercio
        Get
            If _Tarjeta_comercio Is Nothing Then
                _Tarjeta_comercio = New tarjeta_comercio()
                If _tarjeta_comercio_id > 0 Then
                    _Tarjeta_comercio.FillBytarjeta_comercio(_tarjeta_comercio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_comercio
        End Get
        Set(value As tarjeta_comercio)
            _Tarjeta_comercio = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT here; each column carries the alias t, so each query must
    ''' name the table as t.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.tarjeta_comercio_id,t.tarjeta_promocion_id"
        End Get
    End Property

    ''' <summary>
    ''' Starting both ids at 0 makes the lazy properties skip loading until real ids are assigned.
    ''' </summary>
    Sub New()
        Me.tarjeta_comercio_id = 0
        Me.tarjeta_promocion_id = 0
    End Sub

#Region "Select"

    ''' <summary>
    ''' Returns every row of the table; an empty table gives an empty list, never Nothing. The
    ''' adapter opens a closed connection for the fill and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_comercio)
        Using Sql As New MySqlCommand()
            Dim Retorno As New List(Of tarjeta_promocion_comercio)
            Sql.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_comercio t"
            Sql.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(Sql)
            Dim dt As New DataTable
            adapter.Fill(dt)
            CargarLista(dt, Retorno)
            Return Retorno
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows linked to one promotion id; the vbCrLf keeps the FROM clause apart from the
    ''' appended WHERE.
    ''' </summary>
    Public Shared Function FillListByTarjeta_promocion(tarjeta_promocion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_comercio)
        Using Sql As New MySqlCommand()
            Dim Retorno As New List(Of tarjeta_promocion_comercio)
            Sql.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_comercio t" & vbCrLf
            With Sql
                .CommandText &= "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
                .Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
                .Connection = _Conexion
            End With
            Dim adapter As New MySqlDataAdapter(Sql)
            Dim dt As New DataTable
            adapter.Fill(dt)
            CargarLista(dt, Retorno)
            Return Retorno
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByTarjeta_promocion, filtered by commerce id instead.
    ''' </summary>
    Public Shared Function FillListByTarjeta_comercio(tarjeta_comercio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_comercio)
        Using Sql As New MySqlCommand()
            Dim Retorno As New List(Of tarjeta_promocion_comercio)
            Sql.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_comercio t" & vbCrLf
            With Sql
                .CommandText &= "WHERE tarjeta_comercio_id = ?tarjeta_comercio_id"
                .Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)
                .Connection = _Conexion
            End With
            Dim adapter As New MySqlDataAdapter(Sql)
            Dim dt As New DataTable
            adapter.Fill(dt)
            CargarLista(dt, Retorno)
            Return Retorno
        End Using
    End Function

    ''' <summary>
    ''' Appends one new instance per row to the caller's list, leaving any entries it already holds.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion_comercio))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim tarjeta_promocion_comercio = New tarjeta_promocion_comercio()
                CargarFila(Fila, tarjeta_promocion_comercio)
                Lista.Add(tarjeta_promocion_comercio)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL column becomes Nothing, which for an Int32 is 0, so a NULL id reads back as 0 and the
    ''' lazy properties will not load it.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion_comercio)
        If Fila("tarjeta_comercio_id") IsNot DBNull.Value Then
            O.tarjeta_comercio_id = Fila("tarjeta_comercio_id")
        Else
            O.tarjeta_comercio_id = Nothing
        End If
        If Fila("tarjeta_promocion_id") IsNot DBNull.Value Then
            O.tarjeta_promocion_id = Fila("tarjeta_promocion_id")
        Else
            O.tarjeta_promocion_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads this instance from the first row whose tarjeta_comercio_id equals Id; when none
    ''' matches, the current values stay unchanged. Only one row is read even if several promotions
    ''' share that commerce id.
    ''' </summary>
    Public Sub FillBytarjeta_promocion_comercio(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Sql As New MySqlCommand()
            With Sql
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_comercio t WHERE tarjeta_comercio_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
            End With
            Dim adapter = New MySqlDataAdapter(Sql)
            Dim dt As New DataTable
            adapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

#End Region


#Region "Insert-Update"

    Public Function Clone() As tarjeta_promocion_comercio
        Dim nuevaInstancia As New tarjeta_promocion_comercio()
        'CARGAR PROPIEDADES
        nuevaInstancia.tarjeta_comercio_id = tarjeta_comercio_id
        nuevaInstancia.tarjeta_promocion_id = tarjeta_promocion_id
        nuevaInstancia.EstadoFila = EstadoFila
        Return nuevaInstancia
    End Function

    ''' <summary>
    ''' Returns the server's last inserted id; when it is above zero it is also written into
    ''' tarjeta_comercio_id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _mypar As New MySqlParameter
        Using Sql As New MySqlCommand()
            ' An open connection is used as is; a closed one is opened here and left open
            ' afterwards.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim transaccion As MySqlTransaction
            ' Transaction ownership: when the caller passes one, this method neither commits nor
            ' rolls back, leaving both to the caller; otherwise it opens its own and ends it here.
            If _tran Is Nothing Then
                transaccion = _Conexion.BeginTransaction()
            Else
                transaccion = _tran
            End If

            With Sql
                .Transaction = transaccion
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO tarjeta_promocion_comercio (tarjeta_comercio_id,tarjeta_promocion_id) " & _
                         "VALUES (?tarjeta_comercio_id,?tarjeta_promocion_id)"
                    With .Parameters
                        ' Both values go out as unsigned 24-bit integers, so each id must fit
                        ' between 0 and 16777215.
                        .Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = tarjeta_comercio_id
                        .Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        transaccion.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        transaccion.Rollback()
                    End If
                    ' The original exception is replaced by a plain Exception holding only its
                    ' message, so callers see neither the provider exception type nor its stack
                    ' trace.
                    Throw New Exception(ex.Message)
                End Try
                If .LastInsertedId > 0 Then tarjeta_comercio_id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function


    ''' <summary>
    ''' Returns True whenever no exception is raised, whatever number of rows the statement changed.
    ''' Connection and transaction handling follow Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _mypar As New MySqlParameter
        Using Sql As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim transaccion As MySqlTransaction
            If _tran Is Nothing Then
                transaccion = _Conexion.BeginTransaction()
            Else
                transaccion = _tran
            End If

            With Sql
                .Transaction = transaccion
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE tarjeta_promocion_comercio SET tarjeta_comercio_id=?tarjeta_comercio_id WHERE tarjeta_comercio_id=?tarjeta_comercio_id"
                    With .Parameters
                        .Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = tarjeta_comercio_id
                        .Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        transaccion.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        transaccion.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Inserts the pair or, when the insert hits an existing unique or primary key, keeps that row
    ''' and sets its tarjeta_promocion_id to the new value. Transaction and error handling follow
    ''' Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _mypar As New MySqlParameter
        Using Sql As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim transaccion As MySqlTransaction
            If _tran Is Nothing Then
                transaccion = _Conexion.BeginTransaction()
            Else
                transaccion = _tran
            End If

            With Sql
                .Transaction = transaccion
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO tarjeta_promocion_comercio (tarjeta_comercio_id,tarjeta_promocion_id) " & _
                         "VALUES (?tarjeta_comercio_id,?tarjeta_promocion_id)" & vbCrLf & _
                         " ON DUPLICATE KEY UPDATE tarjeta_promocion_id=?tarjeta_promocion_id"
                    With .Parameters
                        .Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = tarjeta_comercio_id
                        .Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        transaccion.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        transaccion.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' Only an id above zero overwrites tarjeta_comercio_id; a reported 0 leaves the
                ' current value in place.
                If .LastInsertedId > 0 Then tarjeta_comercio_id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Removes only the row matching both ids, so the pair serves as the row's identity here.
    ''' Returns True when no exception is raised, even if no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _mypar As New MySqlParameter
        Using Sql As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim transaccion As MySqlTransaction
            If _tran Is Nothing Then
                transaccion = _Conexion.BeginTransaction()
            Else
                transaccion = _tran
            End If

            With Sql
                .Transaction = transaccion
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM tarjeta_promocion_comercio WHERE tarjeta_comercio_id=?tarjeta_comercio_id AND tarjeta_promocion_id=?tarjeta_promocion_id"
                    With .Parameters
                        .Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = tarjeta_comercio_id
                        .Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
                    End With
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        transaccion.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        transaccion.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

End Class
