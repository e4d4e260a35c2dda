''' <summary>
''' Represents one withdrawal line that links a withdrawal header (orden_entrega_retiro_id) to a
''' delivery order line (orden_entrega_linea_id) and, optionally, to a remito line, and reads and
''' writes it in the MySQL table orden_entrega_retiro_linea. The shared FillList methods run a
''' SELECT built from the dbTABLAS column list and table alias, then CargarLista and CargarFila turn
''' each DataRow into an instance; the instance FillBy methods load a single row into Me. Insert,
''' Update, InsertUpdate and Delete find a row by the pair of ids, and each either joins a caller's
''' transaction or runs its own. Parent objects are loaded lazily on first access through the
''' session connection, and the read-only v_ properties combine them into display text.
''' </summary>
Public Class orden_entrega_retiro_linea
#Region "Propiedades"
    ''' <summary>
    ''' Together with orden_entrega_linea_id this is the key used by
    ''' FillByorden_entrega_retiro_linea, Update and Delete; it also selects which header
    ''' Orden_entrega_retiro loads.
    ''' </summary>
    Public Property orden_entrega_retiro_id As Integer
    Public Property orden_entrega_linea_id As Integer

    <Obsolete("No se utiliza mas este campo. Debe utilizarse la 'cantida' del RemitoLinea asociado.")>
    Dim _cantidad_entregada As Decimal
    ''' <summary>
    ''' The getter never reads the backing field: it returns the quantity of the associated remito
    ''' line. Reading it, including when Insert, Update or InsertUpdate bind it as a parameter, goes
    ''' through Remito_linea and may load that line from the database.
    ''' </summary>
    Public Property cantidad_entregada As Decimal
        Get
            'Se reemplaza esta cantidad por la del RemitoLinea asociado, si es que respetamos el concepto de que si hay una cantidad en la OERL debe estar tambien en la linea de Remito asociada.
            Return Me.Remito_linea.cantidad
        End Get
        <Obsolete("No se utiliza mas este campo. Debe utilizarse la 'cantida' del RemitoLinea asociado.")>
        Set(value As Decimal)
            ' Values assigned here, including the column value CargarFila passes in, are kept only
            ' in the backing field and do not change what the getter returns.
            _cantidad_entregada = value
        End Set
    End Property
    Public Property remito_linea_id As Integer

    Dim _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

