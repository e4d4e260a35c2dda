' Maps rows of the caso table to objects and back through MySQL. The shared FillList functions
' build a parameterized SELECT over the column list in CAMPOS, fill a DataTable and pass it to
' CargarLista, which makes one caso per row and has CargarFila copy each column with DBNull
' defaults. Insert, Update, InsertUpdate and Delete write the current field values, either inside
' a transaction the caller passes or in one they open, commit and roll back themselves. The
' related entidad, caso_categoria and via objects load lazily on first read through the session
' connection, keyed by the stored ids, and 1900-01-01 00:00:00 stands for an unset date both in
' memory and in the open-case filters.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class caso
    ''' <summary>
    ''' Primary key; 0 means not yet stored. InsertUpdate sends 0 as NULL so the server generates
    ''' the key, and Insert overwrites this field with the generated value.
    ''' </summary>
    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' An empty descripcion is written to the database as NULL by Insert, Update and InsertUpdate,
    ''' and CargarFila turns a NULL read back into an empty string, so "" and NULL round-trip to
    ''' each other.
    ''' </summary>
    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property

    ''' <summary>
    ''' Case number kept apart from id; ReturnLastNro proposes the next free one, and CargarFila
    ''' turns a NULL column into 0.
    ''' </summary>
    Private _nro As Int32
    Public Property nro() As Int32
        Get
            Return _nro
        End Get
        Set(value As Int32)
            _nro = value
        End Set
    End Property

    ''' <summary>
    ''' Creation time of the case; FillListByFilter filters on its calendar day.
    ''' </summary>
    Private _fechahora As DateTime
    Public Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(value As DateTime)
            _fechahora = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the 1900-01-01 00:00:00 value while the case is unresolved; FillListByAbiertos,
    ''' FillListByFilter and v_fechaResol all test for that exact value, so storing any other
    ''' placeholder would make an open case look resolved.
    ''' </summary>
    Private _fecha_resolucion As DateTime
    Public Property fecha_resolucion() As DateTime
        Get
            Return _fecha_resolucion
        End Get
        Set(value As DateTime)
            _fecha_resolucion = value
        End Set
    End Property

    Private _prioridad As String
    Public Property prioridad() As String
        Get
            Return _prioridad
        End Get
        Set(value As String)
            _prioridad = value
        End Set
    End Property

    ''' <summary>
    ''' Key that the lazy Caso_categoria getter and FillListByCaso_categoria use; 0 means no
    ''' category, and the getter then skips the database.
    ''' </summary>
    Private _caso_categoria_id As Int32
    Public Property caso_categoria_id() As Int32
        Get
            Return _caso_categoria_id
        End Get
        Set(value As Int32)
            _caso_categoria_id = value
        End Set
    End Property

    Private _via_ingreso_id As Int32
    Public Property via_ingreso_id() As Int32
        Get
            Return _via_ingreso_id
        End Get
        Set(value As Int32)
            _via_ingreso_id = value
        End Set
    End Property

    Private _entidad_id As Int32
    Public Property entidad_id() As Int32
        Get
            Return _entidad_id
        End Get
        Set(value As Int32)
            _entidad_id = value
        End Set
    End Property


    ''' <summary>
    ''' No database method here reads or writes this value; New leaves it at the default Char, and
    ''' Clone is the only method that copies it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this forces the lazy load of Entidad, so the first read on each instance can cost a
    ''' database query on the session connection.
    ''' </summary>
    Public ReadOnly Property v_AyNCliente As String
        Get
            Return Entidad.vAyN
        End Get
    End Property

    Public ReadOnly Property v_fechaResol As String
        Get
            ' The DateTime is compared with the string through VB's implicit conversion. An
            ' unresolved case gives an empty string; any other date is turned into text in the
            ' current culture's format.
            If fecha_resolucion = "1900-01-01 00:00:00" Then
                Return ""
            Else
                Return fecha_resolucion
            End If
        End Get
    End Property

    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            ' First read creates an empty entidad and fills it only when entidad_id is positive,
            ' so a case with entidad_id 0 gets a blank entidad rather than Nothing. Once cached,
            ' the object is kept even if entidad_id is changed afterwards.
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the caso_linea with the latest fechahora, so with lines at 10:00 and 15:30 it gives
    ''' the 15:30 one. This class never loads lstCasoLinea from the database, so the result depends
    ''' only on what callers put in the list; an empty list yields a fresh caso_linea rather than
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property UltimaLineaCaso() As caso_linea
        Get
            If lstCasoLinea.Count > 0 Then
                Return lstCasoLinea.OrderByDescending(Function(l) l.fechahora).First
            Else
                Return New caso_linea
            End If
        End Get
    End Property

    ''' <summary>
    ''' Forces the lazy load of Via, so a case with via_ingreso_id 0 reads the nombre of a new,
    ''' unfilled via instead of failing on Nothing.
    ''' </summary>
    Public ReadOnly Property v_Via() As String
        Get
            Return Via.nombre
        End Get
    End Property

    ''' <summary>
    ''' Forces the lazy load of Caso_categoria, with the same behaviour for a caso_categoria_id of 0
    ''' as v_Via.
    ''' </summary>
    Public ReadOnly Property v_Categoria() As String
        Get
            Return Caso_categoria.descripcion
        End Get
    End Property

    Private _Caso_categoria As caso_categoria
    Public Property Caso_categoria() As caso_categoria
        Get
            ' Same lazy pattern as Entidad: created on first read and filled from the database
            ' only when caso_categoria_id is positive.
            If _Caso_categoria Is Nothing Then
                _Caso_categoria = New caso_categoria
                If _caso_categoria_id > 0 Then
                    _Caso_categoria.FillBycaso_categoria(_caso_categoria_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Caso_categoria
        End Get
        Set(value As caso_categoria)
            _Caso_categoria = value
        End Set
    End Property

    Private _Via As via
    Public Property Via() As via
        Get
            ' Same lazy pattern as Entidad, keyed by via_ingreso_id.
            If _Via Is Nothing Then
                _Via = New via
                If _via_ingreso_id > 0 Then
                    _Via.FillByvia(_via_ingreso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Via
        End Get
        Set(value As via)
            _Via = value
        End Set
    End Property

    Private _lstCasoLinea As List(Of caso_linea)
    Public Property lstCasoLinea() As List(Of caso_linea)
        Get
            ' Created on first read so callers and UltimaLineaCaso can use the list without a null
            ' check; assigning Nothing just makes the next read return a new empty list.
            If _lstCasoLinea Is Nothing Then _lstCasoLinea = New List(Of caso_linea)
            Return _lstCasoLinea
        End Get
        Set(value As List(Of caso_linea))
            _lstCasoLinea = value
        End Set
    End Property

    ''' <summary>
    ''' Sets each persisted field to its empty value: 0 for ids and nro, "" for text, and the
    ''' 1900-01-01 placeholder for both dates. These match what CargarFila assigns for NULL columns,
    ''' so a new object and a row of NULLs look alike.
    ''' </summary>
    Public Sub New()
        id = 0
        descripcion = ""
        nro = 0
        fechahora = "1900-01-01 00:00:00"
        fecha_resolucion = "1900-01-01 00:00:00"
        prioridad = ""
        caso_categoria_id = 0
        via_ingreso_id = 0
        entidad_id = 0
    End Sub



    ''' <summary>
    ''' Column list shared by every SELECT here. CargarFila reads exactly these names, so a column
    ''' added here must also be read there. FillListByFilter also uses this list as its GROUP BY
    ''' list.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.descripcion,c.nro,c.fechahora,c.fecha_resolucion,c.prioridad,c.caso_categoria_id,c.via_ingreso_id,c.entidad_id"
        End Get
    End Property

    ''' <summary>
    ''' Returns every case in the table, with no order and no limit; an empty table gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c"
                .Connection = _Conexion
                ' DataAdapter.Fill opens a closed connection and closes it again afterwards, so
                ' these readers work whether or not the connection is already open.
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Cases whose entidad_id equals the argument; the value is bound as a parameter rather than
    ''' concatenated into the SQL.
    ''' </summary>
    Public Shared Function FillListByEntidad(entidad_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function


    ''' <summary>
    ''' Cases in one category, with the value bound as a parameter.
    ''' </summary>
    Public Shared Function FillListByCaso_categoria(caso_categoria_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
                .CommandText &= "WHERE caso_categoria_id = ?caso_categoria_id"
                .Parameters.AddWithValue("?caso_categoria_id", caso_categoria_id)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Cases that came in through one via_ingreso_id, with the value bound as a parameter.
    ''' </summary>
    Public Shared Function FillListByVia(via_ingreso_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
                .CommandText &= "WHERE via_ingreso_id = ?via_ingreso_id"
                .Parameters.AddWithValue("?via_ingreso_id", via_ingreso_id)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Builds the same via_ingreso_id filter as FillListByVia.
    ''' </summary>
    Public Shared Function FillListByVia2(via_ingreso_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
                .CommandText &= "WHERE via_ingreso_id = ?via_ingreso_id"
                .Parameters.AddWithValue("?via_ingreso_id", via_ingreso_id)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' A case counts as open when fecha_resolucion is SQL NULL or equals the 1900-01-01
    ''' placeholder. Rows written by this class store the placeholder, not NULL, because the Insert
    ''' methods always send the field's value.
    ''' </summary>
    Public Shared Function FillListByAbiertos(ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
                .CommandText &= "WHERE ISNULL(c.fecha_resolucion) OR c.fecha_resolucion = ?sin_resolucion "
                .Parameters.AddWithValue("?sin_resolucion", "1900-01-01 00:00:00")
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    Public Shared Function FillListByDescrip(descripcion As String, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
                .CommandText &= "WHERE descripcion like ?descripcion"
                ' The term is wrapped in % on both sides, so "red" matches any description
                ' containing it, and % or _ typed by the user also act as wildcards. An empty term
                ' matches every row whose description is not NULL.
                .Parameters.AddWithValue("?descripcion", "%" & descripcion & "%")
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Combines a date range on the case's own fechahora with optional category and resolution
    ''' filters, and returns at most 100 cases, with the most recently updated first.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, categoria_id As Int32, resuelto As String) As List(Of caso)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of caso)
            With _Cmd
                ' The join to caso_linea is there only to order by entry date. GROUP BY collapses
                ' the rows the join repeats for a case with several entries.
                .CommandText = "SELECT " & CAMPOS & vbCrLf
                .CommandText &= " FROM caso c " & vbCrLf
                .CommandText &= " LEFT JOIN caso_linea cl ON cl.caso_id=c.id" & vbCrLf
                ' DATE() on both sides compares calendar days only, so desde and hasta both set to
                ' the 5th return cases created at any hour of the 5th.
                .CommandText &= " WHERE DATE(c.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta) "
                ' A categoria_id of 0 or less leaves out the category filter.
                If categoria_id > 0 Then
                    .CommandText &= "AND c.caso_categoria_id = ?categoria_id "
                    .Parameters.AddWithValue("categoria_id", categoria_id)
                End If
                ' "Si" keeps cases with a real resolution date; rows with a NULL date drop out as
                ' well, because NULL <> x is not true. "No" keeps open cases, and any other value,
                ' including an empty string, applies no resolution filter.
                If resuelto = "Si" Then
                    .CommandText &= "AND c.fecha_resolucion <> ?sin_resolucion "
                ElseIf resuelto = "No" Then
                    .CommandText &= "AND (ISNULL(c.fecha_resolucion) OR c.fecha_resolucion = ?sin_resolucion) "
                End If
                ' Ordering by the latest caso_linea time puts the case with the newest line first.
                ' Cases with no lines get NULL from the LEFT JOIN, and MySQL sorts NULL last in
                ' descending order. LIMIT applies after the ordering.
                .CommandText &= " GROUP BY " & CAMPOS & " ORDER BY MAX(cl.fechahora) desc LIMIT 100 "
                .Parameters.AddWithValue("desde", desde)
                .Parameters.AddWithValue("hasta", hasta)
                ' Bound in every case, because both resolution branches above refer to this name.
                .Parameters.AddWithValue("sin_resolucion", "1900-01-01 00:00:00")
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Gives the next case number as the highest nro plus one. CONVERT compares nro as a number, so
    ''' stored values 9 and 10 yield 11. An empty table yields 1 through IFNULL. The value is only
    ''' computed, not reserved: two calls made before an insert return the same number. The query
    ''' always runs on the session connection.
    ''' </summary>
    Public Function ReturnLastNro() As Integer
        Using _Cmd As New MySqlCommand
            With _Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(nro,UNSIGNED INTEGER))+1,1) AS nuevo FROM caso"
                Return CInt(.ExecuteScalar)
            End With
        End Using
    End Function

    ''' <summary>
    ''' Adds to the list the caller supplies instead of creating one, so items already in it stay;
    ''' an empty table leaves it unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of caso))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New caso
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one row into the given object column by column, replacing each DBNull with the same
    ''' default New uses. The row must contain every CAMPOS column, or Item throws on the missing
    ''' name.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As caso)
        If Not Fila.Item("id") Is DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = 0
        End If
        If Not Fila.Item("descripcion") Is DBNull.Value Then
            O.descripcion = CStr(Fila.Item("descripcion"))
        Else
            O.descripcion = ""
        End If
        If Not Fila.Item("nro") Is DBNull.Value Then
            O.nro = CInt(Fila.Item("nro"))
        Else
            O.nro = 0
        End If
        If Not Fila.Item("fechahora") Is DBNull.Value Then
            ' Dates go through ToString and then DateTime.Parse, so reading them depends on the
            ' current culture parsing the text it formats.
            O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Not Fila.Item("fecha_resolucion") Is DBNull.Value Then
            O.fecha_resolucion = DateTime.Parse(Fila.Item("fecha_resolucion").ToString)
        Else
            O.fecha_resolucion = "1900-01-01 00:00:00"
        End If
        If Not Fila.Item("prioridad") Is DBNull.Value Then
            O.prioridad = CStr(Fila.Item("prioridad"))
        Else
            O.prioridad = ""
        End If
        If Not Fila.Item("caso_categoria_id") Is DBNull.Value Then
            O.caso_categoria_id = CInt(Fila.Item("caso_categoria_id"))
        Else
            O.caso_categoria_id = 0
        End If
        If Not Fila.Item("via_ingreso_id") Is DBNull.Value Then
            O.via_ingreso_id = CInt(Fila.Item("via_ingreso_id"))
        Else
            O.via_ingreso_id = 0
        End If
        If Not Fila.Item("entidad_id") Is DBNull.Value Then
            O.entidad_id = CInt(Fila.Item("entidad_id"))
        Else
            O.entidad_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this instance. When no row matches, the fields keep
    ''' their previous values, so a new instance stays at its defaults with id 0.
    ''' </summary>
    Public Sub FillBycaso(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the persisted fields and EstadoFila only. The copy has no cached Entidad,
    ''' Caso_categoria or Via, so it reloads them lazily from its ids, and it starts with an empty
    ''' lstCasoLinea.
    ''' </summary>
    Public Function Clone() As caso
        Dim _New As New caso
        With _New
            .id = id
            .descripcion = descripcion
            .nro = nro
            .fechahora = fechahora
            .fecha_resolucion = fecha_resolucion
            .prioridad = prioridad
            .caso_categoria_id = caso_categoria_id
            .via_ingreso_id = via_ingreso_id
            .entidad_id = entidad_id
            .EstadoFila = EstadoFila
        End With
        Return _New
    End Function

    ''' <summary>
    ''' Writes a new row and returns the key the server generated, which is also stored in id. With
    ''' no _tran the method runs its own transaction, committing or rolling back itself; with a
    ''' _tran passed in, commit and rollback are left to the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter
        Dim _Trans As MySqlTransaction

        Using _Cmd As New MySqlCommand
            ' BeginTransaction and ExecuteNonQuery need an open connection, so it is opened here
            ' when closed; it is not closed again afterwards.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            With _Cmd
                .Transaction = _Trans
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO caso (descripcion,nro,fechahora,fecha_resolucion,prioridad,caso_categoria_id,via_ingreso_id,entidad_id) VALUES (?descripcion,?nro,?fechahora,?fecha_resolucion,?prioridad,?caso_categoria_id,?via_ingreso_id,?entidad_id)"
                    _Param = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    ' An empty descripcion is stored as NULL.
                    If descripcion = "" Then _Param.Value = DBNull.Value Else _Param.Value = descripcion
                    _Param = .Parameters.Add("?nro", MySqlDbType.Int32, 11)
                    _Param.Value = nro
                    _Param = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _Param.Value = fechahora
                    _Param = .Parameters.Add("?fecha_resolucion", MySqlDbType.DateTime, 0)
                    _Param.Value = fecha_resolucion
                    _Param = .Parameters.Add("?prioridad", MySqlDbType.Enum, 0)
                    _Param.Value = prioridad
                    _Param = .Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                    _Param.Value = caso_categoria_id
                    _Param = .Parameters.Add("?via_ingreso_id", MySqlDbType.UInt24, 5)
                    _Param.Value = via_ingreso_id
                    _Param = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Param.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _Trans.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Trans.Rollback()
                    ' The new exception carries only the original message, so callers see a plain
                    ' Exception without the original type or stack trace.
                    Throw New Exception(ex.Message)
                End Try
                ' LastInsertedId holds the auto-increment value produced by the INSERT this
                ' command just ran.
                id = CInt(.LastInsertedId)
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose key equals id with the current field values, under
    ''' the same transaction rules as Insert. Returns True whenever no exception was raised,
    ''' including when no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _Trans As MySqlTransaction
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            With _Cmd
                .Transaction = _Trans
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE caso SET descripcion=?descripcion,nro=?nro,fechahora=?fechahora,fecha_resolucion=?fecha_resolucion,prioridad=?prioridad,caso_categoria_id=?caso_categoria_id,via_ingreso_id=?via_ingreso_id,entidad_id=?entidad_id WHERE id=?id"
                    ' The connector binds parameters by name, so adding ?id before the others has
                    ' no effect on which marker gets which value.
                    _Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    _Param.Value = id
                    _Param = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If descripcion = "" Then _Param.Value = DBNull.Value Else _Param.Value = descripcion
                    _Param = .Parameters.Add("?nro", MySqlDbType.Int32, 11)
                    _Param.Value = nro
                    _Param = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _Param.Value = fechahora
                    _Param = .Parameters.Add("?fecha_resolucion", MySqlDbType.DateTime, 0)
                    _Param.Value = fecha_resolucion
                    _Param = .Parameters.Add("?prioridad", MySqlDbType.Enum, 0)
                    _Param.Value = prioridad
                    _Param = .Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                    _Param.Value = caso_categoria_id
                    _Param = .Parameters.Add("?via_ingreso_id", MySqlDbType.UInt24, 5)
                    _Param.Value = via_ingreso_id
                    _Param = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Param.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _Trans.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row with an explicit id, or rewrites the existing row when that key already
    ''' exists, so one call serves both to create and to save. With id 0 the key is sent as NULL and
    ''' the server generates a new one.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter
        Dim _Trans As MySqlTransaction
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            With _Cmd
                .Transaction = _Trans
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO caso (id,descripcion,nro,fechahora,fecha_resolucion,prioridad,caso_categoria_id,via_ingreso_id,entidad_id) VALUES (?id,?descripcion,?nro,?fechahora,?fecha_resolucion,?prioridad,?caso_categoria_id,?via_ingreso_id,?entidad_id)" & vbCrLf
                    ' The UPDATE clause reuses the ?name markers of the VALUES list, so each value
                    ' is bound once and used by whichever branch runs.
                    .CommandText &= " ON DUPLICATE KEY UPDATE descripcion=?descripcion,nro=?nro,fechahora=?fechahora,fecha_resolucion=?fecha_resolucion,prioridad=?prioridad,caso_categoria_id=?caso_categoria_id,via_ingreso_id=?via_ingreso_id,entidad_id=?entidad_id"
                    _Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If id = 0 Then _Param.Value = DBNull.Value Else _Param.Value = id
                    _Param = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If descripcion = "" Then _Param.Value = DBNull.Value Else _Param.Value = descripcion
                    _Param = .Parameters.Add("?nro", MySqlDbType.Int32, 11)
                    _Param.Value = nro
                    _Param = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _Param.Value = fechahora
                    _Param = .Parameters.Add("?fecha_resolucion", MySqlDbType.DateTime, 0)
                    _Param.Value = fecha_resolucion
                    _Param = .Parameters.Add("?prioridad", MySqlDbType.Enum, 0)
                    _Param.Value = prioridad
                    _Param = .Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                    _Param.Value = caso_categoria_id
                    _Param = .Parameters.Add("?via_ingreso_id", MySqlDbType.UInt24, 5)
                    _Param.Value = via_ingreso_id
                    _Param = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Param.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _Trans.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id is replaced only when the server reports a positive inserted id; otherwise it
                ' keeps its current value. The method returns the reported value as is.
                If .LastInsertedId > 0 Then id = CInt(.LastInsertedId)
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key equals id, under the same transaction rules as Insert. Returns
    ''' True even when no row matched, and the object's fields, including id, stay as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _Trans As MySqlTransaction
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If
            With _Cmd
                .Transaction = _Trans
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM caso WHERE id=?id"
                    _Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    _Param.Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _Trans.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

End Class
