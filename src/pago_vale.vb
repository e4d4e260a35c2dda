' Maps rows of the MySQL table pago_vale to objects and writes them back. Reads build a SELECT
' from CAMPOS, fill a DataTable and turn each row into an object through CargarLista and
' CargarFila. Writes open the connection if it is closed, then run either inside the caller's
' transaction or inside one of their own that they commit or roll back. Related records (convenio,
' pago, vale lines, movements and transfer lines) load lazily on first access through the session
' connection and stay cached. The v-prefixed read-only properties derive status and display values
' from those cached relations, chiefly the latest movement.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos
Imports Newtonsoft.Json

Public Class pago_vale

    Private _id As Integer

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Private _cuotas As Integer

    Public Property cuotas() As Integer
        Get
            Return _cuotas
        End Get
        Set(value As Integer)
            _cuotas = value
        End Set
    End Property

    Private _entidad_id As Integer

    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(value As Integer)
            _entidad_id = value
        End Set
    End Property

    Private _pago_id As Integer

    Public Property pago_id() As Integer
        Get
            Return _pago_id
        End Get
        Set(value As Integer)
            _pago_id = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor and CargarFila leave this unset; Clone is the only method here that copies
    ''' it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Convenio As convenio

    ''' <summary>
    ''' Lazily resolved from the in-memory convenio list, not from the database. A blank convenio is
    ''' cached when entidad_id is zero or no convenio matches. Because the result is cached,
    ''' changing entidad_id later does not refresh it unless this property is set to Nothing first.
    ''' </summary>
    Public Property Convenio() As convenio
        Get
            If _Convenio Is Nothing Then
                _Convenio = New convenio
                If _entidad_id > 0 Then
                    Dim oConvenio = ClsEnumerados.Instancia.lstConvenios.Find(Function(x) x.id = _entidad_id)
                    If oConvenio IsNot Nothing Then
                        _Convenio = oConvenio
                    End If
                End If
            End If
            Return _Convenio
        End Get
        Set(value As convenio)
            _Convenio = value
        End Set
    End Property

    Private _Pago As pago

    ''' <summary>
    ''' Loaded once from the database with the session connection when pago_id is positive;
    ''' otherwise a blank pago is cached. Later edits to pago_id do not reload it.
    ''' </summary>
    Public Property Pago() As pago
        Get
            If _Pago Is Nothing Then
                _Pago = New pago
                If _pago_id > 0 Then _Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago
        End Get
        Set(value As pago)
            _Pago = value
        End Set
    End Property

    Private _lstPagoValeLinea As List(Of Global.modEntities.pago_vale_linea)

    ''' <summary>
    ''' Queried on first access with the current id, without checking that id is positive. The
    ''' returned list is cached and reused by vNroComprobante, vImporteCuota and vImporteTotal.
    ''' </summary>
    Public Property lstPagoValeLinea() As Global.System.Collections.Generic.List(Of Global.modEntities.pago_vale_linea)
        Get
            If _lstPagoValeLinea Is Nothing Then
                _lstPagoValeLinea = pago_vale_linea.FillListByPago_vale(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstPagoValeLinea
        End Get
        Set(value As Global.System.Collections.Generic.List(Of Global.modEntities.pago_vale_linea))
            _lstPagoValeLinea = value
        End Set
    End Property

    Private _lstMovimientoComprobante As List(Of Global.modEntities.movimiento_comprobante)

    ''' <summary>
    ''' Starts as an empty list and queries only when id is positive, so an unsaved vale gets no
    ''' movements and no database call.
    ''' </summary>
    Public Property lstMovimientoComprobante() As Global.System.Collections.Generic.List(Of Global.modEntities.movimiento_comprobante)
        Get
            If _lstMovimientoComprobante Is Nothing Then
                _lstMovimientoComprobante = New List(Of movimiento_comprobante)
                If id > 0 Then
                    _lstMovimientoComprobante = movimiento_comprobante.FillListByPago_vale(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstMovimientoComprobante
        End Get
        Set(value As Global.System.Collections.Generic.List(Of Global.modEntities.movimiento_comprobante))
            _lstMovimientoComprobante = value
        End Set
    End Property

    Private _lstTransferenciaLinea As List(Of Global.modEntities.transferencia_linea)

    ''' <summary>
    ''' Like lstPagoValeLinea, this queries with the current id on first access and caches the
    ''' result.
    ''' </summary>
    Public Property lstTransferenciaLinea() As Global.System.Collections.Generic.List(Of Global.modEntities.transferencia_linea)
        Get
            If _lstTransferenciaLinea Is Nothing Then
                _lstTransferenciaLinea = transferencia_linea.FillListByPago_vale(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstTransferenciaLinea
        End Get
        Set(value As Global.System.Collections.Generic.List(Of Global.modEntities.transferencia_linea))
            _lstTransferenciaLinea = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here aliases pago_vale as p, so this list only works with that alias.
    ''' CargarFila reads the same four columns by name, so a column added here must also be read
    ''' there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.cuotas,p.entidad_id,p.pago_id"
        End Get
    End Property

    Public Sub New()
        id = 0
        cuotas = 0
        entidad_id = 0
        pago_id = 0

    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The lazy caches stay empty, so the clone
    ''' reloads its relations on demand with the same ids.
    ''' </summary>
    Public Function Clone() As pago_vale
        Dim pago_vale = New pago_vale
        pago_vale.id = Me.id
        pago_vale.cuotas = Me.cuotas
        pago_vale.entidad_id = Me.entidad_id
        pago_vale.pago_id = Me.pago_id
        pago_vale.EstadoFila = Me.EstadoFila
        Return pago_vale
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_vale)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of pago_vale)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_vale p"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' The line break at the end of the first string keeps the FROM clause separate from the
    ''' appended WHERE.
    ''' </summary>
    Public Shared Function FillListByConvenio(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_vale)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of pago_vale)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_vale p