#Region "Contructores de Propiedades Padres"
    Dim _Remito_linea As remito_linea
    ''' <summary>
    ''' Lazy getter: the first read creates a remito_linea and fills it from the database with the
    ''' session connection only when remito_linea_id is positive. With an id of 0 the caller gets an
    ''' unfilled object, never Nothing. The result is cached, so changing remito_linea_id later does
    ''' not reload it; assign this property to replace it.
    ''' </summary>
    Public Property Remito_linea As remito_linea
        Get
            If _Remito_linea Is Nothing Then
                _Remito_linea = New remito_linea
                If Me._remito_linea_id > 0 Then _Remito_linea.FillByremito_linea(Me._remito_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Remito_linea
        End Get
        Set(ByVal pRemito_linea As remito_linea)
            _Remito_linea = pRemito_linea
        End Set
    End Property
    Dim _Orden_entrega_linea As orden_entrega_linea
    ''' <summary>
    ''' Same lazy pattern for the delivery order line, keyed by orden_entrega_linea_id; v_Codigo,
    ''' v_Descripcion, v_Servicio and v_Deposito all go through it.
    ''' </summary>
    Public Property Orden_entrega_linea As orden_entrega_linea
        Get
            If _Orden_entrega_linea Is Nothing Then
                _Orden_entrega_linea = New orden_entrega_linea
                If Me._orden_entrega_linea_id > 0 Then _Orden_entrega_linea.FillByorden_entrega_linea(Me._orden_entrega_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_entrega_linea
        End Get
        Set(ByVal pOrden_entrega_linea As orden_entrega_linea)
            _Orden_entrega_linea = pOrden_entrega_linea
        End Set
    End Property
    Dim _Orden_entrega_retiro As orden_entrega_retiro
    ''' <summary>
    ''' Same lazy pattern for the withdrawal header, keyed by orden_entrega_retiro_id; it supplies
    ''' the name, date, note, user and depot shown by the v_ properties.
    ''' </summary>
    Public Property Orden_entrega_retiro As orden_entrega_retiro
        Get
            If _Orden_entrega_retiro Is Nothing Then
                _Orden_entrega_retiro = New orden_entrega_retiro
                If Me._orden_entrega_retiro_id > 0 Then _Orden_entrega_retiro.FillByorden_entrega_retiro(Me._orden_entrega_retiro_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_entrega_retiro
        End Get
        Set(ByVal pOrden_entrega_retiro As orden_entrega_retiro)
            _Orden_entrega_retiro = pOrden_entrega_retiro
        End Set
    End Property
#End Region

#End Region

#Region "Constructores"
    ''' <summary>
    ''' The table name used to build the generic SELECT statements and passed as the key to every
    ''' dbTABLAS lookup in this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_entrega_retiro_linea"
        End Get
    End Property
    ''' <summary>
    ''' Alias placed after the table name in the FROM clause of the generic SELECTs; the two methods
    ''' that take id lists use a literal alias o instead.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' Column list placed between SELECT and FROM in every query here. CargarFila reads four
    ''' columns from it by name, and the DataRow indexer throws if any of them is missing.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Construction is delegated to dbTABLAS.Nuevo, which receives this instance and the table
    ''' name.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Creates an empty instance, passes it with this one to dbTABLAS.Clone and returns the new
    ''' instance; dbTABLAS.Clone decides what is carried over.
    ''' </summary>
    Public Function Clone() As orden_entrega_retiro_linea
        Dim t As New orden_entrega_retiro_linea
        dbTABLAS.Clone(Me, tabla, t)
        Return t
    End Function
#End Region

#Region "Metodos"
#Region "Metodos Show"
    ''' <summary>
    ''' Loads every row of the table with no filter; when the table is empty the result is an empty
    ''' list, not Nothing.
    ''' </summary>
    Public Overloads Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lst As New List(Of orden_entrega_retiro_linea)

            With Comand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                Dim table As New DataTable
                Adapter.Fill(table)
                CargarLista(table, Lst)
            End With

            Return Lst
        End Using
    End Function

    ''' <summary>
    ''' Returns all withdrawal lines that point to the given remito line, using a bound parameter;
    ''' no match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByRemito_linea(remito_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lst As New List(Of orden_entrega_retiro_linea)

            With Comand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE remito_linea_id = ?remito_linea_id"
                .Parameters.AddWithValue("?remito_linea_id", remito_linea_id)
                .Connection = _Conexion
                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                Dim table As New DataTable
                Adapter.Fill(table)
                CargarLista(table, Lst)
            End With

            Return Lst
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByRemito_linea, but filtered on the delivery order line id.
    ''' </summary>
    Public Shared Function FillListByOrden_entrega_linea(orden_entrega_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lst As New List(Of orden_entrega_retiro_linea)

            With Comand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE orden_entrega_linea_id = ?orden_entrega_linea_id"
                .Parameters.AddWithValue("?orden_entrega_linea_id", orden_entrega_linea_id)
                .Connection = _Conexion
                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                Dim table As New DataTable
                Adapter.Fill(table)
                CargarLista(table, Lst)
            End With

            Return Lst
        End Using
    End Function

    ''' <summary>
    ''' Same pattern filtered on the withdrawal header id, which yields all lines of one withdrawal.
    ''' </summary>
    Public Shared Function FillListByOrden_entrega_retiro(orden_entrega_retiro_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lst As New List(Of orden_entrega_retiro_linea)

            With Comand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE orden_entrega_retiro_id = ?orden_entrega_retiro_id"
                .Parameters.AddWithValue("?orden_entrega_retiro_id", orden_entrega_retiro_id)
                .Connection = _Conexion
                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                Dim table As New DataTable
                Adapter.Fill(table)
                CargarLista(table, Lst)
            End With

            Return Lst
        End Using
    End Function

#End Region

#Region "Metodos Carga de datos en el Objeto"
    ''' <summary>
    ''' Builds one new instance per row through CargarFila and appends it to the caller's list. The
    ''' list is added to and not cleared, so any items already in it stay.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_entrega_retiro_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim I As New orden_entrega_retiro_linea
                CargarFila(Fila, I)
                Lista.Add(I)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the four columns into O and turns each DBNull into 0. A NULL remito_linea_id
    ''' therefore becomes 0, and the lazy Remito_linea getter then skips the database load.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_entrega_retiro_linea)

        If Fila("orden_entrega_retiro_id") IsNot DBNull.Value Then
            O.orden_entrega_retiro_id = CInt(Fila("orden_entrega_retiro_id"))
        Else
            O.orden_entrega_retiro_id = 0
        End If

        If Fila("orden_entrega_linea_id") IsNot DBNull.Value Then
            O.orden_entrega_linea_id = CInt(Fila("orden_entrega_linea_id"))
        Else
            O.orden_entrega_linea_id = 0
        End If

        ' Goes through the cantidad_entregada setter, whose stored value the getter does not
        ' return.
        If Fila("cantidad_entregada") IsNot DBNull.Value Then
            O.cantidad_entregada = CDec(Fila("cantidad_entregada"))
        Else
            O.cantidad_entregada = 0
        End If

        If Fila("remito_linea_id") IsNot DBNull.Value Then
            O.remito_linea_id = CInt(Fila("remito_linea_id"))
        Else
            O.remito_linea_id = 0
        End If

    End Sub
    ''' <summary>
    ''' The query matches on this instance's orden_entrega_retiro_id and orden_entrega_linea_id, so
    ''' both must be set before calling.
    ''' </summary>
    Public Sub FillByorden_entrega_retiro_linea(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            With Comand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE orden_entrega_retiro_id =?orden_entrega_retiro_id And orden_entrega_linea_id=?orden_entrega_linea_id Limit 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("orden_entrega_retiro_id", orden_entrega_retiro_id)
                .Parameters.AddWithValue("orden_entrega_linea_id", orden_entrega_linea_id)
                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                Dim Table As New DataTable
                Adapter.Fill(Table)
                ' With no match the instance keeps its current values; with a match CargarFila
                ' overwrites all four fields.
                If Table.Rows.Count > 0 Then
                    Dim Fila As DataRow = Table.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Loads the first row found for remito_linea_id into this instance. The query has Limit 1 and
    ''' no ORDER BY, so when several withdrawal lines share the remito line, the server's row order
    ''' decides which one is loaded.
    ''' </summary>
    Public Sub FillByRemitoLinea(remito_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            With Comand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE remito_linea_id=?remito_linea_id Limit 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("remito_linea_id", remito_linea_id)
                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                Dim Table As New DataTable
                Adapter.Fill(Table)
                If Table.Rows.Count > 0 Then
                    Dim Fila As DataRow = Table.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
#End Region

#Region "Metodos de Insercion y Actualizacion de la BBDD"

    ''' <summary>
    ''' Inserts this line with all four columns and returns CInt of the command's LastInsertedId.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' Opens the connection if it is closed but never closes it here, so the caller owns
            ' the connection's lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Without a caller transaction the method begins its own and commits or rolls it back.
            ' With a caller transaction it only enlists the command and leaves commit or rollback
            ' to the caller.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try

                cmd.CommandText = "INSERT INTO orden_entrega_retiro_linea (orden_entrega_retiro_id, orden_entrega_linea_id, cantidad_entregada, remito_linea_id) VALUES (?orden_entrega_retiro_id,?orden_entrega_linea_id,?cantidad_entregada,?remito_linea_id)"

                Param = cmd.Parameters.Add("?orden_entrega_retiro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Param.Value = Me.orden_entrega_retiro_id
                Param = cmd.Parameters.Add("?orden_entrega_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Param.Value = Me.orden_entrega_linea_id
                Param = cmd.Parameters.Add("?cantidad_entregada", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                ' Reading cantidad_entregada pulls the quantity from the associated remito line
                ' and loads that line first if needed.
                Param.Value = Me.cantidad_entregada
                Param = cmd.Parameters.Add("?remito_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' For an Integer, = Nothing compares against 0, so an id of 0 is stored as NULL;
                ' CargarFila maps that NULL back to 0 when reading.
                If Me.remito_linea_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = Me.remito_linea_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' The new exception carries only the original message; the original type and stack
                ' trace are lost, so callers can only catch Exception.
                Throw New Exception(ex.Message)
            End Try
            ' Runs after the Try block, so it is reached only when the insert succeeded.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Rewrites the quantity and remito line of the row found by the two ids; the key columns
    ''' cannot be changed this way. Returns True once the statement runs, including when no row
    ''' matched, because the affected count is not checked; failures arrive as exceptions.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try

                cmd.CommandText = "UPDATE orden_entrega_retiro_linea SET cantidad_entregada=?cantidad_entregada,remito_linea_id=?remito_linea_id WHERE orden_entrega_retiro_id=?orden_entrega_retiro_id AND orden_entrega_linea_id=?orden_entrega_linea_id"

                Param = cmd.Parameters.Add("?orden_entrega_retiro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Param.Value = Me.orden_entrega_retiro_id
                Param = cmd.Parameters.Add("?orden_entrega_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Param.Value = Me.orden_entrega_linea_id
                Param = cmd.Parameters.Add("?cantidad_entregada", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                Param.Value = Me.cantidad_entregada
                Param = cmd.Parameters.Add("?remito_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.remito_linea_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = Me.remito_linea_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert: inserts the row, or, when the insert collides with an existing primary or unique
    ''' key, updates only cantidad_entregada and remito_linea_id of that row. Transaction handling
    ''' and the 0-to-NULL rule for remito_linea_id are the same as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try

                cmd.CommandText = "INSERT INTO orden_entrega_retiro_linea " &
                                  "(orden_entrega_retiro_id,orden_entrega_linea_id,cantidad_entregada,remito_linea_id) " &
                                  "VALUES (?orden_entrega_retiro_id,?orden_entrega_linea_id,?cantidad_entregada,?remito_linea_id)" & vbCrLf &
                                  " ON DUPLICATE KEY UPDATE cantidad_entregada=?cantidad_entregada,remito_linea_id=?remito_linea_id"

                Param = cmd.Parameters.Add("?orden_entrega_retiro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Param.Value = Me.orden_entrega_retiro_id
                Param = cmd.Parameters.Add("?orden_entrega_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Param.Value = Me.orden_entrega_linea_id
                Param = cmd.Parameters.Add("?cantidad_entregada", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                Param.Value = Me.cantidad_entregada
                Param = cmd.Parameters.Add("?remito_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.remito_linea_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = Me.remito_linea_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' When the driver reports a positive last-insert id, it is copied into
            ' orden_entrega_retiro_id and then returned; otherwise the field keeps its value.
            If cmd.LastInsertedId > 0 Then Me.orden_entrega_retiro_id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row found by the two ids and returns True once the statement runs, whatever the
    ''' number of rows removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try

                cmd.CommandText = "DELETE FROM orden_entrega_retiro_linea WHERE orden_entrega_retiro_id=?orden_entrega_retiro_id AND orden_entrega_linea_id=?orden_entrega_linea_id"
                cmd.Parameters.Add("?orden_entrega_retiro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = Me.orden_entrega_retiro_id
                cmd.Parameters.Add("?orden_entrega_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.orden_entrega_linea_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region

#End Region

#Region "Funciones Shared"

    'Estas Funciones sirven para transportar datos calculados por Funciones, y armar listas que se envían al Cliente...
    Public ReadOnly Property v_NombreRetira As String
        Get
            ' The first read loads the withdrawal header through the lazy getter.
            Return Me.Orden_entrega_retiro.retira
        End Get
    End Property
    Public ReadOnly Property v_FechaRetiro As String
        Get
            Return CStr(Me.Orden_entrega_retiro.fecha_retiro)
        End Get
    End Property
    ''' <summary>
    ''' Starts from the withdrawal header's note and, when the remito line has a number, adds the
    ''' client branch of its remito on a new line. For example, note "Urgente" plus a numbered
    ''' remito gives "Urgente", a line break, then the v_ClienteSucursal text; an empty note gives
    ''' only the branch text.
    ''' </summary>
    Public ReadOnly Property v_Observacion As String
        Get
            Dim Observacion = ""
            If Me.Orden_entrega_retiro.observacion.Length > 0 Then
                Observacion = Me.Orden_entrega_retiro.observacion
            End If
            ' Checking v_RemitoNro loads the remito line and its remito through the lazy getters,
            ' even when only the note will be returned.
            If Me.v_RemitoNro.Length > 0 Then
                If Observacion.Length > 0 Then
                    Observacion += vbCrLf
                End If
                Observacion += Me.Remito_linea.Remito.v_ClienteSucursal
            End If
            Return Observacion
        End Get
    End Property

    ''' <summary>
    ''' Full name of the user recorded on the withdrawal header, reached through
    ''' Orden_entrega_retiro.Usuario.
    ''' </summary>
    Public ReadOnly Property v_UsuarioNombre As String
        Get
            Return Me.Orden_entrega_retiro.Usuario.ApeyNom
        End Get
    End Property

    ''' <summary>
    ''' The depot shown depends on the delivery order rather than on this line: when
    ''' v_EsCompletaDeSucursalSesion is True the header's depot is used, otherwise the remito line's
    ''' origin depot.
    ''' </summary>
    Public ReadOnly Property v_Deposito As String
        Get
            'Los retiros de Entrega Completa los realiza el cliente desde el Deposito de la Empresa Sucursal origen de la Orden de Entrega
            'Y en una OE sólo se muestran los retiros que pertenecen a esta EmpresaSucursal
            'Los retiros de los productos recibidos los realiza esta Sucursal (empresa receptora) desde el Deposito donde se recibió cada Remito...
            If Me.Orden_entrega_linea.Orden_entrega.v_EsCompletaDeSucursalSesion Then
                Return Me.Orden_entrega_retiro.Deposito.v_NombreDesc
            Else
                Return Me.Remito_linea.v_DepositoEmpresaSucursalOrigen
            End If
        End Get
    End Property

    ''' <summary>
    ''' Remito number from the remito that owns the associated remito line; with remito_linea_id 0
    ''' it is read from an unfilled remito_linea.
    ''' </summary>
    Public ReadOnly Property v_RemitoNro As String
        Get
            Return Me.Remito_linea.Remito.num_remito
        End Get
    End Property

    ''' <summary>
    ''' The source is chosen by remito_linea_id: a positive value reads the remito line, otherwise
    ''' the delivery order line is read. In either source a product barcode wins over a work number,
    ''' and "" is returned when neither id is positive. For example, remito_linea_id 0 with
    ''' producto_id 12 on the order line returns that product's cod_bar.
    ''' </summary>
    Public ReadOnly Property v_Codigo As String
        Get
            If Me.remito_linea_id > 0 Then
                'En el caso de las Ordenes de Entrega Completas, las OERL incluyen la remito_linea_id, para saber contra que se retira
                If Me.Remito_linea.producto_id > 0 Then
                    Return Me.Remito_linea.Producto.cod_bar
                ElseIf Me.Remito_linea.trabajo_precio_id > 0 Then
                    Return Me.Remito_linea.Trabajo_Precio.nro_trabajo
                End If
            Else
                'En el caso de las Ordenes de Entrega Parciales (menos {Parciales a otras Sucursales})... 
                'las OERL no incluyen la remito_linea_id, para saber contra que se retira. 
                'Eso mismo es válido para el detalle de los Retiros de la Sesión/Empresa/Sucursal propietaria del Stock...
                If Me.Orden_entrega_linea.producto_id > 0 Then
                    Return Me.Orden_entrega_linea.Producto.cod_bar
                ElseIf Me.Orden_entrega_linea.trabajo_precio_id > 0 Then
                    Return Me.Orden_entrega_linea.Trabajo_Precio.nro_trabajo
                End If
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Same choice of source as v_Codigo: the remito line's description when remito_linea_id is
    ''' positive, otherwise the delivery order line's.
    ''' </summary>
    Public ReadOnly Property v_Descripcion As String
        Get
            If Me.remito_linea_id > 0 Then
                Return Me.Remito_linea.descripcion
            Else
                Return Me.Orden_entrega_linea.descripcion
            End If
        End Get
    End Property
    ''' <summary>
    ''' Service description from the delivery order line's Servicio; v_ProductoOServicio falls back
    ''' to it.
    ''' </summary>
    Public ReadOnly Property v_Servicio As String
        Get
            Return Me.Orden_entrega_linea.Servicio.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Prefers v_Descripcion, then v_Servicio, each used only if it is non-blank after Trim. A
    ''' description of "  " therefore yields the service text, and "" is returned when both are
    ''' blank; the chosen text is returned untrimmed.
    ''' </summary>
    Public ReadOnly Property v_ProductoOServicio As String
        Get
            If Me.v_Descripcion.Trim.Length > 0 Then
                Return Me.v_Descripcion
            ElseIf Me.v_Servicio.Trim.Length > 0 Then
                Return Me.v_Servicio
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Loads all lines whose orden_entrega_retiro_id appears in the given list.
    ''' </summary>
    Public Overloads Shared Function FillListByOrdenEntregaRetiroIds(OrdenEntregaLineaIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lst As New List(Of orden_entrega_retiro_linea)
            ' An empty list skips the query and returns an empty list, since an empty IN () is not
            ' valid SQL.
            If OrdenEntregaLineaIds.Count > 0 Then
                Dim inLine As String = ""
                For Each IdLineas As Integer In OrdenEntregaLineaIds
                    inLine += CStr(IdLineas) & ","
                Next
                ' Drops the trailing comma: for ids 3 and 7 the loop builds "3,7," and this leaves
                ' "3,7", giving IN (3,7).
                If inLine.Length > 0 Then inLine = inLine.Remove(inLine.Length - 1)

                With Comand
                    ' Uses the literal alias o in the FROM clause, and the WHERE clause refers to
                    ' it, instead of using prefijo.
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_entrega_retiro_linea o" & vbCrLf
                    .CommandText += "WHERE o.orden_entrega_retiro_id IN (" & inLine & ")  "
                    .Connection = _Conexion
                    Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                    Dim table As New DataTable
                    Adapter.Fill(table)
                    CargarLista(table, Lst)
                End With
            End If


            Return Lst
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByOrdenEntregaRetiroIds, but the IN list filters on orden_entrega_linea_id,
    ''' so it returns every withdrawal line of the given delivery order lines.
    ''' </summary>
    Public Overloads Shared Function FillListByOrdenEntregaLineaIds(OrdenEntregaLineaIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using Comand As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lst As New List(Of orden_entrega_retiro_linea)
            If OrdenEntregaLineaIds.Count > 0 Then
                Dim inLine As String = ""
                For Each IdLineas As Integer In OrdenEntregaLineaIds
                    inLine += CStr(IdLineas) & ","
                Next
                If inLine.Length > 0 Then inLine = inLine.Remove(inLine.Length - 1)

                With Comand
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_entrega_retiro_linea o" & vbCrLf
                    .CommandText += "WHERE o.orden_entrega_linea_id IN (" & inLine & ")  "
                    .Connection = _Conexion
                    Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Comand)
                    Dim table As New DataTable
                    Adapter.Fill(table)
                    CargarLista(table, Lst)
                End With
            End If

            Return Lst
        End Using
    End Function
#End Region

End Class
