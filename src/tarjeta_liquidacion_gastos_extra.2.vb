' Maps rows of the tarjeta_liquidacion_gastos_extra MySQL table to objects that hold an amount
' plus the ids of a liquidation card, an expense type and a tax, and writes them back. The shared
' FillList queries select the CAMPOS columns into a DataTable and pass it to CargarLista, which
' builds one object per row through CargarFila; FillBytarjeta_liquidacion_gastos_extra loads a
' single row into the current instance instead. Insert, Update, InsertUpdate and Delete open the
' connection if it is closed. Each either joins the caller's transaction or starts, commits and
' rolls back its own, and rethrows failures as a plain Exception. The related objects are resolved
' lazily from the stored ids: expense type and tax from lists in ClsEnumerados.Instancia, and the
' liquidation card by a database read.
Imports Newtonsoft.Json
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class tarjeta_liquidacion_gastos_extra

#Region " Variables Privadas "

    ''' <summary>
    ''' Zero stands for "no value" in these fields: CargarFila turns a NULL column into 0, and the
    ''' write methods send 0 back as NULL for importe, gasto_tipo_id and impuesto_id (and for id in
    ''' InsertUpdate).
    ''' </summary>
    Private _id As Integer
    Private _importe As Decimal
    Private _tarjeta_liquidacion_id As Integer
    Private _gasto_tipo_id As Integer
    Private _impuesto_id As Integer



    ''' <summary>
    ''' Row-state marker that none of the SQL in this class reads or writes; Clone copies it, and
    ''' the constructor leaves it at the default Char.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Caches for the related objects, filled on the first read of the matching property and kept
    ''' afterwards; Clone does not copy them.
    ''' </summary>
    Private _Gasto_tipo As gasto_tipo
    Private _Tarjeta_liquidacion As tarjeta_liquidacion
    Private _impuesto As impuesto

#End Region