"
            cmd.CommandText &= "WHERE entidad_id = ?entidad_id"
            cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Adds to the list that is passed in rather than replacing it, so an empty table leaves the
    ''' list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_vale))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim pago_vale_ As New pago_vale
                CargarFila(Fila, pago_vale_)
                Lista.Add(pago_vale_)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any NULL column becomes 0, which the lazy properties treat as "no related record".
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_vale)
        If Fila.Item("id") IsNot DBNull.Value Then O.id = CInt(Fila.Item("id")) Else O.id = 0
        If Fila.Item("cuotas") IsNot DBNull.Value Then O.cuotas = CInt(Fila.Item("cuotas")) Else O.cuotas = 0
        If Fila.Item("entidad_id") IsNot DBNull.Value Then O.entidad_id = CInt(Fila.Item("entidad_id")) Else O.entidad_id = 0
        If Fila.Item("pago_id") IsNot DBNull.Value Then O.pago_id = CInt(Fila.Item("pago_id")) Else O.pago_id = 0
    End Sub

    ''' <summary>
    ''' When no row matches, the current object is left as it was. The caller can detect this
    ''' because id keeps its previous value.
    ''' </summary>
    Public Sub FillBypago_vale(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_vale p WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim Fila As DataRow = dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' If several vales share the pago_id, only the first row returned is loaded.
    ''' </summary>
    Public Sub FillByPago(pagoId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_vale p WHERE pago_id=?pago_id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("pago_id", pagoId)
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim Fila As DataRow = dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The connection is opened here if it is closed, and it is never closed here. When _tran is
    ''' given, the caller owns the commit and rollback. Without _tran, this method commits its own
    ''' transaction or rolls it back on error. Failures are rethrown as a plain Exception that
    ''' carries only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection _
                            , Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction   'TRANSACCION
        Using cmd As New MySqlCommand  'CREACION DE COMANDO
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO pago_vale (cuotas,entidad_id,pago_id) VALUES (?cuotas,?entidad_id,?pago_id)"
                cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3).Value = cuotas
                cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = entidad_id
                cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10).Value = pago_id
                cmd.ExecuteNonQuery()
                ' With a caller's transaction, the row stays uncommitted until the caller commits.
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The auto-increment key is read after the Try, so it is stored in id and returned
            ' only when the insert succeeded.
            Me.id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Follows the same transaction and error rules as Insert. It returns True whenever no
    ''' exception is thrown, even if no row has this id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection _
                           , Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction   'TRANSACCIÓN
        Using cmd As New MySqlCommand  'CREACIÓN DE COMANDO
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE pago_vale SET cuotas=?cuotas,entidad_id=?entidad_id,pago_id=?pago_id WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3).Value = cuotas
                cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = entidad_id
                cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10).Value = pago_id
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
    ''' An upsert. With id 0, the key is sent as NULL so the table assigns a new one. With a
    ''' positive id, the row is inserted under that key or, if the key exists, its other three
    ''' columns are overwritten.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection _
                                 , Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction   'TRANSACCION
        Using cmd As New MySqlCommand  'CREACION DE COMANDO
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO pago_vale (id,cuotas,entidad_id,pago_id) VALUES (?id,?cuotas,?entidad_id,?pago_id)
 ON DUPLICATE KEY UPDATE cuotas=?cuotas,entidad_id=?entidad_id,pago_id=?pago_id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then param.Value = DBNull.Value Else param.Value = id
                param = cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                param.Value = cuotas
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = entidad_id
                param = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                param.Value = pago_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only if the server reports an insert id above zero; otherwise the id
            ' already held is returned. For example, a new row that gets key 57 returns 57, and an
            ' update of row 12 that reports no insert id returns 12.
            If cmd.LastInsertedId > 0 Then id = CInt(cmd.LastInsertedId)
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id and follows the same transaction rules as Insert. It returns True whenever no
    ''' exception is thrown.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection _
                           , Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim param As New MySqlParameter 'CREACION DE PARAMETRO
        Dim Tran As MySqlTransaction    'TRANSACCION
        Using cmd As New MySqlCommand   'CREACION DE COMANDO
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM pago_vale WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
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
    ''' A factura takes precedence over a recibo. The flag comes from whichever one the pago
    ''' references, or is False when it references neither. Accessing this loads Pago lazily.
    ''' </summary>
    Public ReadOnly Property vConciliado As Boolean
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.conciliado
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.conciliado
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' OrderBy is stable, so when several movements share the latest fechahora, the one later in
    ''' the list wins. Each access re-sorts the cached list.
    ''' </summary>
    Public ReadOnly Property vUltimoMovimiento As movimiento_comprobante
        Get
            If lstMovimientoComprobante.Count > 0 Then
                Return lstMovimientoComprobante.OrderBy(Function(x) x.fechahora).Last
            Else
                Return New movimiento_comprobante
            End If
        End Get
    End Property

    Public ReadOnly Property vConvenio As String
        Get
            Return Convenio.nombre
        End Get
    End Property

    ''' <summary>
    ''' Joins the distinct voucher numbers with ", " and then trims the trailing separator. For
    ''' example, lines with A, B and A build "A, B, ", which becomes "A, B".
    ''' </summary>
    Public ReadOnly Property vNroComprobante As String
        Get
            Dim result = ""
            If lstPagoValeLinea.Count > 0 Then
                For Each nroCmp In lstPagoValeLinea.Select(Function(l) l.nro_comprobante).Distinct.ToList
                    result &= nroCmp & ", "
                Next
                If result.Length > 0 Then result = result.Remove(result.Length - 2)
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Takes the first line's amount as the instalment amount and returns 0 when there are no
    ''' lines.
    ''' </summary>
    Public ReadOnly Property vImporteCuota As Decimal
        Get
            If lstPagoValeLinea.Count > 0 Then
                Return lstPagoValeLinea.First.importe
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sum over an empty list is 0, so a vale without lines reports a total of 0.
    ''' </summary>
    Public ReadOnly Property vImporteTotal As Decimal
        Get
            Return lstPagoValeLinea.Sum(Function(x) x.importe)
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so callers can write vale(caja_id). It is True only when the
    ''' latest movement has a positive id, its state's effect is "INGRESO" and it was made in a cash
    ''' operation of that caja. vUltimoMovimiento is evaluated again on each use here.
    ''' </summary>
    Default Public ReadOnly Property vEnCarteraCaja(caja_id As Integer) As Boolean
        Get
            If vUltimoMovimiento.id > 0 Then
                With vUltimoMovimiento
                    Return .Movimiento_estado.efecto = "INGRESO" AndAlso caja_id = .CajaOperacion.caja_id
                End With
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' It uses the same test as vEnCarteraCaja, but compares the movement's sucursal with the
    ''' session's current sucursal instead of a caja.
    ''' </summary>
    Public ReadOnly Property vEnCarteraSucursal As Boolean
        Get
            If vUltimoMovimiento.id > 0 Then
                With vUltimoMovimiento
                    Return .Movimiento_estado.efecto = "INGRESO" AndAlso ClsVariablesSesion.Instancia.Sucursal.id = .sucursal_id
                End With
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins each vale to its single most recent movement through the correlated subquery. A vale
    ''' whose newest movement falls outside the filters is therefore excluded, even if older
    ''' movements match. For example, with enLaSuc set, a vale last moved out of the sucursal is
    ''' dropped even though an earlier movement was an INGRESO there.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, enLaSuc As Boolean, Optional enCajaId As Integer = 0,
                                            Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional filtrarPorHora As Boolean = False) As List(Of pago_vale)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of pago_vale)
            With cmd
                .CommandText = "SELECT " & CAMPOS & "
 FROM pago_vale p
 JOIN movimiento_comprobante m ON m.pago_vale_id=p.id AND m.id=(SELECT id FROM movimiento_comprobante WHERE pago_vale_id=p.id ORDER BY fechahora DESC LIMIT 1)
 JOIN movimiento_estado me on me.id=m.movimiento_estado_id
