' Maps rows of the personal_categoria table (id, nombre, basico) to objects and writes them back
' with MySQL commands. Reads return a raw DataTable, append new objects to a list, or load one row
' by id into the current instance. Insert and Update open a closed connection and run in the
' caller's transaction or in one they start and finish themselves. Personales lazily loads the
' staff of this category through personal, using the session connection and the current id.
Imports MySql.Data.MySqlClient
Imports modFunciones


Public Class personal_categoria
    Private _id As Integer
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _nombre As String
    Public Property nombre As String
        Get
            ' Trims on every read, so padding in stored names never reaches callers; a Nothing
            ' value would make Trim throw, which is why the constructor starts it as an empty
            ' string.
            Return _nombre.Trim
        End Get
        Set(ByVal value As String)
            _nombre = value
        End Set
    End Property
    Private _basico As Decimal
    Public Property basico As Decimal
        Get
            Return _basico
        End Get
        Set(ByVal value As Decimal)
            _basico = value
        End Set
    End Property
    Private m_EstadoFila As Char

    Public Property EstadoFila As Char
        Get
            Return m_EstadoFila
        End Get
        Set(value As Char)
            m_EstadoFila = value
        End Set
    End Property

    Private _Personales As List(Of personal)
    Public Property Personales As List(Of personal)
        Get
            ' Loaded once, with the id as it is at first access; later changes to id do not reload
            ' the cached list unless it is set back to Nothing.
            If _Personales Is Nothing Then
                _Personales = personal.FillListByPersonal_categoria(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Personales
        End Get
        Set(ByVal value As List(Of personal))
            _Personales = value
        End Set
    End Property
    '''Constructor de la clase sin argumentos.
    Sub New()
        ' These defaults remain when FillList or FillBypersonal_categoria reads a DBNull column.
        Me.id = 0
        Me.nombre = ""
        Me.basico = 0.0
    End Sub
    '''Obtiene la consulta SQL que carga la tabla T_personal_categoria
    Function Leer(ByRef _Conexion As MySqlConnection) As DataTable
        Using _Comando As New MySqlCommand()
            _Comando.CommandText = "SELECT id,nombre,basico FROM personal_categoria"
            _Comando.Connection = _Conexion
            Dim _da As New MySqlDataAdapter(_Comando)
            Dim dt As New DataTable
            ' Fill opens a closed connection itself and closes it again afterwards.
            _da.Fill(dt)
            Return dt
        End Using
    End Function
    '''Carga una List(Of T_personal_categoria) 
    Shared Sub FillList(ByVal lista As List(Of personal_categoria),
            ByRef _Conexion As MySqlConnection)

        Using _Comando As New MySqlCommand()
            _Comando.CommandText = "SELECT id,nombre,basico FROM personal_categoria"
            _Comando.Connection = _Conexion
            Dim _da As New MySqlDataAdapter(_Comando)
            Dim dt As New DataTable
            _da.Fill(dt)
            ' Rows are appended to the list passed in; existing entries are kept, and an empty
            ' table leaves the list unchanged.
            For Each _Reg As DataRow In dt.Rows
                Dim _item As New personal_categoria
                If _Reg("id") IsNot DBNull.Value Then _item.id = _Reg("id")
                If _Reg("nombre") IsNot DBNull.Value Then _item.nombre = _Reg("nombre")
                If _Reg("basico") IsNot DBNull.Value Then _item.basico = _Reg("basico")

                lista.Add(_item)
            Next
        End Using

    End Sub

    Public Sub FillBypersonal_categoria(ByVal ID As Integer, ByRef _Conexion As MySqlConnection)

        Using _Comando As New MySqlCommand()
            _Comando.CommandText = "SELECT id,nombre,basico FROM personal_categoria WHERE id=?id LIMIT 1"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", ID)
            Dim _da As New MySqlDataAdapter(_Comando)
            Dim dt As New DataTable
            _da.Fill(dt)
            ' When no row has this id the table is empty and Rows(0) throws, leaving the instance
            ' untouched.
            Dim _Reg As DataRow = dt.Rows(0)
            If _Reg("id") IsNot DBNull.Value Then Me.id = _Reg("id")
            If _Reg("nombre") IsNot DBNull.Value Then Me.nombre = _Reg("nombre")
            If _Reg("basico") IsNot DBNull.Value Then Me.basico = _Reg("basico")


        End Using
    End Sub


    'Crea nueva entrada en tabla personal_categoria
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer


        Dim _Comando As New MySqlCommand()
        Dim _param As New MySqlParameter

        If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

        Dim _mytran As MySqlTransaction
        ' A transaction is started only when the caller passed none; then this method alone
        ' commits or rolls back, otherwise the caller's transaction decides the outcome.
        If _tran Is Nothing Then
            _mytran = _Conexion.BeginTransaction()
        Else
            _mytran = _tran
        End If

        _Comando.Transaction = _mytran
        _Comando.Connection = _Conexion
        Try
            _Comando.CommandText = "INSERT INTO personal_categoria (nombre,basico) VALUES (?nombre,?basico)"

            _Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 60).Value = Me.nombre
            _Comando.Parameters.Add("?basico", MySqlDbType.Decimal, 7).Value = Me.basico

            _Comando.ExecuteNonQuery()
            If _tran Is Nothing Then _mytran.Commit()

        Catch ex As Exception
            If _tran Is Nothing Then _mytran.Rollback()
            Throw New Exception(ex.Message)
        End Try
        ' The new key is returned but not stored in id, so a later Update on this instance needs
        ' it assigned first.
        Return _Comando.LastInsertedId
    End Function

    ''Actualiza un registro en tabla personal_categoria
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean


        Dim _resultado As Boolean = False
        Dim _Comando As New MySqlCommand()
        Dim _param As New MySqlParameter

        If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

        Dim _mytran As MySqlTransaction
        If _tran Is Nothing Then
            _mytran = _Conexion.BeginTransaction()
        Else
            _mytran = _tran
        End If

        _Comando.Transaction = _mytran
        _Comando.Connection = _Conexion

        Try
            _Comando.CommandText = "UPDATE personal_categoria SET " & _
            " nombre = ?nombre," & _
            " basico = ?basico " & _
            " WHERE " & _
            " id = ?id "

            ' id only selects the row; an id matching no row changes nothing and still returns
            ' True.
            _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
            _Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 60).Value = Me.nombre
            _Comando.Parameters.Add("?basico", MySqlDbType.Decimal, 7).Value = Me.basico

            _Comando.ExecuteNonQuery()
            If _tran Is Nothing Then _mytran.Commit()
            ' Any failure is rethrown after the rollback, so callers see either True or an
            ' exception.
            _resultado = True
        Catch ex As Exception
            If _tran Is Nothing Then _mytran.Rollback()
            Throw New Exception(ex.Message)
        End Try
        Return _resultado
    End Function

End Class
