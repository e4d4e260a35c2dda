' Maps the pago_cuenta table to objects. Each instance holds one row's columns, and its related
' records (Pago, Banco_sucursal_cuenta, OrdenPago, npProveedorDestinatario,
' lstMovimientoComprobante) are loaded lazily on first access through the session connection and
' then cached in the instance. The shared FillList* methods build a SELECT over CAMPOS, fill a
' DataTable and pass it to CargarLista, which creates one object per row and fills it through
' CargarFila. The instance FillBy* methods load only the first matching row into the current
' object. The v* read-only properties derive display values from the related Pago, preferring its
' Factura over its Recibo, and from the newest movement. Persistence calls delegate to dbTABLAS
' with the table name.
Imports MySql.Data.MySqlClient

Partial Public Class pago_cuenta
    ''' <summary>
    ''' Backing value for npProveedorDestinatario_id. It is read only the first time
    ''' npProveedorDestinatario is fetched, so changing it afterwards does not reload a supplier
    ''' that is already cached.
    ''' </summary>
    Private Property _npProveedorDestinatario_id As Integer
    Public Property npProveedorDestinatario_id As Integer
        Get
            Return _npProveedorDestinatario_id
        End Get
        Set(value As Integer)
            _npProveedorDestinatario_id = value
        End Set
    End Property

    Private Property _npProveedorDestinatario As proveedor
    Public Property npProveedorDestinatario As proveedor
        Get
            ' The supplier is loaded once, and a cached value is returned as it is; assign Nothing
            ' through the setter to force a reload. The id takes precedence. Otherwise the
            ' supplier comes from OrdenPago when orden_pago_id is set. With neither, an empty new
            ' proveedor is cached and returned.
            If _npProveedorDestinatario Is Nothing Then
                _npProveedorDestinatario = New proveedor
                If npProveedorDestinatario_id > 0 Then
                    _npProveedorDestinatario.FillByproveedor(npProveedorDestinatario_id, ClsVariablesSesion.Instancia.getConn)
                ElseIf orden_pago_id > 0 Then
                    ' Replaces the freshly created object with the one held by OrdenPago, which
                    ' triggers OrdenPago's own lazy load.
                    _npProveedorDestinatario = OrdenPago.Proveedor
                End If
            End If
            Return _npProveedorDestinatario
        End Get
        Set(value As proveedor)
            _npProveedorDestinatario = value
        End Set
    End Property

    Public ReadOnly Property vNroReferencia As String
        Get
            Return nro_referencia
        End Get
    End Property

    Public ReadOnly Property vFecha As String
        Get
            ' Gives the date only, day first with a four-digit year; the time part of fechahora is
            ' dropped.
            Return Format(fechahora, "dd/MM/yyyy")
        End Get
    End Property

    Public ReadOnly Property vNroDescCuenta As String
        Get
            ' Goes through two lazy loads: first Banco_sucursal_cuenta, then its Cuenta.
            Return Banco_sucursal_cuenta.Cuenta.v_IdDescripcion
        End Get
    End Property

    Public ReadOnly Property vNroComprobante As String
        Get
            ' Factura wins when both ids are set. With neither, an empty string is returned, and
            ' Pago.Factura and Pago.Recibo are never touched.
            If Pago.factura_id > 0 Then
                Return Pago.Factura.v_PrefijoTipoNro
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.v_PrefijoTipoNro
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vImporte As Decimal
        Get
            Return Pago.v_total
        End Get
    End Property

    Public ReadOnly Property vConciliado As Boolean
        Get
            ' Uses the same Factura-then-Recibo precedence as vNroComprobante; with neither id
            ' set, the result is False.
            If Pago.factura_id > 0 Then
                Return Pago.Factura.conciliado
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.conciliado
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property vNombreUsuario As String
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.Usuario.ApeyNom
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.Usuario.ApeyNom
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vNombreUsuarioProceso As String
        Get
            ' Unlike the other user properties, this does not branch on factura_id or recibo_id;
            ' it always goes through Pago.Proceso.
            Return Pago.Proceso.Usuario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property vUsuario As usuario
        Get
            ' There are only two branches: whenever factura_id is not positive, the Recibo user is
            ' returned, even when recibo_id is 0 as well.
            If Pago.factura_id > 0 Then
                Return Pago.Factura.Usuario
            Else
                Return Pago.Recibo.Usuario
            End If
        End Get
    End Property

    Public ReadOnly Property vNombreCliente As String
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.Cliente.vAyN
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.Cliente.vAyN
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default property, so callers can write obj(caja_id). It is True only when the latest
    ''' movement exists (id &gt; 0), its state's efecto is INGRESO and its CajaOperacion belongs to
    ''' the given caja. For example, a latest INGRESO movement at caja 3 gives True for obj(3) and
    ''' False for obj(4).
    ''' </summary>
    Default Public ReadOnly Property vEnCarteraCaja(caja_id As Integer) As Boolean
        Get
            ' Each reference to vUltimoMovimiento sorts the list again; the With block below
            ' evaluates it a second time.
            If vUltimoMovimiento.id > 0 Then
                With vUltimoMovimiento
                    Return .Movimiento_estado.efecto = "INGRESO" AndAlso caja_id = .CajaOperacion.caja_id
                End With
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property vEnCarteraSucursal As Boolean
        Get
            If vUltimoMovimiento.id > 0 Then
                With vUltimoMovimiento
                    ' Compares against the branch of the current session, so the same object can
                    ' give different answers in different sessions.
                    Return .Movimiento_estado.efecto = "INGRESO" AndAlso ClsVariablesSesion.Instancia.Sucursal.id = .sucursal_id
                End With
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property vUltimoMovimiento As movimiento_comprobante
        Get
            ' Sorts by fechahora ascending and takes the last entry, which is the newest. OrderBy
            ' is stable, so on equal timestamps the entry later in list order wins. With no
            ' movements, a new movimiento_comprobante is returned, and callers test it through id
            ' > 0.
            If lstMovimientoComprobante.Count > 0 Then
                With lstMovimientoComprobante
                    Return .OrderBy(Function(x) x.fechahora).Last()
                End With
            Else
                Return New movimiento_comprobante
            End If
        End Get
    End Property

    Public Shared Function FillListByPagoIds(PagoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            ' An empty id list returns an empty list without querying, since IN () is not valid
            ' SQL.
            If PagoIds.Count > 0 Then
                With cmd
                    ' The integer ids are joined with commas, so {4, 9} becomes IN (4,9).
                    Dim ids As String = String.Join(",", PagoIds)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p " & vbCrLf & " WHERE pago_id IN (" & ids & ")"
                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lists pago_cuenta rows whose pago has one of the given forma_pago ids. The result can be
    ''' narrowed to rows whose latest movement at the session branch has efecto INGRESO, to one bank
    ''' branch account, and to an inclusive fechahora range. An empty forma_pago list returns an
    ''' empty list without querying.
    ''' </summary>
    Public Shared Function FillListByTransfARendir(ByRef _Conexion As MySqlConnection, lstFormaPagoIds As List(Of Integer), Optional NoTransferidos As Boolean = False, Optional bancoSucCtaId As Integer = 0, Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As List(Of pago_cuenta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            If lstFormaPagoIds.Any Then
                Dim ids As String = String.Join(",", lstFormaPagoIds)
                With cmd
                    ' The correlated subquery picks the newest movement of each pago_cuenta at the
                    ' session branch. Because movimiento_estado is inner-joined on that movement,
                    ' rows with no movement at this branch drop out even when NoTransferidos is
                    ' False.
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p" & vbCrLf &
                        " JOIN pago p1 ON p1.id = p.pago_id " & vbCrLf &
                        " LEFT JOIN movimiento_comprobante ultMov ON ultMov.pago_cuenta_id=p.id AND ultMov.id=(SELECT id FROM movimiento_comprobante WHERE pago_cuenta_id=p.id AND sucursal_id=?sucursal_id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf &
                        " JOIN movimiento_estado me ON me.id=ultMov.movimiento_estado_id" & vbCrLf
                    ' This is a named parameter, so adding it before the WHERE text is built has
                    ' no effect on matching.
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    .CommandText &= " WHERE p1.forma_pago_id IN (" & ids & ")"
                    If NoTransferidos Then
                        .CommandText &= " AND me.efecto='INGRESO'"
                    End If
                    If bancoSucCtaId > 0 Then
                        .CommandText &= " AND p.banco_sucursal_cuenta_id = ?bancoSucursalCuentaID"
                        .Parameters.AddWithValue("?bancoSucursalCuentaID", bancoSucCtaId)
                    End If
                    ' Both bounds are inclusive. Each date is passed through FechaHoraDesdeInicio
                    ' or FechaHoraHastaFin before it is compared with p.fechahora.
                    If desde.HasValue Then
                        .CommandText &= " AND p.fechahora >= ?desde"
                        .Parameters.AddWithValue("?desde", modFunciones.FuncUtiles.FechaHoraDesdeInicio(desde.Value))
                    End If
                    If hasta.HasValue Then
                        .CommandText &= " AND p.fechahora <= ?hasta"
                        .Parameters.AddWithValue("?hasta", modFunciones.FuncUtiles.FechaHoraHastaFin(hasta.Value))
                    End If
                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
Partial Public Class pago_cuenta
    Public Property id As Integer

    Public Property nro_referencia As String

    Public Property fechahora As Date

    Public Property banco_sucursal_cuenta_id As Integer

    Public Property pago_id As Integer

    Public Property orden_pago_id As Integer

    Public Property EstadoFila As Char

    Public Property Pago As pago
        Get
            ' The first read creates an empty pago and fills it only when pago_id is positive. The
            ' result is cached, so a later change to pago_id has no effect until Nothing is
            ' assigned.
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

    Public Property Banco_sucursal_cuenta As banco_sucursal_cuenta
        Get
            ' Same lazy, cached pattern as Pago, keyed on banco_sucursal_cuenta_id.
            If _Banco_sucursal_cuenta Is Nothing Then
                _Banco_sucursal_cuenta = New banco_sucursal_cuenta
                If _banco_sucursal_cuenta_id > 0 Then _Banco_sucursal_cuenta.FillBybanco_sucursal_cuenta(_banco_sucursal_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Banco_sucursal_cuenta
        End Get
        Set(value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta = value
        End Set
    End Property

    Public Property OrdenPago As orden_pago
        Get
            ' Same lazy, cached pattern as Pago, keyed on orden_pago_id.
            If _OrdenPago Is Nothing Then
                _OrdenPago = New orden_pago
                If _orden_pago_id > 0 Then _OrdenPago.FillByorden_pago(_orden_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _OrdenPago
        End Get
        Set(value As orden_pago)
            _OrdenPago = value
        End Set
    End Property

    Public Property lstMovimientoComprobante As List(Of movimiento_comprobante)
        Get
            ' Keyed on this object's own id. An unsaved object (id 0) gets an empty list, and that
            ' list stays cached even after Insert sets id.
            If _lstMovimientoComprobante Is Nothing Then
                _lstMovimientoComprobante = New List(Of movimiento_comprobante)
                If id > 0 Then _lstMovimientoComprobante = movimiento_comprobante.FillListByPago_cuenta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstMovimientoComprobante
        End Get
        Set(value As List(Of movimiento_comprobante))
            _lstMovimientoComprobante = value
        End Set
    End Property
End Class
Partial Public Class pago_cuenta
    ''' <summary>
    ''' Table name from which the shared prefijo, CAMPOS and lstColumnas are derived when the type
    ''' is initialized.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "pago_cuenta"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String = dbTABLAS.prefijo(tabla)
    Public Shared ReadOnly Property CAMPOS As String = dbTABLAS.CAMPOS(tabla)
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS) = dbTABLAS.lstColumnas(tabla)
    'PROTEGIDA
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Public Sub New()
        ' Delegates initialization to dbTABLAS.Nuevo with the table name; every object that
        ' CargarLista builds from a row passes through here.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            With Cmd
                ' prefijo follows the table name, so here it acts as the SQL table alias.
                .CommandText = String.Format("SELECT {0} FROM {1} {2}", CAMPOS, tabla, prefijo)
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns all rows for one pago as a list, unlike FillBypago, which loads only the first of
    ''' them into the current object.
    ''' </summary>
    Public Shared Function FillListByPago(pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p" & vbCrLf
                .CommandText &= "WHERE pago_id = ?pago_id"
                .Parameters.AddWithValue("?pago_id", pago_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByBanco_sucursal_cuenta(banco_sucursal_cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p" & vbCrLf
                .CommandText &= "WHERE banco_sucursal_cuenta_id = ?banco_sucursal_cuenta_id"
                .Parameters.AddWithValue("?banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_cuenta))
        ' An empty table leaves Lista untouched. Rows are appended, so any entries already in
        ' Lista are kept.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pago_cuenta
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_cuenta)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads the first matching row into this object; when nothing matches, the object keeps its
    ''' current values.
    ''' </summary>
    Public Sub FillBypago_cuenta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Sub FillBypago(pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p WHERE pago_id=?pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", pago_id)

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Like FillBypago but matched on orden_pago_id; when several rows share the order, only the
    ''' first is used.
    ''' </summary>
    Public Sub FillByOrgenPago(orden_pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p WHERE orden_pago_id=?orden_pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("orden_pago_id", orden_pago_id)

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The copy is made by dbTABLAS.Clone into a freshly constructed object, so the new instance
    ''' has also run the constructor.
    ''' </summary>
    Public Function Clone() As pago_cuenta
        Dim NewObj As New pago_cuenta
        dbTABLAS.Clone(Me, tabla, NewObj)
        Return NewObj
    End Function

    ''' <summary>
    ''' The value returned by dbTABLAS.Insert becomes this object's id and is also the return value.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id is overwritten only when dbTABLAS.InsertUpdate returns a positive value. Otherwise the
    ''' current id is kept and returned; for example, a result of 0 on an object with id 12 returns
    ''' 12.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nuevoId = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then
            id = nuevoId
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