"
                ' The inner join to caja_operacion itself acts as the caja filter. Movements
                ' without a matching cash operation for that caja drop out.
                If enCajaId > 0 Then
                    .CommandText &= " JOIN caja_operacion co ON co.id=m.caja_operacion_id AND co.caja_id=?caja_id
"
                    .Parameters.AddWithValue("?caja_id", enCajaId)
                End If
                ' The always-true condition lets every later filter be appended with a leading
                ' AND.
                .CommandText &= " WHERE 1=1 "
                If enLaSuc Then
                    .CommandText &= " AND m.sucursal_id=?sucursal_id " &
                        "AND me.efecto='INGRESO'"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If
                ' A Date left as Nothing equals Date.MinValue, so an omitted bound adds no
                ' condition.
                If desde <> Nothing Then
                    If filtrarPorHora Then
                        .CommandText &= " AND m.fechahora >= ?desde"
                        .Parameters.AddWithValue("?desde", desde)
                    Else
                        ' Without filtrarPorHora, both bounds compare whole days and are
                        ' inclusive. For example, hasta at 10:30 still includes movements at 18:00
                        ' that day, while with filtrarPorHora those later movements are excluded.
                        .CommandText &= " AND DATE(m.fechahora) >= ?desde"
                        .Parameters.AddWithValue("?desde", desde.Date)
                    End If
                End If
                If hasta <> Nothing Then
                    If filtrarPorHora Then
                        .CommandText &= " AND m.fechahora <= ?hasta"
                        .Parameters.AddWithValue("?hasta", hasta)
                    Else
                        .CommandText &= " AND DATE(m.fechahora) <= ?hasta"
                        .Parameters.AddWithValue("?hasta", hasta.Date)
                    End If
                End If
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' An empty id list returns an empty list without querying. The ids are integers joined with
    ''' commas into the IN clause, so 3, 8 and 11 become "IN (3,8,11)".
    ''' </summary>
    Public Shared Function FillListByPagoIds(PagoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_vale)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of pago_vale)
            If PagoIds.Count > 0 Then
                With cmd
                    Dim strPagoIds = String.Join(",", PagoIds)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_vale p 
 WHERE pago_id IN (" & strPagoIds & ")"
                    .Connection = _Conexion
                End With
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End If

            Return lst
        End Using
    End Function

End Class
