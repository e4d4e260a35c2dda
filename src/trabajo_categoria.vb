' Maps rows of the MySQL trabajo_categoria table to objects and writes them back. The shared Fill
' methods build a SELECT from the CAMPOS column list, fill a DataTable and pass it to CargarLista,
' which runs CargarFila once per row; Insert, Update, InsertUpdate and Delete write the current
' field values back. Categories form a tree through trabajo_categoria_id: the parent and child
' properties resolve lazily against ClsEnumerados.Instancia.lstTrabajoCategoria, and lst_Trabajo
' loads related trabajo rows on first access. Writes turn "" and 0 into NULL and CargarFila turns
' NULL back into "" and 0, so a saved object reads back with the same values. Each write opens a
' closed connection and leaves it open.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class trabajo_categoria

    ''' <summary>
    ''' Utilizado en el form de edición (no persiste en la BD)
    ''' </summary>
    Private _nombre_tmp As String
    Private _id As Integer
    Private _nombre As String
    Private _descripcion As String
    Private _baja As Boolean
    ''' <summary>
    ''' Parent category id, where 0 means no parent; the writes store 0 as NULL, and CargarFila
    ''' reads NULL back as 0.
    ''' </summary>
    Private _trabajo_categoria_id As Integer
    ''' <summary>
    ''' Copied by Clone but never sent to the database by any write in this class.
    ''' </summary>
    Private _EstadoFila As Char

#Region "Property"
    Public Property nombreTmp() As String
        Get
            Return _nombre_tmp
        End Get
        Set(value As String)
            _nombre_tmp = value
        End Set
    End Property
#End Region

#Region "FillListByFilter"
    ''' <summary>
    ''' Returns the categories used by at least one trabajo row, optionally limited to a rubro and
    ''' its ancestors and to one baja state. Rubro Nothing together with dadosDeBaja Nothing lists
    ''' every category that has any trabajo.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection,
                                            Optional Rubro As rubro = Nothing,
                                            Optional dadosDeBaja As Boolean? = Nothing) As List(Of trabajo_categoria)
        Using cmd As New MySqlCommand
            Dim _Lista As New List(Of trabajo_categoria)

            With cmd
                Dim concatenados As String = ""
                If Rubro IsNot Nothing Then
                    Dim rubros As List(Of rubro) = Rubro.RubrosPadres
                    rubros.Add(Rubro)
                    ' Example: a rubro with id 7 whose RubrosPadres yields ids 3 and 1 gives
                    ' "3,1,7". Distinct drops any id that appears twice.
                    concatenados = String.Join(",", rubros.Select(Function(x) x.id).Distinct())
                End If

                ' The inner JOIN drops categories that no trabajo row references. WHERE 1=1 lets
                ' each optional filter below start with AND. The t. prefix keeps the columns
                ' unambiguous once trabajo is joined.
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_categoria t 
 JOIN trabajo tr ON tr.trabajo_categoria_id=t.id
 WHERE 1=1"

                ' A rubro with id 0 adds no rubro filter, so the query then spans every rubro even
                ' though concatenados was built.
                If Rubro IsNot Nothing AndAlso Rubro.id > 0 Then
                    .CommandText &= " AND tr.rubro_id IN (" & concatenados & ")"
                End If

                ' Three states: Nothing adds no filter, True keeps only rows where t.baja is set,
                ' and False keeps only rows where it is not.
                If dadosDeBaja IsNot Nothing Then
                    If dadosDeBaja Then
                        .CommandText &= " And t.baja "
                    Else
                        .CommandText &= " And NOT t.baja "
                    End If
                End If

                ' The join yields one row per trabajo. Grouping by t.id collapses these so each
                ' category appears once.
                .CommandText &= "
 GROUP BY t.id"

                .Connection = _Conexion
                Dim _Adap As New MySqlDataAdapter(cmd)
                Dim _Dt As New DataTable
                _Adap.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With

            Return _Lista
        End Using
    End Function

#End Region


#Region "Property"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

#End Region

#Region "Property"
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property

#End Region

#Region "Property"
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal Value As String)
            _descripcion = Value
        End Set
    End Property

#End Region

#Region "Property"
    Public Property baja() As Boolean
        Get
            Return _baja
        End Get
        Set(ByVal Value As Boolean)
            _baja = Value
        End Set
    End Property

#End Region

