' Represents one delivery note row of the remito table, with lazily loaded related objects and the
' static queries that build lists of notes. Single notes are read through FillListByIds, and rows
' become objects through CargarLista and CargarFila. Each relation property fetches its object on
' first read over the session connection and caches it in a backing field. CargarRelaciones avoids
' those per-note queries for a whole list: it bulk-loads every related table once and assigns the
' results through the same setters and fields. Extra values stored in the adicionales column are
' read through an adicional helper.
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Partial Public Class remito
    ''' <summary>
    ''' Cache for vProveedorAdicional; CargarRelaciones fills it for each note of a list, otherwise
    ''' the property fills it on first read.
    ''' </summary>
    Dim _vProveedorAdicional As proveedor
    Private _id As Integer
    Private _num_remito As String
    Private _fechahora As DateTime
    Private _pertenece As String
    Private _entregado As DateTime
    Private _anulado As Boolean
    Private _comunicacion_linea_id As Integer
    Private _sucursal_origen_id As Integer
    Private _sucursal_destino_id As Integer
    Private _entidad_destino_id As Integer
    Private _entidad_origen_id As Integer
    Private _transporte_id As Integer
    Private _cliente_sucursal_id As Integer
    Private _usuario_id As Integer
    Private _pto_vta_id As Integer
    Private _observaciones As String
    Private _excluir_control_factura As Boolean
    Private _tipo As String
    Private _nro_acta As String
    Private _adicionales As String
    Private _EstadoFila As Char

    ''' <summary>
    ''' Loads all relations of a list of notes with one query per related table instead of one per
    ''' note, then wires the results into each note and line. lstRl is ByRef: when Nothing it is
    ''' loaded for the notes' ids and handed back to the caller filled. proveedorCatalogo, when
    ''' given with a positive id, replaces the catalogue supplier of every loaded product. The same
    ''' list instance that was passed in is returned.
    ''' </summary>
    Public Shared Function CargarRelaciones(ByRef lstRemitos As List(Of remito), Optional ByRef lstRl As List(Of remito_linea) = Nothing, Optional proveedorCatalogo As proveedor = Nothing) As List(Of remito)
        Dim lstCL As New List(Of comunicacion_linea)
        Dim lstCom As New List(Of comunicacion)
        Dim lstEnt As New List(Of entidad)
        Dim lstProdStk As New List(Of producto_stk)
        Dim lstProd As New List(Of producto)
        Dim lstMovimiento As New List(Of movimiento)
        Dim lstProveedor As New List(Of proveedor)
        Dim lstFRL As New List(Of factura_linea_remito_linea)

        ' Distinct keeps a note that appears twice in lstRemitos from adding its id twice to the
        ' line query.
        If (lstRl Is Nothing) Then lstRl = remito_linea.FillListByRemitoIds(lstRemitos.Select(Function(r) r.id).Distinct.ToList(), ClsVariablesSesion.Instancia.getConn)

        ' Ids are not filtered here, so a line without an invoice line passes its factura_linea_id
        ' of 0 into the query as well.
        Dim lstIdsFacturaLinea As List(Of Integer) = lstRl.Select(Function(x) x.factura_linea_id).Distinct.ToList
        Dim lstFacturaLinea As List(Of factura_linea) = factura_linea.FillListByFacturaLineaIDS(lstIdsFacturaLinea, ClsVariablesSesion.Instancia.getConn)

        Dim lstIdsFactura As List(Of Integer) = lstFacturaLinea.Select(Function(x) x.factura_id).Distinct.ToList
        Dim lstFactura As List(Of factura) = factura.FillListByIds(lstIdsFactura, ClsVariablesSesion.Instancia.getConn)

        ' Only positive ids are queried; a note with 0 keeps the blank comunicacion_linea assigned
        ' in the loop below.
        Dim lstCLIds As List(Of Integer) = lstRemitos.Where(Function(r) r.comunicacion_linea_id > 0).Select(Function(r) r.comunicacion_linea_id).Distinct.ToList()

        lstCL = comunicacion_linea.FillListByIds(lstCLIds, ClsVariablesSesion.Instancia.getConn)
        Dim lstComIds As List(Of Integer) = lstCL.Select(Function(x) x.comunicacion_id).Distinct.ToList

        lstCom = comunicacion.FillListByIds(lstComIds, ClsVariablesSesion.Instancia.getConn)

        ' Origin, destination and carrier all point to entidad rows, so their ids are pooled and
        ' fetched in one query. For notes with origin 5, destination 5 and carrier 0, the list
        ' {5,5,0} becomes {5} after the filter and Distinct.
        Dim lstEntIds As List(Of Integer) = lstRemitos.Select(Function(x) x.entidad_origen_id).Distinct.ToList
        lstEntIds.AddRange(lstRemitos.Select(Function(x) x.entidad_destino_id).Distinct.ToList)
        lstEntIds.AddRange(lstRemitos.Select(Function(x) x.transporte_id).Distinct.ToList)
        lstEnt = entidad.FillListByEntidadIds(lstEntIds.FindAll(Function(x) x > 0).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)

        Dim lstProdStkIds As List(Of Integer) = lstRl.Where(Function(rl) rl.producto_stk_id > 0).Select(Function(rl) rl.producto_stk_id).Distinct.ToList
        lstProdStk = producto_stk.FillListByIds(lstProdStkIds, ClsVariablesSesion.Instancia.getConn)
        lstMovimiento = movimiento.FillListByProductoStkIds(lstProdStkIds, ClsVariablesSesion.Instancia.getConn)
        ' Product ids come from two places, the lines that name a product directly and the
        ' products behind the stock items, and are then deduplicated once more after merging.
        Dim lstProdIds As List(Of Integer) = lstRl.Where(Function(rl) rl.producto_id > 0).Select(Function(rl) rl.producto_id).Distinct.ToList
        lstProdIds.AddRange(lstProdStk.Select(Function(x) x.producto_id).Distinct.ToList)
        lstProdIds = lstProdIds.Distinct.ToList
        lstProd = producto.FillListByIds(lstProdIds, ClsVariablesSesion.Instancia.getConn, Nothing)

        ' Calculation rows for all products are loaded at once; their suppliers are resolved from
        ' lstProveedor in the loop that follows.
        Dim lstProductoCalculo As List(Of producto_calculo) = producto_calculo.FillListByProductoIds(lstProdIds, ClsVariablesSesion.Instancia.getConn, 0, 0, Nothing, DateTime.MinValue, Nothing)
        Dim lstProvIds As List(Of Integer) = lstProductoCalculo.Select(Function(x) x.proveedor_id).Distinct.ToList
        lstProveedor = proveedor.FillListByIDS(lstProvIds, ClsVariablesSesion.Instancia.getConn)
        Dim lstProvIdsProd As List(Of Integer) = lstProd.Select(Function(x) x.ProveedorCatalogo.id).Distinct.ToList
        Dim lstProveedorProd As List(Of proveedor) = proveedor.FillListByIDS(lstProvIdsProd, ClsVariablesSesion.Instancia.getConn)
        Dim lstCostoMaterial As List(Of costo_material) = costo_material.FillListByIds(lstProdStkIds, ClsVariablesSesion.Instancia.getConn)
        For Each pc In lstProductoCalculo
            ' A row without a supplier gets a blank proveedor, so reading pc.Proveedor never
            ' yields Nothing.
            If pc.proveedor_id > 0 Then
                pc.Proveedor = lstProveedor.Find(Function(x) x.id = pc.proveedor_id)
            Else
                pc.Proveedor = New proveedor
            End If

        Next
        ' Runs after the calculation suppliers are assigned and overrides only the products'
        ' catalogue supplier.
        If (proveedorCatalogo IsNot Nothing AndAlso proveedorCatalogo.id > 0) Then
            For Each p As producto In lstProd
                p.ProveedorCatalogo = proveedorCatalogo
            Next
        End If
        ' Every note contributes one entry: a numeric proveedor_id extra value is converted,
        ' anything else becomes 0. lstProveedor is reused from here on for these suppliers; the
        ' calculation rows above already hold their own references.
        Dim lstProveedoresAdicionalesIds As List(Of Integer) = lstRemitos.Select(Function(x) x.getAdicional(vNombreAdicProveedorId)).Select(Function(provId) If(IsNumeric(provId), CInt(provId), 0)).ToList
        lstProveedor = proveedor.FillListByIDS(lstProveedoresAdicionalesIds, ClsVariablesSesion.Instancia.getConn)


        'Buscar asociaciones de factura-linea/remito-linea
        Dim lstRlIds = lstRl.Select(Function(rl) rl.id).Distinct.ToList
        ' Loaded once for all lines; each line takes its own subset inside the loop.
        lstFRL = factura_linea_remito_linea.FillListByRemitoLineaIds(lstRlIds)

        ' Every relation is first set to a blank object and replaced only when its id is positive.
        ' If Find returns Nothing, the setter stores Nothing and the property getter later falls
        ' back to its own lazy query for that id.
        For Each r In lstRemitos
            r.Comunicacion_linea = New comunicacion_linea
            If (r.comunicacion_linea_id > 0) Then
                r.Comunicacion_linea = lstCL.Find(Function(x) x.id = r.comunicacion_linea_id)
                ' Reading r.Comunicacion_linea here goes through the getter, so it yields the
                ' object just found, or a lazily filled one when the find came back empty.
                r.Comunicacion_linea.Comunicacion = lstCom.Find(Function(x) x.id = r.Comunicacion_linea.comunicacion_id)
            End If

            r.EntidadOrigen = New entidad
            If (r.entidad_origen_id > 0) Then
                r.EntidadOrigen = lstEnt.Find(Function(x) x.id = r.entidad_origen_id)
            End If

            r.EntidadDestino = New entidad
            If (r.entidad_destino_id > 0) Then
                r.EntidadDestino = lstEnt.Find(Function(x) x.id = r.entidad_destino_id)
            End If

            r.Transporte = New entidad
            If (r.transporte_id > 0) Then
                r.Transporte = lstEnt.Find(Function(x) x.id = r.transporte_id)
            End If

            ' Lines are matched to their note by remito_id, so this assignment replaces any lazy
            ' load of lst_RemitoLinea.
            r.lst_RemitoLinea = lstRl.FindAll(Function(x) x.remito_id = r.id)
            ' Same rule as the bulk id list above: a numeric positive value is looked up in the
            ' supplier list, and anything else gives a blank supplier. The comparison x.id = tmp
            ' relies on VB's implicit conversion of the string.
            Dim tmp As String = r.getAdicional(vNombreAdicProveedorId)
            If (IsNumeric(tmp) AndAlso CDbl(tmp) > 0) Then
                r._vProveedorAdicional = lstProveedor.Find(Function(x) x.id = tmp)
            Else
                r._vProveedorAdicional = New proveedor
            End If
            For Each rl In r.lst_RemitoLinea
                ' Back-reference from the line to its note, so code holding only the line can
                ' reach the note without another query.
                rl.Remito = r

                rl.Producto_Stk = New producto_stk
                If (rl.producto_stk_id > 0) Then
                    rl.Producto_Stk = lstProdStk.Find(Function(x) x.id = rl.producto_stk_id)
                    ' Movements, product, calculation rows and material costs are attached only
                    ' for lines that have a stock item. Lines without one keep a blank
                    ' producto_stk.
                    rl.Producto_Stk.lst_Movimiento = lstMovimiento.FindAll(Function(x) x.producto_stk_id = rl.Producto_Stk.id)
                    rl.Producto_Stk.Producto = lstProd.Find(Function(x) x.id = rl.Producto_Stk.producto_id)
                    rl.Producto_Stk.Producto.lstProductoCalculo = lstProductoCalculo.FindAll(Function(x) x.producto_id = rl.Producto_Stk.producto_id)
                    ' The stock item and its product share the same list instance, so a change
                    ' made through one is seen through the other.
                    rl.Producto_Stk.lstProductoCalculo = rl.Producto_Stk.Producto.lstProductoCalculo
                    rl.Producto_Stk.lst_CostoMaterial = lstCostoMaterial.FindAll(Function(x) x.producto_stk_id = rl.Producto_Stk.id)
                End If


                rl.Producto = New producto
                If (rl.producto_id > 0) Then
                    rl.Producto = lstProd.Find(Function(x) x.id = rl.producto_id)
                    rl.Producto.lstProductoCalculo = lstProductoCalculo.FindAll(Function(x) x.producto_id = rl.producto_id)
                End If

                ' When no association rows exist at all, each line gets a fresh empty list without
                ' searching.
                If (lstFRL.Count > 0) Then
                    rl.lst_factura_Linea_Remito_Linea = lstFRL.FindAll(Function(x) x.remito_linea_id = rl.id)
                Else
                    rl.lst_factura_Linea_Remito_Linea = New List(Of factura_linea_remito_linea)
                End If

                ' A line with no invoice line still gets a blank factura_linea holding a blank
                ' factura, so rl.Factura_Linea.Factura can be read without null checks.
                If rl.factura_linea_id > 0 Then
                    rl.Factura_Linea = lstFacturaLinea.Find(Function(x) x.id = rl.factura_linea_id)
                    rl.Factura_Linea.Factura = lstFactura.Find(Function(x) x.id = rl.Factura_Linea.factura_id)
                Else
                    rl.Factura_Linea = New factura_linea
                    rl.Factura_Linea.Factura = New factura
                End If


            Next

        Next
        Return lstRemitos
    End Function
    ''' <summary>
    ''' Returns one view-model row per stock movement of the given note whose state has effect
    ''' 'INGRESO', joined with the product's barcode, description and stock item id. The id is
    ''' passed as the parameter ?remitoId, and rows are converted by
    ''' remitoLineaViewModel.CargarListaremitoLineaViewModel.
    ''' </summary>
    Public Shared Function getRemitoLineaMovimientoProductoIngreso(remitoId As Integer) As List(Of remitoLineaViewModel)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim retorno As New List(Of remitoLineaViewModel)
            With Comm
                .Parameters.AddWithValue("?remitoId", remitoId)
                .CommandText = $"
SELECT {CAMPOS},p.cod_bar AS codigo,p.descripcion,ps.id AS producto_stk_id
                        FROM remito r 
                        JOIN movimiento m ON m.remito_id = r.id
                        JOIN movimiento_estado me ON me.id=m.movimiento_estado_id AND me.efecto = 'INGRESO'
                        JOIN producto_stk ps ON m.producto_stk_id = ps.id
                        JOIN producto p ON p.id=ps.producto_id
                        WHERE r.id= ?remitoId
"
                ' Uses the session connection rather than one supplied by the caller, so the query
                ' runs outside any caller transaction.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                retorno = remitoLineaViewModel.CargarListaremitoLineaViewModel(Dt)
            End With
            Return retorno
        End Using
    End Function
    ''' <summary>
    ''' Finds notes through their lines, either by invoice line ids or by note line ids. Only notes
    ''' with pertenece = 'GALLENIA' are returned. The join yields one row per matching line, so the
    ''' same note can appear in several rows.
    ''' </summary>
    Public Shared Function FillListByGALLENIAFactOrRemLineaIds(ByVal factOrRemLineaIds As List(Of Integer), buscarPorFactLin As Boolean, ByRef _conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito)

        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim retorno As New List(Of remito)
            ' An empty id list returns an empty list without querying; the guard also keeps the
            ' Remove below away from an empty string.
            If factOrRemLineaIds.Count > 0 Then

                With Comm
                    Dim ids As String = ""

                    ' Ids are concatenated as integers straight into the SQL text. For ids {3,7}
                    ' the loop builds "3,7," and the Remove below trims it to "3,7".
                    For Each id As Integer In factOrRemLineaIds
                        ids += id & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM remito r 
 JOIN remito_linea rl ON rl.remito_id = r.id
