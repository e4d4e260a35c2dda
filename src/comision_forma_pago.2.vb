''' <summary>
''' Maps one row of the comision_forma_pago table, which pairs a comision id with a forma_pago id,
''' between MySQL and memory. The static FillList variants run a SELECT built on the shared CAMPOS
''' column list and fill a DataTable. CargarLista then turns each row into an instance through
''' CargarFila. The instance methods Insert, Update, InsertUpdate and Delete bind the two ids as
''' parameters and either join a caller's transaction or run in one of their own. Forma_pago and
''' Comision resolve the ids lazily against lists cached in ClsEnumerados.Instancia instead of
''' querying the database.
''' </summary>
Public Class comision_forma_pago

#Region "VISTAS"

    ''' <summary>
    ''' Reads through Forma_pago, so the first call triggers its lazy lookup; for an unknown id it
    ''' yields the name of a blank forma_pago.
    ''' </summary>
    Public ReadOnly Property v_FormaPagoNombre As String
        Get
            Return Forma_pago.nombre
        End Get
    End Property

#End Region

#Region "CAMPOS"
    Private _comision_id As Int32
    Private _forma_pago_id As Int32
    ''' <summary>
    ''' Copied by Clone, but none of the database methods in this class read or write it.
    ''' </summary>
    Private _EstadoFila As Char

#End Region

