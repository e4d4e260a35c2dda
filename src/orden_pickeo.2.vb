' Represents one picking order row of the orden_pickeo table, with basic persistence delegated to
' dbTABLAS, keyed by the table name, and hand-written MySQL queries for filtered lists. Related
' lines, deliveries, entity and users load lazily on first property access through the session
' connection and stay cached in their backing fields until reassigned. The status is derived by
' vEstado from the assigned picker, the finish time and the pending quantities of linked delivery
' orders. The estado property fills an empty stored status from that value and writes it back with
' Update when the order already has an id. The v-prefixed read-only properties turn this state
' into text and images for display.
Imports System.Drawing
Imports MySql.Data.MySqlClient

Public Class orden_pickeo

    ''' <summary>
    ''' Every shared metadata property passes the fixed table name to dbTABLAS, so all queries in
    ''' this class share one column list and one suffix placed after the table name in FROM clauses.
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
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Stored status values. vEstado reports an unassigned order as "PENDIENTE", which the estado
    ''' getter stores as NUEVA instead.
    ''' </summary>
    Public Const ESTADO_NUEVA = "NUEVA"
    Public Const ESTADO_ASIGNADA = "ASIGNADA"
    Public Const ESTADO_CONFIRMADA = "CONFIRMADA"
    Public Const ESTADO_FINALIZADA = "FINALIZADA"

    Dim _id As Integer
    Dim _nro_orden As String
    Dim _fechahora As Date
    Dim _fechahora_fin As Date
    Dim _usuario_id As Integer
    Dim _usuario_pickeo_id As Integer
    Dim _estado As String
    Dim _EstadoFila As Char

    Dim _Entidad As entidad
    Dim _Usuario As usuario
    Dim _UsuarioResponsable As usuario
    Dim _Sucursal As sucursal

    Dim _lstOrdenPickeoLinea As List(Of orden_pickeo_linea)
    Dim _lstOrdenPickeoEntrega As List(Of orden_pickeo_entrega)

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property fechahora As Date
        Get
            Return _fechahora
        End Get
        Set(value As Date)
            _fechahora = value
        End Set
    End Property
    Public Property fechahora_fin As Date
        Get
            Return _fechahora_fin
        End Get
        Set(value As Date)
            _fechahora_fin = value
        End Set
    End Property
    Public Property nro_orden As String
        Get
            Return _nro_orden
        End Get
        Set(value As String)
            _nro_orden = value
        End Set
    End Property
    Public Property usuario_id As Integer
        Get
            Return _usuario_id
        End Get
        Set(value As Integer)
            _usuario_id = value
        End Set
    End Property
    Public Property usuario_pickeo_id As Integer
        Get
            Return _usuario_pickeo_id
        End Get
        Set(value As Integer)
            _usuario_pickeo_id = value
        End Set
    End Property
    Public Property estado As String
        Get
            ' VB string equality treats Nothing as equal to "", so an unset status also takes this
            ' path. Because of this, reading estado can write to the database.
            If _estado = "" Then
                If vEstado = "PENDIENTE" Then
                    _estado = ESTADO_NUEVA
                Else
                    _estado = vEstado
                End If

                ' Only saved orders are persisted here, through the session connection and with no
                ' transaction. A new order keeps the derived value in memory until it is inserted.
                If id > 0 Then
                    With ClsVariablesSesion.Instancia
                        Update(.getConn)
                    End With
                End If
            End If
            Return _estado
        End Get
        Set(value As String)
            _estado = value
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

    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                ' The entity is looked up with the order's usuario_id. When the id is 0 or less,
                ' an empty entidad is returned instead.
                If _usuario_id > 0 Then _Entidad.FillByEntidad(_usuario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                ' List.Find returns Nothing when no user in the session list matches, so _Usuario
                ' can end up Nothing. In that case the lookup runs again on the next access, and
                ' vUsuario guards against the Nothing.
                If _usuario_id > 0 Then _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) (x.id = _usuario_id))
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    Public Property UsuarioResponsable As usuario
        Get
            If _UsuarioResponsable Is Nothing Then
                _UsuarioResponsable = New usuario
                ' Same lookup as Usuario, but keyed by the picker id. The result can also be
                ' Nothing, which vUsuarioResponsable handles.
                If _usuario_pickeo_id > 0 Then _UsuarioResponsable = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) (x.id = _usuario_pickeo_id))
            End If
            Return _UsuarioResponsable
        End Get
        Set(value As usuario)
            _UsuarioResponsable = value
        End Set
    End Property

    Public Property lstOrdenPickeoLinea As List(Of orden_pickeo_linea)
        Get
            If _lstOrdenPickeoLinea Is Nothing Then
                _lstOrdenPickeoLinea = New List(Of orden_pickeo_linea)
                ' The loader takes a list of order ids, so this order's id is wrapped in a
                ' one-element list. The result is cached, and assigning Nothing forces a reload on
                ' the next read.
                Dim Ids As New List(Of Integer) From {id}
                _lstOrdenPickeoLinea = orden_pickeo_linea.FillListByOrdenPickeoIds(Ids, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstOrdenPickeoLinea
        End Get
        Set(value As List(Of orden_pickeo_linea))
            _lstOrdenPickeoLinea = value
        End Set
    End Property
    Public Property lstOrdenPickeoEntrega As List(Of orden_pickeo_entrega)
        Get
            If _lstOrdenPickeoEntrega Is Nothing Then
                _lstOrdenPickeoEntrega = New List(Of orden_pickeo_entrega)

                ' With no saved id, the empty list is kept and cached, and no query runs.
                If id > 0 Then
                    _lstOrdenPickeoEntrega = orden_pickeo_entrega.FillListByOrdenPickeo(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstOrdenPickeoEntrega
        End Get
        Set(value As List(Of orden_pickeo_entrega))
            _lstOrdenPickeoEntrega = value
        End Set
    End Property

#Region "autogenerado"

    ''' <summary>
    ''' Key passed to every dbTABLAS call. Changing it changes which table and column metadata the
    ''' whole class uses.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_pickeo"
        End Get
    End Property

    Public Sub New()
        ' CargarLista builds each loaded row through this constructor, so dbTABLAS.Nuevo runs
        ' before CargarFila overwrites the fields from the row.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As orden_pickeo
        Dim Nuevo As New orden_pickeo
        ' The copy starts from a freshly constructed instance, and dbTABLAS.Clone then fills it
        ' from this object.
        dbTABLAS.Clone(Me, tabla, Nuevo)
        Return Nuevo
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim Resultado As New List(Of orden_pickeo)
            With Comando
                ' No WHERE clause, so this returns every row of the table.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim ada As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ada.Fill(Dt)
                CargarLista(Dt, Resultado)

            End With
            Return Resultado
        End Using
    End Function

    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim Resultado As New List(Of orden_pickeo)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim ada As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ada.Fill(Dt)
                CargarLista(Dt, Resultado)

            End With
            Return Resultado
        End Using
    End Function

    Public Sub FillByOrden_pickeo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' Only the first returned row is used. If nothing matches, this object keeps its
                ' current values.
                .CommandText &= " WHERE Id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim ada As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ada.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_pickeo))
        ' The rows are appended to the caller's list without clearing it first. An empty table
        ' leaves the list unchanged.
        If Dt.Rows.Count > 0 Then
            For Each R As DataRow In Dt.Rows
                Dim O As New orden_pickeo
                CargarFila(R, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_pickeo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The value returned by dbTABLAS.Insert replaces id, so callers can read the new key from
        ' the object or from the return value.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nRes As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' id is only overwritten when the result is positive. Otherwise the existing id is
        ' returned unchanged.
        If nRes > 0 Then id = nRes
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#Region "Propiedades VB.Net"
    ReadOnly Property vlstOrdenEntrega As List(Of orden_entrega)
        Get
            ' Reading this triggers the lazy load of the deliveries. Each entrega is then
            ' projected to its OrdenEntrega, so the list keeps the same order and count as
            ' lstOrdenPickeoEntrega.
            Return lstOrdenPickeoEntrega.Select(Function(x) x.OrdenEntrega).ToList
        End Get
    End Property

    ReadOnly Property v_lstOrdenPickeoLineaPendiente As List(Of orden_pickeo_linea)
        Get
            ' Keeps only the loaded lines whose orden_pickeo_id is 0.
            Return lstOrdenPickeoLinea.Where(Function(opl) opl.orden_pickeo_id = 0).Select(Function(opl) opl).ToList
        End Get
    End Property

    ReadOnly Property vEstado As String
        Get
            ' A picker id of 0 gives PENDIENTE. A positive picker id with fechahora_fin still at
            ' the DateTime default gives ASIGNADA. Every other case, including a negative picker
            ' id, goes on to the delivery check.
            If usuario_pickeo_id = 0 Then
                Return "PENDIENTE"
            ElseIf usuario_pickeo_id > 0 AndAlso fechahora_fin = dbCOLUMNS.getDefaultValue(GetType(DateTime)) Then
                Return ESTADO_ASIGNADA
            Else
                ' Lines of each delivery order are grouped by product, and their pending
                ' quantities are summed. For example, lines of product 5 with pending 3 and -1 sum
                ' to 2, which is greater than 0, so the result is CONFIRMADA. Pending 2 and -2 sum
                ' to 0 and do not count. FINALIZADA is returned only when no product in any linked
                ' delivery order has a positive sum.
                If vlstOrdenEntrega.Exists(Function(x)
                                               Return x.lstOrdenEntregaLinea.GroupBy(Function(g) g.producto_id).ToList.FindAll(Function(y) y.Sum(Function(i) i.v_CantidadPendienteEntrega) > 0).Count > 0
                                           End Function) Then

                    Return ESTADO_CONFIRMADA
                Else
                    Return ESTADO_FINALIZADA
                End If
            End If
        End Get
    End Property

    ReadOnly Property vFecha As String
        Get
            ' The format follows the current culture's short date pattern.
            Return fechahora.ToShortDateString
        End Get
    End Property

    ReadOnly Property vEstadoImagen As Image
        Get
            Dim Resp As Image

            ' vEstado can return only these four values, and each one maps to an image. vEstado is
            ' recomputed for every comparison, which can reload delivery data up to four times.
            If vEstado = "PENDIENTE" Then
                Resp = My.Resources.orden_entrega_nuevas_on
            ElseIf vEstado = ESTADO_ASIGNADA Then
                Resp = My.Resources.orden_entrega_parciales_on
            ElseIf vEstado = ESTADO_CONFIRMADA Then
                Resp = My.Resources.orden_entrega_entregadas_on
            ElseIf vEstado = ESTADO_FINALIZADA Then
                Resp = My.Resources.orden_finalizada
            End If

            Return Resp
        End Get
    End Property

    ReadOnly Property vUsuario As String
        Get
            ' An empty string is returned when no matching user is found.
            Return If(Usuario Is Nothing, "", Usuario.ApeyNom)
        End Get
    End Property
    ReadOnly Property vUsuarioResponsable As String
        Get
            Return If(UsuarioResponsable Is Nothing, "", UsuarioResponsable.ApeyNom)
        End Get
    End Property

#End Region

#Region "Funcionales"
    ''' <summary>
    ''' Computes the next order number from the existing ones. For each nro_orden, the text after
    ''' the first '-' is converted to an unsigned integer. The highest value plus 1 is returned, or
    ''' 1 when the table has no rows. For example, "0001-00042" has its '-' at position 5 in a
    ''' string of length 10, so the last 5 characters "00042" give 42 and the next number is 43. A
    ''' value with no '-' is converted whole.
    ''' </summary>
    Public Shared Function ReturnLastNro() As Integer
        Dim p_LastNro As New MySqlParameter
        Using Comando As New MySqlCommand
            With Comando
                ' This uses the session connection rather than a caller-supplied one.
                ' ExecuteScalar's object result is converted to Integer on return.
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)), UNSIGNED INTEGER)) +1, 1) AS nuevo " & vbCrLf &
                " FROM orden_pickeo "

                Return .ExecuteScalar
            End With
        End Using
    End Function

    Public Shared Function FillListByIds(OrdenPickeoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim Resultado As New List(Of orden_pickeo)


            ' An empty id list skips the query and returns an empty list.
            If OrdenPickeoIds.Count > 0 Then
                With Comando
                    Dim inIdsSTR As String = ""
                    ' The ids are joined into a comma-separated text, and the trailing comma is
                    ' then removed. For example, [1, 2, 3] gives "1,2,3". The values are placed
                    ' directly into the IN clause rather than passed as parameters.
                    For Each vId In OrdenPickeoIds
                        inIdsSTR &= vId & ","
                    Next
                    inIdsSTR = inIdsSTR.Remove(inIdsSTR.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM orden_pickeo o" & vbCrLf &
                        " WHERE o.id IN (" & inIdsSTR & ")" 'WHERE o.id IN (1, 2, 3)

                    .Connection = _Conexion
                    Dim ada As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    ada.Fill(Dt)
                    CargarLista(Dt, Resultado)
                End With
            End If


            Return Resultado
        End Using
    End Function

    Public Shared Function FillListByPropiasBySucursal(desde As Date, hasta As Date, Optional clienteId As Integer = 0, Optional soloAbiertas As Boolean = False,
                                               Optional Sucursal As sucursal = Nothing, Optional anuladas As Boolean? = False, Optional lstEstado As List(Of String) = Nothing) As List(Of orden_pickeo)

        Using Comando As New MySqlCommand
            Dim Resultado As New List(Of orden_pickeo)
            With Comando
                ' The join to orden_pickeo_linea repeats an order once per line. The GROUP BY o.id
                ' added below collapses those repeats back to one row per order.
                .CommandText = "SELECT " & CAMPOS & " FROM orden_pickeo o" & vbCrLf &
                                " JOIN orden_pickeo_linea ol ON ol.orden_pickeo_id=o.id" & vbCrLf

                Dim SucursalesIds As String
                Dim DepositosIds As String
                ' When a sucursal with a positive id is given, its own id and deposit id string
                ' are taken. Otherwise, the deposit id strings of every conciliado sucursal of the
                ' session's empresa are joined with commas, skipping empty ones, and the trailing
                ' comma is dropped.
                If Sucursal IsNot Nothing AndAlso Sucursal.id > 0 Then
                    SucursalesIds = Sucursal.id
                    DepositosIds = Sucursal.StringIdsDeposito
                Else
                    For Each oSucursal In ClsVariablesSesion.Instancia.Empresa.Sucursales.Where(Function(suc) suc.conciliado).ToList
                        If oSucursal.StringIdsDeposito.Length > 0 Then
                            DepositosIds &= oSucursal.StringIdsDeposito & ","
                        End If
                    Next

                    SucursalesIds = ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales
                    If DepositosIds IsNot Nothing AndAlso DepositosIds.Length > 0 Then
                        DepositosIds = DepositosIds.Remove(DepositosIds.Length - 1, 1)
                    End If
                End If

                ' A Date compared with Nothing is its default value, so the date range applies
                ' only when both bounds are set. The DATE() calls ignore time of day and include
                ' both ends of the range.
                If desde <> Nothing AndAlso hasta <> Nothing Then
                    .CommandText &= " WHERE (DATE(o.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                    .Parameters.AddWithValue("?desde", desde)
                    .Parameters.AddWithValue("?hasta", hasta)
                End If

                'hay filtro de estado
                Dim strEstados As String = ""
                If lstEstado Is Nothing Then lstEstado = New List(Of String)
                ' Selecting FINALIZADA overrides the rest of the list. For example, {ASIGNADA,
                ' FINALIZADA} filters only on estado='FINALIZADA'.
                If lstEstado.Contains(ESTADO_FINALIZADA) Then 'siempre y cuando este seleccionado FINALIZADA, seleccionaremos solo con este estado. el resto no aplica
                    strEstados = " estado='FINALIZADA'"
                Else
                    ' The remaining statuses are OR-joined in a fixed order, whatever their order
                    ' in lstEstado. For example, {NUEVA, PENDIENTE} gives " estado='PENDIENTE' OR
                    ' estado='NUEVA'". The filter compares the stored estado column, not the value
                    ' computed by vEstado.
                    If lstEstado.Contains("PENDIENTE") Then
                        If Not String.IsNullOrWhiteSpace(strEstados) Then strEstados &= " OR "
                        strEstados &= " estado='PENDIENTE'"
                    End If
                    If lstEstado.Contains(ESTADO_ASIGNADA) Then
                        If Not String.IsNullOrWhiteSpace(strEstados) Then strEstados &= " OR "
                        strEstados &= " estado='ASIGNADA'"
                    End If
                    If lstEstado.Contains(ESTADO_CONFIRMADA) Then
                        If Not String.IsNullOrWhiteSpace(strEstados) Then strEstados &= " OR "
                        strEstados &= " estado='CONFIRMADA'"
                    End If
                    If lstEstado.Contains(ESTADO_NUEVA) Then
                        If Not String.IsNullOrWhiteSpace(strEstados) Then strEstados &= " OR "
                        strEstados &= " estado='NUEVA'"
                    End If
                End If
                ' An empty or missing lstEstado adds no status filter. Otherwise the conditions
                ' are wrapped in parentheses and appended with AND.
                If Not String.IsNullOrWhiteSpace(strEstados) Then
                    .CommandText &= String.Format(" AND ({0})", strEstados)
                End If

                .CommandText &= " GROUP BY o.id" & vbCrLf &
                                " ORDER BY o.fechahora ASC"

                ' The session connection is used here. This method takes no connection parameter.
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim ada As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ada.Fill(Dt)
                CargarLista(Dt, Resultado)
            End With

            Return Resultado
        End Using
    End Function

    Public Shared Function FillListDesdeHasta(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional estadoNulo As Boolean = False) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim Resultado As New List(Of orden_pickeo)
            With Comando
                ' Both dates are always bound and applied, so callers must pass real bounds.
                ' Comparing DATE() values makes the range whole days, inclusive at both ends.
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .CommandText = vbCrLf & "SELECT " & CAMPOS & vbCrLf &
                            "FROM orden_pickeo o " & vbCrLf &
                            "WHERE (DATE(o.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)) " & vbCrLf
                ' estadoNulo restricts the result to rows whose estado column is NULL.
                If estadoNulo Then
                    .CommandText &= " AND ISNULL(estado)"
                End If

                .Connection = _Conexion
                Dim ada As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ada.Fill(Dt)
                CargarLista(Dt, Resultado)
            End With
            Return Resultado
        End Using
    End Function

#End Region
End Class