#Region "Property"
    Public Property trabajo_categoria_id() As Integer
        Get
            Return _trabajo_categoria_id
        End Get
        Set(ByVal Value As Integer)
            _trabajo_categoria_id = Value
        End Set
    End Property

#End Region

#Region "Property"
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

#End Region

#Region "Property Objetos Padres"
    Private _Trabajo_categoria As trabajo_categoria
    ''' <summary>
    ''' Lazily resolves the parent from the shared in-memory list instead of querying the database.
    ''' </summary>
    Public Property Trabajo_categoriaPadre() As trabajo_categoria
        Get
            ' The first result is cached. Changing trabajo_categoria_id afterwards does not
            ' refresh it unless the property is set to Nothing.
            If _Trabajo_categoria Is Nothing Then
                _Trabajo_categoria = New trabajo_categoria
                ' With no parent (id 0), or a parent id missing from the in-memory list, this
                ' returns an empty category rather than Nothing.
                If (_trabajo_categoria_id > 0) Then
                    ' If() returns the matching category when one is found, otherwise the empty
                    ' instance created above.
                    _Trabajo_categoria = If((From tc In ClsEnumerados.Instancia.lstTrabajoCategoria
                                          Where tc.id = trabajo_categoria_id).FirstOrDefault, _Trabajo_categoria)
                End If
            End If
            Return _Trabajo_categoria
        End Get
        Set(ByVal Value As trabajo_categoria)
            _Trabajo_categoria = Value
        End Set
    End Property
#End Region

#Region "List Child Property"
    Private _lst_Trabajo As List(Of trabajo)
    ''' <summary>
    ''' Loads the trabajo rows of this category on first read, using the current id and the session
    ''' connection.
    ''' </summary>
    Public Property   lst_Trabajo() As   List(Of trabajo)
        Get
            ' The list is cached after the first read, so it reflects the id at that moment.
            ' Assigning Nothing forces a reload on the next read.
            If _lst_Trabajo Is Nothing Then
                _lst_Trabajo = New   List(Of trabajo)
                _lst_Trabajo =   trabajo.FillListByTrabajoCategoria(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Trabajo
        End Get
        Set(ByVal Value As   List(Of trabajo))
            _lst_Trabajo = Value
        End Set
    End Property
#End Region

#Region "Lista Property"
    Private _lst_TrabajoCategoria As List(Of trabajo_categoria)
    ''' <summary>
    ''' Children are the entries of the shared list whose trabajo_categoria_id equals this id.
    ''' </summary>
    Public Property lst_TrabajoCategoriaHijos() As List(Of trabajo_categoria)
        Get
            ' Cached on first read. For an unsaved category with id 0, this matches every category
            ' that has no parent, because those also carry 0.
            If _lst_TrabajoCategoria Is Nothing Then
                _lst_TrabajoCategoria = (From tc In ClsEnumerados.Instancia.lstTrabajoCategoria
                                         Where tc.trabajo_categoria_id = Me.id).ToList
            End If
            Return _lst_TrabajoCategoria
        End Get
        Set(ByVal Value As List(Of trabajo_categoria))
            _lst_TrabajoCategoria = Value
        End Set
    End Property
#End Region

#Region "Campos"
    ''' <summary>
    ''' Column list shared by every SELECT here. Its names must match the ones CargarFila reads, and
    ''' each query must alias the table as t.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.nombre,t.descripcion,t.baja,t.trabajo_categoria_id"
        End Get
    End Property
#End Region

#Region "Contructores"
    ''' <summary>
    ''' Creates a blank category. Setting a Boolean or Integer to Nothing gives False and 0, so the
    ''' object has no parent and is not in baja state.
    ''' </summary>
    Public Sub New()
        _id = 0
        _nombre = ""
        _descripcion = ""
        _baja = Nothing
        _trabajo_categoria_id = Nothing
    End Sub
#End Region

#Region "FillList"
    ''' <summary>
    ''' Loads every row of the table with no baja or parent filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of trabajo_categoria)
        Using cmd As New MySqlCommand
            Dim _Lista As New List(Of trabajo_categoria)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_categoria t"

                .Connection = _Conexion
                Dim _Adap As New MySqlDataAdapter(cmd)
                Dim _Dt As New DataTable
                _Adap.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With

            Return _Lista
        End Using
    End Function

#End Region

#Region "FillListBytrabajo_categoria"
    ''' <summary>
    ''' Loads the direct children of the given parent id from the database. Passing 0 returns no
    ''' rows, because root categories store NULL, which never equals 0.
    ''' </summary>
    Public Shared Function FillListByTrabajo_categoria( ByVal trabajo_categoria_id As Integer,
                                                            ByRef _Conexion As MySqlConnection) As List(Of trabajo_categoria)
        Using cmd As New MySqlCommand
            Dim _Lista As New List(Of trabajo_categoria)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_categoria t
"

                .CommandText &= "WHERE trabajo_categoria_id = ?trabajo_categoria_id"
                .Parameters.AddWithValue("?trabajo_categoria_id", trabajo_categoria_id)

                .Connection = _Conexion
                Dim _Adap As New MySqlDataAdapter(cmd)
                Dim _Dt As New DataTable
                _Adap.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With

            Return _Lista
        End Using
    End Function

#End Region

#Region "CargarLista"
    ''' <summary>
    ''' Appends one object per row to the caller's list without clearing it first. An empty table
    ''' leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of trabajo_categoria))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim _Fila As New trabajo_categoria
                CargarFila(fila, _Fila)
                Lista.Add(_Fila)
            Next
        End If
    End Sub
