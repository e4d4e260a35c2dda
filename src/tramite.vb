' Maps rows of the tramite table to objects and loads the records related to each one. Static
' FillList methods build a SELECT over the shared column list CAMPOS with table alias t, then turn
' each DataTable row into a tramite through CargarLista and CargarFila. The related client,
' beneficiary, user, branch, photos and lines are loaded lazily on first read, mostly through the
' session connection. For a whole list, CargarRelaciones loads the same relations in batched
' queries and assigns them, so the lazy getters do not run one query per record. Writes and column
' mapping are handed to dbTABLAS with the table name.
Imports MySql.Data.MySqlClient
Imports System.Drawing.Imaging
Imports System.Reflection
Imports modFunciones


Public Class tramite

    Private _id As Integer
    Private _tipo_tramite As String
    Private _numero As String
    Private _fechahora As Date
    Private _observaciones As String
    ''' <summary>
    ''' Treated as a date by v_anulado, while the SQL filters below test the anulado column with
    ''' ISNULL.
    ''' </summary>
    Private _anulado As Date
    Private _cliente_id As Integer
    Private _cliente_beneficiario_id As Integer
    Private _usuario_id As Integer
    Private _sucursal_id As Integer
    Private _estado As String
    Private _EstadoFila As Char
    Private _Cliente As cliente
    Private _ClienteBeneficiario As cliente
    Private _Usuario As usuario
    Private _Sucursal As sucursal
    Private _lstFoto As List(Of foto)
    Private _lstTramiteLinea As List(Of tramite_linea)

    ''' <summary>
    ''' These three values are also written as literals inside FillListByFiltros, so a renamed state
    ''' must change there too.
    ''' </summary>
    Public Const ESTADO_SIN_FACTURAR As String = "SIN FACTURAR"
    Public Const ESTADO_FACTURADO As String = "FACTURADO"
    Public Const ESTADO_CANCELADO As String = "CANCELADO"

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property tipo_tramite As String
        Get
            Return _tipo_tramite
        End Get
        Set(value As String)
            _tipo_tramite = value
        End Set
    End Property

    Public Property numero As String
        Get
            Return _numero
        End Get
        Set(value As String)
            _numero = value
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

    Public Property observaciones As String
        Get
            Return _observaciones
        End Get
        Set(value As String)
            _observaciones = value
        End Set
    End Property

    Public Property anulado As Date
        Get
            Return _anulado
        End Get
        Set(value As Date)
            _anulado = value
        End Set
    End Property

    Public Property cliente_id As Integer
        Get
            Return _cliente_id
        End Get
        Set(value As Integer)
            _cliente_id = value
        End Set
    End Property

    Public Property cliente_beneficiario_id As Integer
        Get
            Return _cliente_beneficiario_id
        End Get
        Set(value As Integer)
            _cliente_beneficiario_id = value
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

    Public Property sucursal_id As Integer
        Get
            Return _sucursal_id
        End Get
        Set(value As Integer)
            _sucursal_id = value
        End Set
    End Property

    Public Property estado As String
        Get
            ' VB string equality treats Nothing as equal to "", so a null state and an empty state
            ' both lead to recomputation.
            If _estado = "" Then
                ' v_Estado reads lstTramiteLinea, which may trigger its lazy database load before
                ' the state is known.
                _estado = v_Estado
                ' Reading this property can write to the database: a saved record gets its
                ' computed state persisted at once through Update on the session connection. An
                ' unsaved record (id 0) only caches it in memory.
                If id > 0 Then
                    Update(ClsVariablesSesion.Instancia.getConn)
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

    Public Property Cliente As cliente
        Get
            ' The getter never returns Nothing on its own: it creates an empty cliente and fills
            ' it only when cliente_id is positive. Setting Nothing, as CargarRelaciones does when
            ' a Find misses, makes the next read query again.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If cliente_id > 0 Then
                    _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    Public Property ClienteBeneficiario As cliente
        Get
            ' Same lazy pattern as Cliente, keyed on cliente_beneficiario_id; a zero id yields an
            ' empty, unfilled cliente.
            If _ClienteBeneficiario Is Nothing Then
                _ClienteBeneficiario = New cliente
                If cliente_beneficiario_id > 0 Then
                    _ClienteBeneficiario.FillBycliente(cliente_beneficiario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ClienteBeneficiario
        End Get
        Set(value As cliente)
            _ClienteBeneficiario = value
        End Set
    End Property

    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                ' Looked up in the cached user list by entidad_id rather than by the user's own
                ' id. When no cached user matches, the empty usuario created above is kept.
                If _usuario_id > 0 Then
                    Dim UsuarioEncontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.entidad_id = _usuario_id)
                    If UsuarioEncontrado IsNot Nothing Then
                        _Usuario = UsuarioEncontrado
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    ' Looked up in the cached branch list instead of the database. An id missing
                    ' there keeps the empty sucursal.
                    _Sucursal = If(ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id), _Sucursal)
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Public Property lstFoto As List(Of foto)
        Get
            If _lstFoto Is Nothing Then
                _lstFoto = New List(Of foto)
                ' Lazy load keyed on this record's own id; an unsaved record gets an empty list
                ' that stays cached until reset.
                If _id > 0 Then
                    _lstFoto = foto.FillListByTramite(_id)
                End If
            End If
            Return _lstFoto
        End Get
        Set(value As List(Of foto))
            _lstFoto = value
        End Set
    End Property

    Public Property lstTramiteLinea As List(Of tramite_linea)
        Get
            If _lstTramiteLinea Is Nothing Then
                _lstTramiteLinea = New List(Of tramite_linea)
                ' Lines are loaded only for a saved record. The list is cached, so lines added
                ' elsewhere in the database are not seen until Refresh or the setter clears it.
                If Me.id > 0 Then

                    _lstTramiteLinea = tramite_linea.FillListByTramite(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstTramiteLinea
        End Get
        Set(value As List(Of tramite_linea))
            _lstTramiteLinea = value
        End Set
    End Property

    ''' <summary>
    ''' Table name used in every query and in every dbTABLAS call of this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "tramite"
        End Get
    End Property

    Private Shared ReadOnly Property prefijo As String
        Get
            ' Takes the first letter of the table name as the SQL alias ("t"). The hand-written
            ' filters below use t. directly, so the alias must stay t.
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Column names from dbTABLAS, optionally limited to primary-key or auto-increment columns.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Initialization is delegated to the shared table helper, so every instance, including
        ' those built while loading rows, goes through it.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As tramite
        Dim Copia As New tramite
        ' A fresh instance is created first, then dbTABLAS copies this record's values into it.
        dbTABLAS.Clone(Me, tabla, Copia)
        Return Copia
    End Function

    ''' <summary>
    ''' Returns every row of the table, without filters or ordering, as tramite objects.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tramite)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tramite)
            With Cmd
                .CommandText = "SELECT " & CAMPOS &
                            " FROM " & tabla & " " & prefijo & vbCrLf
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
    ''' Returns the records whose main client is cliente_id; beneficiary matches are handled by the
    ''' next method.
    ''' </summary>
    Public Shared Function FillListByCliente(ByVal cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tramite)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tramite)
            With Cmd
                .CommandText = "SELECT " & CAMPOS &
                            " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    Public Shared Function FillListByClienteBeneficiario(ByVal cliente_beneficiario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tramite)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tramite)
            With Cmd
                .CommandText = "SELECT " & CAMPOS &
                            " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE cliente_beneficiario_id = ?cliente_beneficiario_id"
                .Parameters.AddWithValue("?cliente_beneficiario_id", cliente_beneficiario_id)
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
    ''' Each row becomes a new tramite. Relations are not loaded here; they are filled later by lazy
    ''' getters or by CargarRelaciones.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tramite))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tramite
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tramite)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBytramite(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                ' The WHERE clause is built from the primary-key columns. With the single key id
                ' it reads id=?id, which matches the one parameter added below. When no row
                ' matches, the object keeps its current values.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The value returned by the insert becomes this record's id, so lazy relation getters
        ' keyed on id work afterwards.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id is replaced only by a positive result; otherwise the current id is kept and
        ' returned.
        Dim NuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If NuevoId > 0 Then
            id = NuevoId
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Public ReadOnly Property v_anulado() As Boolean
        Get
            ' VB converts the literal to a Date for this comparison. The property is False only
            ' when anulado holds exactly that value, and True for any other date, including the
            ' default Date.
            If Me.anulado = "1900-01-01 00:00:00" Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property v_Sucursal() As String
        Get
            ' Goes through the lazy Sucursal getter, so it may consult the cached branch list on
            ' first use.
            Return Me.Sucursal.nombre
        End Get
    End Property

    Public ReadOnly Property v_Usuario() As String
        Get
            ' Goes through the lazy Usuario getter; when no user matches, the name comes from an
            ' empty usuario.
            Return Usuario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_ClienteAyN() As String
        Get
            Return Me.Cliente.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_BeneficiarioAyN() As String
        Get
            Return Me.ClienteBeneficiario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_TotalPresupuestado As Decimal
        Get
            ' Lines without a budget (presupuesto_id 0) are skipped before Presupuesto is read.
            ' Example: lines with budget ids 0, 5 and 7 whose totals are 100 and 50 give 150.
            Return Me.lstTramiteLinea.Where(Function(tl) tl.presupuesto_id > 0).Sum(Function(x) x.Presupuesto.vPrecioTotal)
        End Get
    End Property

    Public Function TienePresupuestoCliente() As Boolean
        ' AndAlso stops at presupuesto_id 0, so Presupuesto is read only for lines that point to a
        ' budget. The result is True when any such budget belongs to the main client.
        Return Me.lstTramiteLinea.Exists(Function(x) x.presupuesto_id > 0 AndAlso x.Presupuesto.entidad_id = Me.cliente_id)
    End Function

    Public Function TienePresupuestoBeneficiario() As Boolean
        ' Same test as above, but compares the budget's owner with the beneficiary id.
        Return Me.lstTramiteLinea.Exists(Function(x) x.presupuesto_id > 0 AndAlso x.Presupuesto.entidad_id = Me.cliente_beneficiario_id)
    End Function

    Public Shared Function FillListByFiltros(ByVal desde As Date, ByVal hasta As Date, ByVal clienteId As Integer, ByVal esBeneficiario As Boolean, ByVal sucursalId As Integer, Optional ByVal anulado As Boolean = False, Optional ByVal lstEstadoTramite As List(Of String) = Nothing) As List(Of tramite)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tramite)
            With Cmd
                .CommandText = "SELECT " & CAMPOS &
                            " FROM " & tabla & " " & prefijo & vbCrLf

                ' The always-true condition lets every optional filter below start with AND.
                .CommandText &= " WHERE 1=1 "

                'Si me pasaron la sucursal se filtra
                If sucursalId > 0 Then
                    .CommandText &= " AND t.sucursal_id=?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", sucursalId)
                End If

                ' A Date compared with Nothing means its default value, so the date range is
                ' skipped when desde is left unset. hasta is used only when desde is given, and
                ' both are compared by calendar day.
                If desde <> Nothing Then
                    .CommandText &= " AND DATE(t.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"
                    .Parameters.AddWithValue("?desde", desde)
                    .Parameters.AddWithValue("?hasta", hasta)
                End If

                If clienteId > 0 Then
                    ' esBeneficiario chooses which client column the single ?clienteId parameter
                    ' filters.
                    If esBeneficiario Then
                        .CommandText &= " AND t.cliente_beneficiario_id = ?clienteId"
                    Else
                        .CommandText &= " AND t.cliente_id = ?clienteId"
                    End If
                    .Parameters.AddWithValue("?clienteId", clienteId)
                End If

                ' Annulled and non-annulled records are exclusive: True returns only annulled
                ' rows, and False returns only active ones.
                If anulado Then
                    .CommandText &= "  AND NOT ISNULL(anulado)"
                Else
                    .CommandText &= "  AND ISNULL(anulado)"
                End If

                ' States are collected into one OR group. Example: FACTURADO and CANCELADO give "
                ' AND ( estado='FACTURADO' OR  estado='CANCELADO')". Entries that are none of the
                ' three constants are ignored.
                If lstEstadoTramite IsNot Nothing AndAlso lstEstadoTramite.Any = True Then
                    Dim vEstado As String = ""

                    If lstEstadoTramite.Contains(ESTADO_SIN_FACTURAR) Then
                        If Not String.IsNullOrWhiteSpace(vEstado) Then
                            vEstado = vEstado & " OR "
                        End If

                        vEstado = vEstado & " estado='SIN FACTURAR'"

                    End If

                    If lstEstadoTramite.Contains(ESTADO_FACTURADO) Then
                        If Not String.IsNullOrWhiteSpace(vEstado) Then
                            vEstado = vEstado & " OR "
                        End If
                        vEstado = vEstado & " estado='FACTURADO'"
                    End If

                    If lstEstadoTramite.Contains(ESTADO_CANCELADO) Then
                        If Not String.IsNullOrWhiteSpace(vEstado) Then
                            vEstado = vEstado & " OR "
                        End If
                        vEstado = vEstado & " estado='CANCELADO'"
                    End If

                    'Si esta vacio es porque en la lista me trajeron basura
                    If Not String.IsNullOrWhiteSpace(vEstado) Then
                        .CommandText &= String.Format(" AND ({0})", vEstado)
                    End If

                End If

                ' Newest first. This query uses the session connection instead of taking one as a
                ' parameter.
                .CommandText &= " ORDER BY t.fechahora DESC"

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Finds only non-annulled records with this number, for any client, newest first.
    ''' </summary>
    Public Shared Function FillListByNro(ByVal numero As String) As List(Of tramite)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tramite)
            With Cmd
                .CommandText = "SELECT " & CAMPOS &
                            " FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= " WHERE t.numero=?numero AND ISNULL(anulado) "
                .Parameters.AddWithValue("?numero", numero)

                .CommandText &= " ORDER BY t.fechahora DESC"

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    Public Sub Refresh()
        ' The id is saved first because the loop below also resets the public id property.
        Dim id_ As Integer = Me.id
        For Each pr As PropertyInfo In Me.GetType.GetProperties
            ' Every public writable property is set to Nothing: ids become 0, and cached relations
            ' and lists become Nothing, so their lazy getters query again. Read-only v_ properties
            ' are skipped because they cannot be written.
            If pr.CanWrite AndAlso pr.GetSetMethod().IsPublic = True Then
                pr.SetValue(Me, Nothing, Nothing)
            End If
        Next
        ' Reloads the row by the saved id on the session connection, restoring the stored columns,
        ' including estado.
        FillBytramite(id_, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' True when a non-annulled record already has this numero for the same cliente_id. A saved
    ''' record whose own row has these values also matches itself, since its id is not excluded.
    ''' </summary>
    Public Function NroRepetido() As Boolean
        Using Cmd As New MySqlCommand
            Cmd.Connection = ClsVariablesSesion.Instancia.getConn
            Cmd.CommandText = "SELECT " & tramite.CAMPOS & vbCrLf &
                                " FROM tramite t" &
                                " WHERE numero=?numero AND cliente_id=?cliente_id AND ISNULL(anulado)"
            With Cmd.Parameters
                .AddWithValue("?numero", numero)
                .AddWithValue("?cliente_id", cliente_id)
            End With
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            Return (Dt.Rows.Count > 0)
        End Using

    End Function

    ''' <summary>
    ''' Loads the related data for a whole list in batches, each step taking its ids from the
    ''' previous result: lines, then budgets with their characteristics and lines, then invoice
    ''' lines and invoices, then product and work orders and their orders, then clients. The
    ''' assignments afterwards set the relation properties so later reads do not query per record.
    ''' An empty list skips everything.
    ''' </summary>
    Public Shared Sub CargarRelaciones(ByRef lstTramite As List(Of tramite))
        If lstTramite.Count > 0 Then
            Dim lstTramiteLinea = tramite_linea.FillListByTramiteIds(lstTramite.Select(Function(x) x.id).Distinct.ToList)
            Dim lstPresupuesto As List(Of presupuesto)
            Dim lstPresupuestoCaracteristica As List(Of presupuesto_caracteristica)
            Dim lstPresupuestoLinea As List(Of presupuesto_linea)
            Dim lstFacturaLinea As List(Of factura_linea)
            Dim lstFactura As List(Of factura)
            Dim lstOrdenProducto As List(Of orden_producto_stk)
            Dim lstOrdenTrabajo As List(Of orden_trabajo)
            Dim lstOrden As List(Of orden)
            Dim lstCliente As List(Of cliente)
            lstPresupuesto = presupuesto.FillListByIds(lstTramiteLinea.Select(Function(x) x.presupuesto_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            lstPresupuestoCaracteristica = presupuesto_caracteristica.FillListByPresupuestoIds(lstTramiteLinea.Select(Function(x) x.presupuesto_id).Distinct.ToList)
            lstPresupuestoLinea = presupuesto_linea.FillListByPresupuestoIds(lstTramiteLinea.Select(Function(x) x.presupuesto_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            lstFacturaLinea = factura_linea.FillListByPresupuestoLineaIDS(lstPresupuestoLinea.Select(Function(x) x.id).Distinct.ToList)
            lstFactura = factura.FillListByIds(lstFacturaLinea.Select(Function(x) x.factura_id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
            lstOrdenProducto = orden_producto_stk.FillListByPresupuestoLineaIds(lstPresupuestoLinea.Select(Function(x) x.id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
            lstOrdenTrabajo = orden_trabajo.FillListByPresupuestoLineaIds(lstPresupuestoLinea.Select(Function(x) x.id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)
            ' Order ids are combined from work orders and product orders; each source is
            ' de-duplicated separately, so an id present in both appears twice in the request.
            Dim lstOrdenIds As List(Of Integer) = lstOrdenTrabajo.Select(Function(x) x.orden_id).Distinct.ToList()
            lstOrdenIds.AddRange(lstOrdenProducto.Select(Function(x) x.orden_id).Distinct.ToList)
            lstOrden = orden.FillListByIds(lstOrdenIds, ClsVariablesSesion.Instancia.getConn)
            ' Both main and beneficiary client ids are requested in one batch, de-duplicated per
            ' column only.
            Dim lstClienteIds As List(Of Integer) = lstTramite.Select(Function(x) x.cliente_id).Distinct.ToList
            lstClienteIds.AddRange(lstTramite.Select(Function(x) x.cliente_beneficiario_id).Distinct.ToList)
            lstCliente = cliente.FillListByClienteIds(lstClienteIds, ClsVariablesSesion.Instancia.getConn)
            For Each PP In lstPresupuesto
                PP.lstPresupuestoLinea = lstPresupuestoLinea.FindAll(Function(x) x.presupuesto_id = PP.id)
                PP.lst_PresupuestoCaracteristica = lstPresupuestoCaracteristica.Where(Function(pc) pc.presupuesto_id = PP.id).ToList
                ' Only clients referenced by the tramites were loaded, so a budget whose
                ' entidad_id is another entity receives Nothing here.
                PP.Cliente = lstCliente.Find(Function(x) x.id = PP.entidad_id)
                For Each PPL In PP.lstPresupuestoLinea
                    PPL.lstFacturaLinea = lstFacturaLinea.Where(Function(fl) fl.presupuesto_linea_id = PPL.id).ToList
                    PPL.lstOrdenProducto = lstOrdenProducto.Where(Function(op) op.presupuesto_linea_id = PPL.id).ToList
                    PPL.lstOrdenTrabajo = lstOrdenTrabajo.Where(Function(ot) ot.presupuesto_linea_id = PPL.id).ToList
                    For Each fl In PPL.lstFacturaLinea
                        fl.Factura = lstFactura.Find(Function(x) x.id = fl.factura_id)
                    Next
                    For Each op In PPL.lstOrdenProducto
                        op.Orden = lstOrden.Find(Function(x) x.id = op.orden_id)
                    Next
                    For Each ot In PPL.lstOrdenTrabajo
                        ot.Orden = lstOrden.Find(Function(x) x.id = ot.orden_id)
                    Next
                Next
            Next
            For Each CC In lstTramite
                CC.lstTramiteLinea = lstTramiteLinea.FindAll(Function(tl) tl.tramite_id = CC.id)
                ' When the client was not found, Find gives Nothing, and the lazy Cliente getter
                ' will query it individually on the next read.
                CC.Cliente = lstCliente.Find(Function(x) x.id = CC.cliente_id)
                CC.ClienteBeneficiario = lstCliente.Find(Function(x) x.id = CC.cliente_beneficiario_id)
                For Each TCL In CC.lstTramiteLinea
                    ' Takes the first matching budget, or Nothing when the line has no budget or
                    ' it was not loaded.
                    TCL.Presupuesto = lstPresupuesto.Where(Function(pl) pl.id = TCL.presupuesto_id).Select(Function(pl) pl).ToList.FirstOrDefault
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' The state is derived and never yields CANCELADO. It returns FACTURADO only when the main
    ''' client owns a budget on some line and a line whose budget also belongs to that client has
    ''' invoice numbers; everything else, including beneficiary-only budgets, gives SIN FACTURAR.
    ''' </summary>
    Public ReadOnly Property v_Estado() As String
        Get
            If Me.TienePresupuestoCliente AndAlso Me.lstTramiteLinea.Exists(Function(y) y.v_FacturasNro.Length > 0 AndAlso y.Presupuesto.entidad_id = Me.cliente_id) Then
                Return ESTADO_FACTURADO
            Else
                Return ESTADO_SIN_FACTURAR
            End If
        End Get
    End Property

End Class
