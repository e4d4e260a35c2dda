' Maps rows of the MySQL table tarjeta_percepcion to objects and writes them back. FillList,
' FillListByCuenta and FillBytarjeta_percepcion all select the CAMPOS columns into a DataTable and
' copy each row through CargarFila, which turns DBNull into 0 or "". Insert, Update, InsertUpdate
' and Delete open a closed connection, then either join the caller's transaction or begin, commit
' or roll back their own. The linked account, cost centre and child lists are loaded on first read
' using the session connection, then cached in backing fields until a setter replaces them.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class tarjeta_percepcion

    Public Property id As Integer
    Public Property fx_name As String
    Public Property descripcion As String
    Public Property tipo As String
    Public Property cuenta_id As Integer
    Public Property centro_costo_id As Integer
    ''' <summary>
    ''' None of the database methods here read or write this field; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Dim _Cuenta As cuenta
    ''' <summary>
    ''' The first read builds an empty cuenta and caches it. It is filled from the database only
    ''' when cuenta_id is above 0. Because the cached object is kept, changing cuenta_id later does
    ''' not reload it unless the property is first set to Nothing.
    ''' </summary>
    Public Property Cuenta As cuenta
        Get
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                ' _cuenta_id is the backing field of the auto-implemented cuenta_id property, so
                ' this is the same value as cuenta_id.
                If _cuenta_id > 0 Then _Cuenta.FillBycuenta(_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property
    Dim _CentroCosto As centro_costo
    ''' <summary>
    ''' Nothing is queried here. The cost centre is looked up in the in-memory list
    ''' ClsEnumerados.Instancia.lstCentroCostos by matching entidad_id.
    ''' </summary>
    Public Property CentroCosto As centro_costo
        Get
            If _CentroCosto Is Nothing Then
                _CentroCosto = New centro_costo
                If Me.centro_costo_id > 0 Then
                    Dim CC = ClsEnumerados.Instancia.lstCentroCostos.Find(Function(x) x.entidad_id = Me.centro_costo_id)
                    ' When centro_costo_id is 0 or no entry matches, the empty centro_costo built
                    ' above stays cached and is returned from then on.
                    If CC IsNot Nothing Then
                        _CentroCosto = CC
                    End If
                End If
            End If
            Return _CentroCosto
        End Get
        Set(value As centro_costo)
            _CentroCosto = value
        End Set
    End Property
    Dim _lst_TarjetaCuenta As List(Of tarjeta_cuenta)
    Public Property lst_TarjetaCuenta As List(Of tarjeta_cuenta)
        Get
            If _lst_TarjetaCuenta Is Nothing Then
                _lst_TarjetaCuenta = New List(Of tarjeta_cuenta)
                ' An unsaved card (id 0) gets an empty list without a query. The three lists below
                ' query even when id is 0.
                If Me.id > 0 Then _lst_TarjetaCuenta = tarjeta_cuenta.FillListByTarjeta_percepcion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaCuenta
        End Get
        Set(value As List(Of tarjeta_cuenta))
            _lst_TarjetaCuenta = value
        End Set
    End Property
    Dim _lst_TarjetaLiquidacionGastos As List(Of tarjeta_liquidacion_gastos)
    Public Property lst_TarjetaLiquidacionGastos As List(Of tarjeta_liquidacion_gastos)
        Get
            If _lst_TarjetaLiquidacionGastos Is Nothing Then
                _lst_TarjetaLiquidacionGastos = tarjeta_liquidacion_gastos.FillListByTarjeta_percepcion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionGastos
        End Get
        Set(value As List(Of tarjeta_liquidacion_gastos))
            _lst_TarjetaLiquidacionGastos = value
        End Set
    End Property
    Dim _lst_TarjetaCuponGastos As List(Of tarjeta_cupon_gastos)
    Public Property lst_TarjetaCuponGastos As List(Of tarjeta_cupon_gastos)
        Get
            If _lst_TarjetaCuponGastos Is Nothing Then
                _lst_TarjetaCuponGastos = tarjeta_cupon_gastos.FillListByTarjeta_Percepcion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaCuponGastos
        End Get
        Set(value As List(Of tarjeta_cupon_gastos))
            _lst_TarjetaCuponGastos = value
        End Set
    End Property
    Dim _lst_TarjetaPromocionPercepcion As List(Of tarjeta_promocion_percepcion)
    Public Property lst_TarjetaPromocionPercepcion As List(Of tarjeta_promocion_percepcion)
        Get
            If _lst_TarjetaPromocionPercepcion Is Nothing Then
                _lst_TarjetaPromocionPercepcion = tarjeta_promocion_percepcion.FillListByTarjeta_percepcion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaPromocionPercepcion
        End Get
        Set(value As List(Of tarjeta_promocion_percepcion))
            _lst_TarjetaPromocionPercepcion = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias t, so each SELECT built from CAMPOS must alias the table as
    ''' t.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.id,t.fx_name,t.descripcion,t.tipo,t.cuenta_id,t.centro_costo_id"
        End Get
    End Property

    ''' <summary>
    ''' EstadoFila is not set here and keeps the Char default.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.fx_name = ""
        Me.descripcion = ""
        Me.tipo = ""
        Me.cuenta_id = 0
        Me.centro_costo_id = 0
    End Sub

    ''' <summary>
    ''' Reads the whole table with no filter. The connection is not opened here: DataAdapter.Fill
    ''' opens a closed connection for the read and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_percepcion)
        Dim Result = New List(Of tarjeta_percepcion)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista = New List(Of tarjeta_percepcion)()
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_percepcion t"
            cmd.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
            Dim dt As DataTable = New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
            Result = Lista
        End Using
        Return Result
    End Function

    Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_percepcion)
        Dim Result = New List(Of tarjeta_percepcion)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista = New List(Of tarjeta_percepcion)()
            ' vbNewLine keeps the WHERE clause from running into the table alias.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_percepcion t" & vbNewLine
            cmd.CommandText &= "WHERE cuenta_id = ?cuenta_id"
            cmd.Parameters.AddWithValue("?cuenta_id", cuenta_id)
            cmd.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
            Dim dt As DataTable = New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
            Result = Lista
        End Using
        Return Result
    End Function


    ''' <summary>
    ''' Appends to the caller's list. An empty table leaves the list unchanged, so the Fill methods
    ''' return an empty list, never Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_percepcion))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New tarjeta_percepcion
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column falls back to 0 or "" on DBNull. This mirrors the writers, which store ""
    ''' descripcion and 0 centro_costo_id as NULL. A saved card with no cost centre therefore reads
    ''' back with centro_costo_id = 0. Assigning the Object values directly relies on implicit
    ''' conversion.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_percepcion)
        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("fx_name") Is DBNull.Value Then
            O.fx_name = Fila("fx_name")
        Else
            O.fx_name = ""
        End If
        If Not Fila("descripcion") Is DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Not Fila("tipo") Is DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If
        If Not Fila("cuenta_id") Is DBNull.Value Then
            O.cuenta_id = Fila("cuenta_id")
        Else
            O.cuenta_id = 0
        End If
        If Not Fila("centro_costo_id") Is DBNull.Value Then
            O.centro_costo_id = Fila("centro_costo_id")
        Else
            O.centro_costo_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance in place. When no row has the given id, every field keeps its current
    ''' value rather than being reset.
    ''' </summary>
    Public Sub FillBytarjeta_percepcion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand()
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_percepcion t WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
            Dim dt As DataTable = New DataTable()
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached Cuenta, CentroCosto and lists stay
    ''' empty in the copy and load again on demand. v_seleccionado is not copied.
    ''' </summary>
    Public Function Clone() As tarjeta_percepcion
        Dim nue = New tarjeta_percepcion()
        nue.id = Me.id
        nue.fx_name = Me.fx_name
        nue.descripcion = Me.descripcion
        nue.tipo = Me.tipo
        nue.cuenta_id = Me.cuenta_id
        nue.centro_costo_id = Me.centro_costo_id
        nue.EstadoFila = Me.EstadoFila
        Return nue
    End Function

    ''' <summary>
    ''' id is not sent, so the database assigns it. After success, the new id is stored in Me.id and
    ''' returned. With a caller-supplied _tran, nothing is committed here; the caller must commit or
    ''' roll back. The connection is left open in either case.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Result As Integer
        Dim param As New MySqlParameter
        Dim _TransactionLocal As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' A transaction is begun here only when the caller passed none. The same _tran check
            ' decides below whether to commit or roll back locally.
            If _tran Is Nothing Then
                _TransactionLocal = _Conexion.BeginTransaction
            Else
                _TransactionLocal = _tran
            End If
            cmd.Transaction = _TransactionLocal
            cmd.Connection = _Conexion
            Try
                'Preparo que datos voy a insertar
                cmd.CommandText = "INSERT INTO tarjeta_percepcion (fx_name,descripcion,tipo,cuenta_id,centro_costo_id)" & _
                    " VALUES (?fx_name,?descripcion,?tipo,?cuenta_id,?centro_costo_id)"
                param = cmd.Parameters.Add("?fx_name", MySqlDbType.VarChar, 60)
                param.Value = Me.fx_name
                param = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
                ' An empty description is stored as NULL, not as an empty string.
                If Me.descripcion = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.descripcion
                End If
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = Me.tipo
                ' cuenta_id is always sent as given, so 0 is written as 0 rather than NULL, unlike
                ' centro_costo_id below.
                param = cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                param.Value = Me.cuenta_id
                param = cmd.Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
                ' 0 means "no cost centre" and is written as NULL.
                If Me.centro_costo_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.centro_costo_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _TransactionLocal.Commit()

            Catch e As Exception
                If _tran Is Nothing Then _TransactionLocal.Rollback()
                ' Only the message is carried into the new exception. Any local transaction was
                ' already rolled back above.
                Throw New Exception(e.Message)
            End Try
            ' LastInsertedId is read after the Try block, so it is reached only when the insert
            ' succeeded.
            Me.id = cmd.LastInsertedId
            Result = cmd.LastInsertedId
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id equals Me.id, using the same NULL rules as
    ''' Insert. The result is True whenever no exception occurs; the number of affected rows is not
    ''' checked, so a missing id still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Result As Boolean
        Dim param As New MySqlParameter
        Dim _TransactionLocal As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _TransactionLocal = _Conexion.BeginTransaction
            Else
                _TransactionLocal = _tran
            End If
            cmd.Transaction = _TransactionLocal
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE tarjeta_percepcion SET fx_name=?fx_name,descripcion=?descripcion,tipo=?tipo,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                param.Value = Me.id
                param = cmd.Parameters.Add("?fx_name", MySqlDbType.VarChar, 60)
                param.Value = Me.fx_name
                param = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
                If Me.descripcion = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.descripcion
                End If
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = Me.tipo
                param = cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                param.Value = Me.cuenta_id
                param = cmd.Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
                If Me.centro_costo_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.centro_costo_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _TransactionLocal.Commit()
            Catch e As Exception
                If _tran Is Nothing Then _TransactionLocal.Rollback()
                Throw New Exception(e.Message)
            End Try
            Result = True
        End Using
        Return Result
    End Function
    ''' <summary>
    ''' Writes the row whether or not it exists. With id 0, NULL is sent, so the database assigns a
    ''' new id. With a nonzero id, a row is inserted under that id, or, when the key already exists,
    ''' the other five columns are updated. Transaction handling matches Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Result As Integer
        Dim param As New MySqlParameter
        Dim _TransactionLocal As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _TransactionLocal = _Conexion.BeginTransaction
            Else
                _TransactionLocal = _tran
            End If
            cmd.Transaction = _TransactionLocal
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO tarjeta_percepcion (id,fx_name,descripcion,tipo,cuenta_id,centro_costo_id)" & _
                    " VALUES (?id,?fx_name,?descripcion,?tipo,?cuenta_id,?centro_costo_id)" & vbNewLine & _
                    " ON DUPLICATE KEY UPDATE fx_name=?fx_name,descripcion=?descripcion,tipo=?tipo,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' Sending NULL instead of 0 for the key is what makes a new card get a generated
                ' id.
                If Me.id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.id
                End If
                param = cmd.Parameters.Add("?fx_name", MySqlDbType.VarChar, 60)
                param.Value = Me.fx_name
                param = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
                If Me.descripcion = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.descripcion
                End If
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = Me.tipo
                param = cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                param.Value = Me.cuenta_id
                param = cmd.Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
                If Me.centro_costo_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.centro_costo_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _TransactionLocal.Commit()
            Catch e As Exception
                If _tran Is Nothing Then _TransactionLocal.Rollback()
                Throw New Exception(e.Message)
            End Try
            ' Me.id is replaced only when a positive id is reported. Example: id 0 is inserted and
            ' 15 is reported, so Me.id becomes 15. If nothing positive is reported, Me.id keeps
            ' its value. The return value is whatever LastInsertedId reports.
            If cmd.LastInsertedId > 0 Then Me.id = cmd.LastInsertedId

            Result = cmd.LastInsertedId
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Removes only this table's row for Me.id. The child lists are not touched here. Returns True
    ''' whenever no exception occurs.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Result As Boolean
        Dim param As New MySqlParameter
        Dim _TransactionLocal As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _TransactionLocal = _Conexion.BeginTransaction
            Else
                _TransactionLocal = _tran
            End If
            cmd.Transaction = _TransactionLocal
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM tarjeta_percepcion WHERE id=?id"

                cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _TransactionLocal.Commit()
            Catch e As Exception
                If _tran Is Nothing Then _TransactionLocal.Rollback()
                Throw New Exception(e.Message)
            End Try
            Result = True
        End Using
        Return Result
    End Function
    ''' <summary>
    ''' Held in memory only: it is not in CAMPOS, not written by any SQL here and not copied by
    ''' Clone.
    ''' </summary>
    Public Property v_seleccionado As Boolean

    ''' <summary>
    ''' Checking cuenta_id first avoids building and caching an empty Cuenta when there is no
    ''' account. With cuenta_id 0, the result is "".
    ''' </summary>
    Public ReadOnly Property v_CuentaDescripcion As String
        Get
            If Me.cuenta_id > 0 Then
                Return Me.Cuenta.descripcion
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Always goes through the lazy CentroCosto getter. When no cost centre matches, the name comes
    ''' from the empty centro_costo that the getter cached.
    ''' </summary>
    Public ReadOnly Property vCentroCosto As String
        Get
            Return Me.CentroCosto.nombre
        End Get
    End Property
End Class
