' Represents a picking order row of the orden_pickeo table and hands column mapping, cloning,
' insert, update and delete to dbTABLAS, keyed by the table name. The shared Fill methods build a
' SELECT from CAMPOS and prefijo or an inline alias, fill a DataTable through a MySqlDataAdapter,
' and turn each row into an object with CargarLista and CargarFila. Related users, entidad, lines
' and deliveries are loaded lazily on first read through the session connection from
' ClsVariablesSesion. The status is worked out in vEstado from the assigned picker, the end time
' and the pending quantities on linked delivery orders. Reading a blank estado stores that derived
' value and, for saved rows, writes it back to the database.
Imports System.Drawing
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class orden_pickeo
    'ESTADOS
    Public Const ESTADO_NUEVA As String = "NUEVA"
    Public Const ESTADO_ASIGNADA As String = "ASIGNADA"
    Public Const ESTADO_CONFIRMADA As String = "CONFIRMADA"
    Public Const ESTADO_FINALIZADA As String = "FINALIZADA"

    Private _id As Integer
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Private _fechahora As Date
    Public Property fechahora As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property

    Private _fechahora_fin As Date
    Public Property fechahora_fin As Date
        Get
            Return _fechahora_fin
        End Get
        Set(ByVal value As Date)
            _fechahora_fin = value
        End Set
    End Property

    Private _nro_orden As String
    Public Property nro_orden As String
        Get
            Return _nro_orden
        End Get
        Set(ByVal value As String)
            _nro_orden = value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property

    Private _usuario_pickeo_id As Integer
    Public Property usuario_pickeo_id As Integer
        Get
            Return _usuario_pickeo_id
        End Get
        Set(ByVal value As Integer)
            _usuario_pickeo_id = value
        End Set
    End Property

    Private _estado As String
    Public Property estado As String
        Get
            ' In VB, comparing with "" with = is also true for Nothing, so an estado that was
            ' never loaded is filled in here too. Reading the property has side effects: it
            ' computes vEstado, which may load deliveries and their lines. When id > 0 it also
            ' runs Update on the session connection, so reading a saved order's estado can write
            ' to the database.
            If _estado = "" Then
                If vEstado = "PENDIENTE" Then
                    _estado = ESTADO_NUEVA
                Else
                    _estado = vEstado
                End If
                If id > 0 Then
                    Update(ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _estado
        End Get
        Set(ByVal value As String)
            _estado = value
        End Set
    End Property

    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            ' The entidad is created once and cached. If _usuario_id is 0 at first read, an empty
            ' entidad is cached and is not reloaded when usuario_id is set later, unless Entidad
            ' is set back to Nothing.
            If IsNothing(_Entidad) Then
                _Entidad = New entidad
                If _usuario_id > 0 Then
                    _Entidad.FillByEntidad(_usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Entidad
        End Get
        Set(ByVal Value As entidad)
            _Entidad = Value
        End Set
    End Property

    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            ' List.Find returns Nothing when no user in lst_Usuario has this id, so this can
            ' return Nothing and will try the lookup again on the next read. vUsuario guards
            ' against that case. With _usuario_id 0, an empty usuario is returned and kept.
            If IsNothing(_Usuario) Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal Value As usuario)
            _Usuario = Value
        End Set
    End Property

    Private _UsuarioResponsable As usuario
    Public Property UsuarioResponsable As usuario
        Get
            ' Same lazy lookup as Usuario, keyed by the picker id (usuario_pickeo_id) instead of
            ' the creating user. It can also return Nothing when no user in lst_Usuario has that
            ' id.
            If IsNothing(_UsuarioResponsable) Then
                _UsuarioResponsable = New usuario
                If _usuario_pickeo_id > 0 Then
                    _UsuarioResponsable = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_pickeo_id)
                End If
            End If
            Return _UsuarioResponsable
        End Get
        Set(ByVal Value As usuario)
            _UsuarioResponsable = Value
        End Set
    End Property

    Private _Sucursal As sucursal

    Private _lstOrdenPickeoLinea As List(Of orden_pickeo_linea)
    Public Property lstOrdenPickeoLinea As List(Of orden_pickeo_linea)
        Get
            ' There is no id > 0 guard here, unlike lstOrdenPickeoEntrega. An unsaved order
            ' queries with id 0, the same id that v_lstOrdenPickeoLineaPendiente uses. The result
            ' is cached until the property is set again.
            If _lstOrdenPickeoLinea Is Nothing Then
                _lstOrdenPickeoLinea = New List(Of orden_pickeo_linea)
                Dim lstOrdenPickeoId As New List(Of Integer)
                lstOrdenPickeoId.Add(id)
                _lstOrdenPickeoLinea = orden_pickeo_linea.FillListByOrdenPickeoIds(lstOrdenPickeoId, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstOrdenPickeoLinea
        End Get
        Set(ByVal Value As List(Of orden_pickeo_linea))
            _lstOrdenPickeoLinea = Value
        End Set
    End Property

    Private _lstOrdenPickeoEntrega As List(Of orden_pickeo_entrega)
    Public Property lstOrdenPickeoEntrega As List(Of orden_pickeo_entrega)
        Get
            ' An unsaved order (id 0 or less) caches an empty list and never queries. Because it
            ' is cached, saving the order later does not reload deliveries unless the list is
            ' reset.
            If _lstOrdenPickeoEntrega Is Nothing Then
                _lstOrdenPickeoEntrega = New List(Of orden_pickeo_entrega)
                If id > 0 Then
                    _lstOrdenPickeoEntrega = orden_pickeo_entrega.FillListByOrdenPickeo(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstOrdenPickeoEntrega
        End Get
        Set(ByVal Value As List(Of orden_pickeo_entrega))
            _lstOrdenPickeoEntrega = Value
        End Set
    End Property

    ''' <summary>
    ''' The table name is the key passed to every dbTABLAS helper. prefijo is appended after it in
    ''' FROM clauses as the table alias.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_pickeo"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Nullable(Of Boolean) = Nothing, Optional esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Every object, including those created by CargarLista and Clone, passes through
    ''' dbTABLAS.Nuevo for this table before any field is set.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Function Clone() As orden_pickeo
        Dim nwObj As New orden_pickeo
        dbTABLAS.Clone(Me, tabla, nwObj)
        Return nwObj
    End Function

    ''' <summary>
    ''' This has no WHERE clause, so it returns every picking order in the table.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of orden_pickeo)
            With Comando
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of orden_pickeo)
            With Comando
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' This loads into the current instance. If no row matches Id, the object keeps its previous
    ''' values and no error is raised.
    ''' </summary>
    Public Sub FillByOrden_pickeo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += " WHERE Id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' New objects are appended to the list passed in, so entries already in it are kept. An empty
    ''' table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_pickeo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim nItem As New orden_pickeo
                CargarFila(Fila, nItem)
                Lista.Add(nItem)
            Next
        End If
    End Sub

    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_pickeo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The id returned by dbTABLAS.Insert is stored back so that later Update calls and the lazy
    ''' loaders use the new row.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' A non-positive result keeps the current id. The method returns id in both cases.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim ret = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If ret > 0 Then id = ret
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Reading this triggers the lazy load of lstOrdenPickeoEntrega and projects each delivery onto
    ''' its delivery order.
    ''' </summary>
    ReadOnly Property vlstOrdenEntrega As List(Of orden_entrega)
        Get
            Return lstOrdenPickeoEntrega.Select(Function(x) x.OrdenEntrega).ToList
        End Get
    End Property

    ReadOnly Property v_lstOrdenPickeoLineaPendiente As List(Of orden_pickeo_linea)
        Get
            ' Lines whose orden_pickeo_id is 0 are not attached to any order. This is queried on
            ' every read and not cached.
            Return orden_pickeo_linea.FillListByOrdenPickeoIds(New List(Of Integer) From {0}, ClsVariablesSesion.Instancia.getConn)
        End Get
    End Property

    ReadOnly Property vEstado As String
        Get
            ' The branches are checked in order. No picker (usuario_pickeo_id 0) gives
            ' "PENDIENTE". A positive picker with fechahora_fin still at the DateTime default
            ' gives ASIGNADA. Any other case, including a negative picker id, falls through to the
            ' pending-quantity check.
            If usuario_pickeo_id = 0 Then
                Return "PENDIENTE"
            ElseIf usuario_pickeo_id > 0 AndAlso fechahora_fin = dbCOLUMNS.getDefaultValue(GetType(DateTime)) Then
                Return ESTADO_ASIGNADA
            Else
                ' Each delivery order's lines are grouped by producto_id and
                ' v_CantidadPendienteEntrega is summed per product. If any delivery order has a
                ' product with a positive sum, the result is CONFIRMADA; otherwise it is
                ' FINALIZADA. Example: product 12 with lines pending 2 and 0 sums to 2, giving
                ' CONFIRMADA. Lines pending 3 and -3 sum to 0 and do not count. With no deliveries
                ' at all, the result is FINALIZADA.
                If Not vlstOrdenEntrega.Exists(Function(x) x.lstOrdenEntregaLinea.GroupBy(Function(g) g.producto_id).ToList.FindAll(Function(y) y.Sum(Function(i) i.v_CantidadPendienteEntrega) > 0).Count > 0) Then
                    Return ESTADO_FINALIZADA
                Else
                    Return ESTADO_CONFIRMADA
                End If
            End If

        End Get
    End Property

    ReadOnly Property vFecha As String
        Get
            Return fechahora.ToShortDateString
        End Get
    End Property

    ''' <summary>
    ''' vEstado is recomputed for each comparison, up to four times per read. If none of the four
    ''' values matched, the getter would return Nothing.
    ''' </summary>
    ReadOnly Property vEstadoImagen As Image
        Get
            If vEstado = "PENDIENTE" Then
                Return My.Resources.Resources.orden_entrega_nuevas_on
            ElseIf vEstado = ESTADO_ASIGNADA Then
                Return My.Resources.Resources.orden_entrega_parciales_on
            ElseIf vEstado = ESTADO_CONFIRMADA Then
                Return My.Resources.Resources.orden_entrega_entregadas_on
            ElseIf vEstado = ESTADO_FINALIZADA Then
                Return My.Resources.Resources.orden_finalizada
            End If
        End Get
    End Property

    ReadOnly Property vUsuario As String
        Get
            ' Usuario may be Nothing when the id is not in lst_Usuario. The ?. operator and
            ' If(..., "") then yield an empty string instead of failing.
            Return If(Usuario?.ApeyNom, "")
        End Get
    End Property

    ReadOnly Property vUsuarioResponsable As String
        Get
            Return If(UsuarioResponsable?.ApeyNom, "")
        End Get
    End Property

    ''' <summary>
    ''' This takes the text after the first '-' in each nro_orden, converts it to an unsigned
    ''' integer, and adds 1 to the maximum. Example: "0001-00045" gives 45, so the result is 46.
    ''' When there is no hyphen, LOCATE returns 0 and the whole string is converted. An empty table
    ''' gives NULL, which IFNULL turns into 1.
    ''' </summary>
    Public Shared Function ReturnLastNro() As Integer
        Dim Fila As New MySqlParameter
        Using Comando As New MySqlCommand
            With Comando
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText =
                "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)), UNSIGNED INTEGER)) +1, 1) AS nuevo " & vbCrLf &
                " FROM orden_pickeo "

                ' It always uses the session connection rather than a caller's connection. The
                ' object returned by ExecuteScalar is converted implicitly to the Integer return
                ' type.
                Return .ExecuteScalar()
            End With
        End Using
    End Function

    Public Shared Function FillListByIds(OrdenPickeoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of orden_pickeo)
            ' An empty id list returns an empty list without querying. This also avoids calling
            ' Remove on an empty string below.
            If OrdenPickeoIds.Count > 0 Then
                With Comando
                    Dim ids As String = ""
                    For Each i As Integer In OrdenPickeoIds
                        ids += i & ","
                    Next
                    ' This drops the trailing comma. Example: {3, 8} becomes "3,8", which is
                    ' placed inline in the IN clause.
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " + CAMPOS + " FROM orden_pickeo o" & vbCrLf &
                        " WHERE o.id IN (" + ids + ")"
                    .Connection = _Conexion
                    Dim Adaptador As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    Adaptador.Fill(Dt)
                    CargarLista(Dt, lista)
                End With
            End If

            Return lista
        End Using
    End Function

    Public Shared Function FillListByPropiasBySucursal(desde As DateTime, hasta As DateTime, Optional clienteId As Integer = Nothing, Optional soloAbiertas As Boolean = Nothing,
                                                Optional Sucursal As sucursal = Nothing, Optional anuladas As Nullable(Of Boolean) = False, Optional lstEstado As List(Of String) = Nothing) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of orden_pickeo)
            With Comando
                ' The join to orden_pickeo_linea keeps only orders that have at least one line.
                ' The GROUP BY o.id further down collapses the duplicate rows the join produces
                ' for orders with several lines.
                .CommandText = "SELECT " + CAMPOS + " FROM orden_pickeo o" & vbCrLf &
                    " JOIN orden_pickeo_linea ol ON ol.orden_pickeo_id=o.id" & vbCrLf

                Dim deposito_id As String
                Dim stringDepositosSucursal As String

                If (Sucursal IsNot Nothing AndAlso Sucursal.id > 0) Then
                    deposito_id = Sucursal.id
                    stringDepositosSucursal = Sucursal.StringIdsDeposito
                Else
                    For Each suc As sucursal In ClsVariablesSesion.Instancia.Empresa.Sucursales.Where(Function(s) s.conciliado = True).ToList
                        If suc.StringIdsDeposito.Length > 0 Then
                            stringDepositosSucursal += suc.StringIdsDeposito + ","
                        End If
                    Next
                    Dim idsSucursales As String = ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales
                    If stringDepositosSucursal IsNot Nothing AndAlso stringDepositosSucursal.Length > 0 Then
                        stringDepositosSucursal = stringDepositosSucursal.Remove(stringDepositosSucursal.Length - 1, 1)
                    End If
                End If


                ' A Date compared with Nothing is compared with the default DateTime, so the date
                ' filter is added only when both bounds are set. DATE() drops the time part, so
                ' both end days are included.
                If desde <> Nothing AndAlso hasta <> Nothing Then
                    .CommandText += " WHERE (DATE(o.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                    .Parameters.AddWithValue("?desde", desde)
                    .Parameters.AddWithValue("?hasta", hasta)
                End If

                Dim estadosFiltro As String = ""
                If lstEstado Is Nothing Then lstEstado = New List(Of String)
                ' When FINALIZADA is requested, only that filter is used and any other requested
                ' states are ignored. Otherwise the requested states are joined with OR. Example:
                ' {"ASIGNADA", "NUEVA"} gives " estado='ASIGNADA' OR  estado='NUEVA'" in
                ' parentheses.
                If (lstEstado.Contains(orden_pickeo.ESTADO_FINALIZADA)) Then
                    estadosFiltro += " estado='FINALIZADA'"
                Else
                    If lstEstado.Contains("PENDIENTE") Then
                        If (Not String.IsNullOrWhiteSpace(estadosFiltro)) Then estadosFiltro += " OR "
                        estadosFiltro += " estado='PENDIENTE'"
                    End If

                    If lstEstado.Contains(orden_pickeo.ESTADO_ASIGNADA) Then
                        If (Not String.IsNullOrWhiteSpace(estadosFiltro)) Then estadosFiltro += " OR "
                        estadosFiltro += " estado='ASIGNADA'"
                    End If

                    If lstEstado.Contains(orden_pickeo.ESTADO_CONFIRMADA) Then
                        If (Not String.IsNullOrWhiteSpace(estadosFiltro)) Then estadosFiltro += " OR "
                        estadosFiltro += " estado='CONFIRMADA'"
                    End If

                    If lstEstado.Contains(orden_pickeo.ESTADO_NUEVA) Then
                        If (Not String.IsNullOrWhiteSpace(estadosFiltro)) Then estadosFiltro += " OR "
                        estadosFiltro += " estado='NUEVA'"
                    End If
                End If
                ' A Nothing or empty lstEstado leaves estadosFiltro blank, so no status condition
                ' is added.
                If Not String.IsNullOrWhiteSpace(estadosFiltro) Then
                    .CommandText += $" AND ({estadosFiltro})"
                End If

                .CommandText += " GROUP BY o.id" & vbCrLf &
                                " ORDER BY o.fechahora ASC"

                ' It runs on the session connection, because this method takes no connection
                ' parameter.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Rows are selected by calendar day of fechahora with both ends inclusive. With estadoNulo
    ''' set, only rows whose estado column is NULL are returned; reading estado on those objects
    ''' derives the value and writes it back.
    ''' </summary>
    Public Shared Function FillListDesdeHasta(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional estadoNulo As Boolean = False) As List(Of orden_pickeo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of orden_pickeo)
            With Comando
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .CommandText =
                "
SELECT " + CAMPOS + "
FROM orden_pickeo o 
WHERE (DATE(o.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)) 
"
                If estadoNulo Then
                    .CommandText += " AND ISNULL(estado)"
                End If

                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            Return lista
        End Using
    End Function

End Class
