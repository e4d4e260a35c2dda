' Maps rows of the MySQL table tarjeta_promocion_comercio, which pairs a tarjeta_comercio_id with
' a tarjeta_promocion_id, to objects and writes them back. The shared FillList methods run a
' SELECT built from CAMPOS, fill a DataTable and pass it through CargarLista and CargarFila, which
' turn each row into a new instance. Instance methods Insert, Update, InsertUpdate and Delete
' write the object's two ids with typed parameters. Each either runs in a transaction the caller
' passes in or opens, commits and rolls back its own. The two object properties load their related
' records lazily through the session connection the first time they are read.
Imports MySql.Data.MySqlClient
Public Class tarjeta_promocion_comercio
#Region "Atributos y Propiedades"
    Private _tarjeta_comercio_id As Int32
    Public Property tarjeta_comercio_id() As Integer
        Get
            Return _tarjeta_comercio_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_comercio_id = value
        End Set
    End Property
    Private _tarjeta_promocion_id As Int32
    Public Property tarjeta_promocion_id() As Integer
        Get
            Return _tarjeta_promocion_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_promocion_id = value
        End Set
    End Property
    ''' <summary>
    ''' Only copied by Clone; no method here reads or writes it. After the constructor it holds the
    ''' default Char value, Chr(0).
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _Tarjeta_promocion As tarjeta_promocion
    ''' <summary>
    ''' Built and filled on first read, then cached. Changing tarjeta_promocion_id afterwards does
    ''' not reload it until the field is set back to Nothing through the setter. An id of 0 or less
    ''' yields an unfilled new object instead of Nothing.
    ''' </summary>
    Public Property Tarjeta_promocion() As tarjeta_promocion
        Get
            If _Tarjeta_promocion Is Nothing Then
                _Tarjeta_promocion = New tarjeta_promocion
                If _tarjeta_promocion_id > 0 Then
                    _Tarjeta_promocion.FillBytarjeta_promocion(_tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_promocion
        End Get
        Set(ByVal value As tarjeta_promocion)
            _Tarjeta_promocion = value
        End Set
    End Property
    Private _Tarjeta_comercio As tarjeta_comercio
    ''' <summary>
    ''' Same lazy, cached load as Tarjeta_promocion, keyed on tarjeta_comercio_id. A cached object
    ''' does not follow later changes to the id.
    ''' </summary>
    Public Property Tarjeta_comercio() As tarjeta_comercio
        Get
            If _Tarjeta_comercio Is Nothing Then
                _Tarjeta_comercio = New tarjeta_comercio
                If _tarjeta_comercio_id > 0 Then
                    _Tarjeta_comercio.FillBytarjeta_comercio(_tarjeta_comercio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_comercio
        End Get
        Set(ByVal value As tarjeta_comercio)
            _Tarjeta_comercio = value
        End Set
    End Property

    ''' <summary>
    ''' Both column names carry the alias t, so every query that uses this list must alias the table
    ''' as t. CargarFila reads the columns by these same names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.tarjeta_comercio_id,t.tarjeta_promocion_id"
        End Get
    End Property

#End Region

#Region "Constructores"
    ''' <summary>
    ''' EstadoFila is not set here and keeps its default; the related objects stay Nothing until
    ''' their properties are first read.
    ''' </summary>
    Public Sub New()
        tarjeta_comercio_id = 0
        tarjeta_promocion_id = 0
    End Sub
#End Region

#Region "Metodos Generador"
    '''<summary>
    ''' Procedimiento que retorna un objeto de tipo tarjeta_promocion_comercioLista
    '''</summary>
    '''<param name="_Conexion">Cadena de la conexion Mysql</param>
    '''<returns>tarjeta_promocion_comercio</returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_comercio)
        ' The data adapter opens a closed connection for the fill and returns it to the state it
        ' found it in, so a closed connection may be passed.
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_comercio)

            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_comercio t"
                .Connection = _Conexion
            End With

            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            ' With no rows the list comes back empty, never Nothing.
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    '''<summary>
    ''' Procedimiento que retorna un objeto de tipo tarjeta_promocion_comercioLista
    '''</summary>
    '''<param name="_Conexion">Cadena de la conexion Mysql</param>
    '''<returns>tarjeta_promocion_comercio</returns>
    Public Shared Function FillListByTarjeta_promocion(ByVal tarjeta_promocion_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_comercio)
        ' Returns every pairing for one promotion, one instance per matching row, or an empty list
        ' when none match.
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_comercio)

            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_comercio t" & vbCrLf
                .CommandText &= "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
                .Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
                .Connection = _Conexion
            End With

            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    '''<summary>
    ''' Procedimiento que retorna un objeto de tipo tarjeta_promocion_comercioLista
    '''</summary>
    '''<param name="_Conexion">Cadena de la conexion Mysql</param>
    '''<returns>tarjeta_promocion_comercio</returns>
    Public Shared Function FillListByTarjeta_comercio(ByVal tarjeta_comercio_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_comercio)
        ' Same as FillListByTarjeta_promocion but filters on the comercio id, so one comercio may
        ' yield several instances with different promotion ids.
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_comercio)

            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_comercio t" & vbCrLf
                .CommandText &= "WHERE tarjeta_comercio_id = ?tarjeta_comercio_id"
                .Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)
                .Connection = _Conexion
            End With

            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The Rows.Count test only skips the loop; an empty table leaves Lista unchanged. Each row
    ''' gets its own new instance, so the list never shares objects between rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion_comercio))
        If Dt.Rows.Count > 0 Then
            Dim Obj As tarjeta_promocion_comercio
            For Each Fila As DataRow In Dt.Rows
                Obj = New tarjeta_promocion_comercio()
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column that holds DBNull becomes 0, matching the constructor's "not set" value. Other
    ''' values are converted implicitly from Object to Integer. A column missing from the row, for
    ''' example one dropped from CAMPOS, raises an error here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion_comercio)
        If Fila("tarjeta_comercio_id") IsNot DBNull.Value Then
            O.tarjeta_comercio_id = Fila("tarjeta_comercio_id")
        Else
            O.tarjeta_comercio_id = 0

        End If
        If Fila("tarjeta_promocion_id") IsNot DBNull.Value Then
            O.tarjeta_promocion_id = Fila("tarjeta_promocion_id")
        Else
            O.tarjeta_promocion_id = 0

        End If
    End Sub

    ''' <summary>
    ''' Loads this instance in place rather than returning a new one. Only tarjeta_comercio_id is
    ''' filtered. If that comercio has rows for promotions 7 and 9, only the first row the server
    ''' returns is copied, and with no ORDER BY that order is not fixed. When no row matches, the
    ''' current field values are left as they were.
    ''' </summary>
    Public Sub FillBytarjeta_promocion_comercio(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)

        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_comercio t WHERE tarjeta_comercio_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
            End With
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                ' Passing Me makes CargarFila overwrite both ids on this object. The cached
                ' related objects are not cleared.
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the three scalar fields. The clone's related-object properties start empty and
    ''' load again from the copied ids when first read.
    ''' </summary>
    Public Function Clone() As tarjeta_promocion_comercio
        Dim nuevotarjeta_promocion_comercio As New tarjeta_promocion_comercio
        With nuevotarjeta_promocion_comercio
            .tarjeta_comercio_id = tarjeta_comercio_id
            .tarjeta_promocion_id = tarjeta_promocion_id
            .EstadoFila = EstadoFila
        End With
        Return nuevotarjeta_promocion_comercio
    End Function

#End Region

#Region "Metodos Transact-SQL"
    '''<summary>
    ''' Procedimiento que inserta un nuevo registro tarjeta_promocion_comercio en la Base de Datos de MYSql segun los valores de la instancia de la clase tarjeta_promocion_comercio
    '''</summary>
    '''<param name="_Conexion">Cadena de la conexion Mysql</param>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer


        ' This initial parameter object is replaced when the first parameter is added; only the
        ' ones added to the command are sent.
        Dim Param As New MySqlParameter
        Dim MyTran As MySqlTransaction


        Using Cmd As New MySqlCommand
            ' An open connection is reused as is. A closed one is opened here and is not closed
            ' again by this method.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Transaction ownership: with no _tran this method owns MyTran and commits or rolls it
            ' back itself. With a caller's transaction it only enlists the command, and the caller
            ' must commit or roll back.
            If _tran Is Nothing Then
                MyTran = _Conexion.BeginTransaction()
            Else
                MyTran = _tran
            End If
            Cmd.Transaction = MyTran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    .CommandText = "INSERT INTO tarjeta_promocion_comercio (tarjeta_comercio_id,tarjeta_promocion_id) VALUES (?tarjeta_comercio_id,?tarjeta_promocion_id)"

                    ' Both ids go as unsigned 24-bit values with size 5.
                    Param = .Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_comercio_id
                    Param = .Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_promocion_id
                    .ExecuteNonQuery()

                    If _tran Is Nothing Then
                        MyTran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTran.Rollback()
                End If
                ' The rethrown exception is a plain Exception carrying only the original message,
                ' so callers cannot catch by the provider's exception type.
                Throw New Exception(ex.Message)
            End Try

            ' Runs after the commit. When the table generates no id, LastInsertedId is 0 and
            ' tarjeta_comercio_id keeps its value. The Long value is narrowed to Integer on both
            ' assignment and return.
            If Cmd.LastInsertedId > 0 Then tarjeta_comercio_id = Cmd.LastInsertedId

            ' The Long from LastInsertedId is converted to Integer for the return; the value is 0
            ' when no id was generated.
            Return Cmd.LastInsertedId
        End Using

    End Function

    '''<summary>
    ''' Procedimiento que actualiza un registro de la tabla tarjeta_promocion_comercio segun los valores de la instancia de la clase tarjeta_promocion_comercio
    '''</summary>
    '''<param name="_Conexion">Cadena de la conexion Mysql</param>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim Param As New MySqlParameter
        Dim MyTran As MySqlTransaction

        ' Follows the same open-connection and transaction-ownership steps as Insert, so a caller
        ' can group it with other writes under one MySqlTransaction.
        Using Cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                MyTran = _Conexion.BeginTransaction()
            Else
                MyTran = _tran
            End If

            Cmd.Transaction = MyTran
            Cmd.Connection = _Conexion

            Try
                With Cmd
                    .CommandText = "UPDATE tarjeta_promocion_comercio SET tarjeta_comercio_id=?tarjeta_comercio_id WHERE tarjeta_comercio_id=?tarjeta_comercio_id"

                    Param = .Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_comercio_id
                    ' The statement text contains only ?tarjeta_comercio_id, so this value never
                    ' appears in it.
                    Param = .Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_promocion_id
                    .ExecuteNonQuery()

                    If _tran Is Nothing Then
                        MyTran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurs, whether or not any row matched.
            ' Failures surface as an exception, never as False.
            Return True
        End Using
    End Function

    '''<summary>
    ''' Procedimiento que inserta un nuevo registro o actualiza si existe uno en la tabla tarjeta_promocion_comercio segun los valores de la instancia de la clase tarjeta_promocion_comercio
    '''</summary>
    '''<param name="_Conexion">Cadena de la conexion Mysql</param>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim Param As New MySqlParameter
        Dim MyTran As MySqlTransaction

        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                MyTran = _Conexion.BeginTransaction()
            Else
                MyTran = _tran
            End If

            Cmd.Transaction = MyTran
            Cmd.Connection = _Conexion

            Try
                With Cmd
                    ' When a row with the same key already exists, MySQL replaces only its
                    ' tarjeta_promocion_id with the new value instead of raising a duplicate-key
                    ' error.
                    .CommandText = "INSERT INTO tarjeta_promocion_comercio (tarjeta_comercio_id,tarjeta_promocion_id) " & _
                                   "VALUES (?tarjeta_comercio_id,?tarjeta_promocion_id)" & vbCrLf & _
                                   " ON DUPLICATE KEY UPDATE tarjeta_promocion_id=?tarjeta_promocion_id"

                    Param = .Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_comercio_id
                    Param = .Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_promocion_id
                    .ExecuteNonQuery()

                    ' Commit happens only when this method opened the transaction; under a
                    ' caller's transaction the row stays uncommitted until the caller commits.
                    If _tran Is Nothing Then
                        MyTran.Commit()
                    End If
                End With

            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Same rule as Insert: a positive generated id replaces tarjeta_comercio_id, and 0
            ' leaves it unchanged.
            If Cmd.LastInsertedId > 0 Then
                tarjeta_comercio_id = Cmd.LastInsertedId
            End If
            Return Cmd.LastInsertedId
        End Using
    End Function

    '''<summary>
    ''' Procedimiento que elimina un registo de la tabla tarjeta_promocion_comercio
    '''</summary>
    '''<param name="_Conexion">Cadena de la conexion Mysql</param>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim Param As New MySqlParameter
        Dim MyTran As MySqlTransaction

        Using Cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                MyTran = _Conexion.BeginTransaction()
            Else
                MyTran = _tran
            End If

            Cmd.Transaction = MyTran
            Cmd.Connection = _Conexion

            Try
                With Cmd
                    ' Both ids must match, so only the one pairing is removed and other promotions
                    ' of the same comercio stay.
                    .CommandText = "DELETE FROM tarjeta_promocion_comercio WHERE tarjeta_comercio_id=?tarjeta_comercio_id AND tarjeta_promocion_id=?tarjeta_promocion_id"

                    Param = .Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_comercio_id
                    Param = .Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                    Param.Value = tarjeta_promocion_id
                    .ExecuteNonQuery()

                    If _tran Is Nothing Then
                        MyTran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Like Update, this returns True even when no row matched, for example after the
            ' pairing was already deleted.
            Return True
        End Using
    End Function
#End Region

End Class
