' Maps rows of the tarjeta_liquidacion_linea table to objects that link one tarjeta_liquidacion to
' one pago_tarjeta by id. Shared Fill methods run a SELECT over CAMPOS, load the rows into a
' DataTable, and pass each row through CargarLista and CargarFila to build objects.
' FillBytarjeta_liquidacion_linea instead loads one row into an existing instance. Insert, Update,
' InsertUpdate and Delete write the instance's three ids and share one pattern: open the
' connection if it is closed, use the caller's transaction or start their own, and commit or roll
' back only their own. Related objects are loaded lazily through the session connection when first
' read.
Imports MySql.Data.MySqlClient
Public Class tarjeta_liquidacion_linea
    Inherits pago_tarjeta
    ''' <summary>
    ''' Primary key of the row; 0 means not yet stored, which is how InsertUpdate tells a new row
    ''' from an existing one.
    ''' </summary>
    Dim _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Dim _tarjeta_liquidacion_id As Integer
    Public Property tarjeta_liquidacion_id() As Integer
        Get
            Return _tarjeta_liquidacion_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_liquidacion_id = value
        End Set
    End Property
    Dim _pago_tarjeta_id As Integer
    Public Property pago_tarjeta_id() As Integer
        Get
            Return _pago_tarjeta_id
        End Get
        Set(ByVal value As Integer)
            _pago_tarjeta_id = value
        End Set
    End Property

    ''' <summary>
    ''' Row-state flag kept for callers; nothing in this class reads it, CargarFila never sets it,
    ''' and Clone copies it.
    ''' </summary>
    Dim _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Dim _Pago_tarjeta As pago_tarjeta
    ''' <summary>
    ''' Loads the linked payment on first read. If pago_tarjeta_id is 0 or less, an empty
    ''' pago_tarjeta is cached instead. Once cached, the object is kept even if pago_tarjeta_id
    ''' changes later, so callers must assign Nothing through the setter to force a reload.
    ''' </summary>
    Public Property Pago_tarjeta() As pago_tarjeta
        Get
            If _Pago_tarjeta Is Nothing Then
                _Pago_tarjeta = New pago_tarjeta
                If _pago_tarjeta_id > 0 Then
                    _Pago_tarjeta.FillBypago_tarjeta(_pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_tarjeta
        End Get
        Set(value As pago_tarjeta)
            _Pago_tarjeta = value
        End Set
    End Property
    Dim _Tarjeta_liquidacion As tarjeta_liquidacion
    ''' <summary>
    ''' Same lazy pattern as Pago_tarjeta: loaded on first read through the session connection, and
    ''' a blank instance when tarjeta_liquidacion_id is not positive. The cached object does not
    ''' follow later id changes.
    ''' </summary>
    Public Property Tarjeta_liquidacion() As tarjeta_liquidacion
        Get
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion
                If _tarjeta_liquidacion_id > 0 Then
                    _Tarjeta_liquidacion.FillBytarjeta_liquidacion(_tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(value As tarjeta_liquidacion)
            _Tarjeta_liquidacion = value
        End Set
    End Property

    Dim _lst_TarjetaLiquidacionGastos As List(Of tarjeta_cupon_gastos)
    ''' <summary>
    ''' Never filled by this class; a read only guarantees a non-null list, empty until a caller
    ''' fills or assigns it.
    ''' </summary>
    Public Property lst_TarjetaLiquidacionGastos() As List(Of tarjeta_cupon_gastos)
        Get
            If _lst_TarjetaLiquidacionGastos Is Nothing Then
                _lst_TarjetaLiquidacionGastos = New List(Of tarjeta_cupon_gastos)
            End If
            Return _lst_TarjetaLiquidacionGastos
        End Get
        Set(value As List(Of tarjeta_cupon_gastos))
            _lst_TarjetaLiquidacionGastos = value
        End Set
    End Property
    ''' <summary>
    ''' Columns are prefixed with the alias t, so every query that uses this list must alias the
    ''' table as t. CargarFila reads the columns back by their bare names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id," &
                "t.tarjeta_liquidacion_id," &
                "t.pago_tarjeta_id"
        End Get
    End Property

    ''' <summary>
    ''' Zero ids mean no linked rows: the lazy getters skip loading, and InsertUpdate sends NULL for
    ''' the id.
    ''' </summary>
    Public Sub New()
        id = 0
        tarjeta_liquidacion_id = 0
        pago_tarjeta_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table, unfiltered; the result is an empty list, not Nothing, when
    ''' the table is empty.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        Using oMysqlCommand As New MySqlCommand
            Dim lst As New List(Of tarjeta_liquidacion_linea)
            oMysqlCommand.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t"
            oMysqlCommand.Connection = _Conexion

            Dim oMysqlDataAdapter As New MySqlDataAdapter(oMysqlCommand)
            Dim Dt As New DataTable()
            oMysqlDataAdapter.Fill(Dt)

            CargarLista(Dt, lst)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns every line that references the given payment. The id is bound as a parameter, and no
    ''' match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByPago_tarjeta(ByVal pago_tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        Using oMysqlCommand As New MySqlCommand
            Dim lst As New List(Of tarjeta_liquidacion_linea)
            oMysqlCommand.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t" & vbCrLf
            With oMysqlCommand
                .CommandText &= "WHERE pago_tarjeta_id = ?pago_tarjeta_id"


                .Parameters.AddWithValue("?pago_tarjeta_id", pago_tarjeta_id)

                .Connection = _Conexion
            End With

            Dim oMysqlDataAdapter As New MySqlDataAdapter(oMysqlCommand)
            Dim Dt As New DataTable()
            oMysqlDataAdapter.Fill(Dt)

            CargarLista(Dt, lst)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns every line of one liquidation. The parameter is bound the same way as in
    ''' FillListByPago_tarjeta.
    ''' </summary>
    Public Shared Function FillListByTarjeta_liquidacion(ByVal tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        Using oMysqlCommand As New MySqlCommand
            Dim lst As New List(Of tarjeta_liquidacion_linea)
            oMysqlCommand.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t" & vbCrLf
            With oMysqlCommand
                .CommandText &= "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"


                .Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)

                .Connection = _Conexion
            End With

            Dim oMysqlDataAdapter As New MySqlDataAdapter(oMysqlCommand)
            Dim Dt As New DataTable()
            oMysqlDataAdapter.Fill(Dt)

            CargarLista(Dt, lst)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when no ids are given, so callers must check for
    ''' Nothing. The Remove below also needs at least one id to strip a trailing comma.
    ''' </summary>
    Public Shared Function FillListByTarjetaLiquidacionIds(ByVal TarjetaLiquidacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        If TarjetaLiquidacionIds.Count > 0 Then
            Using oMysqlCommand As New MySqlCommand
                Dim lst As New List(Of tarjeta_liquidacion_linea)
                With oMysqlCommand
                    Dim Ids As String = ""
                    ' Example: ids {3, 7} build "3,7,", and removing the last character gives
                    ' "3,7" for the IN clause.
                    For Each IdLiquidacion As Integer In TarjetaLiquidacionIds
                        Ids = Ids & CStr(IdLiquidacion) & ","
                    Next
                    Ids = Ids.Remove(Ids.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t" & vbCrLf
                    .CommandText &= "WHERE tarjeta_liquidacion_id IN (" & Ids & ")"

                    .Connection = _Conexion

                    Dim oMysqlDataAdapter As New MySqlDataAdapter(oMysqlCommand)
                    Dim Dt As New DataTable()
                    oMysqlDataAdapter.Fill(Dt)

                    CargarLista(Dt, lst)
                End With

                Return lst
            End Using
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it, so rows add to anything already in
    ''' the list; an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_linea))
        If (Dt.Rows.Count > 0) Then
            For Each Dr As DataRow In Dt.Rows
                Dim O As New tarjeta_liquidacion_linea
                CargarFila(Dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each NULL column becomes 0, the same value the constructor uses for no link. EstadoFila and
    ''' the cached related objects are left untouched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("tarjeta_liquidacion_id") IsNot DBNull.Value Then
            O.tarjeta_liquidacion_id = CInt(Fila("tarjeta_liquidacion_id"))
        Else
            O.tarjeta_liquidacion_id = 0
        End If
        If Fila("pago_tarjeta_id") IsNot DBNull.Value Then
            O.pago_tarjeta_id = CInt(Fila("pago_tarjeta_id"))
        Else
            O.pago_tarjeta_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Overwrites this instance's ids from the matching row. If no row matches, the current values
    ''' stay as they were, so callers cannot tell a miss from a hit by the result alone.
    ''' </summary>
    Public Sub FillBytarjeta_liquidacion_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using oMysqlCommand As New MySqlCommand
            oMysqlCommand.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t WHERE id=?id"
            oMysqlCommand.Connection = _Conexion
            oMysqlCommand.Parameters.AddWithValue("id", Id)
            Dim oMysqlDataAdapter As New MySqlDataAdapter(oMysqlCommand)
            Dim Dt As New DataTable()
            oMysqlDataAdapter.Fill(Dt)
            If (Dt.Rows.Count > 0) Then
                CargarFila(Dt.Rows.Item(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the three ids and EstadoFila. The cached Pago_tarjeta, Tarjeta_liquidacion, the
    ''' expense list and inherited pago_tarjeta state are not copied, so the clone reloads related
    ''' objects lazily.
    ''' </summary>
    Public Function Clone() As tarjeta_liquidacion_linea
        Dim Nuevo As New tarjeta_liquidacion_linea
        Nuevo.id = Me.id
        Nuevo.tarjeta_liquidacion_id = Me.tarjeta_liquidacion_id
        Nuevo.pago_tarjeta_id = Me.pago_tarjeta_id
        Nuevo.EstadoFila = Me.EstadoFila
        Return Nuevo
    End Function

    ''' <summary>
    ''' Inserts a new row and lets the table assign the id; any id already set on the object is not
    ''' sent. Returns the new id and also stores it in id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here when closed but never closed by this method, so it
            ' stays open for the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' A transaction passed by the caller is only used, never committed or rolled back
            ' here, so several writes can share it and the caller decides the outcome.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO tarjeta_liquidacion_linea " &
         "(tarjeta_liquidacion_id,pago_tarjeta_id) VALUES " &
         "(?tarjeta_liquidacion_id,?pago_tarjeta_id)"


                cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10).Value = tarjeta_liquidacion_id
                cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.Int32, 10).Value = pago_tarjeta_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch mysqlEx As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Rethrows with only the message text; the original exception type and stack trace
                ' are not carried forward.
                Throw New Exception(mysqlEx.Message)

            End Try

            ' Only reached when the insert succeeded, because the Catch always rethrows.
            Me.id = CInt(cmd.LastInsertedId)

            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Updates the row matched by id. It returns True whenever no exception occurs, including when
    ''' no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE tarjeta_liquidacion_linea SET " &
                    "tarjeta_liquidacion_id=?tarjeta_liquidacion_id," &
                    "pago_tarjeta_id=?pago_tarjeta_id " &
                    "WHERE id=?id"

                cmd.Parameters.Add("?id", MySqlDbType.Int32, 10).Value = Me.id
                cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10).Value = Me.tarjeta_liquidacion_id
                cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.Int32, 10).Value = Me.pago_tarjeta_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch mysqlEx As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(mysqlEx.Message)

            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert. An id of 0 is sent as NULL, so the table assigns a new id. A nonzero id either
    ''' inserts with that id or, if it already exists, updates both link columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO tarjeta_liquidacion_linea " &
             "(id,tarjeta_liquidacion_id,pago_tarjeta_id) VALUES " &
             "(?id,?tarjeta_liquidacion_id,?pago_tarjeta_id)" & vbCrLf &
             " ON DUPLICATE KEY UPDATE tarjeta_liquidacion_id=?tarjeta_liquidacion_id,pago_tarjeta_id=?pago_tarjeta_id"

                oParameter = cmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                If Me.id = 0 Then
                    oParameter.Value = DBNull.Value
                Else
                    oParameter.Value = Me.id
                End If


                oParameter = cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10)
                oParameter.Value = Me.tarjeta_liquidacion_id

                oParameter = cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.Int32, 10)
                oParameter.Value = Me.pago_tarjeta_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch mysqlEx As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(mysqlEx.Message)

            End Try

            ' id is overwritten only when LastInsertedId is positive, so an existing id is kept
            ' when the driver reports 0. The return value is LastInsertedId unchanged, so callers
            ' can receive 0 even when the row was written.
            If cmd.LastInsertedId > 0 Then
                Me.id = CInt(cmd.LastInsertedId)
            End If

            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row matched by id and returns True whenever no exception occurs, even if no row
    ''' matched. The object keeps its id afterward.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM tarjeta_liquidacion_linea WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.Int32, 10).Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch mysqlEx As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(mysqlEx.Message)

            End Try

            Return True
        End Using
    End Function
End Class