#End Region

#Region "CargarFila"
    ''' <summary>
    ''' Copies one row into an existing object. NULL columns become 0, "" or False, which are the
    ''' same defaults the constructor sets.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As trabajo_categoria)
        With O
            If IsDBNull(Fila.Item("id")) = False Then
                .id = Fila.Item("id")
            Else
                .id = 0
            End If
            If IsDBNull(Fila.Item("nombre")) = False Then
                .nombre = Fila.Item("nombre")
            Else
                .nombre = ""
            End If
            If IsDBNull(Fila.Item("descripcion")) = False Then
                .descripcion = Fila.Item("descripcion")
            Else
                .descripcion = ""
            End If
            If IsDBNull(Fila.Item("baja")) = False Then
                .baja = Fila.Item("baja")
            Else
                .baja = Nothing
            End If
            If IsDBNull(Fila.Item("trabajo_categoria_id")) = False Then
                .trabajo_categoria_id = Fila.Item("trabajo_categoria_id")
            Else
                .trabajo_categoria_id = Nothing
            End If

        End With
    End Sub
#End Region

#Region "FillBytrabajo_categoria"
    ''' <summary>
    ''' Fills this instance in place from the row with the given id.
    ''' </summary>
    Public Sub FillBytrabajo_categoria(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_categoria t WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Adap As New MySqlDataAdapter(cmd)
                Dim _Dt As New DataTable
                _Adap.Fill(_Dt)
                ' When no row matches, the object keeps whatever values it already had.
                If _Dt.Rows.Count > 0 Then
                    Dim _Fila As DataRow = _Dt.Rows(0)
                    Call CargarFila(_Fila, Me)
                End If
            End With
        End Using
    End Sub
#End Region


#Region "Clone"

    ''' <summary>
    ''' Copies only the stored fields and EstadoFila. The cached parent, child lists and nombreTmp
    ''' are not copied, so the clone reloads them on its own first access.
    ''' </summary>
    Public Function Clone() As trabajo_categoria
        Dim _nuevo As New trabajo_categoria
        With _nuevo
            .id = id
            .nombre = nombre
            .descripcion = descripcion
            .baja = baja
            .trabajo_categoria_id = trabajo_categoria_id
            .EstadoFila = EstadoFila
        End With

        Return _nuevo
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Inserta el registro. Retorna 0 o el último Id, en caso de tabla autoincrementable.
    ''' En caso de error retorna un Excepcion
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Opens the connection if it is closed. Without a caller transaction, it starts one and
        ' commits it itself; with one, committing is left to the caller.
        Dim _Parametro As New MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            With Comm
                .Transaction = _tran2
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO trabajo_categoria (nombre,descripcion,baja,trabajo_categoria_id) VALUES (?nombre,?descripcion,?baja,?trabajo_categoria_id)"


                    _Parametro = .Parameters.Add("?nombre", MySqlDbType.VarChar, 50)
                    ' An empty name is sent as NULL, which CargarFila later reads back as "".
                    If _nombre = "" Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _nombre
                    End If

                    _Parametro = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If _descripcion = "" Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _descripcion
                    End If

                    _Parametro = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
                    _Parametro.Value = _baja

                    _Parametro = .Parameters.Add("?trabajo_categoria_id", MySqlDbType.Int32, 11)
                    ' A parent id of 0 is stored as NULL, marking a root category.
                    If _trabajo_categoria_id = 0 Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _trabajo_categoria_id
                    End If


                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        _tran2.Commit()
                    End If
                Catch ex As Exception
                    ' Only a transaction started here is rolled back. A caller's transaction is
                    ' left for the caller to end.
                    If _tran Is Nothing Then
                        _tran2.Rollback()
                    End If
                    ' The error is rethrown as a plain Exception that carries only the original
                    ' message.
                    Throw New Exception(ex.Message)
                End Try
                ' Stores the generated key on this object, so a following Update or Delete targets
                ' the new row.
                id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Actualiza el registro. Retorna True o False.
    ''' En caso de error retorna un Excepcion
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Same connection and transaction handling as Insert, matching the row by the current id.
        Dim _Parametro As New MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            With Comm
                .Transaction = _tran2
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE trabajo_categoria SET nombre=?nombre,descripcion=?descripcion,baja=?baja,trabajo_categoria_id=?trabajo_categoria_id WHERE id=?id"

                    ' The row is matched only by _id. If no row has that id, nothing changes and
                    ' the method still returns True.
                    _Parametro = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                    _Parametro.Value = _id

                    _Parametro = .Parameters.Add("?nombre", MySqlDbType.VarChar, 50)
                    If _nombre = "" Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _nombre
                    End If

                    _Parametro = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If _descripcion = "" Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _descripcion
                    End If

                    _Parametro = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
                    _Parametro.Value = _baja

                    _Parametro = .Parameters.Add("?trabajo_categoria_id", MySqlDbType.Int32, 11)
                    If _trabajo_categoria_id = 0 Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _trabajo_categoria_id
                    End If

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        _tran2.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        _tran2.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' Reaching this point means the statement ran, so the method returns True;
                ' failures leave by throwing instead.
                Return True
            End With
        End Using
    End Function
#End Region

#Region "InsertUpdate"
    ''' <summary>
    ''' Inserta o Actualiza el registro. Retorna 0 o el último Id, en caso de tabla autoincrementable.
    ''' En caso de error retorna un Excepcion
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Inserts the row, or updates it when the id already exists, with the same transaction
        ' handling as Insert.
        Dim _Parametro As New MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            With Comm
                .Transaction = _tran2
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO trabajo_categoria (id,nombre,descripcion,baja,trabajo_categoria_id) VALUES (?id,?nombre,?descripcion,?baja,?trabajo_categoria_id)
 ON DUPLICATE KEY UPDATE nombre=?nombre,descripcion=?descripcion,baja=?baja,trabajo_categoria_id=?trabajo_categoria_id"

                    _Parametro = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                    ' An id of 0 is sent as NULL so the database generates a new key. A nonzero id
                    ' either inserts with that key or triggers the ON DUPLICATE KEY UPDATE branch.
                    If _id = 0 Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _id
                    End If

                    _Parametro = .Parameters.Add("?nombre", MySqlDbType.VarChar, 50)
                    If _nombre = "" Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _nombre
                    End If

                    _Parametro = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If _descripcion = "" Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _descripcion
                    End If

                    _Parametro = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
                    _Parametro.Value = _baja

                    _Parametro = .Parameters.Add("?trabajo_categoria_id", MySqlDbType.Int32, 11)
                    If _trabajo_categoria_id = 0 Then
                        _Parametro.Value = DBNull.Value
                    Else
                        _Parametro.Value = _trabajo_categoria_id
                    End If

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        _tran2.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        _tran2.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' Only a positive LastInsertedId overwrites id, so a zero result keeps the id the
                ' caller already set.
                If .LastInsertedId > 0 Then
                    id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        End Using
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Elimina el registro. Retorna True o False.
    ''' En caso de error retorna un Excepcion
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Deletes the row matching the current id, with the same transaction handling as Insert.
        Dim _Parametro As New MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            With Comm
                .Transaction = _tran2
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM trabajo_categoria WHERE id=?id"
                    ' Only the id is bound. With an id of 0 or one that matches no row, nothing is
                    ' deleted.
                    .Parameters.Add("?id", MySqlDbType.Int32, 11).Value = _id


                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        _tran2.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        _tran2.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' Returns True whenever the statement runs, whether or not any row was removed.
                Return True
            End With
        End Using
    End Function
#End Region

End Class
