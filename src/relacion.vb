' Reads and writes rows of the relacion table through MySqlClient, and exposes display values
' taken from the destination entidad. Each shared Fill function builds a MySqlCommand, fills a
' DataTable through a MySqlDataAdapter, and hands it to CargarLista, which turns every row into a
' new relacion through CargarFila. Insert, Update, InsertUpdate and Delete write the instance's
' own fields, either inside a transaction the caller passes or inside one they open and commit
' themselves. Entidad_origen and Entidad_destino load their entidad lazily on first read, and AyN,
' Tel, Dom, Cumpleanios and Aniversario all go through Entidad_destino.
Imports MySql.Data.MySqlClient
''' <summary>
''' One row of the relacion table, linking an origin entidad to a destination entidad. The relacion
''' property holds the text of the relacion column, and the display properties below describe the
''' destination side.
''' </summary>
Public Class relacion
    Const consulta As String = "SELECT id,relacion,entidad_id_Origen,entidad_id_Destino FROM relacion "
    Private _id As Integer
    Private _relacion As String
    Private _entidad_id_Origen As Integer
    Private _entidad_id_Destino As Integer
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cached origin and destination entities: Nothing until the matching property is first read or
    ''' set.
    ''' </summary>
    Private _Entidad_origen As entidad
    Private _Entidad_destino As entidad
    ''' <summary>
    ''' Reading this loads the destination entidad if it is not cached yet; apellido and nombre are
    ''' joined by a comma with no space between them.
    ''' </summary>
    Public ReadOnly Property AyN As String
        Get
            Return Entidad_destino.apellido & "," & Entidad_destino.nombre
        End Get
    End Property
    ''' <summary>
    ''' Only the first telephone in the destination's list is used, formatted as area code, hyphen,
    ''' number (cod_area 11 and numero 45551234 give "11-45551234"), and an empty list gives an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property Tel As String
        Get
            If Entidad_destino.lstTelefono.Count > 0 Then
                Return Entidad_destino.lstTelefono.Item(0).cod_area.ToString & "-" & Entidad_destino.lstTelefono.Item(0).numero.ToString
            Else : Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property Dom As String
        Get
            Return Entidad_destino.domicilio.ToString
        End Get
    End Property
    ''' <summary>
    ''' The Date property drops the time of day from the stored birth date.
    ''' </summary>
    Public ReadOnly Property Cumpleanios As Date
        Get
            Return Entidad_destino.fecha_nacimiento.Date
        End Get
    End Property
    ''' <summary>
    ''' Anything other than the relacion text "PAREJA" with a stored marriage date returns Nothing,
    ''' which for a Date is its default value rather than a null.
    ''' </summary>
    Public ReadOnly Property Aniversario As Date
        Get
            ' And does not short-circuit, so the destination's Cliente is read even when relacion
            ' is not "PAREJA"; the marriage date is compared against "1900-01-01 00:00:00", which
            ' counts as no date.
            If Me.relacion = "PAREJA" And Not Entidad_destino.Cliente.fecha_casamiento = "1900-01-01 00:00:00" Then
                Return Entidad_destino.Cliente.fecha_casamiento.Date
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns links that reach IdCliente only from the other side: rows whose destination is
    ''' IdCliente, minus those whose origin IdCliente already links to. With rows 5-&gt;9 and
    ''' 9-&gt;5, asking for 5 skips 9-&gt;5; a lone 7-&gt;5 is returned.
    ''' </summary>
    Public Shared Function FillListRelacionInversa(IdCliente As Integer, ByRef _Conexion As MySqlConnection) As List(Of relacion)
        Using cmd As New MySqlCommand
            Dim _List As New List(Of relacion)
            cmd.CommandText = "SELECT id,relacion,entidad_id_Origen,entidad_id_Destino FROM relacion  WHERE entidad_id_Destino = ?entidad_id AND entidad_id_Origen NOT IN (SELECT entidad_id_Destino FROM relacion WHERE entidad_id_Origen= ?entidad_id)"
            cmd.Connection = _Conexion
            ' The same value fills both occurrences of the parameter in the query, the outer
            ' destination and the inner origin.
            cmd.Parameters.AddWithValue("entidad_id", IdCliente)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _List)
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Returns every row whose origin or destination is any of the given ids; an empty list returns
    ''' an empty list without running a query.
    ''' </summary>
    Public Shared Function FillListByEntidadIds(EntidadIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of relacion)
        Using cmd As New MySqlCommand
            Dim _List As New List(Of relacion)
            If EntidadIds.Count > 0 Then
                Dim strEntidadIds As String = ""
                ' The ids are written straight into the SQL text, e.g. {3, 7} builds "3,7,", and
                ' the trailing comma is then removed to give IN (3,7).
                For Each Id As Integer In EntidadIds
                    strEntidadIds &= Id & ","
                Next
                If strEntidadIds.Length > 0 Then
                    strEntidadIds = strEntidadIds.Remove(strEntidadIds.Length - 1)
                End If
                With cmd
                    .CommandText = "SELECT id,relacion,entidad_id_Origen,entidad_id_Destino FROM relacion " & vbCrLf
                    .CommandText &= "WHERE entidad_id_Origen IN (" & strEntidadIds & ") OR entidad_id_Destino IN (" & strEntidadIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, _List)
                End With
            End If
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' A new instance has id 0, which InsertUpdate sends as NULL so that a new row is created.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.relacion = ""
        Me.entidad_id_Origen = 0
        Me.entidad_id_Destino = 0
    End Sub