"
                    ' buscarPorFactLin chooses which remito_linea column the ids are matched
                    ' against. The owner filter is appended after either WHERE clause.
                    If buscarPorFactLin Then
                        .CommandText += " WHERE rl.factura_linea_id IN (" & ids & ")" & vbCrLf
                    Else
                        .CommandText += " WHERE rl.remito_linea_id IN (" & ids & ")" & vbCrLf
                    End If

                    .CommandText += " AND r.pertenece = 'GALLENIA'"
                    .Connection = _conexion
                    Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)

                    Dim Dt As New DataTable
                    _Da.Fill(Dt)
                    CargarLista(Dt, retorno)
                End With

            End If

            Return retorno
        End Using
    End Function

    ''' <summary>
    ''' Works the same way as the previous method, but filters on a different pertenece value. It
    ''' likewise returns one entry per matching line, so a note with several matching lines appears
    ''' several times.
    ''' </summary>
    Public Shared Function FillListByVNLFactOrRemLineaIds(factOrRemLineaIds As List(Of Integer), buscarPorFactLin As Boolean, ByRef _conexion As MySqlConnection) As List(Of remito)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of remito)

            If factOrRemLineaIds.Count > 0 Then
                With cmd
                    ' Starts as Nothing; VB string concatenation treats Nothing as an empty
                    ' string, so the first id appends normally.
                    Dim cadenaIDs As String
                    For Each uId As Integer In factOrRemLineaIds
                        cadenaIDs += uId & ","
                    Next
                    cadenaIDs = cadenaIDs.Remove(cadenaIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM remito r 
 JOIN remito_linea rl ON rl.remito_id = r.id" & vbCrLf
                    If buscarPorFactLin Then
                        .CommandText &= " WHERE rl.factura_linea_id IN (" & cadenaIDs & ")" & vbCrLf
                    Else
                        'buscar por remito_linea_id
                        .CommandText &= " WHERE rl.remito_linea_id IN (" & cadenaIDs & ")" & vbCrLf
                    End If
                    .CommandText &= " AND r.pertenece = 'VNL'"
                    .Connection = _conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable

                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If

            Return Lista

        End Using
    End Function
    ''' <summary>
    ''' Builds one view model per row of Dt and appends it to Lista; an empty table leaves Lista
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarListaViewModel(ByRef Dt As DataTable, ByRef Lista As List(Of remitoLineaViewModel))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New remitoLineaViewModel
                CargarFilaViewModel(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the remito columns through dbTABLAS.CargarFila, then copies three joined columns. A
    ''' DBNull becomes "" or 0. The DataTable must contain columns named cod_bar, descripcion and
    ''' producto_stk_id, or DataRow raises an error when indexing by that name.
    ''' </summary>
    Private Shared Sub CargarFilaViewModel(ByRef Fila As DataRow, ByRef O As remitoLineaViewModel)
        dbTABLAS.CargarFila(O, tabla, Fila)
        If Fila("cod_bar") IsNot DBNull.Value Then
            O.cod_bar = Fila("cod_bar")
        Else
            O.cod_bar = ""
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Fila("producto_stk_id") IsNot DBNull.Value Then
            O.producto_stk_id = Fila("producto_stk_id")
        Else
            O.producto_stk_id = 0
        End If
    End Sub
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property num_remito As String
        Get
            Return _num_remito
        End Get
        Set(ByVal value As String)
            _num_remito = value
        End Set
    End Property
    Public Property fechahora As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal value As DateTime)
            _fechahora = value
        End Set
    End Property
    Public Property pertenece As String
        Get
            Return _pertenece
        End Get
        Set(ByVal value As String)
            _pertenece = value
        End Set
    End Property
    Public Property entregado As DateTime
        Get
            Return _entregado
        End Get
        Set(ByVal value As DateTime)
            _entregado = value
        End Set
    End Property
    Public Property anulado As Boolean
        Get
            Return _anulado
        End Get
        Set(ByVal value As Boolean)
            _anulado = value
        End Set
    End Property
    Public Property comunicacion_linea_id As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(ByVal value As Integer)
            _comunicacion_linea_id = value
        End Set
    End Property
    Public Property sucursal_origen_id As Integer
        Get
            Return _sucursal_origen_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_origen_id = value
        End Set
    End Property
    Public Property sucursal_destino_id As Integer
        Get
            Return _sucursal_destino_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_destino_id = value
        End Set
    End Property
    Public Property entidad_origen_id As Integer
        Get
            Return _entidad_origen_id
        End Get
        Set(ByVal value As Integer)
            _entidad_origen_id = value
        End Set
    End Property
    Public Property entidad_destino_id As Integer
        Get
            Return _entidad_destino_id
        End Get
        Set(ByVal value As Integer)
            _entidad_destino_id = value
        End Set
    End Property
    Public Property transporte_id As Integer
        Get
            Return _transporte_id
        End Get
        Set(ByVal value As Integer)
            _transporte_id = value
        End Set
    End Property
    Public Property cliente_sucursal_id As Integer
        Get
            Return _cliente_sucursal_id
        End Get
        Set(ByVal value As Integer)
            _cliente_sucursal_id = value
        End Set
    End Property
    Public Property usuario_id As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property
    Public Property pto_vta_id As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(ByVal value As Integer)
            _pto_vta_id = value
        End Set
    End Property
    Public Property observaciones As String
        Get
            Return _observaciones
        End Get
        Set(ByVal value As String)
            _observaciones = value
        End Set
    End Property
    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property
    Public Property excluir_control_factura As Boolean
        Get
            Return _excluir_control_factura
        End Get
        Set(ByVal value As Boolean)
            _excluir_control_factura = value
        End Set
    End Property
    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Public Property nro_acta As String
        Get
            Return _nro_acta
        End Get
        Set(ByVal value As String)
            _nro_acta = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' The lazy getter below creates a blank object first and queries only when
    ''' comunicacion_linea_id is positive, so a note without a link gets a blank object and no query
    ''' runs.
    ''' </summary>
    Dim _Comunicacion_linea As comunicacion_linea
    Public Property Comunicacion_linea() As comunicacion_linea
        Get
            ' Caching means a later change to comunicacion_linea_id does not reload the object;
            ' assign Nothing through the setter to force a new load on the next read.
            If (_Comunicacion_linea Is Nothing) Then
                _Comunicacion_linea = New comunicacion_linea
                If (Me._comunicacion_linea_id > 0) Then
                    _Comunicacion_linea.FillBycomunicacion_linea(Me._comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Comunicacion_linea
        End Get
        Set(ByVal value As comunicacion_linea)
            _Comunicacion_linea = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern: a blank entidad for id 0, otherwise filled once from the session
    ''' connection on first read.
    ''' </summary>
    Dim _EntidadOrigen As entidad
    Public Property EntidadOrigen() As entidad
        Get
            If (_EntidadOrigen Is Nothing) Then
                _EntidadOrigen = New entidad
                If (Me._entidad_origen_id > 0) Then
                    _EntidadOrigen.FillByEntidad(Me._entidad_origen_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _EntidadOrigen
        End Get
        Set(ByVal value As entidad)
            _EntidadOrigen = value
        End Set
    End Property
    Dim _EntidadDestino As entidad
    Public Property EntidadDestino() As entidad
        Get
            If (_EntidadDestino Is Nothing) Then
                _EntidadDestino = New entidad
                If (Me._entidad_destino_id > 0) Then
                    _EntidadDestino.FillByEntidad(Me._entidad_destino_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _EntidadDestino
        End Get
        Set(ByVal value As entidad)
            _EntidadDestino = value
        End Set
    End Property
    ''' <summary>
    ''' The client branch is loaded lazily like the other relations, and the setter can preassign
    ''' it.
    ''' </summary>
    Dim _ClienteSucursal As cliente_sucursal
    Public Property ClienteSucursal() As cliente_sucursal
        Get
            If (_ClienteSucursal Is Nothing) Then
                _ClienteSucursal = New cliente_sucursal
                If (Me._cliente_sucursal_id > 0) Then
                    _ClienteSucursal.FillBycliente_sucursal(Me._cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ClienteSucursal
        End Get
        Set(ByVal value As cliente_sucursal)
            _ClienteSucursal = value
        End Set
    End Property


#Region "Propiedades fijas"
    ''' <summary>
    ''' The table name drives the column list, the alias and every dbTABLAS call in this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "remito"
        End Get
    End Property
    ''' <summary>
    ''' The first letter of the table name, "r", is used as the alias in FillListByIds; the joined
    ''' queries above also alias remito as r.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    ''' <summary>
    ''' Column list supplied by dbTABLAS for this table and used in every SELECT of the class, so
    ''' the joins above must keep remito aliased as r to match it.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Listas relacionadas"
    ''' <summary>
    ''' Filled from the database on first read only when the note already has an id; a new, unsaved
    ''' note gets an empty list.
    ''' </summary>
    Private _lst_RemitoLinea As List(Of remito_linea)
    Public Property lst_RemitoLinea As List(Of remito_linea)
        Get
            If _lst_RemitoLinea Is Nothing Then
                _lst_RemitoLinea = New List(Of remito_linea)
                If id > 0 Then _lst_RemitoLinea = New remito_linea().FillListByRemito(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_RemitoLinea
        End Get
        Set(value As List(Of remito_linea))
            _lst_RemitoLinea = value
        End Set
    End Property
    Private _lstMovimientos As List(Of movimiento)
    ''' <summary>
    ''' Read-only and cached after the first read, with no id check before the query; the list keeps
    ''' whatever was loaded at that first read.
    ''' </summary>
    Public ReadOnly Property lstMovimientos As List(Of movimiento)
        Get
            If _lstMovimientos Is Nothing Then _lstMovimientos = movimiento.FillListByRemito(id, ClsVariablesSesion.Instancia.getConn)
            Return _lstMovimientos
        End Get
    End Property
    Private _Sucursal_origen As sucursal
    ''' <summary>
    ''' Origin branch, loaded once; a note with sucursal_origen_id 0 gets a blank sucursal and no
    ''' query runs.
    ''' </summary>
    Public ReadOnly Property Sucursal_origen As sucursal
        Get
            If _Sucursal_origen Is Nothing Then
                _Sucursal_origen = New sucursal
                If sucursal_origen_id > 0 Then _Sucursal_origen.FillBysucursal(sucursal_origen_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal_origen
        End Get
    End Property
    Private _Sucursal_destino As sucursal
    Public ReadOnly Property Sucursal_destino As sucursal
        Get
            If _Sucursal_destino Is Nothing Then
                _Sucursal_destino = New sucursal
                If sucursal_destino_id > 0 Then _Sucursal_destino.FillBysucursal(sucursal_destino_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal_destino
        End Get
    End Property
#End Region

#Region "Ententes"
    ''' <summary>
    ''' Every new instance is passed to dbTABLAS.Nuevo with the table name before any fields are
    ''' filled by CargarFila.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Appends to the existing Lista rather than replacing it, so callers can accumulate results
    ''' from several tables.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of remito))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New remito
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As remito)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads by id through FillListByIds and copies the first result into this instance; when no
    ''' row matches, the instance is left as it was.
    ''' </summary>
    Public Sub FillByremito(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Dim lst = FillListByIds(New List(Of Integer) From {Id}, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    ''' <summary>
    ''' Each id becomes its own named parameter. For Ids {4,9}, the text is "WHERE id IN
    ''' (?id0,?id1)" and ?id0=4, ?id1=9 are added. The Select overload with an index supplies the i
    ''' in each name. An empty list returns at once, since "IN ()" would be invalid SQL.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal Ids As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito)
        Dim Lista As New List(Of remito)
        If Ids.Count = 0 Then Return Lista
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id IN (" & String.Join(",", Ids.Select(Function(x, i) "?id" & i)) & ")"
            For i = 0 To Ids.Count - 1
                cmd.Parameters.AddWithValue("?id" & i, Ids(i))
            Next
            cmd.Connection = _Conexion
            Dim Dt As New DataTable
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            da.Fill(Dt)
            CargarLista(Dt, Lista)
        End Using
        Return Lista
    End Function
    ''' <summary>
    ''' Stores the id returned by dbTABLAS.Insert on this instance, so relation properties that
    ''' check id &gt; 0 can load afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' The id is overwritten only when the returned value is positive; otherwise the instance keeps
    ''' its current id, and that id is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim idInsUpd As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If idInsUpd > 0 Then Me.id = idInsUpd
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#Region "Adicional"
    ''' <summary>The extra values of the note, kept in its column adicionales.</summary>
    Private _adicional As New adicional(Me)
    ''' <summary>
    ''' Looks the name up in the values held by the adicional helper built over this instance.
    ''' vProveedorAdicional and vIdUsuarioConfecionoAdic treat any non-numeric result as absent.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    ''' <summary>The extra value that names the supplier a note of another owner is for.</summary>
    Public Shared ReadOnly Property vNombreAdicProveedorId As String = "proveedor_id"
    ''' <summary>The extra value that names the user who made out an internal note.</summary>
    Public Shared ReadOnly Property vNombreAdicIdUsuarioConfecciono As String = "usuario_confecciono_id"

    ''' <summary>The user who made out the note when it was not its registering user; 0 when none.</summary>
    Public ReadOnly Property vIdUsuarioConfecionoAdic As Integer
        Get
            ' A non-numeric or missing value gives 0. CInt rounds a fractional numeric text, so
            ' "3.6" gives 4.
            Dim v = getAdicional(vNombreAdicIdUsuarioConfecciono)
            Return If(IsNumeric(v), CInt(v), 0)
        End Get
    End Property
    ''' <summary>
    ''' The supplier named by the extra value proveedor_id (CargarRelaciones sets it for a list); an
    ''' empty one when there is none.
    ''' </summary>
    Public ReadOnly Property vProveedorAdicional As proveedor
        Get
            ' Only the id text is checked here. When CargarRelaciones has already set the field,
            ' including to a blank supplier, no query runs.
            If _vProveedorAdicional Is Nothing Then
                _vProveedorAdicional = New proveedor
                Dim v = getAdicional(vNombreAdicProveedorId)
                ' A value of 0 or below, or a non-numeric one, leaves the blank supplier unfilled.
                If IsNumeric(v) AndAlso CInt(v) > 0 Then _vProveedorAdicional.FillByproveedor(CInt(v), ClsVariablesSesion.Instancia.getConn)
            End If
            Return _vProveedorAdicional
        End Get
    End Property
