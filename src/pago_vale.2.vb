' Reads and writes rows of the pago_vale table over MySQL and derives display and cartera values
' from related records. The shared fill methods build a SELECT from CAMPOS, load a DataTable and
' turn its rows into instances through CargarLista and CargarFila. The instance fill methods reuse
' CargarFila to fill the current object. Insert, Update, InsertUpdate and Delete follow one
' pattern: open the connection if it is closed, use the caller's transaction or start their own,
' and commit or roll back only a transaction they started. The related convenio, pago and line
' lists load lazily on first read from entidad_id, pago_id and id, so those keys must be set
' before the properties are read.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class pago_vale
#Region " Propiedades "
    Public Property id As Integer
    Public Property cuotas As Integer
    Public Property entidad_id As Integer
    Public Property pago_id As Integer

    ''' <summary>
    ''' No query here reads or writes this value; Clone is the only method that copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Convenio As convenio
    ''' <summary>
    ''' Resolved on first read by matching entidad_id against the cached ClsEnumerados convenio list
    ''' instead of querying the database. If entidad_id is 0 or nothing matches, an empty convenio
    ''' is cached. Setting the property to Nothing makes the next read resolve it again.
    ''' </summary>
    Public Property Convenio As convenio
        Get
            If _Convenio Is Nothing Then
                _Convenio = New convenio
                ' An entidad_id of 0 means no convenio, so the empty instance created above is
                ' kept.
                If _entidad_id > 0 Then
                    Dim ox = ClsEnumerados.Instancia.lstConvenios.Find(Function(x) x.id = _entidad_id)
                    If ox IsNot Nothing Then _Convenio = ox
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
    ''' Loaded once through the session connection and then cached. Changing pago_id afterwards does
    ''' not reload it unless the property is first set to Nothing.
    ''' </summary>
    Public Property Pago As pago
        Get
            If _Pago Is Nothing Then
                _Pago = New pago
                ' With pago_id 0 no query runs and callers get an empty pago.
                If _pago_id > 0 Then _Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago
        End Get
        Set(value As pago)
            _Pago = value
        End Set
    End Property
    Private _lstPagoValeLinea As List(Of pago_vale_linea)
    ''' <summary>
    ''' Loaded by this vale's id on first read. Unlike lstMovimientoComprobante, the query runs even
    ''' when id is still 0.
    ''' </summary>
    Public Property lstPagoValeLinea As List(Of pago_vale_linea)
        Get
            If _lstPagoValeLinea Is Nothing Then
                _lstPagoValeLinea = New List(Of pago_vale_linea)
                _lstPagoValeLinea = pago_vale_linea.FillListByPago_vale(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstPagoValeLinea
        End Get
        Set(value As List(Of pago_vale_linea))
            _lstPagoValeLinea = value
        End Set
    End Property
    Private _lstMovimientoComprobante As List(Of movimiento_comprobante)
    ''' <summary>
    ''' The latest entry by fechahora drives vUltimoMovimiento, vEnCarteraCaja and
    ''' vEnCarteraSucursal.
    ''' </summary>
    Public Property lstMovimientoComprobante As List(Of movimiento_comprobante)
        Get
            If _lstMovimientoComprobante Is Nothing Then
                _lstMovimientoComprobante = New List(Of movimiento_comprobante)
                ' An unsaved vale (id 0) gets an empty list without a database round trip.
                If id > 0 Then
                    _lstMovimientoComprobante = movimiento_comprobante.FillListByPago_vale(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstMovimientoComprobante
        End Get
        Set(value As List(Of movimiento_comprobante))
            _lstMovimientoComprobante = value
        End Set
    End Property
    Private _lstTransferenciaLinea As List(Of transferencia_linea)
    ''' <summary>
    ''' Cached after the first read like the other lists; assigning Nothing forces a reload.
    ''' </summary>
    Public Property lstTransferenciaLinea As List(Of transferencia_linea)
        Get
            If _lstTransferenciaLinea Is Nothing Then
                _lstTransferenciaLinea = New List(Of transferencia_linea)
                _lstTransferenciaLinea = transferencia_linea.FillListByPago_vale(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstTransferenciaLinea
        End Get
        Set(value As List(Of transferencia_linea))
            _lstTransferenciaLinea = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Zero is the "no record" value that the lazy getters and InsertUpdate test for.
    ''' </summary>
    Sub New()
        id = 0
        cuotas = 0
        entidad_id = 0
        pago_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields. The clone's related objects and lists start empty and are
    ''' reloaded lazily from the copied keys on first access.
    ''' </summary>
    Public Function Clone() As pago_vale
        Dim o = New pago_vale
        With o
            .id = id
            .cuotas = cuotas
            .entidad_id = entidad_id
            .pago_id = pago_id
            .EstadoFila = EstadoFila
        End With
        Return o
    End Function

#Region " Recuperar Datos "
    ''' <summary>
    ''' Every column carries the alias p, so every SELECT here must alias pago_vale as p. CargarFila
    ''' reads rows by these unqualified column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.cuotas,p.entidad_id,p.pago_id"
        End Get
    End Property

    ''' <summary>
    ''' Returns every row of the table, with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_vale)
        Using DtCmd As New MySqlCommand
            Dim Lista As New List(Of pago_vale)
            With DtCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_vale p"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(DtCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Despite its name, this filters on entidad_id, the same key the Convenio property resolves.
    ''' </summary>
    Public Shared Function FillListByConvenio(entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_vale)
        Using DtCmd As New MySqlCommand
            Dim Lista As New List(Of pago_vale)
            With DtCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_vale p" & vbNewLine
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(DtCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new instance per row to the list it is given; an empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_vale))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pago_vale
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A DBNull column becomes 0, which the rest of the class reads as "not set". Non-null values
    ''' are converted implicitly to Integer.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_vale)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("cuotas") IsNot DBNull.Value Then O.cuotas = Fila("cuotas") Else O.cuotas = 0
        If Fila("entidad_id") IsNot DBNull.Value Then O.entidad_id = Fila("entidad_id") Else O.entidad_id = 0
        If Fila("pago_id") IsNot DBNull.Value Then O.pago_id = Fila("pago_id") Else O.pago_id = 0

    End Sub
    ''' <summary>
    ''' Fills this instance from the matching row. If no row matches, the current field values are
    ''' left as they are.
    ''' </summary>
    Public Sub FillBypago_vale(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using DtCmd As New MySqlCommand
            With DtCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_vale p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(DtCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Only the first row returned is loaded. If several vales share the pago_id, the query has no
    ''' ORDER BY, so which one is loaded is up to the database.
    ''' </summary>
    Public Sub FillByPago(pagoId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using DtCmd As New MySqlCommand
            With DtCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_vale p WHERE pago_id=?pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", pagoId)
                Dim Da As New MySqlDataAdapter(DtCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' The id column is left out so the database assigns it. The new id is stored in id and also
    ''' returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim DtParam As New MySqlParameter
        Dim DtTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            ' The connection is opened here if needed and is left open afterwards; closing it is
            ' up to the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With a caller's transaction, commit and rollback are left to the caller so this
            ' insert can be grouped with other writes.
            If IsNothing(_tran) Then DtTran = _Conexion.BeginTransaction Else DtTran = _tran
            Cmd.Transaction = DtTran
            Cmd.Connection = _Conexion
            Try

                Cmd.CommandText = "INSERT INTO pago_vale (cuotas,entidad_id,pago_id) VALUES (?cuotas,?entidad_id,?pago_id)"
                With Cmd.Parameters
                    DtParam = .Add("?cuotas", MySqlDbType.Int16, 3)
                    DtParam.Value = cuotas
                    DtParam = .Add("?entidad_id", MySqlDbType.Int32, 10)
                    DtParam.Value = entidad_id
                    DtParam = .Add("?pago_id", MySqlDbType.Int32, 10)
                    DtParam.Value = pago_id
                End With
                Cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then DtTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then DtTran.Rollback()
                ' The rethrown exception is a plain Exception carrying only the original message;
                ' the original exception object is not attached.
                Throw New Exception(ex.Message)
            End Try
            ' Read after the commit; LastInsertedId belongs to the command that ran the INSERT.
            id = Cmd.LastInsertedId()
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes every field keyed by id. It returns True whenever no exception occurs, because the
    ''' affected row count is not checked, so an id with no row still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim DtParam As New MySqlParameter
        Dim DtTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If IsNothing(_tran) Then DtTran = _Conexion.BeginTransaction Else DtTran = _tran
            Cmd.Transaction = DtTran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE pago_vale SET cuotas=?cuotas,entidad_id=?entidad_id,pago_id=?pago_id WHERE id=?id"
                With Cmd.Parameters
                    DtParam = .Add("?id", MySqlDbType.Int32, 10)
                    DtParam.Value = id
                    DtParam = .Add("?cuotas", MySqlDbType.Int16, 3)
                    DtParam.Value = cuotas
                    DtParam = .Add("?entidad_id", MySqlDbType.Int32, 10)
                    DtParam.Value = entidad_id
                    DtParam = .Add("?pago_id", MySqlDbType.Int32, 10)
                    DtParam.Value = pago_id
                End With
                Cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then DtTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then DtTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts or overwrites in one statement. An existing id updates that row; id 0 is sent as
    ''' NULL so the database generates a new key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim DtParam As New MySqlParameter
        Dim DtTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If IsNothing(_tran) Then DtTran = _Conexion.BeginTransaction Else DtTran = _tran
            Cmd.Transaction = DtTran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO pago_vale (id,cuotas,entidad_id,pago_id) VALUES (?id,?cuotas,?entidad_id,?pago_id)" & vbNewLine &
                 " ON DUPLICATE KEY UPDATE cuotas=?cuotas,entidad_id=?entidad_id,pago_id=?pago_id"
                With Cmd.Parameters
                    DtParam = .Add("?id", MySqlDbType.Int32, 10)
                    ' For example, id 0 becomes NULL and inserts a new row, while id 12 matches an
                    ' existing key and takes the ON DUPLICATE KEY UPDATE branch.
                    If id = 0 Then DtParam.Value = DBNull.Value Else DtParam.Value = id
                    DtParam = .Add("?cuotas", MySqlDbType.Int16, 3)
                    DtParam.Value = cuotas
                    DtParam = .Add("?entidad_id", MySqlDbType.Int32, 10)
                    DtParam.Value = entidad_id
                    DtParam = .Add("?pago_id", MySqlDbType.Int32, 10)
                    DtParam.Value = pago_id
                End With
                Cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then DtTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then DtTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The id is replaced only when the driver reports a generated key greater than 0;
            ' otherwise the current id is returned unchanged.
            If Cmd.LastInsertedId > 0 Then id = Cmd.LastInsertedId
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id alone. It returns True without checking whether a row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim DtParam As New MySqlParameter
        Dim DtTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If IsNothing(_tran) Then DtTran = _Conexion.BeginTransaction Else DtTran = _tran
            Cmd.Transaction = DtTran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM pago_vale WHERE id=?id"
                With Cmd.Parameters
                    DtParam = .Add("?id", MySqlDbType.Int32, 10)
                    DtParam.Value = id
                End With
                Cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then DtTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then DtTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region


    ''' <summary>
    ''' A factura takes precedence over a recibo. Reading this triggers the lazy load of Pago, and
    ''' of its Factura or Recibo. With neither set, the result is False.
    ''' </summary>
    Public ReadOnly Property vConciliado As Boolean
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.conciliado
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.conciliado
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Sorts by fechahora and takes the last entry. Because OrderBy is stable, among entries with
    ''' equal times the last one in list order wins. An empty list yields a fresh
    ''' movimiento_comprobante, which callers detect by testing its id &gt; 0.
    ''' </summary>
    Public ReadOnly Property vUltimoMovimiento As movimiento_comprobante
        Get
            If Me.lstMovimientoComprobante.Count > 0 Then
                Return Me.lstMovimientoComprobante.OrderBy(Function(x) x.fechahora).Last
            End If
            Return New movimiento_comprobante
        End Get
    End Property
    Public ReadOnly Property vConvenio As String
        Get
            Return Me.Convenio.nombre
        End Get
    End Property
    ''' <summary>
    ''' Joins the distinct comprobante numbers of the lines with ", ". For example, lines numbered
    ''' 101, 102 and 101 give "101, 102", because the trailing separator is removed afterwards.
    ''' </summary>
    Public ReadOnly Property vNroComprobante As String
        Get
            Dim resp As String = ""
            If lstPagoValeLinea.Count > 0 Then
                For Each detalleComp In lstPagoValeLinea.Select(Function(l) l.nro_comprobante).Distinct.ToList
                    resp &= detalleComp & ", "
                Next
                ' Strips the final ", " added by the loop.
                If resp.Length > 0 Then resp = resp.Remove(resp.Length - 2)
            End If
            Return resp
        End Get
    End Property
    ''' <summary>
    ''' Returns the importe of the first line in list order, or 0 when there are no lines.
    ''' </summary>
    Public ReadOnly Property vImporteCuota As Decimal
        Get
            If lstPagoValeLinea.Count > 0 Then
                Return Me.lstPagoValeLinea.First.importe
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Sum over an empty list gives 0.
    ''' </summary>
    Public ReadOnly Property vImporteTotal As Decimal
        Get
            Return Me.lstPagoValeLinea.Sum(Function(x) x.importe)
        End Get
    End Property
    ''' <summary>
    ''' True only when the latest movement has an INGRESO effect and its caja operation belongs to
    ''' the given caja. Any earlier movements are ignored.
    ''' </summary>
    Public ReadOnly Property vEnCarteraCaja(caja_id As Integer) As Boolean
        Get
            Dim movcomp = vUltimoMovimiento()
            If movcomp.id > 0 Then
                With movcomp
                    If .Movimiento_estado.efecto = "INGRESO" AndAlso caja_id = .CajaOperacion.caja_id Then Return True
                End With
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Same test as vEnCarteraCaja, but it matches the latest movement's sucursal against the
    ''' session's current sucursal.
    ''' </summary>
    Public ReadOnly Property vEnCarteraSucursal As Boolean
        Get
            Dim movcomp = vUltimoMovimiento()
            If movcomp.id > 0 Then
                With movcomp
                    If .Movimiento_estado.efecto = "INGRESO" AndAlso ClsVariablesSesion.Instancia.Sucursal.id = .sucursal_id Then Return True
                End With
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Joins each vale to its single latest movement, chosen by a correlated subquery, so every
    ''' filter below applies only to that movement. Vales with no movement are dropped by the inner
    ''' join.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                            enLaSuc As Boolean,
                                            Optional enCajaId As Integer = Nothing,
                                            Optional desde As DateTime = Nothing, Optional hasta As DateTime = Nothing,
                                            Optional filtrarPorHora As Boolean = False) As List(Of pago_vale)
        Using DtCmd As New MySqlCommand
            Dim Lista As New List(Of pago_vale)
            With DtCmd
                .CommandText = "SELECT " & CAMPOS & "
 FROM pago_vale p
 JOIN movimiento_comprobante m ON m.pago_vale_id=p.id AND m.id=(SELECT id FROM movimiento_comprobante WHERE pago_vale_id=p.id ORDER BY fechahora DESC LIMIT 1)
 JOIN movimiento_estado me on me.id=m.movimiento_estado_id
"
                ' An omitted enCajaId arrives as 0 and skips the caja join. The caja filter sits
                ' in the join condition, so a non-matching row is removed rather than kept with
                ' nulls.
                If enCajaId > 0 Then
                    .CommandText &= " JOIN caja_operacion co ON co.id=m.caja_operacion_id AND co.caja_id=?caja_id" & vbNewLine
                    .Parameters.AddWithValue("?caja_id", enCajaId)
                End If

                ' Lets each optional condition below start with AND, whichever ones are present.
                .CommandText &= " WHERE 1=1 "

                ' The INGRESO requirement is added only here. Filtering by caja alone does not
                ' require it.
                If enLaSuc Then
                    .CommandText &= " AND m.sucursal_id=?sucursal_id AND me.efecto='INGRESO'"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If

                ' For a DateTime, Nothing is DateTime.MinValue, so an omitted bound is detected by
                ' comparing to that default.
                If desde <> Nothing Then
                    ' Without filtrarPorHora, only dates are compared. For example, hasta at 15:30
                    ' on a given day still includes movements later that same day.
                    If filtrarPorHora Then
                        .CommandText &= " AND m.fechahora >= ?desde"
                        .Parameters.AddWithValue("?desde", desde)
                    Else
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
                Dim Da As New MySqlDataAdapter(DtCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The ids are joined straight into the IN list, for example 3 and 8 become "IN (3,8)". They
    ''' are Integers, so the text is always numeric.
    ''' </summary>
    Public Shared Function FillListByPagoIds(PagoIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_vale)
        Using DtCmd As New MySqlCommand
            Dim Lista As New List(Of pago_vale)
            ' An empty list would produce "IN ()", which is invalid SQL, so the query is skipped
            ' and an empty list is returned.
            If PagoIds.Count > 0 Then
                With DtCmd
                    Dim pIds As String = String.Join(",", PagoIds)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_vale p " & vbNewLine &
                                   " WHERE pago_id IN (" & pIds & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(DtCmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)

                End With
            End If
            Return Lista
        End Using
    End Function

End Class