#Region "Select"
    ''' <summary>
    ''' Loads the whole table with no filter and no ORDER BY.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of relacion)
        Using cmd As New MySqlCommand
            Dim _List As New List(Of relacion)
            cmd.CommandText = "SELECT id,relacion,entidad_id_Origen,entidad_id_Destino FROM relacion"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _List)
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Same load as FillList, limited to rows whose origin is the given entidad.
    ''' </summary>
    Public Shared Function FillListByEntidad_origen(ByVal entidad_id_Origen As Int32, ByRef _Conexion As MySqlConnection) As List(Of relacion)
        Using cmd As New MySqlCommand
            Dim _List As New List(Of relacion)
            cmd.CommandText = "SELECT id,relacion,entidad_id_Origen,entidad_id_Destino FROM relacion" & vbCrLf
            With cmd
                .CommandText &= "WHERE entidad_id_Origen = ?entidad_id_Origen"
                .Parameters.AddWithValue("?entidad_id_Origen", entidad_id_Origen)
            End With
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _List)
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Same load as FillList, limited to rows whose destination is the given entidad.
    ''' </summary>
    Public Shared Function FillListByEntidad_destino(ByVal entidad_id_Destino As Int32, ByRef _Conexion As MySqlConnection) As List(Of relacion)
        Using cmd As New MySqlCommand
            Dim _List As New List(Of relacion)
            cmd.CommandText = "SELECT id,relacion,entidad_id_Origen,entidad_id_Destino FROM relacion" & vbCrLf
            With cmd
                .CommandText &= "WHERE entidad_id_Destino = ?entidad_id_Destino"
                .Parameters.AddWithValue("?entidad_id_Destino", entidad_id_Destino)
            End With
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _List)
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given and never clears it; an empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of relacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New relacion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column leaves the field at its current value, so on a new instance a NULL relacion
    ''' reads back as "", the same value that Insert and Update turn into NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As relacion)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id")
        If Fila("relacion") IsNot DBNull.Value Then O.relacion = Fila("relacion")
        If Fila("entidad_id_Origen") IsNot DBNull.Value Then O.entidad_id_Origen = Fila("entidad_id_Origen")
        If Fila("entidad_id_Destino") IsNot DBNull.Value Then O.entidad_id_Destino = Fila("entidad_id_Destino")
    End Sub
    ''' <summary>
    ''' Loads the row with this id into the current instance; if none matches, every field stays as
    ''' it was. Cached Entidad_origen and Entidad_destino objects are not cleared.
    ''' </summary>
    Public Sub FillByrelacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT id,relacion,entidad_id_Origen,entidad_id_Destino FROM relacion WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
            End With
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
#End Region
#Region "Update"
    ''' <summary>
    ''' Copies only the four column fields; EstadoFila and the cached entities are not copied, so
    ''' the clone loads its own entities on first read.
    ''' </summary>
    Public Function Clone() As relacion
        Dim NewRegistro As New relacion
        NewRegistro.id = Me.id
        NewRegistro.relacion = Me.relacion
        NewRegistro.entidad_id_Origen = Me.entidad_id_Origen
        NewRegistro.entidad_id_Destino = Me.entidad_id_Destino
        Return NewRegistro
    End Function
    ''' <summary>
    ''' Opens the connection if it is closed. Without _tran it opens, commits or rolls back its own
    ''' transaction; with _tran the caller decides the outcome. Returns the generated id and also
    ''' stores it in id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    ' id is left out of the column list and is read back afterwards from
                    ' LastInsertedId.
                    .CommandText = "INSERT INTO relacion (relacion,entidad_id_Origen,entidad_id_Destino) VALUES (?relacion,?entidad_id_Origen,?entidad_id_Destino)"
                    Param = .Parameters.Add("?relacion", MySqlDbType.VarChar, 100)
                    ' An empty relacion is stored as NULL.
                    If Me.relacion = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.relacion
                    End If
                    Param = .Parameters.Add("?entidad_id_Origen", MySqlDbType.UInt32, 10)
                    Param.Value = Me.entidad_id_Origen
                    Param = .Parameters.Add("?entidad_id_Destino", MySqlDbType.UInt32, 10)
                    Param.Value = Me.entidad_id_Destino
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Rethrows as a plain Exception that carries only the message, so the original
                ' exception type is not kept.
                Throw New Exception(ex.Message)
            End Try
            ' Runs only when no exception was thrown, after the commit when the transaction is
            ' owned here.
            Me.id = Cmd.LastInsertedId()
            Return Cmd.LastInsertedId()
        End Using
    End Function
    ''' <summary>
    ''' Matches the row by id and returns True whenever no exception occurs, even when no row had
    ''' that id, because the ExecuteNonQuery count is ignored.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    .CommandText = "UPDATE relacion SET relacion=?relacion,entidad_id_Origen=?entidad_id_Origen,entidad_id_Destino=?entidad_id_Destino WHERE id=?id"
                    Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Param.Value = Me.id
                    Param = .Parameters.Add("?relacion", MySqlDbType.VarChar, 100)
                    If Me.relacion = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.relacion
                    End If
                    Param = .Parameters.Add("?entidad_id_Origen", MySqlDbType.UInt32, 10)
                    Param.Value = Me.entidad_id_Origen
                    Param = .Parameters.Add("?entidad_id_Destino", MySqlDbType.UInt32, 10)
                    Param.Value = Me.entidad_id_Destino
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
    ''' Single statement for both cases: id 0 is sent as NULL and a new row is created, while a
    ''' non-zero id inserts with that id or, if it already exists, updates that row's other columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    .CommandText = "INSERT INTO relacion (id,relacion,entidad_id_Origen,entidad_id_Destino) VALUES (?id,?relacion,?entidad_id_Origen,?entidad_id_Destino)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE relacion=?relacion,entidad_id_Origen=?entidad_id_Origen,entidad_id_Destino=?entidad_id_Destino"
                    Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If Me.id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.id
                    End If
                    Param = .Parameters.Add("?relacion", MySqlDbType.VarChar, 100)
                    If Me.relacion = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.relacion
                    End If
                    Param = .Parameters.Add("?entidad_id_Origen", MySqlDbType.UInt32, 10)
                    Param.Value = Me.entidad_id_Origen
                    Param = .Parameters.Add("?entidad_id_Destino", MySqlDbType.UInt32, 10)
                    Param.Value = Me.entidad_id_Destino
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id: an insert from id 0 that gets 15 sets id
            ' to 15, while an update of row 15 keeps the existing id.
            If Cmd.LastInsertedId > 0 Then Me.id = Cmd.LastInsertedId
            Return Me.id
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id alone, with the same connection and transaction handling as Insert, and
    ''' returns True whenever no exception occurs.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM relacion WHERE id=?id"
                Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region
#Region "Properties"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property relacion() As String
        Get
            Return _relacion
        End Get
        Set(ByVal Value As String)
            _relacion = Value
        End Set
    End Property
    Public Property entidad_id_Origen() As Integer
        Get
            Return _entidad_id_Origen
        End Get
        Set(ByVal Value As Integer)
            _entidad_id_Origen = Value
        End Set
    End Property
    Public Property entidad_id_Destino() As Integer
        Get
            Return _entidad_id_Destino
        End Get
        Set(ByVal Value As Integer)
            _entidad_id_Destino = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' On first read, loads the entidad for entidad_id_Origen through the session's connection, not
    ''' through any connection passed to this class, and caches it. Later changes to
    ''' entidad_id_Origen do not reload it; setting Nothing makes the next read load it again.
    ''' </summary>
    Public Property Entidad_origen As entidad
        Get
            If _Entidad_origen Is Nothing Then
                _Entidad_origen = New entidad
                _Entidad_origen.FillByEntidad(Me._entidad_id_Origen, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad_origen
        End Get
        Set(value As entidad)
            _Entidad_origen = value
        End Set
    End Property
    ''' <summary>
    ''' Lazy load of the destination, the same as Entidad_origen; AyN, Tel, Dom, Cumpleanios and
    ''' Aniversario all trigger it.
    ''' </summary>
    Public Property Entidad_destino As entidad
        Get
            If _Entidad_destino Is Nothing Then
                _Entidad_destino = New entidad
                _Entidad_destino.FillByEntidad(Me._entidad_id_Destino, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad_destino
        End Get
        Set(value As entidad)
            _Entidad_destino = value
        End Set
    End Property
End Class
