' Maps rows of the billete table (serial number, denomination, currency id) to objects and writes
' objects back to it. The shared FillList* functions build a MySqlCommand, fill a DataTable
' through a data adapter and hand it to CargarLista, which makes one new object per row through
' CargarFila. FillBybillete and FillByDatosBillete also use CargarFila, but load the current
' object instead. Insert, Update, InsertUpdate and Delete follow one pattern: open the connection
' if needed, use the caller's transaction or start and commit their own, and rethrow any failure
' as a plain Exception. Moneda, lst_BilleteMovimiento and lstBilletes load on first read, using
' the shared ClsEnumerados and ClsVariablesSesion instances for the currency list, the connection
' and the current branch.
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient

Public Class billete

    Private _id As Integer
    Private _nro_serie As String
    Private _denominacion As Integer
    Private _moneda_id As Integer
    ''' <summary>
    ''' Kept in memory only: Clone copies it, but no query here reads or writes it, and the
    ''' constructor leaves it at the default Char.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache for the Moneda property. It stays Nothing until the first read.
    ''' </summary>
    Private _Moneda As moneda

    ''' <summary>
    ''' Cache for lst_BilleteMovimiento. Assigning Nothing through the property makes the next read
    ''' query again.
    ''' </summary>
    Private _lst_BilleteMovimiento As List(Of billete_movimiento)
    ''' <summary>
    ''' Cache for lstBilletes. CargarBilletes overwrites it directly.
    ''' </summary>
    Private _lstBillete As List(Of billete)

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property nro_serie() As String
        Get
            Return _nro_serie
        End Get
        Set(ByVal value As String)
            _nro_serie = value
        End Set
    End Property

    Public Property denominacion() As Integer
        Get
            Return _denominacion
        End Get
        Set(ByVal value As Integer)
            _denominacion = value
        End Set
    End Property

    Public Property moneda_id() As Integer
        Get
            Return _moneda_id
        End Get
        Set(ByVal value As Integer)
            _moneda_id = value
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
    ''' Resolved once and then cached. If moneda_id changes after the first read, the old moneda is
    ''' still returned until Nothing is assigned to this property.
    ''' </summary>
    Public Property Moneda() As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New moneda()
                ' With the default moneda_id of 0 no lookup is made, so the caller gets an empty
                ' moneda rather than Nothing.
                If _moneda_id > 0 Then
                    ' An id missing from the enumerated list leaves the empty moneda.
                    _Moneda = If(ClsEnumerados.Instancia.lst_Moneda.FirstOrDefault(Function(m) m.id = moneda_id), _Moneda)
                End If
            End If
            Return _Moneda
        End Get
        Set(ByVal value As moneda)
            _Moneda = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the movements of this note on first read, using the current _id and the session
    ''' connection. On a new object the lookup runs with id 0.
    ''' </summary>
    Public Property lst_BilleteMovimiento() As List(Of billete_movimiento)
        Get
            If _lst_BilleteMovimiento Is Nothing Then
                _lst_BilleteMovimiento = New List(Of billete_movimiento)
                With ClsVariablesSesion.Instancia
                    _lst_BilleteMovimiento = billete_movimiento.FillListByBillete(Me._id, .getConn)
                End With
            End If
            Return _lst_BilleteMovimiento
        End Get
        Set(ByVal value As List(Of billete_movimiento))
            _lst_BilleteMovimiento = value
        End Set
    End Property
    ''' <summary>
    ''' Has nothing to do with this note's own data. It lists every available note at the session's
    ''' branch with no filters, and keeps the result cached until it is reassigned or CargarBilletes
    ''' runs.
    ''' </summary>
    Public Property lstBilletes As List(Of billete)
        Get
            If _lstBillete Is Nothing Then
                _lstBillete = New List(Of billete)
                With ClsVariablesSesion.Instancia
                    _lstBillete = FillListDisponibles(.getConn)
                End With
            End If
            Return _lstBillete
        End Get
        Set(ByVal value As List(Of billete))
            _lstBillete = value
        End Set
    End Property

    ''' <summary>
    ''' Every query here aliases billete as b so that this list works. CargarFila reads these same
    ''' four column names from each result row.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "b.id,b.nro_serie,b.denominacion,b.moneda_id"
        End Get
    End Property

    ''' <summary>
    ''' EstadoFila is not set here. The zero id is what InsertUpdate takes as "no id yet".
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.nro_serie = ""

        Me.denominacion = 0

        Me.moneda_id = 0


    End Sub

    ''' <summary>
    ''' Returns every row with no filter. An empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of billete)
        Using Comm As New MySqlCommand
            Dim _List As New List(Of billete)

            Comm.CommandText = "SELECT " & CAMPOS & " FROM billete b"
            Comm.Connection = _Conexion
            Dim DA As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            DA.Fill(Dt)

            CargarLista(Dt, _List)

            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Same as FillList, but only for notes of one currency.
    ''' </summary>
    Public Shared Function FillListByMoneda(moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of billete)
        Using Comm As New MySqlCommand
            Dim _List As New List(Of billete)

            Comm.CommandText = "SELECT " & CAMPOS & " FROM billete b" & vbCrLf
            With Comm
                .CommandText += "WHERE moneda_id = ?moneda_id"
                .Parameters.AddWithValue("?moneda_id", moneda_id)
                .Connection = _Conexion
            End With

            Dim DA As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            DA.Fill(Dt)

            CargarLista(Dt, _List)

            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given and never clears it. An empty table leaves the list as it
    ''' was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of billete))
        If Dt.Rows.Count > 0 Then
            For Each F As DataRow In Dt.Rows
                Dim Clase As New billete
                CargarFila(F, Clase)
                Lista.Add(Clase)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL column becomes Nothing, which is 0 for the Integer fields and an empty string for the
    ''' serial. So a NULL id reads the same as an unsaved object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As billete)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = Nothing
        If Fila("nro_serie") IsNot DBNull.Value Then O.nro_serie = Fila("nro_serie") Else O.nro_serie = ""
        If Fila("denominacion") IsNot DBNull.Value Then O.denominacion = Fila("denominacion") Else O.denominacion = Nothing
        If Fila("moneda_id") IsNot DBNull.Value Then O.moneda_id = Fila("moneda_id") Else O.moneda_id = Nothing

    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this object. If no row matches, every field keeps its
    ''' current value.
    ''' </summary>
    Public Sub FillBybillete(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM billete b WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)

            Dim DA As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            DA.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)

                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields. The cached Moneda and the lists are not copied, so the clone
    ''' loads its own on first read.
    ''' </summary>
    Public Overloads Function Clone() As billete
        Dim Clase As New billete
        With Clase
            .id = Me.id
            .nro_serie = Me.nro_serie
            .denominacion = Me.denominacion
            .moneda_id = Me.moneda_id
            .EstadoFila = Me.EstadoFila
        End With
        Return Clase
    End Function

    ''' <summary>
    ''' The id is not sent; the database generates it. The new id is stored in Me.id and also
    ''' returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing
                           ) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim comm As New MySqlCommand

        Try
            ' The connection is opened when needed but never closed here. It stays open for the
            ' caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

            ' With a caller's transaction, this method neither commits nor rolls back; the caller
            ' owns the transaction. Without one, it commits or rolls back its own.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran

            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = ("INSERT INTO billete " +
                    "(nro_serie,denominacion,moneda_id) " +
                    "VALUES (?nro_serie,?denominacion,?moneda_id)")

                comm.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 18).Value = Me.nro_serie
                ' denominacion and moneda_id are sent as unsigned 24-bit values, so they must be
                ' between 0 and 16,777,215.
                comm.Parameters.Add("?denominacion", MySqlDbType.UInt24, 5).Value = Me.denominacion
                comm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Only the message survives. Callers that catch specific MySqlException types
                ' receive a System.Exception instead.
                Throw New Global.System.Exception(ex.Message)
            End Try
            ' Read after the commit from the same command. The Long value is narrowed to Integer
            ' for id.
            Me.id = comm.LastInsertedId
            Return comm.LastInsertedId
        Finally
            If comm IsNot Nothing Then comm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Matches the row by id and overwrites the three data columns. It returns True even if no row
    ''' matched: with id 0, nothing changes and the result is still True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing
                           ) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim comm As New MySqlCommand

        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran

            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = "UPDATE billete SET nro_serie=?nro_serie,denominacion=?denominacion,moneda_id=?moneda_id WHERE id=?id"
                comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id

                comm.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 18).Value = Me.nro_serie
                comm.Parameters.Add("?denominacion", MySqlDbType.UInt24, 5).Value = Me.denominacion
                comm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Global.System.Exception(ex.Message)

            End Try

            Return True
        Finally
            If comm IsNot Nothing Then comm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works as an upsert. A zero id sends NULL so the database generates a new row. A nonzero id
    ''' inserts the row with that id, or, if a row with that key already exists, updates its
    ''' columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing
                           ) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim comm As New MySqlCommand

        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran

            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = ("INSERT INTO billete " +
                    "(id,nro_serie,denominacion,moneda_id) " +
                    "VALUES (?id,?nro_serie,?denominacion,?moneda_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE nro_serie=?nro_serie,denominacion=?denominacion,moneda_id=?moneda_id")

                Param = comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' In VB, comparing an Integer to Nothing is the same as comparing it to 0. So id 0
                ' becomes a database NULL here.
                If Me.id = Nothing Then Param.Value = DBNull.Value Else Param.Value = Me.id

                Param = comm.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 18)
                Param.Value = Me.nro_serie
                Param = comm.Parameters.Add("?denominacion", MySqlDbType.UInt24, 5)
                Param.Value = Me.denominacion
                Param = comm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                Param.Value = Me.moneda_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Global.System.Exception(ex.Message)

            End Try
            ' When the command reports no generated id (0), for example when an existing row was
            ' updated, Me.id keeps its value. Callers should then read id rather than the return
            ' value.
            If comm.LastInsertedId > 0 Then Me.id = comm.LastInsertedId
            Return comm.LastInsertedId
        Finally
            If comm IsNot Nothing Then comm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by id and returns True whether or not a row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing
                           ) As Boolean

        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim comm As New MySqlCommand

        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran

            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = "DELETE FROM billete WHERE id=?id"
                comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Global.System.Exception(ex.Message)

            End Try

            Return True
        Finally
            If comm IsNot Nothing Then comm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the cached list of available notes with a fresh query on the connection passed in.
    ''' </summary>
    Public Sub CargarBilletes(conexion As MySqlConnection)
        _lstBillete = FillListDisponibles(conexion)
    End Sub

    ''' <summary>
    ''' These read-only values all go through Moneda. Reading any of them triggers its lookup on
    ''' first use and reflects the cached moneda, not a later change to moneda_id.
    ''' </summary>
    Public ReadOnly Property v_BaseOmonedaId() As String
        Get
            Return Me.Moneda.v_Base_o_Moneda.id
        End Get
    End Property
    Public ReadOnly Property v_monedaNombre() As String
        Get
            Return Me.Moneda.nombre
        End Get
    End Property
    Public ReadOnly Property v_monedaBaseNombre() As String
        Get
            Return Me.Moneda.v_Base_o_Moneda.nombre
        End Get
    End Property
    Public ReadOnly Property v_monedaBaseSimbolo() As String
        Get
            Return Me.Moneda.v_Base_o_Moneda.simbolo
        End Get
    End Property

    ''' <summary>
    ''' The join returns one row per matching movement. A note with two movements in the same
    ''' process appears twice in the list.
    ''' </summary>
    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of billete)
        Using Comm As New MySqlCommand
            Dim _List As New List(Of billete)

            Comm.CommandText = "SELECT " & CAMPOS & " FROM billete b" & vbCrLf
            With Comm
                .CommandText += "JOIN billete_movimiento bm ON bm.billete_id=b.id AND bm.proceso_id=?proceso_id" & vbCrLf
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
            End With

            Dim DA As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            DA.Fill(Dt)

            CargarLista(Dt, _List)

            Return _List
        End Using
    End Function

    ''' <summary>
    ''' A note counts as available when its latest movement is an INGRESO at the session's current
    ''' branch. Each optional filter is left out at its default: 0 for the numbers and an empty
    ''' string for the serial.
    ''' </summary>
    Public Shared Function FillListDisponibles(ByRef _Conexion As MySqlConnection,
                                               Optional moneda_id As Integer = 0,
                                               Optional odenominacion As Integer = 0,
                                               Optional nro_serie As String = ""
                                               ) As List(Of billete)
        Using Comm As New MySqlCommand
            Dim _List As New List(Of billete)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM billete b" & vbCrLf
                ' The subquery picks the movement with the highest id for each note. Example: a
                ' note with movements 10 (INGRESO) and 15 (another type) joins only to 15, so it
                ' is left out.
                .CommandText += "JOIN billete_movimiento bm ON bm.billete_id=b.id AND bm.id = (SELECT id FROM billete_movimiento bm WHERE bm.billete_id=b.id ORDER BY id DESC LIMIT 1)" & vbCrLf
                .CommandText += "WHERE  bm.tipo ='INGRESO' AND bm.sucursal_id=?sucursal_id"
                If moneda_id <> 0 Then
                    .CommandText += " AND moneda_id=?moneda_id" & vbCrLf
                    .Parameters.AddWithValue("?moneda_id", moneda_id)
                End If
                If odenominacion <> 0 Then
                    .CommandText += " AND denominacion=?denominacion" & vbCrLf
                    .Parameters.AddWithValue("?denominacion", odenominacion)
                End If
                If nro_serie <> "" Then
                    .CommandText += " AND nro_serie LIKE ?nro_serie" & vbCrLf
                    ' Prefix match: "AB12" becomes "AB12%" and matches "AB12345". Any % or _ typed
                    ' by the caller also acts as a wildcard.
                    .Parameters.AddWithValue("?nro_serie", nro_serie & "%")
                End If
                ' Read from the session at call time, so the session's Sucursal must be set before
                ' this runs.
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Connection = _Conexion
            End With

            Dim DA As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            DA.Fill(Dt)

            CargarLista(Dt, _List)

            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Returns one object per denomination of the currency. Only denominacion and moneda_id are
    ''' meaningful; id and serial come from whichever row MySQL picks in each group.
    ''' </summary>
    Public Shared Function FillListDenominaciones(ByRef _Conexion As MySqlConnection,
                                                  moneda_id As Integer
                                                  ) As List(Of billete)
        Using Comm As New MySqlCommand
            Dim _List As New List(Of billete)

            Comm.CommandText = "SELECT " & CAMPOS & " FROM billete b" & vbCrLf
            With Comm
                .CommandText += "WHERE moneda_id = ?moneda_id GROUP BY denominacion "
                .Parameters.AddWithValue("?moneda_id", moneda_id)
                .Connection = _Conexion
            End With

            Dim DA As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            DA.Fill(Dt)

            CargarLista(Dt, _List)

            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Needs an exact match on all three values. If none is found, the object is unchanged, so on a
    ''' new object an id still at 0 means "not found".
    ''' </summary>
    Public Sub FillByDatosBillete(moneda_id As Integer, denominacion As Integer, nro_serie As String, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM billete b WHERE moneda_id=?moneda_id AND denominacion=?denominacion AND nro_serie=?nro_serie"
            Comm.Connection = _Conexion
            With Comm
                .Parameters.AddWithValue("moneda_id", moneda_id)
                .Parameters.AddWithValue("denominacion", denominacion)
                .Parameters.AddWithValue("nro_serie", nro_serie)
            End With
            Dim DA As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            DA.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)

                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

End Class
