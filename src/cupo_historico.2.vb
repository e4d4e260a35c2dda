' Maps rows of the cupo_historico table to objects that carry a quota amount, the used amount, an
' HTML text, a timestamp and an entity id, and writes them back through MySQL. Reads go through
' CAMPOS and CargarFila, so the column list and the row mapper must stay in step. Each write
' method opens the connection if needed and either joins the caller's transaction or runs in its
' own. Zero decimals and empty text are stored as NULL, and NULL is read back as zero or empty, so
' values survive a save and reload. Related ayuda_economica rows and the cliente are loaded lazily
' through the session connection.
Imports MySql.Data.MySqlClient
Public Class cupo_historico
    Private _id As Integer
    Private _fechahora As DateTime
    Private _cupo_ley As Decimal
    Private _utilizado As Decimal
    Private _html_ecom As String
    Private _entidad_id As Integer
    ''' <summary>
    ''' Held only in memory: CAMPOS, the mapper and every SQL statement leave it out, and the
    ''' constructor never sets it, so a new object holds the default Char until a caller assigns it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property fechahora As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal value As DateTime)
            _fechahora = value
        End Set
    End Property
    Public Property cupo_ley As Decimal
        Get
            Return _cupo_ley
        End Get
        Set(ByVal value As Decimal)
            _cupo_ley = value
        End Set
    End Property
    Public Property utilizado As Decimal
        Get
            Return _utilizado
        End Get
        Set(ByVal value As Decimal)
            _utilizado = value
        End Set
    End Property
    Public Property html_ecom As String
        Get
            Return _html_ecom
        End Get
        Set(ByVal value As String)
            _html_ecom = value
        End Set
    End Property
    Public Property entidad_id As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _lstAyudaEconomica As List(Of ayuda_economica)
    Public Property lstAyudaEconomica As List(Of ayuda_economica)
        Get
            ' Loaded once, on first read, for the current id, so id must be set before the first
            ' read. A list read while id is 0 is cached and is not reloaded when id changes later.
            ' Assigning Nothing clears the cache so the next read queries again.
            If _lstAyudaEconomica Is Nothing Then
                _lstAyudaEconomica = ayuda_economica.FillListByCupo_historico(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstAyudaEconomica
        End Get
        Set(ByVal value As List(Of ayuda_economica))
            _lstAyudaEconomica = value
        End Set
    End Property
    Private _Cliente As cliente
    Public Property Cliente As cliente
        Get
            ' An empty cliente is returned when entidad_id is 0 or less, so callers never get
            ' Nothing. The object is cached, so a later change to entidad_id does not reload it
            ' unless Nothing is assigned first.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If Me.entidad_id > 0 Then _Cliente.FillBycliente(Me.entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(ByVal value As cliente)
            _Cliente = value
        End Set
    End Property
    ''' <summary>
    ''' Every column is qualified with the alias c, so any query that uses this list must name the
    ''' table as c. These names are the columns CargarFila reads by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fechahora,c.cupo_ley,c.utilizado,c.html_ecom,c.entidad_id"
        End Get
    End Property
    Public Sub New()
        Me.id = 0
        ' The 1900 timestamp marks "no date", and CargarFila uses the same value when the column
        ' is NULL.
        Me.fechahora = "1900-01-01 00:00:00"
        Me.cupo_ley = 0
        Me.utilizado = 0
        Me.html_ecom = ""
        Me.entidad_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached ayuda_economica list and cliente
    ''' are not carried over, so the copy loads them again on first access.
    ''' </summary>
    Public Function Clone() As cupo_historico
        Dim O As New cupo_historico
        With O
            .id = Me.id
            .fechahora = Me.fechahora
            .cupo_ley = Me.cupo_ley
            .utilizado = Me.utilizado
            .html_ecom = Me.html_ecom
            .entidad_id = Me.entidad_id
            .EstadoFila = Me.EstadoFila
        End With
        Return O
    End Function
    ''' <summary>
    ''' Reads the whole table with no filter or order, so the list follows whatever order the server
    ''' returns.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cupo_historico)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of cupo_historico)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM cupo_historico c"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cupo_historico))
        ' An empty table leaves Lista as it was, so FillList returns an empty list rather than
        ' Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New cupo_historico
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cupo_historico)
        ' Every column is checked for DBNull before conversion, and the fallback equals the
        ' constructor default. A row whose cupo_ley is NULL therefore loads as 0, the same value
        ' Insert turns into NULL.
        If Not Fila.Item("id") Is DBNull.Value Then O.id = CInt(Fila.Item("id")) Else O.id = 0
        ' The date goes through its string form and DateTime.Parse, so parsing depends on the
        ' current culture's date format.
        If Not Fila.Item("fechahora") Is DBNull.Value Then O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString) Else O.fechahora = "1900-01-01 00:00:00"
        If Not Fila.Item("cupo_ley") Is DBNull.Value Then O.cupo_ley = CDec(Fila.Item("cupo_ley")) Else O.cupo_ley = 0
        If Not Fila.Item("utilizado") Is DBNull.Value Then O.utilizado = CDec(Fila.Item("utilizado")) Else O.utilizado = 0
        If Not Fila.Item("html_ecom") Is DBNull.Value Then O.html_ecom = CStr(Fila.Item("html_ecom")) Else O.html_ecom = ""
        If Not Fila.Item("entidad_id") Is DBNull.Value Then O.entidad_id = CInt(Fila.Item("entidad_id")) Else O.entidad_id = 0
    End Sub
    Public Sub FillBycupo_historico(ByVal [Id] As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM cupo_historico c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", [Id])
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' When no row matches, the object keeps its current values, so callers cannot tell
                ' "not found" from the returned state alone.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Cmm As New MySqlCommand
        Dim Prm As New MySqlParameter
        Dim localTrans As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' A transaction passed by the caller is only used, never committed or rolled back
            ' here; the caller owns it. Without one, the method starts and finishes its own
            ' transaction.
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction Else localTrans = _tran
            Cmm.Transaction = localTrans
            Cmm.Connection = _Conexion
            Try
                ' id is left out of the column list, so the database assigns it.
                Cmm.CommandText = "INSERT INTO cupo_historico (fechahora,cupo_ley,utilizado,html_ecom,entidad_id) VALUES (?fechahora,?cupo_ley,?utilizado,?html_ecom,?entidad_id)"
                Prm = Cmm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Prm.Value = Me.fechahora
                Prm = Cmm.Parameters.Add("?cupo_ley", MySqlDbType.Decimal, 10)
                ' A zero quota is sent as NULL. For example, cupo_ley = 0 stores NULL and reloads
                ' as 0, while 1500.50 is stored as is.
                If Me.cupo_ley = 0 Then Prm.Value = DBNull.Value Else Prm.Value = Me.cupo_ley
                Prm = Cmm.Parameters.Add("?utilizado", MySqlDbType.Decimal, 10)
                If Me.utilizado = 0 Then Prm.Value = DBNull.Value Else Prm.Value = Me.utilizado
                Prm = Cmm.Parameters.Add("?html_ecom", MySqlDbType.Text, 0)
                If Me.html_ecom = "" Then Prm.Value = DBNull.Value Else Prm.Value = Me.html_ecom
                Prm = Cmm.Parameters.Add("?entidad_id", MySqlDbType.Int32, 32)
                ' entidad_id is always sent as a number, so 0 is stored as 0, not NULL, unlike the
                ' decimal and text columns.
                Prm.Value = Me.entidad_id
                Cmm.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                ' The rethrown exception carries only the message. The original exception type and
                ' inner details do not reach the caller.
                Throw New Exception(ex.Message)
            End Try
            ' Inside a caller's transaction, the new id is visible here even though the row is not
            ' yet committed.
            Me.id = CInt(Cmm.LastInsertedId)
            Return CInt(Cmm.LastInsertedId)
        Finally
            If Not Cmm Is Nothing Then
                Cmm.Dispose()
            End If
        End Try
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Cmm As New MySqlCommand
        Dim Prm As New MySqlParameter
        Dim localTrans As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction Else localTrans = _tran
            Cmm.Transaction = localTrans
            Cmm.Connection = _Conexion
            Try
                Cmm.CommandText = "UPDATE cupo_historico SET fechahora=?fechahora,cupo_ley=?cupo_ley,utilizado=?utilizado,html_ecom=?html_ecom,entidad_id=?entidad_id WHERE id=?id"
                ' The id in the WHERE clause is the only key. If id is 0 or matches no row, the
                ' statement changes nothing and the method still returns True.
                Prm = Cmm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.id
                Prm = Cmm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Prm.Value = Me.fechahora
                Prm = Cmm.Parameters.Add("?cupo_ley", MySqlDbType.Decimal, 10)
                If Me.cupo_ley = 0 Then Prm.Value = DBNull.Value Else Prm.Value = Me.cupo_ley
                Prm = Cmm.Parameters.Add("?utilizado", MySqlDbType.Decimal, 10)
                If Me.utilizado = 0 Then Prm.Value = DBNull.Value Else Prm.Value = Me.utilizado
                Prm = Cmm.Parameters.Add("?html_ecom", MySqlDbType.Text, 0)
                If Me.html_ecom = "" Then Prm.Value = DBNull.Value Else Prm.Value = Me.html_ecom
                Prm = Cmm.Parameters.Add("?entidad_id", MySqlDbType.Int32, 32)
                Prm.Value = Me.entidad_id
                Cmm.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True only means no exception was raised. The affected row count is not checked.
            Return True
        Finally
            If Not Cmm Is Nothing Then Cmm.Dispose()
        End Try
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Cmm As New MySqlCommand
        Dim Prm As New MySqlParameter
        Dim localTrans As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction Else localTrans = _tran
            Cmm.Transaction = localTrans
            Cmm.Connection = _Conexion

            Try
                ' With id 0, the id is sent as NULL, so the database assigns a new key and a row
                ' is inserted. With a non-zero id that already exists, the duplicate-key branch
                ' overwrites every other column of that row.
                Cmm.CommandText = "INSERT INTO cupo_historico (id,fechahora,cupo_ley,utilizado,html_ecom,entidad_id) VALUES (?id,?fechahora,?cupo_ley,?utilizado,?html_ecom,?entidad_id)" & vbCrLf &
                " ON DUPLICATE KEY UPDATE fechahora=?fechahora,cupo_ley=?cupo_ley,utilizado=?utilizado,html_ecom=?html_ecom,entidad_id=?entidad_id"
                Prm = Cmm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then Prm.Value = DBNull.Value Else Prm.Value = Me.id
                Prm = Cmm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Prm.Value = Me.fechahora
                Prm = Cmm.Parameters.Add("?cupo_ley", MySqlDbType.Decimal, 10)
                If Me.cupo_ley = 0 Then Prm.Value = DBNull.Value Else Prm.Value = Me.cupo_ley
                Prm = Cmm.Parameters.Add("?utilizado", MySqlDbType.Decimal, 10)
                If Me.utilizado = 0 Then Prm.Value = DBNull.Value Else Prm.Value = Me.utilizado
                Prm = Cmm.Parameters.Add("?html_ecom", MySqlDbType.Text, 0)
                If Me.html_ecom = "" Then Prm.Value = DBNull.Value Else Prm.Value = Me.html_ecom
                Prm = Cmm.Parameters.Add("?entidad_id", MySqlDbType.Int32, 32)
                Prm.Value = Me.entidad_id
                Cmm.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The id is copied back only when the driver reports a positive generated key, so an
            ' update of an existing row keeps the id the object already had. The raw value is
            ' still returned, so callers should not use the return value as a success flag.
            If Cmm.LastInsertedId > 0 Then Me.id = CInt(Cmm.LastInsertedId)
            Return CInt(Cmm.LastInsertedId)
        Finally
            If Not Cmm Is Nothing Then Cmm.Dispose()
        End Try
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Cmm As New MySqlCommand
        Dim Prm As New MySqlParameter
        Dim localTrans As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction Else localTrans = _tran
            Cmm.Transaction = localTrans
            Cmm.Connection = _Conexion
            Try
                Cmm.CommandText = "DELETE FROM cupo_historico WHERE id=?id"
                Prm = Cmm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' The object's fields are left as they are after the delete, so calling Insert
                ' afterwards would add a new row with a new id.
                Prm.Value = Me.id
                Cmm.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' As in Update, True is returned even when no row had this id.
            Return True
        Finally
            If Not Cmm Is Nothing Then Cmm.Dispose()
        End Try
    End Function
    Public ReadOnly Property v_Disponible As Decimal
        Get
            ' Remaining quota, computed from the fields on each read. For example, cupo_ley 1000
            ' and utilizado 250 give 750. The result is negative when utilizado is greater than
            ' cupo_ley.
            Return cupo_ley - utilizado
        End Get
    End Property
    ''' <summary>
    ''' Loads the entity's most recent record by fechahora. When two rows share the latest
    ''' timestamp, LIMIT 1 keeps only one of them, and which one is not fixed. When the entity has
    ''' no rows, the object keeps its previous values.
    ''' </summary>
    Public Sub FillByClienteLast(ByVal entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & vbCrLf &
                " FROM cupo_historico c" & vbCrLf
                .CommandText &= "WHERE entidad_id=?entidad_id ORDER BY fechahora DESC LIMIT 1"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Da.Fill(Dt)
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
End Class
