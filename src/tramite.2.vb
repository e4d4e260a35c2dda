' Maps rows of the MySQL table "tramite" to objects and loads their related records. Reading the
' table, mapping columns and doing insert, update and delete all go through dbTABLAS, keyed by the
' table name. Related objects (clients, user, branch, photos, lines) load lazily on their first
' read, each from the database or from ClsEnumerados' cached lists. CargarRelaciones instead
' fetches lines, budgets, invoices, orders and clients for a whole list in a few batched queries
' and assigns them to the same properties, so the lazy getters find them already set. The estado
' getter works out a state from the linked budgets and invoices and, for saved rows, writes it
' back.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class tramite
    Public Property id As Integer
    Public Property tipo_tramite As String
    Public Property numero As String
    Public Property fechahora As Date
    Public Property observaciones As String
    Public Property anulado As Date
    Public Property cliente_id As Integer
    Public Property cliente_beneficiario_id As Integer
    Public Property usuario_id As Integer
    Public Property sucursal_id As Integer
    ''' <summary>
    ''' Backing value for estado. VB's = treats Nothing as equal to "", so both mean the state is
    ''' not yet known.
    ''' </summary>
    Dim _estado As String
    Public Property estado As String
        Get
            ' Reading estado can have side effects. The first read of an empty value runs
            ' v_Estado, which may load lines and budgets. For a saved row (id > 0) it also runs
            ' Update on the session connection. Reading estado over a list can therefore issue one
            ' UPDATE per tramite.
            If _estado = "" Then
                _estado = v_Estado
                If id > 0 Then Update(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _estado
        End Get
        Set(value As String)
            _estado = value
        End Set
    End Property
    Public Property EstadoFila As Char
    ''' <summary>
    ''' These three literals also appear hardcoded in the SQL of FillListByFiltros, so a change here
    ''' must be made there as well.
    ''' </summary>
    Public Const ESTADO_SIN_FACTURAR As String = "SIN FACTURAR"
    Public Const ESTADO_FACTURADO As String = "FACTURADO"
    Public Const ESTADO_CANCELADO As String = "CANCELADO"

    Dim _Cliente As cliente
    Public Property Cliente As cliente
        Get
            ' Lazy load on first read. With cliente_id 0 the getter keeps an empty cliente and
            ' runs no query. Otherwise it fills from the database through the session connection.
            ' The new object is cached even if FillBycliente finds no row.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If cliente_id > 0 Then _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    Dim _ClienteBeneficiario As cliente
    Public Property ClienteBeneficiario As cliente
        Get
            If _ClienteBeneficiario Is Nothing Then
                _ClienteBeneficiario = New cliente
                ' Same pattern as Cliente, keyed by cliente_beneficiario_id.
                If cliente_beneficiario_id > 0 Then _ClienteBeneficiario.FillBycliente(cliente_beneficiario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ClienteBeneficiario
        End Get
        Set(value As cliente)
            _ClienteBeneficiario = value
        End Set
    End Property

    Dim _Usuario As usuario
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                ' Looks up the user in the cached list by entidad_id, not by id. If no entry
                ' matches, the empty usuario created above is kept.
                If _usuario_id > 0 Then
                    Dim oUsuario As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.entidad_id = _usuario_id)
                    If oUsuario IsNot Nothing Then _Usuario = oUsuario
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Dim _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                ' Find gives Nothing when the id is not in the cached list. The field then keeps
                ' the empty sucursal.
                If _sucursal_id > 0 Then _Sucursal = If(ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id), _Sucursal)
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Dim _lstFoto As List(Of foto)
    Public Property lstFoto As List(Of foto)
        Get
            If _lstFoto Is Nothing Then
                _lstFoto = New List(Of foto)
                ' Loads the photos through foto.FillListByTramite with only the id. An unsaved
                ' tramite keeps an empty list.
                If _id > 0 Then _lstFoto = foto.FillListByTramite(_id)
            End If
            Return _lstFoto
        End Get
        Set(value As List(Of foto))
            _lstFoto = value
        End Set
    End Property
    Dim _lstTramiteLinea As List(Of tramite_linea)
    Public Property lstTramiteLinea As List(Of tramite_linea)
        Get
            If _lstTramiteLinea Is Nothing Then
                _lstTramiteLinea = New List(Of tramite_linea)
                ' Unsaved tramites (id 0) get an empty list without a query. CargarRelaciones may
                ' already have set this field for saved ones.
                If id > 0 Then _lstTramiteLinea = tramite_linea.FillListByTramite(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstTramiteLinea
        End Get
        Set(value As List(Of tramite_linea))
            _lstTramiteLinea = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "tramite"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' Alias used in every SELECT. For "tramite" it is "t", which the hardcoded "t."
            ' prefixes in FillListByFiltros and FillListByNro rely on.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Passes the optional primary-key and auto-increment filters through to dbTABLAS.misColumnas
    ''' for this table.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Each instance, including those built in CargarLista and Clone, is set up by dbTABLAS.Nuevo
    ''' for this table.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Returns a new tramite filled by dbTABLAS.Clone from this one.
    ''' </summary>
    Public Function Clone() As tramite
        Dim oCopy As New tramite
        dbTABLAS.Clone(Me, tabla, oCopy)
        Return oCopy
    End Function
    ''' <summary>
    ''' Returns every row of the table, with no filter and no ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tramite)
        Using com As New MySqlCommand
            Dim lista As New List(Of tramite)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Returns all tramites whose holder is the given client. The id is bound as a parameter, not
    ''' concatenated into the SQL.
    ''' </summary>
    Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tramite)
        Using com As New MySqlCommand
            Dim lista As New List(Of tramite)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Same as FillListByCliente, but matches the beneficiary column.
    ''' </summary>
    Public Shared Function FillListByClienteBeneficiario(cliente_beneficiario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tramite)
        Using com As New MySqlCommand
            Dim lista As New List(Of tramite)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE cliente_beneficiario_id = ?cliente_beneficiario_id"
                .Parameters.AddWithValue("?cliente_beneficiario_id", cliente_beneficiario_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one tramite per row to the caller's list. An empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tramite))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New tramite
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tramite)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' The WHERE clause is built from the primary-key columns as "col=?col". Only ?id is bound, so
    ''' this relies on the key being the single column id, which gives "WHERE id=?id". If no row
    ''' matches, the object keeps its current values.
    ''' </summary>
    Overloads Sub FillBytramite(id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Stores the id returned by dbTABLAS.Insert, so later Update and Delete calls target the
        ' new row.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A result of 0 or less keeps the current id.
        Dim _id As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If _id > 0 Then Me.id = _id
        Return Me.id
    End Function
    Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    ReadOnly Property v_anulado As Boolean
        Get
            ' VB converts the literal to a Date for the comparison. The result is False only when
            ' anulado is exactly 1900-01-01 00:00:00; every other value counts as annulled.
            Return If(anulado = "1900-01-01 00:00:00", False, True)
        End Get
    End Property
    ''' <summary>
    ''' The display properties below go through the lazy getters, so reading one may run a query or
    ''' a cached-list lookup.
    ''' </summary>
    ReadOnly Property v_Sucursal As String
        Get
            Return Sucursal.nombre
        End Get
    End Property
    ReadOnly Property v_Usuario As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property
    ReadOnly Property v_ClienteAyN As String
        Get
            Return Cliente.ApeyNom
        End Get
    End Property
    ReadOnly Property v_BeneficiarioAyN As String
        Get
            Return ClienteBeneficiario.ApeyNom
        End Get
    End Property
    ReadOnly Property v_TotalPresupuestado As Decimal
        Get
            ' Adds vPrecioTotal over the lines that have a budget. Lines with presupuesto_id 0 are
            ' skipped. Example: lines with budgets totalling 100 and 50 plus one line with no
            ' budget give 150.
            Return lstTramiteLinea.Where(Function(tl) tl.presupuesto_id > 0).Sum(Function(x) x.Presupuesto.vPrecioTotal)
        End Get
    End Property

    ''' <summary>
    ''' AndAlso ensures Presupuesto is read only for lines that have a budget. The check is true
    ''' when any such budget's entidad_id is the holder.
    ''' </summary>
    Function TienePresupuestoCliente() As Boolean
        Return lstTramiteLinea.Exists(Function(x) x.presupuesto_id > 0 AndAlso x.Presupuesto.entidad_id = cliente_id)
    End Function
    ''' <summary>
    ''' Same as TienePresupuestoCliente, but compares against the beneficiary id.
    ''' </summary>
    Function TienePresupuestoBeneficiario() As Boolean
        Return lstTramiteLinea.Exists(Function(x) x.presupuesto_id > 0 AndAlso x.Presupuesto.entidad_id = cliente_beneficiario_id)
    End Function
    ''' <summary>
    ''' Builds a query from optional filters. A sucursalId or clienteId of 0 skips that filter, and
    ''' desde = Date.MinValue skips the date range. It always uses the session connection.
    ''' </summary>
    Public Shared Function FillListByFiltros(desde As Date, hasta As Date, clienteId As Integer, esBeneficiario As Boolean, sucursalId As Integer, Optional anulado As Boolean = False, Optional lstEstadoTramite As List(Of String) = Nothing) As List(Of tramite)
        Using com As New MySqlCommand
            Dim lista As New List(Of tramite)
            Dim sql_campos_estado As String = ""
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE 1=1 "

                If sucursalId > 0 Then
                    .CommandText &= " AND t.sucursal_id=?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", sucursalId)

                End If
                If desde <> Date.MinValue Then
                    ' hasta is used only together with desde. DATE() drops the time, so both ends
                    ' are inclusive whole days: equal desde and hasta return that entire day.
                    .CommandText &= " AND DATE(t.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"
                    .Parameters.AddWithValue("?desde", desde)
                    .Parameters.AddWithValue("?hasta", hasta)

                End If
                If clienteId > 0 Then
                    ' esBeneficiario chooses which client column the single ?clienteId parameter
                    ' is matched against.
                    If esBeneficiario Then
                        .CommandText &= " AND t.cliente_beneficiario_id = ?clienteId"
                    Else
                        .CommandText &= " AND t.cliente_id = ?clienteId"
                    End If
                    .Parameters.AddWithValue("?clienteId", clienteId)

                End If
                ' Here annulment is tested as SQL NULL, not as the 1900-01-01 value that v_anulado
                ' checks.
                If anulado Then
                    .CommandText &= "  AND NOT ISNULL(anulado)"
                Else
                    .CommandText &= "  AND ISNULL(anulado)"
                End If
                ' Only the three known constants are recognised, and other strings are ignored. If
                ' none match, no estado filter is added. Example: {FACTURADO, CANCELADO} adds "
                ' AND ( estado='FACTURADO' OR  estado='CANCELADO')". The parentheses keep the ORs
                ' from mixing with the earlier ANDs.
                If lstEstadoTramite IsNot Nothing AndAlso lstEstadoTramite.Any Then
                    Dim lstEstado As String = ""
                    If lstEstadoTramite.Contains(ESTADO_SIN_FACTURAR) Then
                        If Not String.IsNullOrWhiteSpace(lstEstado) Then lstEstado += " OR "
                        lstEstado += " estado='SIN FACTURAR'"

                    End If
                    If lstEstadoTramite.Contains(ESTADO_FACTURADO) Then
                        If Not String.IsNullOrWhiteSpace(lstEstado) Then lstEstado += " OR "
                        lstEstado += " estado='FACTURADO'"
                    End If
                    If lstEstadoTramite.Contains(ESTADO_CANCELADO) Then
                        If Not String.IsNullOrWhiteSpace(lstEstado) Then lstEstado += " OR "
                        lstEstado += " estado='CANCELADO'"
                    End If
                    ' The filter reads the stored estado column, which the estado getter fills on
                    ' first read.
                    If Not String.IsNullOrWhiteSpace(lstEstado) Then .CommandText &= String.Format(" AND ({0})", lstEstado)


                End If

                .CommandText &= " ORDER BY t.fechahora DESC"
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Returns non-annulled tramites with this numero, newest first. More than one can match,
    ''' because numero is unique only per client as far as NroRepetido checks.
    ''' </summary>
    Public Shared Function FillListByNro(numero As String) As List(Of tramite)
        Using com As New MySqlCommand
            Dim lista As New List(Of tramite)
            Dim sql_campos_estado As String = ""
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE t.numero=?numero AND ISNULL(anulado) "
                .Parameters.AddWithValue("?numero", numero)

                .CommandText &= " ORDER BY t.fechahora DESC"
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' id is saved first because the loop below resets it. Setting each public writable property to
    ''' Nothing clears the lazy caches so they reload on next read. Value-type properties fall back
    ''' to their defaults. The row is then reloaded with the saved id.
    ''' </summary>
    Public Sub Refresh()
        Dim tmp_id As Integer = id
        For Each pi As Reflection.PropertyInfo In Me.GetType.GetProperties()
            If pi.CanWrite AndAlso pi.GetSetMethod.IsPublic Then
                pi.SetValue(Me, Nothing, Nothing)
            End If
        Next
        FillBytramite(tmp_id, ClsVariablesSesion.Instancia.getConn)
    End Sub
    ''' <summary>
    ''' True if a non-annulled tramite with the same numero and cliente_id exists. The current row
    ''' is not excluded, so a saved tramite also matches itself.
    ''' </summary>
    Function NroRepetido() As Boolean
        Using com As New MySqlCommand
            With com
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT " & CAMPOS & vbCrLf & " FROM tramite t WHERE numero=?numero AND cliente_id=?cliente_id AND ISNULL(anulado)"

                .Parameters.AddWithValue("?numero", numero)
                .Parameters.AddWithValue("?cliente_id", cliente_id)

                Dim da As New MySqlDataAdapter(com)
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt.Rows.Count > 0
            End With
        End Using
    End Function

    ''' <summary>
    ''' Loads the relations for a whole list with one query per related table, each keyed by the
    ''' collected ids. It then assigns the results in memory. An empty list does nothing.
    ''' </summary>
    Public Shared Sub CargarRelaciones(ByRef lstTramite As List(Of tramite))
        If lstTramite.Count > 0 Then
            Dim lstTramiteIds = lstTramite.Select(Function(x) x.id).Distinct.ToList
            Dim lstTramiteLinea = tramite_linea.FillListByTramiteIds(lstTramiteIds)
            ' Lines without a budget add 0 to these ids.
            Dim lstPresupuestoIds = lstTramiteLinea.Select(Function(x) x.presupuesto_id).Distinct.ToList
            Dim lstPresupuesto = presupuesto.FillListByIds(lstPresupuestoIds, ClsVariablesSesion.Instancia.getConn)
            Dim lstPresupuestoCaracteristica = presupuesto_caracteristica.FillListByPresupuestoIds(lstPresupuestoIds)
            Dim lstPresupuestoLinea = presupuesto_linea.FillListByPresupuestoIds(lstPresupuestoIds, ClsVariablesSesion.Instancia.getConn)
            Dim lstPresupuestoLineaIds = lstPresupuestoLinea.Select(Function(x) x.id).Distinct.ToList
            Dim lstFacturaLinea = factura_linea.FillListByPresupuestoLineaIDS(lstPresupuestoLineaIds)
            Dim lstFacturaIds = lstFacturaLinea.Select(Function(x) x.factura_id).Distinct.ToList
            Dim lstFactura = factura.FillListByIds(lstFacturaIds, ClsVariablesSesion.Instancia.getConn)
            Dim lstOrdenProducto = orden_producto_stk.FillListByPresupuestoLineaIds(lstPresupuestoLinea.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            Dim lstOrdenTrabajo = orden_trabajo.FillListByPresupuestoLineaIds(lstPresupuestoLinea.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            Dim lstOrdenIds = lstOrdenTrabajo.Select(Function(x) x.orden_id).Distinct.ToList
            ' Combines order ids from product and work orders. Each part is distinct, but the
            ' combined list can still hold duplicates.
            lstOrdenIds.AddRange(lstOrdenProducto.Select(Function(x) x.orden_id).Distinct.ToList)
            Dim lstOrden = orden.FillListByIds(lstOrdenIds, ClsVariablesSesion.Instancia.getConn)
            Dim lstClienteIds = lstTramite.Select(Function(x) x.cliente_id).Distinct.ToList
            ' Holder and beneficiary ids are merged so that one query fetches both kinds of
            ' client.
            lstClienteIds.AddRange(lstTramite.Select(Function(x) x.cliente_beneficiario_id).Distinct.ToList)
            Dim lstCliente = cliente.FillListByClienteIds(lstClienteIds, ClsVariablesSesion.Instancia.getConn)
            ' Budgets are wired first, with their lines, features, client, invoice lines and
            ' orders. That way the objects assigned to tramite lines below are already complete.
            For Each _presupuesto In lstPresupuesto
                _presupuesto.lstPresupuestoLinea = lstPresupuestoLinea.FindAll(Function(x) x.presupuesto_id = _presupuesto.id)
                _presupuesto.lst_PresupuestoCaracteristica = lstPresupuestoCaracteristica.Where(Function(pc) pc.presupuesto_id = _presupuesto.id).ToList
                _presupuesto.Cliente = lstCliente.Find(Function(x) x.id = _presupuesto.entidad_id)
                For Each _presupuestoLinea In _presupuesto.lstPresupuestoLinea
                    _presupuestoLinea.lstFacturaLinea = lstFacturaLinea.Where(Function(fl) fl.presupuesto_linea_id = _presupuestoLinea.id).ToList
                    _presupuestoLinea.lstOrdenProducto = lstOrdenProducto.Where(Function(op) op.presupuesto_linea_id = _presupuestoLinea.id).ToList
                    _presupuestoLinea.lstOrdenTrabajo = lstOrdenTrabajo.Where(Function(ot) ot.presupuesto_linea_id = _presupuestoLinea.id).ToList
                    For Each lin In _presupuestoLinea.lstFacturaLinea
                        ' Find gives Nothing when the invoice was not loaded. The property then
                        ' stays Nothing instead of holding an empty object.
                        lin.Factura = lstFactura.Find(Function(f) f.id = lin.factura_id)
                    Next
                    For Each lin In _presupuestoLinea.lstOrdenProducto
                        lin.Orden = lstOrden.Find(Function(o) o.id = lin.orden_id)
                    Next
                    For Each lin In _presupuestoLinea.lstOrdenTrabajo
                        lin.Orden = lstOrden.Find(Function(o) o.id = lin.orden_id)
                    Next
                Next
            Next
            For Each _tramite In lstTramite
                _tramite.lstTramiteLinea = lstTramiteLinea.FindAll(Function(x) x.tramite_id = _tramite.id)
                ' If the client is not in the batch, this sets Nothing, so the lazy Cliente getter
                ' will load it on its next read.
                _tramite.Cliente = lstCliente.Find(Function(x) x.id = _tramite.cliente_id)
                _tramite.ClienteBeneficiario = lstCliente.Find(Function(x) x.id = _tramite.cliente_beneficiario_id)
                For Each _tramiteLinea In _tramite.lstTramiteLinea
                    ' Gives Nothing for lines with presupuesto_id 0 or whose budget was not
                    ' loaded.
                    _tramiteLinea.Presupuesto = lstPresupuesto.Where(Function(pl) pl.id = _tramiteLinea.presupuesto_id).Select(Function(pl) pl).ToList.FirstOrDefault
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns only FACTURADO or SIN FACTURAR, never CANCELADO. The result is FACTURADO when the
    ''' holder has a budget and some line whose budget belongs to the holder lists at least one
    ''' invoice number. Otherwise it is SIN FACTURAR.
    ''' </summary>
    ReadOnly Property v_Estado As String
        Get
            If TienePresupuestoCliente() AndAlso lstTramiteLinea.Exists(Function(y) y.v_FacturasNro.Length > 0 AndAlso y.Presupuesto.entidad_id = cliente_id) Then Return ESTADO_FACTURADO
            Return ESTADO_SIN_FACTURAR
        End Get
    End Property
End Class
