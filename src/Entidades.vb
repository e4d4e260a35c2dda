' Maps two MySQL tables to in-memory objects and back: sucursal_grupo rows keyed by one id, and
' usuario_pto_vta rows keyed by the pair pto_vta_id plus usuario_id. Reads go through a shared
' pipeline: a SELECT built from CAMPOS fills a DataTable, CargarLista walks its rows, and
' CargarFila copies each column into an object, turning DBNull into 0, "" or False. Each write
' method runs one parameterised statement inside either the caller's transaction or one it opens
' and commits itself. Navigation properties load lazily on first read and cache the result in a
' private field until it is replaced.
Imports System.Data.Common
Imports MySql.Data.MySqlClient
''' <summary>
''' One group row. Its Sucursal and lstSucursal properties resolve related sucursal objects from the
''' in-memory list ClsEnumerados.Instancia.lst_Sucursal rather than from the database.
''' </summary>
Public Class sucursal_grupo
    Private _id As Int32
    Private _sucursal_id As Int32
    Private _nombre As String
    ''' <summary>
    ''' Copied by Clone, but no query in this class reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property
    Public Property sucursal_id() As Int32
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Int32)
            _sucursal_id = value
        End Set
    End Property
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal value As String)
            _nombre = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Sucursal As sucursal
    ''' <summary>
    ''' Resolved once and cached. Later changes to sucursal_id do not refresh it unless the field is
    ''' reset by assigning Nothing.
    ''' </summary>
    Public Property Sucursal() As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                ' List.Find returns Nothing when no element matches, so an unknown sucursal_id
                ' leaves Nothing here. The next read then repeats the lookup. With sucursal_id 0,
                ' the blank sucursal created above is kept instead.
                If (_sucursal_id > 0) Then _Sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Private _lstSucursal As List(Of sucursal)
    ''' <summary>
    ''' Collects every sucursal whose sucursal_grupo_id equals this group's id. For a group with id
    ''' 0 or less, it stays an empty list.
    ''' </summary>
    Public Property lstSucursal() As List(Of sucursal)
        Get
            If _lstSucursal Is Nothing Then
                _lstSucursal = New List(Of sucursal)
                If Me.id > 0 Then
                    ' FindAll builds a new list, so adding to or removing from the cached result
                    ' does not change ClsEnumerados.Instancia.lst_Sucursal.
                    Dim lst = ClsEnumerados.Instancia.lst_Sucursal.FindAll(Function(x) x.sucursal_grupo_id = id)
                    If lst IsNot Nothing Then _lstSucursal = lst
                End If
            End If
            Return _lstSucursal
        End Get
        Set(value As List(Of sucursal))
            _lstSucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Columns carry the alias s, so every SELECT that uses this string must alias the table as s.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.sucursal_id,s.nombre"
        End Get
    End Property

    Public Sub New()
        Me.id = Me.id
        Me.sucursal_id = 0
        Me.nombre = ""
    End Sub

    Public Function Clone() As sucursal_grupo
        Dim o As New sucursal_grupo
        With o
            .id = id
            .sucursal_id = sucursal_id
            .nombre = nombre
            .EstadoFila = EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Reads every row of the table with no filter and no ordering. An empty table yields an empty
    ''' list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sucursal_grupo)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of sucursal_grupo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sucursal_grupo s"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                ' DbDataAdapter.Fill opens a closed connection for the duration of the query and
                ' closes it again. A connection that is already open is left open.
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Shared by all list readers. Rows are appended to the caller's list in the order the
    ''' DataTable holds them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sucursal_grupo))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New sucursal_grupo
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Column names must match those in CAMPOS. Each column value is converted implicitly to the
    ''' property type.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sucursal_grupo)
        If (Fila("id") IsNot DBNull.Value) Then O.id = Fila("id") Else O.id = 0
        If (Fila("sucursal_id") IsNot DBNull.Value) Then O.sucursal_id = Fila("sucursal_id") Else O.sucursal_id = 0
        If (Fila("nombre") IsNot DBNull.Value) Then O.nombre = Fila("nombre") Else O.nombre = ""
    End Sub

    ''' <summary>
    ''' Loads the row whose id equals the argument into this instance.
    ''' </summary>
    Public Sub FillBysucursal_grupo(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sucursal_grupo s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' When no row matches, the instance keeps its previous values, so callers cannot
                ' tell a miss from a hit by the return value.
                If (Dt.Rows.Count > 0) Then
                    CargarFila(Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts sucursal_id and nombre, letting the server choose the id. Afterwards it stores that
    ''' new id on the object and returns it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            ' The connection is opened only if it is closed, and none of the write methods close
            ' it afterwards.
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            ' When the caller passes no transaction, this method owns a new one and must commit or
            ' roll it back. A passed-in transaction is left for the caller to finish.
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO sucursal_grupo (sucursal_id,nombre) VALUES (?sucursal_id,?nombre)"
                    _Param = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    _Param.Value = Me.sucursal_id
                    _Param = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                    _Param.Value = Me.nombre

                    .ExecuteNonQuery()

                    ' Commit happens only for a transaction this method opened. Within a caller's
                    ' transaction, the insert stays uncommitted until the caller commits.
                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    ' Callers receive a plain Exception that carries only the original message.
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the commit. LastInsertedId is the value the driver reported for this
                ' command's INSERT.
                Me.id = .LastInsertedId
                Return .LastInsertedId
            End With
        Finally
            ' Runs on success and on failure, so the command is released even when the exception
            ' above propagates.
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites sucursal_id and nombre for the row matching the object's id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    ' Returns True whenever no exception is raised, even if no row has that id and
                    ' nothing changes.
                    .CommandText = "UPDATE sucursal_grupo SET sucursal_id=?sucursal_id,nombre=?nombre WHERE id=?id"
                    _Param = .Parameters.Add("?id", MySqlDbType.UInt16, 3)
                    _Param.Value = Me.id
                    _Param = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    _Param.Value = Me.sucursal_id
                    _Param = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                    _Param.Value = Me.nombre

                    .ExecuteNonQuery()

                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        Finally
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Upsert that sends the object's own id. When no row has that id, a new row is created. When
    ''' one does, only sucursal_id and nombre are overwritten.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    ' ON DUPLICATE KEY UPDATE fires on a clash with any primary or unique key of
                    ' the table, not only id.
                    .CommandText = "INSERT INTO sucursal_grupo (id,sucursal_id,nombre) VALUES (?id,?sucursal_id,?nombre)" & vbCrLf &
                     " ON DUPLICATE KEY UPDATE sucursal_id=?sucursal_id,nombre=?nombre"
                    _Param = .Parameters.Add("?id", MySqlDbType.UInt16, 3)
                    _Param.Value = Me.id
                    _Param = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    _Param.Value = Me.sucursal_id
                    _Param = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                    _Param.Value = Me.nombre

                    .ExecuteNonQuery()

                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The id is replaced only when the driver reports a positive inserted id.
                ' Otherwise the object keeps the id it already had, and that id is returned.
                If (.LastInsertedId > 0) Then Me.id = .LastInsertedId
                Return Me.id
            End With
        Finally
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row with the object's id. The object itself is not cleared.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM sucursal_grupo WHERE id=?id"
                    _Param = .Parameters.Add("?id", MySqlDbType.UInt16, 3)
                    _Param.Value = Me.id

                    .ExecuteNonQuery()

                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' True means the statement ran without error. It does not confirm that a row was
                ' deleted.
                Return True
            End With
        Finally
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function
End Class

''' <summary>
''' Link between a user and a point of sale, identified by the pair pto_vta_id and usuario_id. Both
''' Update and Delete match on both columns together.
''' </summary>
Public Class usuario_pto_vta
    Private _pto_vta_id As Int32
    Private _usuario_id As Int32
    ''' <summary>
    ''' The only column that Update and the upsert change. The two key columns are never rewritten.
    ''' </summary>
    Private _baja As Boolean
    Private _EstadoFila As Char

    Public Property pto_vta_id() As Int32
        Get
            Return _pto_vta_id
        End Get
        Set(ByVal value As Int32)
            _pto_vta_id = value
        End Set
    End Property
    Public Property usuario_id() As Int32
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Int32)
            _usuario_id = value
        End Set
    End Property
    Public Property baja() As Boolean
        Get
            Return _baja
        End Get
        Set(ByVal value As Boolean)
            _baja = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Usuario As usuario
    ''' <summary>
    ''' Lazily loads the usuario by usuario_id through the session connection from
    ''' ClsVariablesSesion.Instancia.getConn, then caches it.
    ''' </summary>
    Public Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                ' With usuario_id 0 or less, the property returns an empty usuario without
                ' touching the database.
                If (_usuario_id > 0) Then _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Pto_vta As pto_vta
    ''' <summary>
    ''' Same lazy pattern as Usuario: built on the first read, filled through the session connection
    ''' when pto_vta_id is positive, and cached afterwards.
    ''' </summary>
    Public Property Pto_vta() As pto_vta
        Get
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta
                If (_pto_vta_id > 0) Then _Pto_vta.FillBypto_vta(_pto_vta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pto_vta
        End Get
        Set(ByVal value As pto_vta)
            _Pto_vta = value
        End Set
    End Property

    ''' <summary>
    ''' Aliased u. The table must be aliased u in every query that uses this list.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "u.pto_vta_id,u.usuario_id,u.baja"
        End Get
    End Property

    Public Sub New()
        Me.pto_vta_id = 0
        Me.usuario_id = 0
        Me.baja = False
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields. The clone's Usuario and Pto_vta start empty and load again on
    ''' first read.
    ''' </summary>
    Public Function Clone() As usuario_pto_vta
        Dim o As New usuario_pto_vta
        With o
            .pto_vta_id = pto_vta_id
            .usuario_id = usuario_id
            .baja = baja
            .EstadoFila = EstadoFila
        End With
        Return o
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_pto_vta u"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every link for one user, whatever its baja flag.
    ''' </summary>
    Public Shared Function FillListByUsuario(ByVal usuario_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            With cmd
                ' The line break keeps the table alias u apart from the WHERE that is appended
                ' next. Without it, the text would run together as "uWHERE".
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_pto_vta u" & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Filters on the baja flag alone. Passing False returns the links whose baja is False.
    ''' </summary>
    Public Shared Function FillListByBaja(ByVal baja As Boolean, ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_pto_vta u" & vbCrLf
                .CommandText &= "WHERE baja = ?baja"
                .Parameters.AddWithValue("?baja", baja)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every link for one point of sale.
    ''' </summary>
    Public Shared Function FillListByPto_vta(ByVal pto_vta_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_pto_vta u" & vbCrLf
                .CommandText &= "WHERE pto_vta_id = ?pto_vta_id"
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty DataTable leaves Lista untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of usuario_pto_vta))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New usuario_pto_vta
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A DBNull baja becomes False, so null and False cannot be told apart once loaded.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As usuario_pto_vta)
        If (Fila("pto_vta_id") IsNot DBNull.Value) Then O.pto_vta_id = Fila("pto_vta_id") Else O.pto_vta_id = 0
        If (Fila("usuario_id") IsNot DBNull.Value) Then O.usuario_id = Fila("usuario_id") Else O.usuario_id = 0
        If (Fila("baja") IsNot DBNull.Value) Then O.baja = Fila("baja") Else O.baja = False
    End Sub

    ''' <summary>
    ''' The WHERE clause is bound to this instance's pto_vta_id and usuario_id, so both must be set
    ''' before the call. When no row matches, the instance is left unchanged.
    ''' </summary>
    Public Sub FillByusuario_pto_vta(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_pto_vta u WHERE pto_vta_id=?pto_vta_id AND usuario_id=?usuario_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pto_vta_id", pto_vta_id)
                .Parameters.AddWithValue("usuario_id", usuario_id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If (Dt.Rows.Count > 0) Then
                    CargarFila(Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes the full key pair plus baja. A pair that already exists makes ExecuteNonQuery throw,
    ''' which triggers the rollback path below.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    ' Both key columns are supplied by the object, so the server does not generate
                    ' either one.
                    .CommandText = "INSERT INTO usuario_pto_vta (pto_vta_id,usuario_id,baja) VALUES (?pto_vta_id,?usuario_id,?baja)"
                    _Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    _Param.Value = Me.pto_vta_id
                    _Param = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    _Param.Value = Me.usuario_id
                    _Param = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
                    _Param.Value = Me.baja

                    .ExecuteNonQuery()

                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Returns whatever inserted id the driver reports. Unlike sucursal_grupo.Insert,
                ' it does not store that value on the object.
                Return .LastInsertedId
            End With
        Finally
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes only baja for the row matching both keys. Returns True even when no row matches.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    ' Parameters are bound by name, so the order in which they are added need not
                    ' follow their order in the SQL.
                    .CommandText = "UPDATE usuario_pto_vta SET baja=?baja WHERE pto_vta_id=?pto_vta_id AND usuario_id=?usuario_id"
                    _Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    _Param.Value = Me.pto_vta_id
                    _Param = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    _Param.Value = Me.usuario_id
                    _Param = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
                    _Param.Value = Me.baja

                    .ExecuteNonQuery()

                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        Finally
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Upsert on the key pair. A new pair is inserted with its baja flag; an existing pair has only
    ''' baja overwritten.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    ' On a duplicate key, the VALUES part is ignored except for baja, which is
                    ' taken from the same ?baja parameter.
                    .CommandText = "INSERT INTO usuario_pto_vta (pto_vta_id,usuario_id,baja) VALUES (?pto_vta_id,?usuario_id,?baja)" & vbCrLf &
                     " ON DUPLICATE KEY UPDATE baja=?baja"
                    _Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    _Param.Value = Me.pto_vta_id
                    _Param = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    _Param.Value = Me.usuario_id
                    _Param = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
                    _Param.Value = Me.baja

                    .ExecuteNonQuery()

                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' A positive inserted id is written into pto_vta_id, and the method returns the
                ' reported id rather than the object's key.
                If (.LastInsertedId > 0) Then Me.pto_vta_id = .LastInsertedId
                Return .LastInsertedId
            End With
        Finally
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the one link matching both keys. Other links for the same user or point of sale
    ''' remain.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _cmd As New MySqlCommand
        Try
            If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()
            Dim _traAdd As MySqlTransaction
            If (_tran Is Nothing) Then
                _traAdd = _Conexion.BeginTransaction
            Else
                _traAdd = _tran
            End If
            With _cmd
                .Transaction = _traAdd
                .Connection = _Conexion
                Try
                    ' Both conditions are required. Dropping either one would delete every link
                    ' sharing the remaining key.
                    .CommandText = "DELETE FROM usuario_pto_vta WHERE pto_vta_id=?pto_vta_id AND usuario_id=?usuario_id"
                    _Param = .Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                    _Param.Value = Me.pto_vta_id
                    _Param = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    _Param.Value = Me.usuario_id

                    .ExecuteNonQuery()

                    If (_tran Is Nothing) Then _traAdd.Commit()
                Catch ex As Exception
                    If (_tran Is Nothing) Then _traAdd.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        Finally
            If (_cmd IsNot Nothing) Then _cmd.Dispose()
        End Try
    End Function
End Class
