''' <summary>
''' Maps one row of the prepago_vale table to a mutable object. Select queries fill its scalar
''' fields, and Insert, Update, InsertUpdate and Delete write them back, each either inside a
''' transaction the caller passes or in one it opens and commits itself. The related
''' prefactura_pago, the convenio and the list of prepago_vale_linea rows are loaded lazily on first
''' read, using the session connection or the shared convenio list, and then cached in private
''' fields. The read-only v properties build display text and amounts from those cached objects, so
''' reading them can trigger a database query.
''' </summary>
Public Class prepago_vale
    Private _id As Int32
    Private _cuotas As Int32
    Private _entidad_id As Int32
    Private _prefactura_pago_id As Int32
    ''' <summary>
    ''' Row-state marker that no database method here reads or writes; only Clone copies it, and New
    ''' leaves it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache fields for the lazy properties below: Nothing means not loaded yet, and once filled
    ''' they are never refreshed automatically.
    ''' </summary>
    Private _Prefactura_pago As prefactura_pago
    Private _Convenio As convenio
    Private _lstPrepagoValeLinea As List(Of prepago_vale_linea)

    Public Property id As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property
    Public Property cuotas As Int32
        Get
            Return _cuotas
        End Get
        Set(value As Int32)
            _cuotas = value
        End Set
    End Property
    Public Property entidad_id As Integer
        Get
            Return _entidad_id
        End Get
        Set(value As Integer)
            _entidad_id = value
        End Set
    End Property
    Public Property prefactura_pago_id As Int32
        Get
            Return _prefactura_pago_id
        End Get
        Set(value As Int32)
            _prefactura_pago_id = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property Prefactura_pago As prefactura_pago
        Get
            ' On first read, a blank prefactura_pago is created and cached even when
            ' prefactura_pago_id is 0, so changing the id afterwards has no effect until this
            ' property is set back to Nothing.
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If _prefactura_pago_id > 0 Then
                    _Prefactura_pago.FillByprefactura_pago(_prefactura_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Prefactura_pago
        End Get
        Set(value As prefactura_pago)
            _Prefactura_pago = value
        End Set
    End Property

    Public Property Convenio As convenio

        Get
            ' Resolves entidad_id against the in-memory ClsEnumerados convenio list instead of the
            ' database; when the id is 0 or not in the list, a blank convenio is cached and
            ' returned, never Nothing.
            If _Convenio Is Nothing Then
                _Convenio = New convenio
                If _entidad_id > 0 Then
                    Dim ConvenioEncontrado As convenio = ClsEnumerados.Instancia.lstConvenios.Find(Function(x) x.id = _entidad_id)

                    If ConvenioEncontrado IsNot Nothing Then
                        _Convenio = ConvenioEncontrado
                    End If
                End If
            End If
            Return _Convenio
        End Get
        Set(value As convenio)
            _Convenio = value
        End Set
    End Property

    Public Property lstPrepagoValeLinea As List(Of prepago_vale_linea)
        Get
            ' Queries lines by the current id, so reading this before the row is saved (id 0)
            ' caches whatever id 0 returns; assign Nothing to force a reload after Insert.
            If _lstPrepagoValeLinea Is Nothing Then
                _lstPrepagoValeLinea = prepago_vale_linea.FillListByPrepago_vale(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstPrepagoValeLinea
        End Get
        Set(value As List(Of prepago_vale_linea))
            _lstPrepagoValeLinea = value
        End Set
    End Property

    ''' <summary>
    ''' Column list prefixed with the alias p, so every SELECT that uses it must alias the table as
    ''' p; CargarFila reads the resulting columns by these unprefixed names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.cuotas,p.entidad_id,p.prefactura_pago_id"
        End Get
    End Property
    ''' <summary>
    ''' Zero in id marks an unsaved object, which InsertUpdate relies on to send NULL and let the
    ''' database assign the key.
    ''' </summary>
    Public Sub New()
        id = 0
        cuotas = 0
        entidad_id = 0
        prefactura_pago_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields; the clone's related objects and line list start empty and are
    ''' reloaded lazily from the copied ids.
    ''' </summary>
    Public Function Clone() As prepago_vale
        Dim Clon As New prepago_vale
        Clon.id = Me.id
        Clon.cuotas = Me.cuotas
        Clon.entidad_id = Me.entidad_id
        Clon.prefactura_pago_id = Me.prefactura_pago_id
        Clon.EstadoFila = Me.EstadoFila
        Return Clon
    End Function
    ''' <summary>
    ''' Reads every row of the table. The data adapter opens a closed connection for the fill and
    ''' closes it again, so the caller need not open it.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of prepago_vale)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Dta As MySql.Data.MySqlClient.MySqlDataAdapter
            Dim Dt As New DataTable
            Dim Lista As New List(Of prepago_vale)
            Comando.CommandText = String.Concat("SELECT ", CAMPOS, " FROM prepago_vale p")
            Comando.Connection = _Conexion
            Dta = New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
            Dta.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Loads the first row whose prefactura_pago_id matches into this instance; with no match every
    ''' field keeps its previous value.
    ''' </summary>
    Public Sub FillByPrefactura_Pago(ByVal prefactura_pago_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Dta As MySql.Data.MySqlClient.MySqlDataAdapter
            Dim Dt As New DataTable
            Comando.CommandText = String.Concat("SELECT ", CAMPOS, " FROM prepago_vale p ", _
                                                "WHERE prefactura_pago_id=?prefactura_pago_id")
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("?prefactura_pago_id", prefactura_pago_id)
            Dta = New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
            Dta.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' An empty table leaves Lista unchanged; each row becomes a new prepago_vale appended in the
    ''' order the query returned.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prepago_vale))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New prepago_vale
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A database NULL becomes 0, which the lazy getters treat as no related record, so a null
    ''' foreign key never triggers a lookup.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_vale)
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Fila("cuotas") IsNot DBNull.Value Then O.cuotas = CInt(Fila("cuotas")) Else O.cuotas = 0
        If Fila("entidad_id") IsNot DBNull.Value Then O.entidad_id = CInt(Fila("entidad_id")) Else O.entidad_id = 0
        If Fila("prefactura_pago_id") IsNot DBNull.Value Then O.prefactura_pago_id = CInt(Fila("prefactura_pago_id")) Else O.prefactura_pago_id = 0
    End Sub
    ''' <summary>
    ''' Same pattern as FillByPrefactura_Pago but keyed on the primary key; no match leaves the
    ''' instance unchanged.
    ''' </summary>
    Public Sub FillByprepago_vale(Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Dta As MySql.Data.MySqlClient.MySqlDataAdapter
            Dim Dt As New DataTable
            Comando.CommandText = String.Concat("SELECT ", CAMPOS, " FROM prepago_vale p ", _
                                                "WHERE id=?id")
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dta = New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
            Dta.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Opens the connection if needed and, when no transaction is passed, runs in its own one that
    ''' it commits or rolls back; with a caller transaction, commit and rollback are left to the
    ''' caller. The id column is omitted so the database generates it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO prepago_vale " & _
                "(cuotas,entidad_id,prefactura_pago_id) " & _
                "VALUES (?cuotas,?entidad_id,?prefactura_pago_id)"

                Comando.Parameters.Add("?cuotas", MySql.Data.MySqlClient.MySqlDbType.Int16, 4).Value = Me.cuotas
                Comando.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.entidad_id
                Comando.Parameters.Add("?prefactura_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.prefactura_pago_id

                Comando.ExecuteNonQuery()

                ' Committing only the self-owned transaction keeps a caller's multi-statement
                ' transaction intact.
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' Rethrows as a plain Exception carrying only the message, so callers cannot catch
                ' database-specific exception types here.
                Throw New Exception(ex.Message)
            End Try
            ' The generated key is copied into id so later Update, Delete or lstPrepagoValeLinea
            ' calls target the new row.
            id = Comando.LastInsertedId
            Return Comando.LastInsertedId
        Finally
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same connection and transaction handling as Insert; returns True whenever the command runs,
    ''' whether or not a row with this id existed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "UPDATE prepago_vale SET " & _
                "cuotas=?cuotas," & _
                "entidad_id=?entidad_id," & _
                "prefactura_pago_id=?prefactura_pago_id " & _
                "WHERE id=?id"
                Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.id

                Comando.Parameters.Add("?cuotas", MySql.Data.MySqlClient.MySqlDbType.Int16, 4).Value = Me.cuotas
                Comando.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.entidad_id
                Comando.Parameters.Add("?prefactura_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.prefactura_pago_id

                Comando.ExecuteNonQuery()

                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upsert: an id of 0 is sent as NULL so the database inserts a new row with a generated key,
    ''' while a non-zero id that already exists updates that row's three columns instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO prepago_vale " & _
                "(id,cuotas,entidad_id,prefactura_pago_id) " & _
                "VALUES (?id,?cuotas,?entidad_id,?prefactura_pago_id)" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE cuotas=?cuotas,entidad_id=?entidad_id,prefactura_pago_id=?prefactura_pago_id"

                P = Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.id = 0 Then P.Value = DBNull.Value Else P.Value = Me.id
                P = Comando.Parameters.Add("?cuotas", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                P.Value = Me.cuotas
                P = Comando.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.entidad_id
                P = Comando.Parameters.Add("?prefactura_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.prefactura_pago_id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the command reports a positive generated key; for
            ' example, saving a new object that receives key 57 sets id to 57, while a report of 0
            ' keeps the existing id.
            If Comando.LastInsertedId > 0 Then
                id = Comando.LastInsertedId
            End If
            Return Comando.LastInsertedId
        Finally
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the current id and returns True even if no row matched; the in-memory fields and
    ''' caches stay as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "DELETE FROM prepago_vale WHERE id=?id"
                Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reading this forces the Convenio lookup; for an unknown entidad_id it returns the name of a
    ''' blank convenio.
    ''' </summary>
    Public ReadOnly Property vConvenio As String
        Get
            Return Convenio.nombre
        End Get
    End Property

    ''' <summary>
    ''' Joins the distinct nro_comprobante values of the lines with ", ". For example, lines A, B, A
    ''' give "A, B, ", and removing the last two characters gives "A, B"; no lines give an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property vNroComprobante As String
        Get
            Dim NumeroPrepago As String = ""
            If lstPrepagoValeLinea.Count > 0 Then
                For Each NumeroComprobante As String In lstPrepagoValeLinea.Select(Function(l) l.nro_comprobante).Distinct.ToList
                    NumeroPrepago &= NumeroComprobante & ", "
                Next
                If NumeroPrepago.Length > 0 Then
                    NumeroPrepago = NumeroPrepago.Remove(NumeroPrepago.Length - 2)
                End If
            End If
            Return NumeroPrepago
        End Get
    End Property

    Public ReadOnly Property vImporteCuota As Decimal
        Get
            ' The first line's importe is taken as the installment amount, so the result depends
            ' on the order FillListByPrepago_vale returns; with no lines it is 0.
            If lstPrepagoValeLinea.Count > 0 Then
                Return lstPrepagoValeLinea.First.importe
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property vImporteTotal As Decimal
        Get
            ' Sum over all lines, giving 0 for an empty list; reading it loads the lines if they
            ' are not cached yet.
            Return lstPrepagoValeLinea.Sum(Function(x) x.importe)
        End Get
    End Property
End Class