#End Region

#Region "Relaciones"
    Dim _Usuario As usuario
    ''' <summary>The user who registered the note, from the session's list; an empty one when not there.</summary>
    Public ReadOnly Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                ' Searched in the in-memory list held by ClsEnumerados rather than queried; a
                ' missing user is replaced by a blank one and cached, so the search runs once per
                ' note.
                _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                If _Usuario Is Nothing Then _Usuario = New usuario
            End If
            Return _Usuario
        End Get
    End Property
    Dim _Transporte As entidad
    ''' <summary>The carrier (an entidad) named by transporte_id.</summary>
    Public Property Transporte() As entidad
        Get
            ' Same lazy pattern as EntidadOrigen: a blank entidad for id 0, otherwise filled once.
            ' CargarRelaciones preassigns it through the setter.
            If _Transporte Is Nothing Then
                _Transporte = New entidad
                If transporte_id > 0 Then _Transporte.FillByEntidad(transporte_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Transporte
        End Get
        Set(ByVal value As entidad)
            _Transporte = value
        End Set
    End Property
    Private _lst_MovimientoCantidad As List(Of movimiento_cantidad)
    ''' <summary>The movements of products kept by quantity that the note made.</summary>
    Public ReadOnly Property lst_MovimientoCantidad As List(Of movimiento_cantidad)
        Get
            ' A note without an id gets an empty list, and the result is cached from then on.
            If _lst_MovimientoCantidad Is Nothing Then
                _lst_MovimientoCantidad = New List(Of movimiento_cantidad)
                If id > 0 Then _lst_MovimientoCantidad = movimiento_cantidad.FillListByRemito(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_MovimientoCantidad
        End Get
    End Property
    Private _ListaHojaRutaComprobante As List(Of hoja_ruta_comprobante)
    ''' <summary>The entries of the note in route sheets (hoja_ruta_comprobante), oldest first.</summary>
    Public ReadOnly Property ListaHojaRutaComprobante As List(Of hoja_ruta_comprobante)
        Get
            ' The list is loaded once for a saved note and empty for an unsaved one.
            If _ListaHojaRutaComprobante Is Nothing Then
                _ListaHojaRutaComprobante = New List(Of hoja_ruta_comprobante)
                If id > 0 Then _ListaHojaRutaComprobante = hoja_ruta_comprobante.FillListByRemito(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ListaHojaRutaComprobante
        End Get
    End Property

    ''' <summary>
    ''' Returns the origin entity's ApeyNom. Checking the id first means a note without an origin
    ''' returns "" without creating or loading an entidad.
    ''' </summary>
    Public ReadOnly Property vEntidadOrigenNombre As String
        Get
            If entidad_origen_id > 0 Then Return EntidadOrigen.ApeyNom
            Return ""
        End Get
    End Property
    ''' <summary>The date and time the note was delivered; "" while it is not.</summary>
    Public ReadOnly Property v_entregado As String
        Get
            ' A delivery date equal to the default Date value from dbCOLUMNS is shown as empty.
            ' Any other value uses the "g" pattern, the current culture's short date plus short
            ' time.
            If entregado = dbCOLUMNS.getDefaultValue(GetType(Date)) Then Return ""
            Return entregado.ToString("g")
        End Get
    End Property
#End Region

End Class
