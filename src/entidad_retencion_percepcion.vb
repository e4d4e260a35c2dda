' Maps one row of the entidad_retencion_percepcion table, which links an entidad_id to a
' retencion_id and a percepcion_id with alta and baja dates, to an object and back through MySQL.
' The shared FillList methods build a SELECT from CAMPOS, fill a DataTable, and pass each row
' through CargarLista and CargarFila, which turn NULLs into 0 or the 1900-01-01 marker. Insert,
' Update, InsertUpdate and Delete all follow one pattern: open the connection if it is closed, use
' the caller's transaction or start and finish their own, and send the date marker back as NULL.
' Retencion, Percepcion and entidad load their related objects on first read through the session
' connection, and the v-prefixed properties read display values through them.
Imports MySql.Data.MySqlClient

Public Class entidad_retencion_percepcion

    'Campos que corresponden a las columnas de la tabla, en la base de datos
    Private _id As Int32
    Private _retencion_id As Int32
    Private _percepcion_id As Int32
    Private _entidad_id As Int32
    Private _alta As Date
    Private _baja As Date
    Private _EstadoFila As Char 'Estado de la fila, para clasificarla y así poder tomar acciones con ella.
    ''' <summary>
    ''' Cached related objects, left Nothing until the matching property is first read. Setting a
    ''' *_id field does not reset them, so changing retencion_id after a read keeps returning the
    ''' old retencion.
    ''' </summary>
    Private _Retencion As retencion
    Private _Percepcion As percepcion
    Private _Entidad As entidad

    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property
    Public Property retencion_id() As Int32
        Get
            Return _retencion_id
        End Get
        Set(ByVal value As Int32)
            _retencion_id = value
        End Set
    End Property
    Public Property percepcion_id() As Int32
        Get
            Return _percepcion_id
        End Get
        Set(ByVal value As Int32)
            _percepcion_id = value
        End Set
    End Property
    Public Property entidad_id() As Int32
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Int32)
            _entidad_id = value
        End Set
    End Property

    Public Property alta() As Date
        Get
            Return _alta
        End Get
        Set(ByVal value As Date)
            _alta = value
        End Set
    End Property
    Public Property baja() As Date
        Get
            Return _baja
        End Get
        Set(ByVal value As Date)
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


    ''' <summary>
    ''' On first read this creates a retencion and fills it from the session connection only when
    ''' retencion_id is above 0. With an id of 0 it returns an empty retencion rather than Nothing.
    ''' The object is then cached, and the setter replaces it without touching retencion_id.
    ''' </summary>
    Public Property Retencion As retencion
        Get
            If _Retencion Is Nothing Then
                _Retencion = New retencion
                If _retencion_id > 0 Then _Retencion.FillByretencion(_retencion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Retencion
        End Get
        Set(ByVal value As retencion)
            _Retencion = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same lazy load as Retencion, keyed on percepcion_id and done through
    ''' FillBypercepcion.
    ''' </summary>
    Public Property Percepcion As percepcion
        Get
            If _Percepcion Is Nothing Then
                _Percepcion = New percepcion
                If _percepcion_id > 0 Then _Percepcion.FillBypercepcion(_percepcion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Percepcion
        End Get
        Set(ByVal value As percepcion)
            _Percepcion = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same lazy load, keyed on entidad_id; FillByEntidad runs only for ids above 0.
    ''' </summary>
    Public Property entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    ' @Codigo_Documento
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Every column carries the alias e, so any query that uses CAMPOS must name the table
            ' as e. CargarFila reads columns by name, so their order here does not matter, but
            ' every column it reads must appear in this list.
            Return "e.id,e.retencion_id,e.entidad_id,e.alta,e.baja,e.percepcion_id"
        End Get
    End Property

    '@Metodos
    Public Sub New()

        ' EstadoFila is not set here and keeps the default Char value.
        id = 0
        retencion_id = 0
        entidad_id = 0
        ' 1900-01-01 marks an empty date. Insert, Update and InsertUpdate send baja, and Update and
        ' InsertUpdate send alta, as NULL when it holds this value.
        alta = "1900-01-01 00:00:00"
        baja = "1900-01-01 00:00:00"
        percepcion_id = 0

    End Sub

    ''' <summary>
    ''' Copies the six column values and EstadoFila into a new object. The cached Retencion,
    ''' Percepcion and entidad are not copied, so the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As entidad_retencion_percepcion

        Dim _Clon As New entidad_retencion_percepcion

        _Clon.id = id
        _Clon.retencion_id = retencion_id
        _Clon.entidad_id = entidad_id
        _Clon.alta = alta
        _Clon.baja = baja
        _Clon.percepcion_id = percepcion_id
        _Clon.EstadoFila = EstadoFila

        Return _Clon
    End Function


    'Trae una coleccion de tipo cabecera, con todos los objetos cabecera de la tabla
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of entidad_retencion_percepcion)

        ' Reads every row with no filter. The data adapter opens a closed connection for the fill
        ' and closes it again, while the Using disposes only the command.
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of entidad_retencion_percepcion)
            Comm.CommandText = "SELECT " & entidad_retencion_percepcion.CAMPOS & "" _
                    & " FROM entidad_retencion_percepcion e"

            Comm.Connection = _Conexion

            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()

            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the rows whose retencion_id equals the argument, through the same DataTable path as
    ''' FillList. When nothing matches it returns an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListBypercepcion(retencion_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of entidad_retencion_percepcion)

        Using Comm As New MySqlCommand

            Dim Lista As New List(Of entidad_retencion_percepcion)

            Comm.CommandText = "SELECT " & entidad_retencion_percepcion.CAMPOS & " FROM entidad_retencion_percepcion e" & vbCrLf
            Comm.CommandText &= "WHERE retencion_id = ?retencion_id"
            Comm.Parameters.AddWithValue("?retencion_id", retencion_id)

            Comm.Connection = _Conexion

            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()

            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista

        End Using
    End Function
    ''' <summary>
    ''' Returns the rows whose percepcion_id equals the argument, or an empty list when none match.
    ''' </summary>
    Public Shared Function FillListByretencion(percepcion_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of entidad_retencion_percepcion)

        Using Comm As New MySqlCommand

            Dim Lista As New List(Of entidad_retencion_percepcion)

            Comm.CommandText = "SELECT " & entidad_retencion_percepcion.CAMPOS & " FROM entidad_retencion_percepcion e" & vbCrLf
            Comm.CommandText &= "WHERE percepcion_id = ?percepcion_id"
            Comm.Parameters.AddWithValue("?percepcion_id", percepcion_id)

            Comm.Connection = _Conexion

            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()

            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista

        End Using
    End Function
    ''' <summary>
    ''' Returns every link row for one entidad_id, or an empty list when that entidad has none.
    ''' </summary>
    Public Shared Function FillListByEntidad(entidad_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of entidad_retencion_percepcion)

        Using Comm As New MySqlCommand

            Dim Lista As New List(Of entidad_retencion_percepcion)

            Comm.CommandText = "SELECT " & entidad_retencion_percepcion.CAMPOS & " FROM entidad_retencion_percepcion e" & vbCrLf
            Comm.CommandText &= "WHERE entidad_id = ?entidad_id"
            Comm.Parameters.AddWithValue("?entidad_id", entidad_id)

            Comm.Connection = _Conexion

            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()

            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista

        End Using
    End Function

    'Interno. Carga la colección 
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of entidad_retencion_percepcion))

        ' Appends to the list it is given instead of making a new one, so a caller that passes a
        ' non-empty list keeps its existing items. An empty table leaves the list unchanged.
        If Dt.Rows.Count > 0 Then
            Dim Fila As DataRow
            For Each Fila In Dt.Rows
                Dim _entidad_retencion_percepcion As New entidad_retencion_percepcion()
                CargarFila(Fila, _entidad_retencion_percepcion)
                Lista.Add(_entidad_retencion_percepcion)
            Next Fila
        End If

    End Sub

    'Interno. Carga los datos de una fila
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As entidad_retencion_percepcion)

        ' Each column maps NULL to the value the constructor uses: 0 for ids and the 1900-01-01
        ' marker for dates. A loaded object therefore matches a new one in those fields, and the
        ' write methods send those dates back as NULL.
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("retencion_id") IsNot DBNull.Value Then
            O.retencion_id = Fila("retencion_id")
        Else
            O.retencion_id = 0
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If

        If Fila("alta") IsNot DBNull.Value Then
            ' The value is turned into text and parsed back with Date.Parse, so it passes through
            ' the current culture's date format.
            O.alta = Date.Parse(Fila("alta").ToString)
        Else
            O.alta = "1900-01-01 00:00:00"
        End If
        If Fila("baja") IsNot DBNull.Value Then
            O.baja = Date.Parse(Fila("baja").ToString)
        Else
            O.baja = "1900-01-01 00:00:00"
        End If
        If Fila("percepcion_id") IsNot DBNull.Value Then
            O.percepcion_id = Fila("percepcion_id")
        Else
            O.percepcion_id = 0
        End If

    End Sub

    'Trae un solo objeto cabecera
    Public Sub FillByentidad_retencion(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        ' Fills this object from the row with the given id. When no row matches, the object keeps
        ' its current values and the sub gives no sign of the miss, so checking id afterwards only
        ' works if it was 0 beforehand.
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & entidad_retencion_percepcion.CAMPOS & " FROM entidad_retencion_percepcion e WHERE id=?id"
            Comm.Connection = _Conexion

            Comm.Parameters.AddWithValue("id", Id)

            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Inserts a new row and returns its id, which is also stored in id. The server's NOW() sets
    ''' alta and the alta property is ignored. With no _tran the method begins, commits or rolls
    ''' back its own transaction; with one it leaves commit and rollback to the caller. The
    ''' connection is opened if closed and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim co As New MySqlParameter
        Dim Tr As MySqlTransaction
        Using Comm As New MySqlCommand
            Dim Ps As MySqlParameter

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction
            Else
                Tr = _tran
            End If
            Comm.Transaction = Tr
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO entidad_retencion_percepcion (" _
                     & "retencion_id," _
                    & "entidad_id," _
                    & "alta," _
                    & "baja," _
         & "percepcion_id" _
         & ") VALUES (" _
                    & "?retencion_id," _
                    & "?entidad_id," _
                    & "NOW(),?baja," _
                    & "?percepcion_id)"

                Ps = Comm.Parameters.Add("?retencion_id", MySqlDbType.UInt32, 10)
                Ps.Value = retencion_id

                Ps = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Ps.Value = entidad_id

                Ps = Comm.Parameters.Add("?baja", MySqlDbType.DateTime, 0)
                ' A new object keeps baja at the marker, so the row is written with baja NULL; any
                ' other date is written as it is.
                If baja = "1900-01-01 00:00:00" Then
                    Ps.Value = DBNull.Value
                Else
                    Ps.Value = baja
                End If

                Ps = Comm.Parameters.Add("?percepcion_id", MySqlDbType.UInt32, 10)
                Ps.Value = percepcion_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tr.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Tr.Rollback()
                ' Rethrowing as a new plain Exception keeps only the message, so callers cannot
                ' catch a MySqlException from this method.
                Throw New Exception(ex.Message)
            End Try

            ' Reached only on success, because every failure rethrows. LastInsertedId holds the
            ' key the server generated for this insert.
            id = Comm.LastInsertedId
            Return id

        End Using
    End Function


    ''' <summary>
    ''' Writes every column of the row whose key is id. It returns True whenever the statement runs
    ''' without error, even when no row had that id. It follows the same connection and transaction
    ''' rules as Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim co As New MySqlParameter
        Dim Tr As MySqlTransaction
        Using Comm As New MySqlCommand
            Dim Ps As MySqlParameter
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction
            Else
                Tr = _tran
            End If
            Comm.Transaction = Tr
            Comm.Connection = _Conexion

            Try
                ' Unlike Insert, alta is written from the property, the empty marker as NULL.
                Comm.CommandText = "UPDATE entidad_retencion_percepcion SET " _
                        & "retencion_id=?retencion_id," _
                    & "entidad_id=?entidad_id," _
                    & "alta=?alta," _
                    & "baja=?baja," _
                    & "percepcion_id=?percepcion_id" _
                    & " WHERE id=?id"

                ' Parameters are bound by name, so the order they are added in does not have to
                ' match their order in the SQL.
                Ps = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Ps.Value = id

                Ps = Comm.Parameters.Add("?retencion_id", MySqlDbType.UInt32, 10)
                Ps.Value = retencion_id

                Ps = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Ps.Value = entidad_id

                Ps = Comm.Parameters.Add("?alta", MySqlDbType.DateTime, 0)
                If alta = "1900-01-01 00:00:00" Then
                    Ps.Value = DBNull.Value
                Else
                    Ps.Value = alta
                End If

                Ps = Comm.Parameters.Add("?baja", MySqlDbType.DateTime, 0)
                If baja = "1900-01-01 00:00:00" Then
                    Ps.Value = DBNull.Value
                Else
                    Ps.Value = baja
                End If

                Ps = Comm.Parameters.Add("?percepcion_id", MySqlDbType.UInt32, 10)
                Ps.Value = percepcion_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tr.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts a row or, when id already exists as a key, updates it. The two branches treat alta
    ''' differently: a new row gets NOW(), while an existing row gets the alta property, with the
    ''' marker becoming NULL. The connection and transaction rules are the same as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim co As New MySqlParameter
        Dim Tr As MySqlTransaction
        Using Comm As New MySqlCommand
            Dim Ps As MySqlParameter
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction
            Else
                Tr = _tran
            End If
            Comm.Transaction = Tr
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO entidad_retencion_percepcion (" _
                        & "id," _
                        & "retencion_id," _
                    & "entidad_id," _
                    & "alta," _
                    & "baja," _
         & "percepcion_id" _
         & ") VALUES (" _
                & "?id," _
                        & "?retencion_id," _
                    & "?entidad_id," _
                    & "NOW(),?baja," _
                    & "?percepcion_id)" & vbCrLf _
                     & " ON DUPLICATE KEY UPDATE " _
                    & "retencion_id=?retencion_id," _
                    & "entidad_id=?entidad_id," _
                    & "alta=?alta," _
                    & "baja=?baja," _
                    & "percepcion_id=?percepcion_id"

                Ps = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the insert branch takes a server-chosen key when
                ' the column generates one. For example, id 0 inserts a fresh row, while id 7 with
                ' row 7 present updates row 7.
                If id = 0 Then
                    Ps.Value = DBNull.Value
                Else
                    Ps.Value = id
                End If

                Ps = Comm.Parameters.Add("?retencion_id", MySqlDbType.UInt32, 10)
                Ps.Value = retencion_id

                Ps = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Ps.Value = entidad_id

                Ps = Comm.Parameters.Add("?alta", MySqlDbType.DateTime, 0)
                If alta = "1900-01-01 00:00:00" Then
                    Ps.Value = DBNull.Value
                Else
                    Ps.Value = alta
                End If

                Ps = Comm.Parameters.Add("?baja", MySqlDbType.DateTime, 0)
                If baja = "1900-01-01 00:00:00" Then
                    Ps.Value = DBNull.Value
                Else
                    Ps.Value = baja
                End If

                Ps = Comm.Parameters.Add("?percepcion_id", MySqlDbType.UInt32, 10)
                Ps.Value = percepcion_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the driver reports a positive inserted id; otherwise the id
            ' that was sent stays.
            If Comm.LastInsertedId > 0 Then id = Comm.LastInsertedId
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key is id and returns True whenever no error is raised, even if
    ''' nothing matched. The object's fields, id included, stay as they were, so a later Insert
    ''' would create a new row with the same values.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim co As New MySqlParameter
        Dim Tr As MySqlTransaction
        Using Comm As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction
            Else
                Tr = _tran
            End If
            Comm.Transaction = Tr
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "DELETE FROM entidad_retencion_percepcion WHERE id=?id"
                co = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                co.Value = id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tr.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using

    End Function

    Public ReadOnly Property vDadoDeBaja() As Boolean
        Get
            ' Returns False when baja equals the value dbCOLUMNS.getDefaultValue gives for the
            ' Date type, and True otherwise. The result therefore depends on how that value
            ' compares with the marker that New and CargarFila put in baja.
            If baja = dbCOLUMNS.getDefaultValue(baja.GetType()) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property vAyN() As String
        Get
            ' Reading this triggers the lazy load of entidad, which queries the database the first
            ' time. With entidad_id at 0 it reads from an empty entidad.
            Return entidad.ApeyNom
        End Get
    End Property
    Public ReadOnly Property vNombreRetencion() As String
        Get
            ' All the Retencion-based properties below share the one cached retencion, so only the
            ' first of them queries the database. Each value is converted to String on return.
            Return Retencion.nombre
        End Get
    End Property
    Public ReadOnly Property vPorcInscripto As String
        Get
            Return Retencion.porc_inscripto
        End Get
    End Property
    Public ReadOnly Property vPorcNoInscripto As String
        Get
            Return Retencion.porc_noinscripto
        End Get
    End Property
    Public ReadOnly Property vMinInscripto() As String
        Get
            Return Retencion.minimo_inscripto
        End Get
    End Property
    Public ReadOnly Property vMinNoInscripto() As String
        Get
            Return Retencion.minimo_noinscripto
        End Get
    End Property
    Public ReadOnly Property vTributo() As String
        Get
            Return Retencion.tributo
        End Get
    End Property
    Public ReadOnly Property vProvinciaRet() As String
        Get
            ' Reads one level further, through the retencion's Provincia, which is whatever that
            ' object holds for it.
            Return Retencion.Provincia.nombre
        End Get
    End Property
    Public ReadOnly Property vNombrePercepcion() As String
        Get
            ' The Percepcion-based properties share the cached percepcion the same way, loading it
            ' once on first read.
            Return Percepcion.descripcion
        End Get
    End Property
    Public ReadOnly Property vValor() As String
        Get
            ' Reads through the percepcion's Impuesto; vGrupo follows the same path for grupo.
            Return Percepcion.Impuesto.valor
        End Get
    End Property
    Public ReadOnly Property vProvinciaPerc() As String
        Get
            Return Percepcion.Provincia.nombre
        End Get
    End Property
    Public ReadOnly Property vGrupo() As String
        Get
            Return Percepcion.Impuesto.grupo
        End Get
    End Property

End Class
