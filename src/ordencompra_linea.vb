' Maps rows of the ordencompra_linea table to objects that carry a quantity, a unit amount with
' VAT, four discount percentages and several foreign ids, and derives prices and pending
' quantities from them. Related objects are resolved on first read and cached. The order, product
' and entity are filled from the session connection, while the expense type, branch, tax and
' service are looked up in the shared ClsEnumerados lists. The shared FillList functions run a
' SELECT into a DataTable and hand it to CargarLista, which builds one instance per row through
' dbTABLAS.CargarFila; saving and deleting also go through dbTABLAS. The quantity properties all
' read lst_ordencompra_linea_comprobante_linea, so the first of them to run triggers its query.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Public Class ordencompra_linea
    ''' <summary>
    ''' Key of the row: Insert always overwrites it and InsertUpdate overwrites it when dbTABLAS
    ''' returns a positive value; the link list loads from the database only while it is above zero.
    ''' </summary>
    Property id As Int32
    Property descripcion As String
    ''' <summary>
    ''' Ordered quantity; it multiplies the final unit price in v_totallinea and is the starting
    ''' point of the two pending-quantity properties.
    ''' </summary>
    Property cantidad As Decimal
    ''' <summary>
    ''' Unit amount with VAT included, since v_PrecioSinIva divides it by 1 + iva/100; for example
    ''' 121 with iva 21 gives a net of 100.
    ''' </summary>
    Property importe As Decimal
    ''' <summary>
    ''' vPeriodo treats exactly midnight 1900-01-01 as having no date.
    ''' </summary>
    Property vencimiento As DateTime
    ''' <summary>
    ''' VAT as a percentage, removed from importe and then applied again in v_PrecioFinal.
    ''' </summary>
    Property iva As Decimal
    ''' <summary>
    ''' The four bonif values are percentages applied one after another, not added together, in
    ''' v_PrecioFinal.
    ''' </summary>
    Property bonif1 As Decimal
    Property bonif2 As Decimal
    Property bonif3 As Decimal
    Property bonif4 As Decimal
    ''' <summary>
    ''' The foreign ids below are zero or less when there is no related object; the lazy getters
    ''' then return an empty new instance instead of querying.
    ''' </summary>
    Property ordencompra_id As Int32
    Property producto_id As Int32
    Property gasto_tipo_id As Int32
    Property entidad_id As Int32
    Property sucursal_id As Int32
    Property impuesto_id As Int32
    Property servicio_id As Int32
    Property EstadoFila As Char
    Private _Ordencompra As ordencompra
    ''' <summary>
    ''' The first read creates an empty ordencompra and fills it only when ordencompra_id is
    ''' positive; the result is cached, so changing ordencompra_id later has no effect until the
    ''' property is set to Nothing. Setting Nothing makes the next read rebuild it.
    ''' </summary>
    Public Property Ordencompra As ordencompra
        Get
            If _Ordencompra Is Nothing Then
                _Ordencompra = New ordencompra
                If _ordencompra_id > 0 Then
                    ' Uses the session connection rather than one passed by the caller, so reading
                    ' this property can run a query at any time the connection is available.
                    _Ordencompra.FillByordencompra(_ordencompra_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Ordencompra
        End Get
        Set(ByVal value As ordencompra)
            _Ordencompra = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                ' With producto_id zero the empty producto is kept, so vCodBarra and
                ' vDescripcionProd read fields of a blank object instead of failing on Nothing.
                If _producto_id > 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property

    Private _GastoTipo As gasto_tipo
    ''' <summary>
    ''' Resolved from the cached list in ClsEnumerados rather than the database. When the id is not
    ''' found the blank gasto_tipo stays, so the getter never returns Nothing and vGastoTipo can
    ''' read it directly.
    ''' </summary>
    Public Property GastoTipo As gasto_tipo
        Get
            If (_GastoTipo Is Nothing) Then
                _GastoTipo = New gasto_tipo
                If (gasto_tipo_id > 0) Then
                    ' Find hands back the instance held in the shared list, not a copy, so changes
                    ' made through this property are seen by every other line that resolves the
                    ' same id.
                    Dim oGasto As gasto_tipo = ClsEnumerados.Instancia.lst_Gasto_tipo.Find(Function(x) x.id = gasto_tipo_id)
                    If (Not IsNothing(oGasto)) Then
                        _GastoTipo = oGasto
                    End If
                End If
            End If
            Return _GastoTipo
        End Get
        Set(ByVal value As gasto_tipo)
            _GastoTipo = value
        End Set
    End Property
    Private _Entidad As entidad
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If entidad_id > 0 Then
                    ' FillByEntidad is an instance method on the blank entidad, so a failed lookup
                    ' still leaves a non-null object for vEntidad.
                    _Entidad.FillByEntidad(entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    ' Same cached-list lookup as GastoTipo; a missing branch id leaves the blank
                    ' sucursal in place.
                    Dim osuc As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                    If Not IsNothing(osuc) Then
                        _Sucursal = osuc
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Private _Impuesto As impuesto
    Public Property Impuesto As impuesto
        Get
            If _Impuesto Is Nothing Then
                _Impuesto = New impuesto
                If impuesto_id > 0 Then
                    ' vDescripcion depends on this lookup whenever impuesto_id is positive; an id
                    ' missing from lst_impuesto yields the blank impuesto's v_nombre.
                    Dim oImp As impuesto = ClsEnumerados.Instancia.lst_impuesto.Find(Function(x) x.id = impuesto_id)
                    If Not IsNothing(oImp) Then
                        _Impuesto = oImp
                    End If
                End If
            End If
            Return _Impuesto
        End Get
        Set(ByVal value As impuesto)
            _Impuesto = value
        End Set
    End Property
    Private _Servicio As servicio
    Public Property Servicio As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New servicio
                If servicio_id > 0 Then
                    ' Same pattern as the other cached lookups; vServicio relies on the getter
                    ' never returning Nothing.
                    Dim oServ As servicio = ClsEnumerados.Instancia.lstServicio.Find(Function(x) x.id = servicio_id)
                    If Not IsNothing(oServ) Then
                        _Servicio = oServ
                    End If
                End If
            End If
            Return _Servicio
        End Get
        Set(ByVal value As servicio)
            _Servicio = value
        End Set
    End Property
    ' detalle
    Private _lst_ordencompra_linea_comprobante_linea As List(Of ordencompra_linea_comprobante_linea)
    ''' <summary>
    ''' Starts as an empty list and queries only when id is positive and lstTables lists a table
    ''' named ordencompra_linea_comprobante_linea, so a new unsaved line, or a schema without that
    ''' table, gives an empty list. Once loaded it is cached; set it to Nothing to force a reload.
    ''' </summary>
    Public Property lst_ordencompra_linea_comprobante_linea As List(Of ordencompra_linea_comprobante_linea)
        Get
            If _lst_ordencompra_linea_comprobante_linea Is Nothing Then
                _lst_ordencompra_linea_comprobante_linea = New List(Of ordencompra_linea_comprobante_linea)
                If id > 0 And
                    ClsEnumerados.Instancia.lstTables.Find(Function(x) x.name = "ordencompra_linea_comprobante_linea") IsNot Nothing Then
                    _lst_ordencompra_linea_comprobante_linea = ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ordencompra_linea_comprobante_linea
        End Get
        Set(ByVal value As List(Of ordencompra_linea_comprobante_linea))
            _lst_ordencompra_linea_comprobante_linea = value
        End Set
    End Property

    Private _lst_remito_linea As List(Of remito_linea)


#Region "STATIC"
    ''' <summary>
    ''' Table name passed to every dbTABLAS call, which supplies the column list, the alias and the
    ''' mapping for this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "ordencompra_linea"
        End Get
    End Property

    ''' <summary>
    ''' Alias written right after the table name in each FROM clause built below.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' FillByordencompra_linea passes True for esPrimary to get the key columns it turns into the
    ''' WHERE clause.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing,
                                                   Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Every instance goes through dbTABLAS.Nuevo, including those built by CargarLista and
        ' Clone, so any defaults it sets apply to loaded and copied rows too.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns every row of the table, with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using _Comm As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With _Comm
                ' For example this yields "SELECT <columns from CAMPOS> FROM ordencompra_linea
                ' <alias>".
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                ' The data adapter opens the connection for Fill if it is closed and closes it
                ' again afterwards; an already open connection is left open.
                Dim _Adapter As New MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The filtered loaders below repeat FillList and add one WHERE condition on a bound ?name
    ''' parameter; vbCrLf only separates the clause from the FROM part.
    ''' </summary>
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using _Comm As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With _Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same as FillListBySucursal, filtered on entidad_id.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using _Comm As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With _Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same pattern, filtered on gasto_tipo_id.
    ''' </summary>
    Public Shared Function FillListByGasto_tipo(ByVal gasto_tipo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using _Comm As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With _Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE gasto_tipo_id = ?gasto_tipo_id"
                .Parameters.AddWithValue("?gasto_tipo_id", gasto_tipo_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same pattern, filtered on ordencompra_id; a query with no match returns an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillListByOrdencompra(ByVal ordencompra_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using _Comm As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With _Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE ordencompra_id = ?ordencompra_id"
                .Parameters.AddWithValue("?ordencompra_id", ordencompra_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same pattern, filtered on producto_id.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using _Comm As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With _Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given instead of replacing it, and an empty table leaves the list
    ''' untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ordencompra_linea))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim newordencompra_linea As New ordencompra_linea
                CargarFila(Dr, newordencompra_linea)
                Lista.Add(newordencompra_linea)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ordencompra_linea)
        ' The column-to-property mapping lives in dbTABLAS; this class only supplies its table
        ' name.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByordencompra_linea(ByVal id As Int32, ByRef _Conexion As MySqlConnection)
        Using _Comm As New MySqlCommand
            With _Comm
                ' The WHERE clause is built from the columns flagged as primary, each as col=?col,
                ' while only ?id is bound below, so the two match when the key column is named id.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " &
                    String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim _Adapter As New MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                ' When no row matches, the object keeps whatever values it already had, so callers
                ' cannot tell a miss from a hit by the return.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Builds a fresh instance through the constructor and lets dbTABLAS copy the table's values
    ''' into it.
    ''' </summary>
    Public Function Clone() As ordencompra_linea
        Dim newClone As New ordencompra_linea
        dbTABLAS.Clone(Me, tabla, newClone)
        Return newClone
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, ByRef Optional _tran As MySqlTransaction = Nothing) As Int32
        ' The value returned by dbTABLAS becomes the new id, so after an insert the object carries
        ' its key and can load its link list.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, ByRef Optional _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, ByRef Optional _tran As MySqlTransaction = Nothing) As Int32
        ' A result of zero or less keeps the current id; for example, an existing line with id 15
        ' for which dbTABLAS returns 0 still returns 15.
        Dim ok As Int32 = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If ok > 0 Then id = ok
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, ByRef Optional _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#Region "BUSINESS"
    Public ReadOnly Property v_totallinea As Decimal
        Get
            ' Multiplies by the already rounded unit price without rounding again; for example 3 ×
            ' 108.90 = 326.70.
            Return cantidad * v_PrecioFinal
        End Get
    End Property

    Public ReadOnly Property v_PrecioSinIva As Decimal
        Get
            ' Strips VAT and rounds to cents, with halves away from zero. For example, importe 10
            ' with iva 21 gives 8.2644… → 8.26, and an iva of -100 makes the divisor zero and
            ' throws.
            Return Math.Round(importe / (1 + iva / 100), 2, MidpointRounding.AwayFromZero)
        End Get
    End Property
    Public ReadOnly Property v_PrecioFinal As Decimal
        Get
            Dim res As Decimal
            Dim bonif1_priv As Decimal = bonif1
            Dim bonif2_priv As Decimal = bonif2
            Dim bonif3_priv As Decimal = bonif3
            Dim bonif4_priv As Decimal = bonif4
            Dim ivaPriv As Decimal = iva
            ' Takes the rounded net price, applies the four discounts in cascade, adds VAT back
            ' and rounds once. For example, net 100 with bonif1 10 and bonif2 10 gives 100 × 0.9 ×
            ' 0.9 = 81, then × 1.21 = 98.01. With no discounts, importe 10 and iva 21 give 8.26 ×
            ' 1.21 = 9.9946 → 9.99, a cent off importe.
            res = Math.Round(v_PrecioSinIva * (1 - bonif1_priv / 100) * (1 - bonif2_priv / 100) * (1 - bonif3_priv / 100) * (1 - bonif4_priv / 100) * (1 + ivaPriv / 100), 2, MidpointRounding.AwayFromZero)
            Return res
        End Get
    End Property


    Public ReadOnly Property vGastoTipo As String
        Get
            ' Safe to read without a null check because GastoTipo always returns an object, blank
            ' when the id is unset or unknown.
            Return GastoTipo.descripcion
        End Get
    End Property
    Public ReadOnly Property vEntidad As String
        Get
            Return Entidad.ApeyNom
        End Get
    End Property
    Public ReadOnly Property vSucursal As String
        Get
            Return Sucursal.nombre
        End Get
    End Property
    Public ReadOnly Property vDescripcion As String
        Get
            ' A positive impuesto_id makes the tax name replace the free-text description.
            If impuesto_id > 0 Then
                Return Impuesto.v_nombre
            Else
                Return descripcion
            End If
        End Get
    End Property
    Public ReadOnly Property vPeriodo As String
        Get
            ' Only this exact value shows as empty; the DateTime default of year 1 is not equal to
            ' it and is shown as a date.
            If vencimiento <> CDate("1900-01-01 00:00:00") Then
                Return vencimiento.ToShortDateString
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vServicio As String
        Get
            Return Servicio.descripcion
        End Get
    End Property
    Public ReadOnly Property vGastoOServicio As String
        Get
            ' When both ids are set, the service wins over the expense type; when neither is, the
            ' result is an empty string.
            If servicio_id > 0 Then
                Return vServicio
            ElseIf gasto_tipo_id > 0 Then
                Return vGastoTipo
            Else
                Return ""
            End If
        End Get
    End Property

    'Calculo la cantidad pendiente de mercaderia a recibir
    Public ReadOnly Property v_CantidadPendienteRemitoLinea As Decimal
        Get
            ' Subtracts from the ordered quantity every linked quantity tied to a delivery line
            ' whose delivery is not cancelled. For example, cantidad 10 with links of 4 and 3,
            ' where the 3 belongs to a cancelled delivery, gives 6. There is no lower bound, so
            ' receiving more than ordered gives a negative value.
            Dim total As Decimal = cantidad
            Dim cantRemitos As Decimal = lst_ordencompra_linea_comprobante_linea.Where(Function(x)
                                                                                           ' AndAlso keeps Remito_linea from being read on
                                                                                           ' links that have no delivery line.
                                                                                           Return x.remito_linea_id <> 0 AndAlso
                                                                                               x.Remito_linea.Remito.anulado = False
                                                                                       End Function).Sum(Function(x)
                                                                                                             Return x.cantidad
                                                                                                         End Function)
            Return total - cantRemitos
        End Get
    End Property
    'Calculo la cantidad pendiente de factura
    Public ReadOnly Property v_CantidadPendienteFacturaLinea As Decimal
        Get
            Dim total As Decimal = cantidad
            ' Only links that have both an invoice line and a delivery line, with neither document
            ' cancelled, count as invoiced. A link with an invoice line but no delivery line does
            ' not reduce the pending amount.
            Dim cantFactura As Decimal = lst_ordencompra_linea_comprobante_linea.Where(Function(x)
                                                                                           Return x.factura_linea_id <> 0 AndAlso
                                                                                               x.Factura_linea.Factura.anulado = 0 AndAlso
                                                                                               x.remito_linea_id <> 0 AndAlso
                                                                                               Not (x.Remito_linea.Remito.anulado)
                                                                                       End Function).Sum(Function(x)
                                                                                                             Return x.cantidad
                                                                                                         End Function)
            Return total - cantFactura
        End Get
    End Property
    'Calculo los remitos asociados
    Public ReadOnly Property vNroRemitos As String
        Get
            Dim g As String = ""
            ' Checked first so that a line with no live delivery returns an empty string rather
            ' than a bare prefix.
            If lst_ordencompra_linea_comprobante_linea.FindAll(Function(x) x.remito_linea_id > 0 AndAlso Not x.Remito_linea.Remito.anulado).Count > 0 Then
                ' Groups by delivery number so that each number appears once even when several
                ' links point to lines of the same delivery.
                For Each c As String In (From oclcl In lst_ordencompra_linea_comprobante_linea.FindAll(Function(x)
                                                                                                           Return x.remito_linea_id > 0 AndAlso
                                                                                                               Not (x.Remito_linea.Remito.anulado)
                                                                                                       End Function).ToList()
                                         Group oclcl By oclcl.Remito_linea.Remito.num_remito Into Group
                                         Select num_remito).ToList
                    g &= c & " / "
                Next
                ' For numbers A1, A1 and B2, g is "A1 / B2 / "; Trim removes the last space and
                ' TrimEnd the slash, giving "Rem.: A1 / B2 " with one trailing space left.
                g = "Rem.: " & g.Trim().TrimEnd("/")
            End If
            Return g
        End Get
    End Property
    'Calculo las facturas asociadas
    Public ReadOnly Property vNroFacturas As String
        Get
            Dim g As String = ""
            ' This test skips links to cancelled invoices, as the listing below does.
            If lst_ordencompra_linea_comprobante_linea.FindAll(Function(x) x.factura_linea_id > 0 AndAlso x.Factura_linea.Factura.anulado = 0).Count > 0 Then
                ' Same grouping and joining as vNroRemitos, keyed on the invoice number; unlike
                ' the pending invoice quantity, a delivery line is not required here.
                For Each c As String In (From oclcl In lst_ordencompra_linea_comprobante_linea.FindAll(Function(x)
                                                                                                           Return x.factura_linea_id > 0 AndAlso x.Factura_linea.Factura.anulado = 0
                                                                                                       End Function).ToList()
                                         Group oclcl By oclcl.Factura_linea.Factura.nro_factura Into Group
                                         Select nro_factura).ToList
                    g &= c & " / "
                Next
                g = "Fact.: " & g.Trim().TrimEnd("/")
            ElseIf Ordencompra.factura_id > 0 Then
                ' Fallback when no line-level invoice link exists: it reads the invoice attached
                ' to the whole order, which loads the order through the session connection on
                ' first use.
                g = "Fact.: " & Ordencompra.Factura.nro_factura
            End If
            Return g
        End Get
    End Property

    ''' <summary>
    ''' Plain stored values; nothing in this class computes them, so they hold whatever a caller
    ''' assigns.
    ''' </summary>
    Public Property vCantidadPendienteParcialFact As Decimal
    Public Property vCantidadPendienteParcialRemito As Decimal

    Public ReadOnly Property tieneRemitosAsociados As Boolean
        Get
            ' Counts any link with a delivery line, including cancelled deliveries, unlike the
            ' pending-quantity properties that skip them.
            If lst_ordencompra_linea_comprobante_linea.Exists(Function(x) x.remito_linea_id > 0) Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property tieneFacturasAsociadas As Boolean
        Get
            ' Counts any link with an invoice line, whether or not that invoice is cancelled.
            If lst_ordencompra_linea_comprobante_linea.Exists(Function(x) x.factura_linea_id > 0) Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property vCantidad As Decimal
        Get
            Return cantidad
        End Get
    End Property

    Public ReadOnly Property vCodBarra As String
        Get
            ' Reads the lazily loaded product, which costs a query the first time when producto_id
            ' is positive.
            Return Producto.cod_bar
        End Get
    End Property

    Public ReadOnly Property vDescripcionProd As String
        Get
            Return Producto.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Caller-set holders with no logic in this class.
    ''' </summary>
    Public Property vCantRecibida As Decimal
    Public Property vCargada As Boolean
    'Calcula la cantidad pendiente de avance de factura de la linea recibida
    Public ReadOnly Property vCantidadPendienteARecibirFact As Decimal
        Get
            ' Starts from the received quantity, the links that have neither document, instead of
            ' the ordered quantity, then subtracts the same invoiced links counted by
            ' v_CantidadPendienteFacturaLinea.
            Dim cantTotal As Decimal = vCantidadRecibida

            Dim total As Decimal = cantTotal
            Dim cantFactura As Decimal = lst_ordencompra_linea_comprobante_linea.Where(Function(x)
                                                                                           Return x.factura_linea_id <> 0 AndAlso
                                                                                               x.Factura_linea.Factura.anulado = 0 AndAlso
                                                                                               x.remito_linea_id <> 0 AndAlso
                                                                                               Not (x.Remito_linea.Remito.anulado)
                                                                                       End Function).Sum(Function(x)
                                                                                                             Return x.cantidad
                                                                                                         End Function)
            Return total - cantFactura
        End Get
    End Property
    'Calcula la cantidad pendiente de avance de remito de la linea recibida
    Public ReadOnly Property vCantidadPendienteARecibirRemito As Decimal
        Get
            ' Same base as the invoice version, but subtracts every link tied to a delivery that
            ' is not cancelled.
            Dim cantTotal As Decimal = vCantidadRecibida

            Dim total As Decimal = cantTotal
            Dim cantRemitos As Decimal = lst_ordencompra_linea_comprobante_linea.Where(Function(x)
                                                                                           Return x.remito_linea_id <> 0 AndAlso
                                                                                               Not (x.Remito_linea.Remito.anulado)
                                                                                       End Function).Sum(Function(x)
                                                                                                             Return x.cantidad
                                                                                                         End Function)
            Return total - cantRemitos
        End Get
    End Property
    'Trae la cantidad de una linea recibida
    Public ReadOnly Property vCantidadRecibida As Decimal
        Get
            ' A link with both ids at zero counts as received. For example, links (0, 0, 5) and
            ' (delivery, 0, 2) give 5; an empty list gives 0.
            Dim res As Decimal = lst_ordencompra_linea_comprobante_linea.Where(Function(x) x.factura_linea_id = 0 AndAlso
                                                                          x.remito_linea_id = 0).Sum(Function(x)
                                                                                                         Return x.cantidad
                                                                                                     End Function)
            Return res
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Loads the lines of several orders in one query; an empty id list skips the database and
    ''' returns an empty list.
    ''' </summary>
    Public Shared Function FillListByOrdenCompraIds(ByVal ordenCompraIDs As List(Of Int32),
                                             ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using _Comm As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            If ordenCompraIDs.Count > 0 Then
                With _Comm
                    Dim idsOrden As String
                    For Each id As Int32 In ordenCompraIDs
                        ' Builds a comma list, for example {3, 7} becomes "3,7," before the last
                        ' character is removed.
                        idsOrden &= id & ","
                    Next
                    idsOrden = idsOrden.Remove(idsOrden.Length - 1)
                    ' Uses the literal alias o instead of prefijo, while CAMPOS still comes from
                    ' dbTABLAS, so the column list must be valid under that alias.
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                        " FROM ordencompra_linea o " & vbCrLf &
                        " WHERE o.ordencompra_id IN (" & idsOrden & ")"
                    .Connection = _Conexion
                    Dim _Adapter As New MySqlDataAdapter(_Comm)
                    Dim Dt As New DataTable
                    _Adapter.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
