' Represents one row of the factura table as an object and moves it between MySQL and memory. The
' static list queries all build "SELECT CAMPOS FROM factura f", bind one parameter and fill a
' DataTable. They then turn each row into a new factura through CargarLista and CargarFila.
' Instance methods load, insert, update and delete by handing the object and the table name to
' dbTABLAS. Related records and child lists are fetched on first read with the session connection
' and cached in private fields, keyed by the id columns as they stand at that moment. Totals,
' document numbers and the rate, currency and web-payment values are derived from those cached
' lists and from the store kept in _adicional.
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles
Imports modEnumeradosBase.TiposActuacion
Imports modGeneralEntidades.EntidadesFunciones
Imports System.Windows.Forms
Imports modFunciones

Partial Public Class factura

#Region "Declaraciones"
    ''' <summary>
    ''' Holds the named extra values of this invoice and is built with a reference to this instance.
    ''' getAdicional, setAdicional and hasAdicional only forward to it, so the rate, currency and
    ''' web-payment properties all read from this one object.
    ''' </summary>
    Dim _adicional As New adicional(Me)

    Private _Comunicacion_linea As comunicacion_linea
    ''' <summary>
    ''' On first read builds an empty comunicacion_linea and fills it only when
    ''' comunicacion_linea_id is above 0, so the getter never returns Nothing. The object is then
    ''' cached: changing comunicacion_linea_id afterwards does not reload it, and only assigning
    ''' Nothing through the setter forces a fresh load on the next read. The properties that follow
    ''' use the same lazy pattern unless noted.
    ''' </summary>
    Public Property Comunicacion_linea As comunicacion_linea
        Get
            If _Comunicacion_linea Is Nothing Then
                _Comunicacion_linea = New comunicacion_linea
                If _comunicacion_linea_id > 0 Then _Comunicacion_linea.FillBycomunicacion_linea(_comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _Comunicacion_linea
        End Get
        Set (value As comunicacion_linea)
            _Comunicacion_linea = Value
        End Set
    End Property
    Private _Entidad As entidad
    ''' <summary>
    ''' Loaded by entidad_id, the same key that Cliente and Proveedor use, so all three read one
    ''' party from different tables.
    ''' </summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _Entidad
        End Get
        Set (value As entidad)
            _Entidad = Value
        End Set
    End Property
    Private _Cliente As cliente
    ''' <summary>
    ''' Reads the cliente whose key is entidad_id, not a separate client id; with entidad_id 0 it
    ''' stays an empty cliente.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _entidad_id > 0 Then _Cliente.FillBycliente(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property
    Private _ClienteSucursal As cliente_sucursal
    ''' <summary>
    ''' Keyed by cliente_sucursal_id, read through the property rather than the field, which holds
    ''' the same value.
    ''' </summary>
    Public Property ClienteSucursal As cliente_sucursal
        Get
            If _ClienteSucursal Is Nothing Then
                _ClienteSucursal = New cliente_sucursal
                If cliente_sucursal_id > 0 Then _ClienteSucursal.FillBycliente_sucursal(cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ClienteSucursal
        End Get
        Set(value As cliente_sucursal)
            _ClienteSucursal = value
        End Set
    End Property

    Private _ProveedorOrdenBeneficio As proveedor
    ''' <summary>
    ''' Uses proveedor_id, a column apart from entidad_id; Proveedor below resolves a supplier from
    ''' entidad_id instead, so the two can differ on one invoice.
    ''' </summary>
    Public Property ProveedorOrdenBeneficio As proveedor
        Get
            If _ProveedorOrdenBeneficio Is Nothing Then
                _ProveedorOrdenBeneficio = New proveedor
                If proveedor_id > 0 Then _ProveedorOrdenBeneficio.FillByproveedor(proveedor_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ProveedorOrdenBeneficio
        End Get
        Set(value As proveedor)
            _ProveedorOrdenBeneficio = value
        End Set
    End Property
    Private _Proceso As proceso
    ''' <summary>
    ''' Filled from proceso_id; DevengamientoProceso also keys on proceso_id.
    ''' </summary>
    Public Property Proceso As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If _proceso_id > 0 Then _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property

    'PROCESO ANULACION------------------------------
    Private _ProcesoAnulacion As proceso
    ''' <summary>
    ''' Reads the anulado column as the id of a proceso: any value above 0 loads that proceso, and 0
    ''' leaves an empty one.
    ''' </summary>
    Public Property ProcesoAnulacion As proceso
        Get
            If _ProcesoAnulacion Is Nothing Then
                _ProcesoAnulacion = New proceso
                If anulado > 0 Then _ProcesoAnulacion.FillByproceso(anulado, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ProcesoAnulacion
        End Get
        Set(value As proceso)
            _ProcesoAnulacion = value
        End Set
    End Property

    '---------------------------------------------------------

    Private _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                ' Looked up in the in-memory list ClsEnumerados.Instancia.lst_Sucursal instead of
                ' a query. If() keeps the empty sucursal when FirstOrDefault finds no match, so
                ' sucursal_id 9 with no such entry in the list still returns a non-Nothing object.
                If _sucursal_id > 0 Then _Sucursal = If(ClsEnumerados.Instancia.lst_Sucursal.FirstOrDefault(Function(s) s.id = sucursal_id), _Sucursal)
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    ' Where is deferred, so Count and First each enumerate lst_Usuario; an id
                    ' absent from the list leaves the empty usuario made above.
                    Dim usr = ClsEnumerados.Instancia.lst_Usuario.Where(Function(u) u.id = usuario_id)
                    If usr.Count > 0 Then
                        _Usuario = usr.First
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Factura As factura
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                ' Tests factura_id <> 0 rather than > 0, so a negative factura_id also triggers a
                ' load. This is the invoice that this one points to; lst_Factura follows the link
                ' the other way.
                If _factura_id <> 0 Then _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    Private _OrdenCompra As ordencompra
    Public Property OrdenCompra As ordencompra
        Get
            If _OrdenCompra Is Nothing Then
                _OrdenCompra = New ordencompra
                ' Looked up by this invoice's own id, so an invoice not yet saved (id 0) gets an
                ' empty ordencompra.
                If id > 0 Then _OrdenCompra.FillByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _OrdenCompra
        End Get
        Set(value As ordencompra)
            _OrdenCompra = value
        End Set
    End Property
    Private _DevengamientoProceso As devengamiento_proceso
    Public Property DevengamientoProceso As devengamiento_proceso
        Get
            If _DevengamientoProceso Is Nothing Then
                _DevengamientoProceso = New devengamiento_proceso
                ' Needs both a saved invoice and a proceso_id above 0, and is then filled by
                ' proceso_id alone, not by the invoice id.
                If id > 0 AndAlso proceso_id > 0 Then _DevengamientoProceso.FillByProceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _DevengamientoProceso
        End Get
        Set(value As devengamiento_proceso)
            _DevengamientoProceso = value
        End Set
    End Property
    Private _Pto_vta As pto_vta
    Public Property Pto_vta As pto_vta
        Get
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta
                If pto_vta_id > 0 Then
                    ' List.Find returns Nothing when no entry of ClsEnumerados.Instancia.lstPtoVta
                    ' has that id; the check keeps the empty pto_vta in that case.
                    Dim objPv As pto_vta = ClsEnumerados.Instancia.lstPtoVta.Find(Function(x) x.id = pto_vta_id)
                    If objPv IsNot Nothing Then _Pto_vta = objPv
                End If
            End If
            Return _Pto_vta
        End Get
        Set(value As pto_vta)
            _Pto_vta = value
        End Set
    End Property
    Private _FiscalLoteLinea As fiscal_lote_linea
    Public Property FiscalLoteLinea As fiscal_lote_linea
        Get
            If _FiscalLoteLinea Is Nothing Then
                _FiscalLoteLinea = New fiscal_lote_linea
                ' Filled by this invoice's id, like OrdenCompra, and stays empty while id is 0.
                If id > 0 Then _FiscalLoteLinea.FillByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _FiscalLoteLinea
        End Get
        Set(value As fiscal_lote_linea)
            _FiscalLoteLinea = value
        End Set
    End Property
    Private _Proveedor As proveedor
    Public Property Proveedor As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                ' Resolved through FillByEntidad with entidad_id, so the supplier comes from the
                ' same party as Entidad and Cliente.
                If entidad_id > 0 Then _Proveedor.FillByEntidad(entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proveedor
        End Get
        Set(value As proveedor)
            _Proveedor = value
        End Set
    End Property

    Private _lst_FacturaLinea As List(Of factura_linea)
    Public Property lst_FacturaLinea As List(Of factura_linea)
        Get
            If _lst_FacturaLinea Is Nothing Then
                ' Starts as an empty list and is replaced by the database result once id is above
                ' 0. Reading it before Insert caches that empty list. After Insert gives id 57,
                ' the property still returns the empty list until Nothing is assigned. The totals
                ' below sum whatever this cached list holds, including lines added to it in
                ' memory.
                _lst_FacturaLinea = New List(Of factura_linea)
                If id > 0 Then _lst_FacturaLinea = factura_linea.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_FacturaLinea
        End Get
        Set(value As List(Of factura_linea))
            _lst_FacturaLinea = value
        End Set
    End Property
    Private _lst_FacturaImpuesto As List(Of factura_impuesto)
    Public Property lst_FacturaImpuesto As List(Of factura_impuesto)
        Get
            If _lst_FacturaImpuesto Is Nothing Then
                _lst_FacturaImpuesto = New List(Of factura_impuesto)
                ' Filled by invoice id; the taxes are a list apart from the lines, and the totals
                ' in this file sum only the lines.
                If id > 0 Then _lst_FacturaImpuesto = factura_impuesto.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_FacturaImpuesto
        End Get
        Set(value As List(Of factura_impuesto))
            _lst_FacturaImpuesto = value
        End Set
    End Property
    Private _lst_PagoRetencion As List(Of pago_retencion)
    Public Property lst_PagoRetencion As List(Of pago_retencion)
        Get
            If _lst_PagoRetencion Is Nothing Then
                _lst_PagoRetencion = New List(Of pago_retencion)
                If id > 0 Then _lst_PagoRetencion = pago_retencion.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PagoRetencion
        End Get
        Set(value As List(Of pago_retencion))
            _lst_PagoRetencion = value
        End Set
    End Property
    Private _lst_OrdenPagoLinea As List(Of orden_pago_linea)
    Public Property lst_OrdenPagoLinea As List(Of orden_pago_linea)
        Get
            If _lst_OrdenPagoLinea Is Nothing Then
                _lst_OrdenPagoLinea = New List(Of orden_pago_linea)
                If id > 0 Then _lst_OrdenPagoLinea = orden_pago_linea.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_OrdenPagoLinea
        End Get
        Set(value As List(Of orden_pago_linea))
            _lst_OrdenPagoLinea = value
        End Set
    End Property
    Private _lst_Pago As List(Of pago)
    Public Property lst_Pago As List(Of pago)
        Get
            If _lst_Pago Is Nothing Then
                _lst_Pago = New List(Of pago)
                ' The list vSaldoFCCtaCte filters; filled by invoice id like the other child
                ' lists.
                If id > 0 Then _lst_Pago = pago.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Pago
        End Get
        Set(value As List(Of pago))
            _lst_Pago = value
        End Set
    End Property
    Private _lst_movimiento As List(Of movimiento)
    Public Property lst_movimiento As List(Of movimiento)
        Get
            If _lst_movimiento Is Nothing Then
                _lst_movimiento = New List(Of movimiento)
                If id > 0 Then _lst_movimiento = movimiento.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_movimiento
        End Get
        Set(value As List(Of movimiento))
            _lst_movimiento = value
        End Set
    End Property
    Private _lst_Movimiento_cantidad As List(Of movimiento_cantidad)
    Public Property lst_Movimiento_cantidad As List(Of movimiento_cantidad)
        Get
            If _lst_Movimiento_cantidad Is Nothing Then
                _lst_Movimiento_cantidad = New List(Of movimiento_cantidad)
                If id > 0 Then _lst_Movimiento_cantidad = movimiento_cantidad.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Movimiento_cantidad
        End Get
        Set(value As List(Of movimiento_cantidad))
            _lst_Movimiento_cantidad = value
        End Set
    End Property

    Private _lst_MesaEntradaSeguimiento As List(Of mesa_entrada_seguimiento)
    Public Property lst_MesaEntradaSeguimiento As List(Of mesa_entrada_seguimiento)
        Get
            If _lst_MesaEntradaSeguimiento Is Nothing Then
                ' Unlike the other lists there is no id check and no empty-list default:
                ' FillListByFactura runs with whatever id holds, including 0, and its result is
                ' cached as returned.
                _lst_MesaEntradaSeguimiento = mesa_entrada_seguimiento.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_MesaEntradaSeguimiento
        End Get
        Set(value As List(Of mesa_entrada_seguimiento))
            _lst_MesaEntradaSeguimiento = value
        End Set
    End Property
    Private _lst_FacturaExtra As List(Of factura_extra)
    Public Property lst_FacturaExtra As List(Of factura_extra)
        Get
            If _lst_FacturaExtra Is Nothing Then
                _lst_FacturaExtra = New List(Of factura_extra)
                ' Tests the field _id directly; it holds the same value as the id property.
                If _id > 0 Then _lst_FacturaExtra = factura_extra.FillListByFactura(_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_FacturaExtra
        End Get
        Set(value As List(Of factura_extra))
            _lst_FacturaExtra = value
        End Set
    End Property
    Private _lst_PagoDetalle As List(Of pago_detalle)
    Public Property lst_PagoDetalle As List(Of pago_detalle)
        Get
            If _lst_PagoDetalle Is Nothing Then
                _lst_PagoDetalle = New List(Of pago_detalle)
                If id > 0 Then _lst_PagoDetalle = pago_detalle.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PagoDetalle
        End Get
        Set(value As List(Of pago_detalle))
            _lst_PagoDetalle = value
        End Set
    End Property
    Private _lst_Prefactura As List(Of prefactura)
    Public Property lst_Prefactura As List(Of prefactura)
        Get
            If _lst_Prefactura Is Nothing Then
                _lst_Prefactura = New List(Of prefactura)
                If id > 0 Then _lst_Prefactura = prefactura.FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Prefactura
        End Get
        Set(value As List(Of prefactura))
            _lst_Prefactura = value
        End Set
    End Property
    Private _lst_Factura As List(Of factura)
    Public Property lst_Factura As List(Of factura)
        Get
            If _lst_Factura Is Nothing Then
                _lst_Factura = New List(Of factura)
                ' Calls this class's own FillListByFactura, returning the invoices whose
                ' factura_id column holds this invoice's id; Factura above follows the link from
                ' the other side.
                If id > 0 Then _lst_Factura = FillListByFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Factura
        End Get
        Set(value As List(Of factura))
            _lst_Factura = value
        End Set
    End Property
    Private _lst_RendicionProceso As List(Of rendicion_proceso)
    Public Property lst_RendicionProceso As List(Of rendicion_proceso)
        Get
            If _lst_RendicionProceso Is Nothing Then
                _lst_RendicionProceso = New List(Of rendicion_proceso)
                If _id > 0 Then
                    ' rendicion_proceso.FillListByFactura is called with the id only, without the
                    ' session connection that the other lists pass.
                    _lst_RendicionProceso = rendicion_proceso.FillListByFactura(_id)
                End If
            End If
            Return _lst_RendicionProceso
        End Get
        Set(value As List(Of rendicion_proceso))
            _lst_RendicionProceso = value
        End Set
    End Property
    Private _lst_FacturaCaracteristica As List(Of factura_caracteristica)
    Public Property lst_FacturaCaracteristica As List(Of factura_caracteristica)
        Get
            If _lst_FacturaCaracteristica Is Nothing Then
                _lst_FacturaCaracteristica = New List(Of factura_caracteristica)
                ' Filled through factura_caracteristica.fillListFactura, a loader name different
                ' from the FillListByFactura used by the other lists.
                If id > 0 Then _lst_FacturaCaracteristica = factura_caracteristica.fillListFactura(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_FacturaCaracteristica
        End Get
        Set(value As List(Of factura_caracteristica))
            _lst_FacturaCaracteristica = value
        End Set
    End Property


    ''' <summary>
    ''' Nullable flags let a caller leave either filter unset; both are passed with the table name
    ''' and a fixed True to dbTABLAS.misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(
     Optional ByVal esPrimary As Boolean? = Nothing,
     Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get

            ' The first letter of tabla, "f", used as the alias after the table name in every
            ' SELECT here. FillListByFacConLineasPromocion writes f.id and f.fecha by hand, so it
            ' depends on this alias staying "f".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property tabla As String
        Get
            ' The one table name from which every dbTABLAS call, the column list and the alias are
            ' derived.
            Return "factura"
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Column list placed between SELECT and FROM in each list query, so every query
            ' returns the same set of columns to CargarFila.
            Return dbTABLAS.CAMPOS(tabla)

        End Get
    End Property

    Private _np_id_auxiliar As Integer = 0
    Private _v_real As Boolean = True
    Private _v_cantidadMarcada As Integer = 0
    Private _v_Cuotas As String = Nothing
    Private _v_UltCobro As String = Nothing
    Private _v_UltLiquidacion As String = Nothing
    Private _v_UltimoCobro As Date = New Date(1900, 1, 1)

    Private _v_Seleccionada As Boolean = False


#End Region

    Public Sub New()
        ' Lets dbTABLAS set up the new instance for the table first; reg_real is assigned after
        ' that call, so it ends True whatever Nuevo did to it.
        dbTABLAS.Nuevo(Me, tabla)
        reg_real = True
    End Sub
    Public Function Clone() As factura
        ' Assigns the function's return variable directly. The copy is a new factura, which runs
        ' the constructor, and dbTABLAS.Clone then copies this instance's values into it.
        Clone = New factura
        dbTABLAS.Clone(Me, tabla, Clone)
    End Function
    ''' <summary>
    ''' Returns every invoice in the table, with no filter. The command text ends in vbCrLf, so the
    ''' WHERE or JOIN that the other queries append starts on its own line. MySqlDataAdapter.Fill
    ''' opens a closed connection and closes it again afterwards, and leaves an already open one
    ''' open.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function
    ''' <summary>
    ''' The id is bound as the ?comunicacion_linea_id parameter instead of being joined into the SQL
    ''' text. When no row matches, the result is an empty list, not Nothing;
    ''' FillByComunicacion_linea takes its first element.
    ''' </summary>
    Public Shared Function FillListByComunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                .CommandText &= "WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function
    ''' <summary>
    ''' All invoices of one party by entidad_id, of any tipo_factura, since no type filter is
    ''' applied.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function
    ''' <summary>
    ''' All invoices tied to one proceso_id; passing 0 matches the rows whose proceso_id column is
    ''' 0.
    ''' </summary>
    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function
    ''' <summary>
    ''' Filters on sucursal_id only; there is no date range and no ORDER BY, so the list follows the
    ''' order the database returns.
    ''' </summary>
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function
    ''' <summary>
    ''' Invoices whose factura_id column points to the given invoice; lst_Factura calls this with
    ''' the invoice's own id.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function


    ''' <summary>
    ''' desde and hasta go through FechaHoraDesdeInicio and FechaHoraHastaFin before binding, and
    ''' BETWEEN includes both ends of the range.
    ''' </summary>
    Public Shared Function FillListByFacConLineasPromocion(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date) As List(Of factura)

        Using _Cmd As New MySqlCommand
            Dim _lista As New List(Of factura)
            With _Cmd
                .CommandText = "SELECT " & factura.CAMPOS & " FROM " & tabla & " " & factura.prefijo & vbCrLf
                ' The join returns one row per matching factura_linea, so an invoice with three
                ' promotion lines appears three times in the list. Invoices with none are left out.
                .CommandText &= "JOIN factura_linea fl ON fl.factura_id = f.id"
                ' Starts with a space because the JOIN text before it ends without one; the f
                ' alias it uses comes from prefijo.
                .CommandText &= " WHERE ( f.fecha BETWEEN ?desde AND ?hasta ) AND fl.promocion_linea_id > 0"
                .Parameters.AddWithValue("?desde", FechaHoraDesdeInicio(desde))
                .Parameters.AddWithValue("?hasta", FechaHoraHastaFin(hasta))
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                factura.CargarLista(dt, _lista)

            End With
            Return _lista
        End Using
    End Function

#Region "Columnas"
    ''' <summary>
    ''' 0 for an invoice not yet saved. The lazy child lists (except lst_MesaEntradaSeguimiento),
    ''' OrdenCompra, FiscalLoteLinea and DevengamientoProceso load only once it is above 0. Insert
    ''' and InsertUpdate write it.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _fecha As DateTime
    Public Property fecha() As DateTime
        Get
            Return Me._fecha
        End Get
        Set(ByVal Value As DateTime)
            Me._fecha = Value
        End Set
    End Property

    ''' <summary>
    ''' The letter that starts vNroComprobante and v_PrefijoTipoNro.
    ''' </summary>
    Private _tipo As String
    Public Property tipo() As String
        Get
            Return Me._tipo
        End Get
        Set(ByVal Value As String)
            Me._tipo = Value
        End Set
    End Property

    ''' <summary>
    ''' Compared with TIPO_VENTA, TIPO_COMPRA, TIPO_BAJA_STOCK and TIPO_REINGRESO_STOCK in the Tipos
    ''' region; EnumTipoFacturaOperacion lists the values the column admits.
    ''' </summary>
    Private _tipo_factura As String
    Public Property tipo_factura() As String
        Get
            Return Me._tipo_factura
        End Get
        Set(ByVal Value As String)
            Me._tipo_factura = Value
        End Set
    End Property

    Private _nro_factura As String
    Public Property nro_factura() As String
        Get
            Return Me._nro_factura
        End Get
        Set(ByVal Value As String)
            Me._nro_factura = Value
        End Set
    End Property

    ''' <summary>
    ''' Key for Entidad, Cliente and Proveedor at once, and the filter used by FillListByEntidad.
    ''' </summary>
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return Me._entidad_id
        End Get
        Set(ByVal Value As Integer)
            Me._entidad_id = Value
        End Set
    End Property

    Private _cliente_sucursal_id As Integer
    Public Property cliente_sucursal_id() As Integer
        Get
            Return Me._cliente_sucursal_id
        End Get
        Set(ByVal Value As Integer)
            Me._cliente_sucursal_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only by ProveedorOrdenBeneficio; independent of entidad_id.
    ''' </summary>
    Private _proveedor_id As Integer
    Public Property proveedor_id() As Integer
        Get
            Return Me._proveedor_id
        End Get
        Set(ByVal Value As Integer)
            Me._proveedor_id = Value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return Me._sucursal_id
        End Get
        Set(ByVal Value As Integer)
            Me._sucursal_id = Value
        End Set
    End Property

    Private _pto_vta_id As Integer
    Public Property pto_vta_id() As Integer
        Get
            Return Me._pto_vta_id
        End Get
        Set(ByVal Value As Integer)
            Me._pto_vta_id = Value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return Me._usuario_id
        End Get
        Set(ByVal Value As Integer)
            Me._usuario_id = Value
        End Set
    End Property

    Private _comunicacion_linea_id As Integer
    Public Property comunicacion_linea_id() As Integer
        Get
            Return Me._comunicacion_linea_id
        End Get
        Set(ByVal Value As Integer)
            Me._comunicacion_linea_id = Value
        End Set
    End Property

    Private _proceso_id As Integer
    Public Property proceso_id() As Integer
        Get
            Return Me._proceso_id
        End Get
        Set(ByVal Value As Integer)
            Me._proceso_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Links to another invoice: Factura loads the invoice it names, and FillListByFactura finds
    ''' the invoices that name a given one.
    ''' </summary>
    Private _factura_id As Integer
    Public Property factura_id() As Integer
        Get
            Return Me._factura_id
        End Get
        Set(ByVal Value As Integer)
            Me._factura_id = Value
        End Set
    End Property

    ''' <summary>
    ''' An Integer, not a flag: a value above 0 is used as the proceso id that ProcesoAnulacion
    ''' loads.
    ''' </summary>
    Private _anulado As Integer
    Public Property anulado() As Integer
        Get
            Return Me._anulado
        End Get
        Set(ByVal Value As Integer)
            Me._anulado = Value
        End Set
    End Property

    Private _marcado As Boolean
    Public Property marcado() As Boolean
        Get
            Return Me._marcado
        End Get
        Set(ByVal Value As Boolean)
            Me._marcado = Value
        End Set
    End Property

    Private _conciliado As Boolean
    Public Property conciliado() As Boolean
        Get
            Return Me._conciliado
        End Get
        Set(ByVal Value As Boolean)
            Me._conciliado = Value
        End Set
    End Property

    Private _pagado As Boolean
    Public Property pagado() As Boolean
        Get
            Return Me._pagado
        End Get
        Set(ByVal Value As Boolean)
            Me._pagado = Value
        End Set
    End Property

    Private _entrega_local As Boolean
    Public Property entrega_local() As Boolean
        Get
            Return Me._entrega_local
        End Get
        Set(ByVal Value As Boolean)
            Me._entrega_local = Value
        End Set
    End Property

    Private _nro_cuotas As Integer
    Public Property nro_cuotas() As Integer
        Get
            Return Me._nro_cuotas
        End Get
        Set(ByVal Value As Integer)
            Me._nro_cuotas = Value
        End Set
    End Property

    Private _vencimiento As DateTime
    Public Property vencimiento() As DateTime
        Get
            Return Me._vencimiento
        End Get
        Set(ByVal Value As DateTime)
            Me._vencimiento = Value
        End Set
    End Property

    Private _observacion As String
    Public Property observacion() As String
        Get
            Return Me._observacion
        End Get
        Set(ByVal Value As String)
            Me._observacion = Value
        End Set
    End Property

    Private _adicionales As String
    Public Property adicionales() As String
        Get
            Return Me._adicionales
        End Get
        Set(ByVal Value As String)
            Me._adicionales = Value
        End Set
    End Property

    Private _ticket_proforma As String
    Public Property ticket_proforma() As String
        Get
            Return Me._ticket_proforma
        End Get
        Set(ByVal Value As String)
            Me._ticket_proforma = Value
        End Set
    End Property

    ''' <summary>
    ''' Source text for JsonFactura.
    ''' </summary>
    Private _json As String
    Public Property json() As String
        Get
            Return Me._json
        End Get
        Set(ByVal Value As String)
            Me._json = Value
        End Set
    End Property

    ''' <summary>
    ''' Set True by the constructor after dbTABLAS.Nuevo.
    ''' </summary>
    Private _reg_real As Boolean
    Public Property reg_real() As Boolean
        Get
            Return Me._reg_real
        End Get
        Set(ByVal Value As Boolean)
            Me._reg_real = Value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property

#End Region

#Region "Ententes"
    ''' <summary>
    ''' Appends to the given list without clearing it, so calling it twice with one list adds the
    ''' rows twice; an empty table leaves the list as it was. Each row gets its own new factura,
    ''' whose constructor runs before CargarFila copies the row in.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New factura
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Queries through FillListByIds with a one-element id list and copies the first result into
    ''' this instance. When no row matches, nothing is copied and the object keeps its previous
    ''' values, including id.
    ''' </summary>
    Public Sub FillByfactura(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListByIds(New List(Of Integer) From {Id}, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    ''' <summary>
    ''' If several invoices share the comunicacion_linea_id, only the first row returned is copied.
    ''' The query has no ORDER BY, so which one it is is not fixed by this code.
    ''' </summary>
    Public Sub FillByComunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListByComunicacion_linea(comunicacion_linea_id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    ''' <summary>
    ''' Stores the id that dbTABLAS returns on the instance, so the lazy loaders keyed on id start
    ''' working, but only for properties not already read and cached while id was 0.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    ''' <summary>
    ''' Hands the optional transaction through to dbTABLAS together with the connection and the
    ''' table name.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Keeps the current id unless dbTABLAS returns a value above 0. A result of 0 leaves id as it
    ''' was and returns that old id, while a result of 84 replaces it with 84.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim idInsUpd As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If idInsUpd > 0 Then Me.id = idInsUpd
        Return Me.id
    End Function
    ''' <summary>
    ''' Does not reset id or the cached related objects, so afterwards the instance still carries
    ''' its old id and lists.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    ''' <summary>
    ''' Forwards both the name and the value to compare to _adicional.
    ''' </summary>
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
#End Region

#Region "Totales"
    ''' <summary>
    ''' Sum of the lines' subtotals in pesos at today's rate: price times quantity, less discount,
    ''' plus interest and the extra prices of each line.
    ''' </summary>
    Public ReadOnly Property v_TotalFactura() As Decimal
        Get
            ' Reading it loads lst_FacturaLinea when not yet cached. For an unsaved invoice with
            ' no lines added it is 0; two lines with v_Subtotal 100 and 250.5 give 350.5.
            Return lst_FacturaLinea.Sum(Function(fl) fl.v_Subtotal)
        End Get
    End Property
    ''' <summary>
    ''' The VAT of the lines as v_TotalFactura counts them: each line's VAT less the VAT in its
    ''' discount plus the VAT in its interest (vMontoTotalIvaPeso). 0 for an invoice not conciliado.
    ''' </summary>
    Public ReadOnly Property v_TotalIva() As Decimal
        Get
            ' Loads the lines through lst_FacturaLinea like v_TotalFactura, so both totals always
            ' sum the same cached lines.
            Return lst_FacturaLinea.Sum(Function(fl) fl.vMontoTotalIvaPeso)
        End Get
    End Property
    ''' <summary>The luxury tax of the lines less the luxury tax in their discounts.</summary>
    Public ReadOnly Property v_TotalSuntuario() As Decimal
        Get
            ' Each line contributes its difference, so a line with 21 of luxury tax and 1 of it in
            ' the discount adds 20.
            Return lst_FacturaLinea.Sum(Function(fl) fl.v_montoSuntuarioPeso - fl.v_suntuario_bonificacion)
        End Get
    End Property
    ''' <summary>
    ''' The total in the currency the invoice was entered in (vMonedaCargaAdic), at the rate it was
    ''' entered with (vCotizacionAdic); in pesos when no rate was kept.
    ''' </summary>
    Public ReadOnly Property v_TotalEnCambios() As Decimal
        Get
            ' Depends on v_TotalFactura, so it also triggers the lazy load of the lines.
            Return moneda.CotizarDePeso(v_TotalFactura, vCotizacionAdic)
        End Get
    End Property
    ''' <summary>
    ''' The part of the invoice left on the customer's current account: its payments by a form of
    ''' type CTA CTE, in pesos. A web payment not confirmed yet stands there.
    ''' </summary>
    Public ReadOnly Property vSaldoFCCtaCte() As Decimal
        Get
            ' The form type must equal "CTA CTE" exactly. For example, payments of 300 in cash and
            ' 700 on CTA CTE give 700. Each payment's Forma_pago is read, and an invoice with no
            ' payments gives 0.
            Return lst_Pago.FindAll(Function(p) p.Forma_pago.tipo = "CTA CTE").Sum(Function(p) p.vImportePeso)
        End Get
    End Property
#End Region


#Region "Tipos"
    Public ReadOnly Property vEsVenta() As Boolean
        Get
            ' Plain string equality with the constant; the three Es properties below work the same
            ' way.
            Return tipo_factura = TIPO_VENTA
        End Get
    End Property
    Public ReadOnly Property vEsCompra() As Boolean
        Get
            Return tipo_factura = TIPO_COMPRA
        End Get
    End Property
    Public ReadOnly Property vEsBajaStock() As Boolean
        Get
            Return tipo_factura = TIPO_BAJA_STOCK
        End Get
    End Property
    Public ReadOnly Property vEsReingresoStock() As Boolean
        Get
            Return tipo_factura = TIPO_REINGRESO_STOCK
        End Get
    End Property
#End Region

#Region "Comprobante"
    ''' <summary>The letter and the number: "B 0001-00000012".</summary>
    Public ReadOnly Property vNroComprobante() As String
        Get
            ' Trim removes the joining space when one side is empty: tipo "" and nro_factura
            ' "0001-00000012" give "0001-00000012" with no leading space. VB's & treats a Nothing
            ' string as empty.
            Return Trim(tipo & " " & nro_factura)
        End Get
    End Property
    ''' <summary>The number as the journal (libro_diario) records the invoice: nro_factura.</summary>
    Public ReadOnly Property vNroComprobanteContable() As String
        Get
            Return nro_factura
        End Get
    End Property
    ''' <summary>The kind of document, the letter and the number: "Fc B 0001-00000012", "Nc A ...".</summary>
    Public ReadOnly Property v_PrefijoTipoNro() As String
        Get
            ' Built on vNroComprobante, with Trim dropping the space when the abbreviation is
            ' empty.
            Return Trim(vAbreviacionTipoFac & " " & vNroComprobante)
        End Get
    End Property
    ''' <summary>The kinds of operation (tipo_factura) that the column admits, in its order.</summary>
    Public Shared Function EnumTipoFacturaOperacion() As List(Of String)
        Return ClsEnumerados.Instancia.BuscarEnumeradoEnBD(tabla, "tipo_factura")
    End Function

    Private _JsonFactura As npJsonFactura
    ''' <summary>The data kept as JSON in the column json.</summary>
    Public ReadOnly Property JsonFactura() As npJsonFactura
        Get
            ' Created once from json and reused; assigning json later does not rebuild the cached
            ' object on this instance.
            If _JsonFactura Is Nothing Then _JsonFactura = New npJsonFactura(json)
            Return _JsonFactura
        End Get
    End Property
#End Region

#Region "Adicionales de carga y de pago web"
    ''' <summary>
    ''' Names of keys in the adicional store; setAdicional must use the same names for the
    ''' properties below to read the values back.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicCotizacion As String = "cotizacion"
    Public Shared ReadOnly Property vNombreAdicMonedaCarga As String = "moneda_carga_id"
    Public Shared ReadOnly Property vNombreAdicIdPagoWeb As String = "id_pago_web"
    Public Shared ReadOnly Property vNombreAdicMedioPagoWeb As String = "medio_pago_web"

    ''' <summary>The rate the invoice was entered with; 0 when none was kept.</summary>
    Public ReadOnly Property vCotizacionAdic() As Decimal
        Get
            Dim v = getAdicional(vNombreAdicCotizacion)
            ' A missing or non-numeric value gives 0. A stored "1250.5" is parsed with the
            ' invariant culture as 1250.5, so the point is the decimal separator. v_TotalEnCambios
            ' passes the result to moneda.CotizarDePeso.
            If IsNumeric(v) Then Return Decimal.Parse(v, Globalization.CultureInfo.InvariantCulture)
            Return 0
        End Get
    End Property
    ''' <summary>The currency the invoice was entered in; an empty one when none was kept.</summary>
    Public ReadOnly Property vMonedaCargaAdic() As moneda
        Get
            Dim v = getAdicional(vNombreAdicMonedaCarga)
            Dim m As moneda = Nothing
            ' The stored text is converted with CInt and matched against the ids in lst_Moneda.
            ' "3" finds the moneda with id 3, and a non-numeric or unknown value ends in a new,
            ' empty moneda.
            If IsNumeric(v) Then m = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = CInt(v))
            Return If(m, New moneda)
        End Get
    End Property
    ''' <summary>The id of the payment made on the web shop.</summary>
    Public ReadOnly Property vIdPagoWebAdic() As String
        Get
            ' Returned as stored in the adicional store, with no parsing or check.
            Return getAdicional(vNombreAdicIdPagoWeb)
        End Get
    End Property
    ''' <summary>How the customer paid on the web shop.</summary>
    Public ReadOnly Property vMedioPagoWeb() As String
        Get
            Return getAdicional(vNombreAdicMedioPagoWeb)
        End Get
    End Property
#End Region

End Class