#Region " Propiedades Públicas "

    ''' <summary>
    ''' Id - int
    ''' </summary>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    ''' <summary>
    ''' importe - decimal
    ''' </summary>
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal Value As Decimal)
            _importe = Value
        End Set
    End Property

    ''' <summary>
    ''' tarjeta_liquidacion_id - int
    ''' </summary>
    Public Property tarjeta_liquidacion_id() As Integer
        Get
            Return _tarjeta_liquidacion_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_liquidacion_id = Value
        End Set
    End Property

    ''' <summary>
    ''' gasto_tipo_id - int
    ''' </summary>
    Public Property gasto_tipo_id() As Integer
        Get
            Return _gasto_tipo_id
        End Get
        Set(ByVal Value As Integer)
            _gasto_tipo_id = Value
        End Set
    End Property

    ''' <summary>
    ''' impuesto_id - int
    ''' </summary>
    Public Property impuesto_id As Integer
        Get
            Return _impuesto_id
        End Get
        Set(ByVal Value As Integer)
            _impuesto_id = Value
        End Set
    End Property

    ''' <summary>
    ''' EstadoFila - char
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Public Property Gasto_tipo As gasto_tipo
        Get
            ' Caches on first read and never refreshes, so changing gasto_tipo_id later leaves the
            ' old object in place. An id of 0 or less yields an empty gasto_tipo. So does an id
            ' missing from lst_Gasto_tipoTodos.
            If _Gasto_tipo Is Nothing Then
                _Gasto_tipo = New gasto_tipo
                If gasto_tipo_id > 0 Then
                    _Gasto_tipo = If(ClsEnumerados.Instancia.lst_Gasto_tipoTodos.FirstOrDefault(Function(gt As gasto_tipo) gt.id = gasto_tipo_id), _Gasto_tipo)
                End If
            End If
            Return _Gasto_tipo
        End Get
        Set(ByVal value As gasto_tipo)
            _Gasto_tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Caches the same way as Gasto_tipo, but loads by a database read on the session connection
    ''' from ClsVariablesSesion, not the connection passed to this class's other methods. An id of 0
    ''' or less caches an empty tarjeta_liquidacion, and a later change to tarjeta_liquidacion_id
    ''' does not reload it.
    ''' </summary>
    Public Property Tarjeta_liquidacion As tarjeta_liquidacion
        Get
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion
                If tarjeta_liquidacion_id > 0 Then _Tarjeta_liquidacion.FillBytarjeta_liquidacion(tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(ByVal value As tarjeta_liquidacion)
            _Tarjeta_liquidacion = value
        End Set
    End Property

    Public Property Impuesto As impuesto
        Get
            ' Unlike Gasto_tipo, zero is not guarded here: unless lst_impuesto holds an entry with
            ' this exact id, 0 included, an empty impuesto is returned.
            If _impuesto Is Nothing Then
                _impuesto = New impuesto
                _impuesto = If(ClsEnumerados.Instancia.lst_impuesto.FirstOrDefault(Function(i As impuesto) i.id = impuesto_id), _impuesto)
            End If
            Return _impuesto
        End Get
        Set(value As impuesto)
            _impuesto = value
        End Set
    End Property


#End Region

#Region " Campos "

    ''' <summary>
    ''' Column list shared by every SELECT here. The t prefix requires each FROM clause to alias the
    ''' table as t, and CargarFila reads the resulting columns by their bare names, so adding a
    ''' column means changing both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.importe,t.tarjeta_liquidacion_id,t.gasto_tipo_id,t.impuesto_id"
        End Get
    End Property

#End Region

#Region " Constructores "

    ''' <summary>
    ''' Sets every id and the amount to zero, which the write methods store as NULL for all columns
    ''' except tarjeta_liquidacion_id; EstadoFila is not set.
    ''' </summary>
    Public Sub New()

        id = 0
        importe = 0
        tarjeta_liquidacion_id = 0
        gasto_tipo_id = 0
        impuesto_id = 0

    End Sub

#End Region

#Region " Metodos Generador "

    ''' <summary>
    ''' Trae todos los elementos de la tabla tarjeta_liquidacion_gastos_extra
    ''' </summary>
    ''' <returns>Lista del tipo tarjeta_liquidacion_gastos_extra</returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)
            With Comm
                ' No filter, so every row of the table is returned. DataAdapter.Fill opens a
                ' closed connection for the read and closes it again, so the caller need not open
                ' it first.
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos_extra t"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Trae todos los elementos de la tabla tarjeta_liquidacion_gastos_extra filtrado gasto_tipo_id
    ''' </summary>
    ''' <param name="gasto_tipo_id">gasto_tipo_id</param>
    ''' <returns>Lista de tipo tarjeta_liquidacion_gastos_extra</returns>
    Public Shared Function FillListByGasto_tipo(gasto_tipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos_extra t" & vbCrLf
                ' The filter value is bound as a parameter; when nothing matches, the result is an
                ' empty list, not Nothing.
                .CommandText &= "WHERE gasto_tipo_id = ?gasto_tipo_id"
                .Parameters.AddWithValue("?gasto_tipo_id", gasto_tipo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Trae todos los elementos de la tabla tarjeta_liquidacion_gastos_extra filtrado tarjeta_liquidacion_id
    ''' </summary>
    ''' <param name="tarjeta_liquidacion_id">tarjeta_liquidacion_id</param>
    ''' <returns>Lista de tipo tarjeta_liquidacion_gastos_extra</returns>
    Public Shared Function FillListByTarjeta_liquidacion(tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos_extra t" & vbCrLf
                ' Same pattern as FillListByGasto_tipo, filtering on the liquidation card instead;
                ' a card with no extra expenses gives an empty list.
                .CommandText &= "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
                .Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary> Carga la lista "Lista" a partir de la informacion en DataTable
    ''' </summary>
    ''' <param name="Lista">Referencia a la lista q será cargada</param>
    ''' <param name="Dt">Datatable usado para cargar la lista</param>
    ''' <remarks>Requiere que el DataTable contenga todas las columnas</remarks>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_gastos_extra))
        ' An empty table leaves Lista unchanged. Rows are appended, so anything already in Lista
        ' is kept ahead of them.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Nuevo As New tarjeta_liquidacion_gastos_extra
                CargarFila(Fila, Nuevo)
                Lista.Add(Nuevo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Setea los propiedades del objeto "Elemento" a partir de la informacion de un DataRow
    ''' </summary>
    ''' <param name="Fila">Datarow utilizado para setear el objeto</param>
    ''' <param name="O">Objeto por referencia q será seteado</param>
    ''' <remarks>El Dataset que recibe ha de contener todas las tarjeta_liquidacion_gastos_extra que se indican en las consultas generadas</remarks>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_gastos_extra)

        ' Each column is read by name and must exist in the row, or DataRow throws. A NULL becomes
        ' 0, so after loading, a stored NULL looks the same as a real zero.
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If

        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CType(Fila("importe"), Decimal)
        Else
            O.importe = 0
        End If

        If Fila("tarjeta_liquidacion_id") IsNot DBNull.Value Then
            O.tarjeta_liquidacion_id = CType(Fila("tarjeta_liquidacion_id"), Integer)
        Else
            O.tarjeta_liquidacion_id = 0
        End If

        If Fila("gasto_tipo_id") IsNot DBNull.Value Then
            O.gasto_tipo_id = CType(Fila("gasto_tipo_id"), Integer)
        Else
            O.gasto_tipo_id = 0
        End If

        If Fila("impuesto_id") IsNot DBNull.Value Then
            O.impuesto_id = CType(Fila("impuesto_id"), Integer)
        Else
            O.impuesto_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Carga el objeto "tarjeta_liquidacion_gastos_extra" en base al parametro de busqueda recibido
    ''' </summary>
    ''' <param name="Id">Id</param>
    Public Sub FillBytarjeta_liquidacion_gastos_extra(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                ' Loads into this instance rather than returning a new one; only the first row is
                ' used.
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos_extra t WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' When no row has this id the instance keeps its current field values, so a miss
                ' leaves no sign other than unchanged data.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Obtiene una copia identica del objeto
    ''' </summary>
    ''' <returns>tarjeta_liquidacion_gastos_extra</returns>
    Public Function Clone() As tarjeta_liquidacion_gastos_extra
        ' Copies only the stored columns and EstadoFila; the cached related objects are left out,
        ' so the clone resolves them again on first read from its own ids.
        Dim Nuevo As New tarjeta_liquidacion_gastos_extra
        With Nuevo
            .id = id
            .importe = importe
            .tarjeta_liquidacion_id = tarjeta_liquidacion_id
            .gasto_tipo_id = gasto_tipo_id
            .impuesto_id = impuesto_id
            .EstadoFila = EstadoFila
        End With
        Return Nuevo
    End Function

    ''' <summary>
    ''' Inserta un registro del tipo tarjeta_liquidacion_gastos_extra en la base de datos
    ''' </summary>
    ''' <returns>Retorna el Id del nuevo registro insertado en la tabla</returns>
    ''' <remarks>Propiedad "Transaccion" es para utilizar estoy como parte de otra transaccion</remarks>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            ' Opens the connection only if it is closed and never closes it here, leaving it open
            ' for the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' A transaction passed by the caller is used but never committed or rolled back here,
            ' which is left to the caller; otherwise a local transaction is started and ended
            ' inside this method.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                'comandos
                Cmd.CommandText = "INSERT INTO tarjeta_liquidacion_gastos_extra (importe,tarjeta_liquidacion_id,gasto_tipo_id,impuesto_id) VALUES (?importe,?tarjeta_liquidacion_id,?gasto_tipo_id,?impuesto_id)"

                p = Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                ' A Decimal compared with Nothing is compared with 0, so an amount of exactly 0 is
                ' stored as NULL. For example, importe 0 is written as NULL, and CargarFila later
                ' reads it back as 0.
                If importe = Nothing Then p.Value = DBNull.Value Else p.Value = importe
                p = Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
                ' Unlike the other columns, tarjeta_liquidacion_id is sent as it is, so 0 is
                ' stored as 0 rather than NULL.
                p.Value = tarjeta_liquidacion_id
                p = Cmd.Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                If gasto_tipo_id = Nothing Then p.Value = DBNull.Value Else p.Value = gasto_tipo_id
                p = Cmd.Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                If impuesto_id = Nothing Then
                    p.Value = DBNull.Value
                Else
                    p.Value = impuesto_id
                End If

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Only the message is carried over; the original exception type, such as
                ' MySqlException, and its inner details are not kept, so callers cannot catch by
                ' that type.
                Throw New Exception(ex.Message)
            End Try

            'Actualizo el valor del Id del nuevo registro insertado
            id = CInt(Cmd.LastInsertedId)
            ' The instance takes the auto-increment value just generated: a new row numbered 42
            ' sets id to 42 and returns 42. With a caller transaction this happens before the
            ' caller commits, so a later rollback leaves id pointing at a row that no longer
            ' exists.
            Return CInt(Cmd.LastInsertedId)
        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Actualiza el registro del tipo tarjeta_liquidacion_gastos_extra en la base de datos
    ''' </summary>
    ''' <remarks>Propiedad "Transaccion" es para utilizar estoy como parte de otra transaccion</remarks>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                'comandos
                Cmd.CommandText = "UPDATE tarjeta_liquidacion_gastos_extra SET importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id WHERE id=?id"

                ' The row is found by id alone, and id is sent as it is, so an id of 0 matches no
                ' row.
                p = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                p.Value = id
                p = Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                If importe = Nothing Then p.Value = DBNull.Value Else p.Value = importe
                p = Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
                p.Value = tarjeta_liquidacion_id
                p = Cmd.Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                If gasto_tipo_id = Nothing Then p.Value = DBNull.Value Else p.Value = gasto_tipo_id
                p = Cmd.Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                If impuesto_id = Nothing Then
                    p.Value = DBNull.Value
                Else
                    p.Value = impuesto_id
                End If

                ' The affected-row count is ignored, so Update returns True even when no row has
                ' this id.
                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Crea o Actualiza el registro del tipo tarjeta_liquidacion_gastos_extra en la base de datos
    ''' </summary>
    ''' <returns>Id del registro insertado</returns>
    ''' <remarks>Propiedad "Transaccion" es para utilizar estoy como parte de otra transaccion</remarks>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                'comandos
                Cmd.CommandText = "INSERT INTO tarjeta_liquidacion_gastos_extra (id,importe,tarjeta_liquidacion_id,gasto_tipo_id,impuesto_id) VALUES (?id,?importe,?tarjeta_liquidacion_id,?gasto_tipo_id,?impuesto_id)" & vbCrLf & _
                                " ON DUPLICATE KEY UPDATE importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id"

                p = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the INSERT lets the table assign a new
                ' auto-increment id. A nonzero id that collides with an existing key takes the ON
                ' DUPLICATE KEY UPDATE branch and overwrites the four data columns.
                If id = Nothing Then p.Value = DBNull.Value Else p.Value = id
                p = Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                If importe = Nothing Then p.Value = DBNull.Value Else p.Value = importe
                p = Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
                p.Value = tarjeta_liquidacion_id
                p = Cmd.Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                If gasto_tipo_id = Nothing Then p.Value = DBNull.Value Else p.Value = gasto_tipo_id
                p = Cmd.Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                If impuesto_id = Nothing Then
                    p.Value = DBNull.Value
                Else
                    p.Value = impuesto_id
                End If

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id changes only when the driver reports a positive LastInsertedId; otherwise the
            ' current id is kept. The raw value, possibly 0, is still returned, so callers should
            ' read id rather than rely on the return value.
            If Cmd.LastInsertedId > 0 Then id = CInt(Cmd.LastInsertedId)
            Return CInt(Cmd.LastInsertedId)
        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina un registro del tipo tarjeta_liquidacion_gastos_extra en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    ''' <param name="_tran">Transaccion en curso</param>
    ''' <returns>True</returns>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                'comandos
                Cmd.CommandText = "DELETE FROM tarjeta_liquidacion_gastos_extra WHERE id=?id"

                ' Deletes by id only. A missing row is not an error, True is still returned, and
                ' the object's fields are left as they were.
                p = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                p.Value = id

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try
    End Function

#End Region

#Region " Metodos Personalizados "

    ''' <summary>
    ''' Gathers the extra expenses of several liquidation cards in one query instead of one
    ''' FillListByTarjeta_liquidacion call per card.
    ''' </summary>
    Public Shared Function FillListByTarjetaLiquidacionIds(TarjetaLiquidacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
        ' An empty list returns Nothing rather than an empty list, so callers must check for it;
        ' an argument of Nothing throws at Count.
        If TarjetaLiquidacionIds.Count > 0 Then
            Using Comm As New MySqlCommand
                Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)
                With Comm
                    Dim Ids = ""
                    For Each tarjetaId As Integer In TarjetaLiquidacionIds
                        Ids &= tarjetaId & ","
                    Next
                    ' Drops the trailing comma left by the loop: {3, 7} builds "3,7," and becomes
                    ' "3,7", giving IN (3,7).
                    Ids = Ids.Remove(Ids.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos_extra t" & vbCrLf
                    ' The ids go into the SQL text rather than into parameters. A repeated id just
                    ' repeats inside IN and does not duplicate rows, and the order of the input
                    ' list has no effect on which rows are returned.
                    .CommandText &= "WHERE tarjeta_liquidacion_id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
                Return Lista
            End Using
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