#Region "FOREIGN KEY"

    ''' <summary>
    ''' Backing cache for Forma_pago; Nothing means the lookup has not run yet.
    ''' </summary>
    Private _Forma_pago As forma_pago
    Private _Comision As comision
#End Region

#Region "PROPIEDADES"
    Public Property comision_id() As Int32
        Get
            Return _comision_id
        End Get
        Set(ByVal Value As Int32)
            _comision_id = Value
        End Set
    End Property

    Public Property forma_pago_id() As Int32
        Get
            Return _forma_pago_id
        End Get
        Set(ByVal Value As Int32)
            _forma_pago_id = Value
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

#Region "FOREIGN PROPERTYS"
    ''' <summary>
    ''' Resolved from the cached Formas_Pago list, not from the database. A missing id keeps the
    ''' blank forma_pago instead of returning Nothing.
    ''' </summary>
    Public Property Forma_pago() As forma_pago
        Get
            ' The lookup runs only once. After the first get the object is cached, so a later
            ' change to forma_pago_id does not refresh it unless Forma_pago is first set to
            ' Nothing.
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                ' Zero, the value after New or after a NULL column, skips the search and keeps the
                ' blank object.
                If forma_pago_id > 0 Then
                    Dim Existente As forma_pago = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.id = forma_pago_id)
                    If Existente IsNot Nothing Then _Forma_pago = Existente
                End If
            End If
            Return _Forma_pago
        End Get
        Set(ByVal value As forma_pago)
            _Forma_pago = value
        End Set
    End Property
    Public Property Comision() As comision
        Get
            ' Same pattern against lstComision. A blank comision results when comision_id is 0 or
            ' less or not found, and the result stays cached until the property is set to Nothing.
            If _Comision Is Nothing Then
                _Comision = New comision
                If comision_id > 0 Then
                    Dim Existente As comision = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = comision_id)
                    If Existente IsNot Nothing Then _Comision = Existente
                End If
            End If
            Return _Comision
        End Get
        Set(ByVal value As comision)
            _Comision = value
        End Set
    End Property
#End Region

#Region "METODOS"

    ''' <summary>
    ''' Every SELECT here gives the table the alias c, so these qualified names depend on it.
    ''' CargarFila reads the columns back by the same unqualified names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.comision_id,c.forma_pago_id"
        End Get
    End Property

    Public Sub New()
        comision_id = 0
        forma_pago_id = 0

    End Sub

    ''' <summary>
    ''' Copies only the three scalar fields. The cached Forma_pago and Comision objects are not
    ''' carried over, so the copy resolves them again from the ids on first access.
    ''' </summary>
    Public Function Clone() As comision_forma_pago
        Dim Nuevo = New comision_forma_pago
        With Nuevo
            .comision_id = comision_id
            .forma_pago_id = forma_pago_id
            .EstadoFila = EstadoFila
        End With
        Return Nuevo
    End Function

    ''' <summary>
    ''' Loads every row with no filter and returns an empty list, not Nothing, when the table is
    ''' empty. MySqlDataAdapter.Fill opens a closed connection itself and closes it again
    ''' afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_forma_pago)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of comision_forma_pago)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillList, limited to rows whose forma_pago_id equals the argument; the value is
    ''' bound as a parameter, not joined into the SQL text.
    ''' </summary>
    Public Shared Function FillListByForma_pago(forma_pago_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_forma_pago)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of comision_forma_pago)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c" & vbCrLf
                .CommandText &= "WHERE forma_pago_id = ?forma_pago_id"
                .Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Counterpart of FillListByForma_pago, filtering on comision_id instead.
    ''' </summary>
    Public Shared Function FillListByComision(comision_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_forma_pago)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of comision_forma_pago)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c" & vbCrLf
                .CommandText &= "WHERE comision_id = ?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it. The Count check only avoids
    ''' entering the loop; an empty table leaves the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_forma_pago))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim NewComision_forma_pago As New comision_forma_pago
                CargarFila(Fila, NewComision_forma_pago)
                Lista.Add(NewComision_forma_pago)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL column becomes Nothing, which for Int32 is 0, and the Forma_pago and Comision lookups
    ''' treat 0 as no reference. The Object from the row is converted implicitly, so a value that
    ''' cannot become Int32 throws here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_forma_pago)
        If Fila("comision_id") IsNot DBNull.Value Then
            O.comision_id = Fila("comision_id")
        Else
            O.comision_id = Nothing
        End If
        If Fila("forma_pago_id") IsNot DBNull.Value Then
            O.forma_pago_id = Fila("forma_pago_id")
        Else
            O.forma_pago_id = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Looks up the row matching this instance's current comision_id and forma_pago_id, so both
    ''' must be set before the call. When no row matches, the object is left unchanged.
    ''' </summary>
    Public Sub FillBycomision_forma_pago(Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM comision_forma_pago c WHERE comision_id=?comision_id AND forma_pago_id=?forma_pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Opens the connection if needed and leaves it open. With _tran Nothing, the method owns a new
    ''' transaction and commits or rolls it back itself. With a passed transaction, commit stays
    ''' with the caller and a failure is rethrown without rolling it back. Returns the command's
    ''' LastInsertedId.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim NewParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' BeginTransaction needs _Conexion to be open already. It is opened above when closed.
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran

            With comm
                .Transaction = Tran
                .Connection = _Conexion

                Try
                    .CommandText = "INSERT INTO comision_forma_pago (comision_id,forma_pago_id) VALUES (?comision_id,?forma_pago_id)"
                    NewParam = .Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                    NewParam.Value = comision_id
                    NewParam = .Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    NewParam.Value = forma_pago_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    ' The rethrown exception is a plain Exception carrying only the message.
                    ' Callers therefore cannot catch MySqlException by type, and the inner
                    ' exception is not attached.
                    Throw New Exception(ex.Message)
                End Try

                Return comm.LastInsertedId

            End With

        End Using
    End Function

    ''' <summary>
    ''' Same connection and transaction rules as Insert. SET and WHERE reuse the same two
    ''' parameters, so the row is matched by the current ids. Returns True whenever no exception
    ''' occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim NewParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran

            With comm
                .Transaction = Tran
                .Connection = _Conexion

                Try
                    .CommandText = "UPDATE comision_forma_pago SET comision_id=?comision_id, forma_pago_id=?forma_pago_id" &
                                   " WHERE comision_id=?comision_id AND forma_pago_id=?forma_pago_id"
                    NewParam = .Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                    NewParam.Value = comision_id
                    NewParam = .Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    NewParam.Value = forma_pago_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True

            End With

        End Using
    End Function

    ''' <summary>
    ''' Same transaction rules as Insert. ON DUPLICATE KEY turns a key clash into an update of
    ''' comision_id to its own value, so calling this for a pair that already exists does not raise
    ''' a duplicate-key error.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim NewParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran

            With comm
                .Transaction = Tran
                .Connection = _Conexion

                Try
                    .CommandText = "INSERT INTO comision_forma_pago (comision_id,forma_pago_id) VALUES (?comision_id,?forma_pago_id)" & vbCrLf &
                                   " ON DUPLICATE KEY UPDATE comision_id=VALUES(comision_id)"
                    NewParam = .Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                    NewParam.Value = comision_id
                    NewParam = .Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    NewParam.Value = forma_pago_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                If comm.LastInsertedId > 0 Then comision_id = comm.LastInsertedId
                Return comm.LastInsertedId

            End With

        End Using
    End Function

    ''' <summary>
    ''' Deletes the row holding both current ids under the same transaction rules. It returns True
    ''' whenever no exception is thrown, including when nothing was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim NewParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran

            With comm
                .Transaction = Tran
                .Connection = _Conexion

                Try
                    .CommandText = "DELETE FROM comision_forma_pago WHERE comision_id=?comision_id AND forma_pago_id=?forma_pago_id"
                    NewParam = .Parameters.Add("?comision_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                    NewParam.Value = comision_id
                    NewParam = .Parameters.Add("?forma_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    NewParam.Value = forma_pago_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True

            End With

        End Using
    End Function

#End Region

End Class
