' Maps one invoice line row to an object and adds behaviour on top of the schema-driven data
' layer. Every Fill query selects the columns from CAMPOS under the alias "fl" into a DataTable,
' and CargarLista or CargarFila then copy each row into objects through dbTABLAS. Insert, Update
' and Delete also pass the instance and the table name to dbTABLAS, and Insert or InsertUpdate
' write the generated id back. The child-list properties only query once id is positive, so a line
' has to be saved or filled before they return related rows. Extra values live in the _adicional
' store as strings, and typed properties parse them on every read.
Imports modFunciones
Imports MySql.Data.MySqlClient

Partial Public Class factura_linea

    ''' <summary>
    ''' Loads on first read and caches the result. The query runs only when id &gt; 0, so an unsaved
    ''' line gets an empty list, and that list stays cached even after id changes. Assign Nothing
    ''' through the setter to force a reload on the next read. Reads use the session connection, not
    ''' a connection passed by the caller.
    ''' </summary>
    Public Property lst_Remito_Linea() As List(Of remito_linea)
        Get
            If _lst_Remito_Linea Is Nothing Then
                _lst_Remito_Linea = New List(Of remito_linea)
                '--Cargamos
                If id > 0 Then
                    _lst_Remito_Linea = remito_linea.FillListByFacturaLinea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Remito_Linea
        End Get
        Set(ByVal value As List(Of remito_linea))
            _lst_Remito_Linea = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same lazy, cached pattern as lst_Remito_Linea. The list stays empty for lines
    ''' without an id, and assigning Nothing makes the next read query again.
    ''' </summary>
    Public Property lst_Factura_Linea_Orden() As List(Of factura_linea_orden)
        Get
            If _lst_Factura_Linea_Orden Is Nothing Then
                _lst_Factura_Linea_Orden = New List(Of factura_linea_orden)
                '--Cargamos
                If id > 0 Then
                    _lst_Factura_Linea_Orden = factura_linea_orden.FillListByFactura_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Factura_Linea_Orden
        End Get
        Set(ByVal value As List(Of factura_linea_orden))
            _lst_Factura_Linea_Orden = value
        End Set
    End Property
    ''' <summary>
    ''' Adds a second guard to the lazy pattern: the table must appear in the enumerated table list.
    ''' On a database without that table the property returns an empty list instead of running a
    ''' query that would fail.
    ''' </summary>
    Public Property lst_factura_Linea_Remito_Linea() As List(Of factura_linea_remito_linea)
        Get
            If _lst_Factura_Linea_Remito_Linea Is Nothing Then
                _lst_Factura_Linea_Remito_Linea = New List(Of factura_linea_remito_linea)
                '--Cargamos
                If id > 0 And ClsEnumerados.Instancia.lstTables.Find(Function(x) x.name = "factura_linea_remito_linea") IsNot Nothing Then
                    _lst_Factura_Linea_Remito_Linea = factura_linea_remito_linea.FillListByFactura_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Factura_Linea_Remito_Linea
        End Get
        Set(ByVal value As List(Of factura_linea_remito_linea))
            _lst_Factura_Linea_Remito_Linea = value
        End Set
    End Property
    Public Property lst_ordencompra_linea_comprobante_linea() As List(Of ordencompra_linea_comprobante_linea)
        Get
            If _lst_ordencompra_linea_comprobante_linea Is Nothing Then
                _lst_ordencompra_linea_comprobante_linea = New List(Of ordencompra_linea_comprobante_linea)
                '--Cargamos
                If id > 0 And ClsEnumerados.Instancia.lstTables.Find(Function(x) x.name = "ordencompra_linea_comprobante_linea") IsNot Nothing Then
                    _lst_ordencompra_linea_comprobante_linea = ordencompra_linea_comprobante_linea.FillListByFactura_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ordencompra_linea_comprobante_linea
        End Get
        Set(ByVal value As List(Of ordencompra_linea_comprobante_linea))
            _lst_ordencompra_linea_comprobante_linea = value
        End Set
    End Property


#Region "CAMPOS"


    ''' <summary>
    ''' The table name is the key for every dbTABLAS call, and it is also the FROM target in every
    ''' query in this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "factura_linea"
        End Get
    End Property

    ''' <summary>
    ''' This alias follows the table name in each FROM clause, and CAMPOS rewrites its column
    ''' prefixes to match it.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return "fl"
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    ''' <summary>
    ''' Takes the column list generated for the table and replaces that table's default prefix with
    ''' "fl.". For example, a column written as the default prefix followed by ".id" becomes
    ''' "fl.id", which matches the FROM alias. Without the replacement, the select list would name
    ''' an alias that the query never declares.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".") 'Esto último para poner un prefijo custom
        End Get
    End Property


#End Region


    ''' <summary>
    ''' dbTABLAS.Nuevo sets up the column-backed members of each new instance from the table
    ''' definition.
    ''' </summary>
    Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' dbTABLAS.Clone copies the table's column values into the new instance, whose own constructor
    ''' has already run Nuevo. libro_diario_tmp and v_deposito_id are then set by hand. Nothing else
    ''' is assigned here, so any other state of the copy comes from its constructor and from Clone.
    ''' </summary>
    Public Function Clone() As factura_linea
        Dim res As New factura_linea
        dbTABLAS.Clone(Me, tabla, res)

        With res
            .libro_diario_tmp = Me.libro_diario_tmp
            .v_deposito_id = Me.v_deposito_id
        End With

        Return res
    End Function

#Region "Fill"

    ''' <summary>
    ''' Returns every row in the table with no filter. The data adapter opens a closed connection
    ''' for the fill and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using vComm As New MySqlCommand
            With vComm
                Dim vLista As New List(Of factura_linea)

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, vLista)

                Return vLista
            End With
        End Using
    End Function
    ''' <summary>
    ''' This Fill variant and the ones after it share one shape: the base SELECT, a line break, then
    ''' a single parameterised WHERE on one foreign key. An id with no matching rows returns an
    ''' empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using vComm As New MySqlCommand
            With vComm
                Dim vLista As New List(Of factura_linea)

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                ' The value travels as a parameter and is not concatenated into the SQL, so only
                ' the column name is fixed text.
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, vLista)

                Return vLista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Filters by contract using the same select-then-CargarLista sequence as FillListByFactura.
    ''' </summary>
    Public Shared Function FillListByContrato(ByVal contrato_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using vComm As New MySqlCommand
            With vComm
                Dim vLista As New List(Of factura_linea)

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= "WHERE contrato_id = ?contrato_id"
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, vLista)

                Return vLista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Filters by stock product id and returns all lines that reference it.
    ''' </summary>
    Public Shared Function FillListByProducto_stk(ByVal producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using vComm As New MySqlCommand
            With vComm
                Dim vLista As New List(Of factura_linea)

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= "WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, vLista)

                Return vLista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Filters by promotion line id, which links these lines to the promotion-related extra values
    ''' stored below.
    ''' </summary>
    Public Shared Function FillListByPromocion_linea(ByVal promocion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using vComm As New MySqlCommand
            With vComm
                Dim vLista As New List(Of factura_linea)

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= "WHERE promocion_linea_id = ?promocion_linea_id"
                .Parameters.AddWithValue("?promocion_linea_id", promocion_linea_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, vLista)

                Return vLista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Filters by order id with the same build, fill and load steps.
    ''' </summary>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using vComm As New MySqlCommand
            With vComm
                Dim vLista As New List(Of factura_linea)

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= "WHERE orden_id = ?orden_id"
                .Parameters.AddWithValue("?orden_id", orden_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, vLista)

                Return vLista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Es usado para saber los importes que ya se han facturado desde Presupuesto.
    ''' </summary>
    Public Shared Function FillListByPresupuestoLinea(ByVal presupuesto_linea_id As Integer) As List(Of factura_linea)
        Using vComm As New MySqlCommand
            With vComm
                Dim vLista As New List(Of factura_linea)
                .CommandText = "SELECT " & CAMPOS & "  FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= "WHERE presupuesto_linea_id = ?presupuesto_linea_id"
                .Parameters.AddWithValue("?presupuesto_linea_id", presupuesto_linea_id)
                ' Unlike the other Fill variants, this one takes no connection argument and always
                ' uses the session connection.
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, vLista)
                Return vLista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Appends one new factura_linea per row to the list it receives and never clears it. An empty
    ''' table leaves the caller's list unchanged, and calling it twice with the same table adds
    ''' duplicates.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_linea))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim vO As New factura_linea
                ' The new object is both the instance and the target, so dbTABLAS writes the row
                ' into vO itself.
                vO.CargarFila(Dr, vO)
                Lista.Add(vO)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the object passed as O, which does not have to be Me. dbTABLAS matches the row's
    ''' columns to the table definition.
    ''' </summary>
    Public Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads a single row by primary key into this instance. If no row matches, every current value
    ''' stays as it was, so the caller cannot tell "not found" from the previous state without
    ''' checking the data.
    ''' </summary>
    Public Sub FillByfactura_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using vComm As New MySqlCommand()
            With vComm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(vComm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub
#End Region

#Region "Insert-Update-Delete"

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id returned by dbTABLAS replaces Me.id, so the lazy child lists can query on their
        ' next uncached read. The optional transaction groups this insert with other writes.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Keeps the current id when dbTABLAS returns 0 or less. For example, a line with id 15 whose
    ''' call returns 0 still reports 15, while a result of 22 sets and returns 22.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If res > 0 Then
            Me.id = res
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

#Region "Adicional"
    ''' <summary>
    ''' The Adicional methods forward to the _adicional store, which holds named string values. All
    ''' typed properties below go through them.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As Decimal())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function

#End Region

#Region "Adicionales_agregados"
    Public Shared ReadOnly Property vNombreAdicListaPrecioId As String
        Get
            Return "lista_precio_id"
        End Get
    End Property
    Public Shared ReadOnly Property vNombreAdicPorcInteres As String
        Get
            Return "porcentaje_interes"
        End Get
    End Property
    Public Shared ReadOnly Property vNombreAdicImporteFinanciado As String
        Get
            Return "importe_financiado"
        End Get
    End Property

#End Region
    ''' <summary>
    ''' A missing or non-numeric value returns Nothing, which for Decimal is 0, so "not set" and an
    ''' explicit 0 read the same.
    ''' </summary>
    Public Property vAdicListaPrecioId() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicListaPrecioId)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicListaPrecioId, value)
        End Set
    End Property
    ''' <summary>
    ''' Never returns Nothing. An id of 0 or less, or an id missing from the cached price-list
    ''' enumeration, yields a new empty lista_precio. The lookup uses the preloaded list and makes
    ''' no database call.
    ''' </summary>
    Public ReadOnly Property vAdicListaPrecio() As lista_precio
        Get
            Dim listaPrecio_id As Decimal = vAdicListaPrecioId
            If listaPrecio_id > 0 Then
                Dim lp = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(x) x.id = listaPrecio_id)
                If lp IsNot Nothing Then
                    Return lp
                End If
            End If
            Return New lista_precio
        End Get
    End Property
    Public ReadOnly Property vAdicImporteFinanciado() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicImporteFinanciado)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property vAdicPorcInteres() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicPorcInteres)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
    End Property

    <Obsolete("Usar v_CantidadRemanente")>
    Public ReadOnly Property vCantDescargada() As Decimal
        Get
            ' Subtracts the quantity already credited on the related credit/debit from this line's
            ' quantity. For example, cantidad 10 with 3 credited gives 7.
            Return cantidad - CredDeb.v_NCcantidad
        End Get
    End Property
    Public ReadOnly Property vNombreSucursal() As String
        Get
            ' Navigates through Factura to its Sucursal each time it is read.
            Return Factura.Sucursal.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Treats the "libro_diario_origen" extra value as a libro_diario id and returns that entry's
    ''' sucursal_id. An empty value returns 0, and no matching entry returns Nothing, which is also
    ''' 0 for Integer. Text that is not an integer makes CInt throw.
    ''' </summary>
    Public ReadOnly Property vSucursalOrigenId() As Integer
        Get
            Dim sUsoSucOrigenId As String = getAdicional("libro_diario_origen")
            If String.IsNullOrEmpty(sUsoSucOrigenId) Then Return 0

            Dim lstId As New List(Of Integer) From {CInt(sUsoSucOrigenId)}
            Dim lst = libro_diario.FillListByIds(lstId, ClsVariablesSesion.Instancia.getConn)
            If lst IsNot Nothing AndAlso lst.Count > 0 Then
                Return lst.First().sucursal_id
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property vAdicPorcPromocion() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicPorcPromocion)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicPorcPromocion, value)
        End Set
    End Property
    Public Shared ReadOnly Property vNombreAdicPorcPromocion As String
        Get
            Return "porcentaje_promocion"
        End Get
    End Property

    ''' <summary>
    ''' The key is the prefix followed by the promotion line id, so id 12 reads and writes
    ''' "promocion_factura_12". This lets one line hold a separate value for each promotion.
    ''' </summary>
    Public Property vAdicPromocionFactura(promocion_linea_id As Decimal) As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicPromocionFactura & promocion_linea_id)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicPromocionFactura & promocion_linea_id, value)
        End Set
    End Property
    Public Shared ReadOnly Property vNombreAdicPromocionFactura As String
        Get
            Return "promocion_factura_"
        End Get
    End Property
    ''' <summary>
    ''' Esto es para guardar los importes de promociones originales de factura, cuando estas se van modificando -al generar NC promocionales-
    ''' </summary>
    Public Property vAdicPromocionFacturaOriginal(promocion_linea_id As Decimal) As Decimal
        Get
            ' This prefix has no trailing underscore, so id 12 gives the key
            ' "promocion_original_factura12".
            Dim res As String = getAdicional(vNombreAdicPromocionFacturaOriginal & promocion_linea_id)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicPromocionFacturaOriginal & promocion_linea_id, value)
        End Set
    End Property
    Public Shared ReadOnly Property vNombreAdicPromocionFacturaOriginal As String
        Get
            Return "promocion_original_factura"
        End Get
    End Property
    Public Shared ReadOnly Property vNombreAdicPromoQuitadaEnNC As String
        Get
            Return "promo_quitada_nc"
        End Get
    End Property
    Public Shared ReadOnly Property vNombreAdicPromoSeniaNC As String
        Get
            Return "promo_senia_nc"
        End Get
    End Property

    Public Shared ReadOnly Property vNombreAdicImporteOriginal As String
        Get
            Return "importe_original"
        End Get
    End Property
    ''' <summary>
    ''' Like the other Decimal properties, this returns 0 when the value is absent or not numeric.
    ''' </summary>
    Public Property vPromoQuitadaEnNCAdic() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicPromoQuitadaEnNC)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicPromoQuitadaEnNC, value)
        End Set
    End Property
    Public Property vPromoSeniaNCAdic() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicPromoSeniaNC)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicPromoSeniaNC, value)
        End Set
    End Property
    Public Property vAdicImporteOriginal() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicImporteOriginal)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicImporteOriginal, value)
        End Set
    End Property

    ''' <summary>
    ''' This name is set once by an auto-property initializer, unlike the getter-based names above.
    ''' The property that follows parses it like the other Decimal values.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicUtilidad As String = "utilidad"
    Public Property vAdicUtilidad() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicUtilidad)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicUtilidad, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicIVA As String = "adic_iva"
    ''' <summary>
    ''' Reads the line's IVA extra value. A missing entry reads as 0.
    ''' </summary>
    Public Property vAdicIVA() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicIVA)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicIVA, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicPrecioCalculadoNuevo As String = "precio_calc_nuevo"
    ''' <summary>
    ''' Stored as "1" or "0". Any other content, including a missing value, reads as False.
    ''' </summary>
    Public Property vAdicPrecioCalculadoNuevo() As Boolean
        Get
            Return "1" = getAdicional(vNombreAdicPrecioCalculadoNuevo)
        End Get
        Set(value As Boolean)
            setAdicional(vNombreAdicPrecioCalculadoNuevo, IIf(value, "1", "0"))
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicPrecioFijoNuevo As String = "precio_fijo_nuevo"
    Public Property vAdicPrecioFijoNuevo() As Decimal
        Get
            Dim res As String = getAdicional(vNombreAdicPrecioFijoNuevo)
            If IsNumeric(res) Then
                Return CDec(res)
            End If
            Return Nothing
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicPrecioFijoNuevo, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicCodProv As String = "cod_prov"
    Public Property vCodProvAdic() As String
        Get
            Return getAdicional(vNombreAdicCodProv)
        End Get
        Set(value As String)
            setAdicional(vNombreAdicCodProv, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicFacturaAnticipoId As String = "factura_anticipo_id"
    ''' <summary>
    ''' CInt rounds half to even, so a stored "2.5" reads as 2 and "3.5" as 4. Missing or
    ''' non-numeric values read as 0.
    ''' </summary>
    Public Property vFacturaAnticipoIdAdic() As Integer
        Get
            Dim res As String = getAdicional(vNombreAdicFacturaAnticipoId)
            If IsNumeric(res) Then
                Return CInt(res)
            End If
            Return Nothing
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdicFacturaAnticipoId, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicTipoBonificacion As String = "tipo_bonificacion"
    Public Property vTipoBonif() As String
        Get
            Return getAdicional(vNombreAdicTipoBonificacion)
        End Get
        Set(value As String)
            setAdicional(vNombreAdicTipoBonificacion, value)
        End Set
    End Property
    Public Shared ReadOnly Property vNombreAdicValorBonificacion As String = "valor_bonificacion"
    ''' <summary>
    ''' Unlike the other numeric properties, this one checks only for an empty string. Non-numeric
    ''' text therefore makes CDec throw instead of returning 0. The stored value is fetched twice.
    ''' </summary>
    Public Property vValorBonif() As Decimal
        Get
            If getAdicional(vNombreAdicValorBonificacion) = "" Then
                Return Nothing
            Else
                Return CDec(getAdicional(vNombreAdicValorBonificacion))
            End If
        End Get
        Set(value As Decimal)
            setAdicional(vNombreAdicValorBonificacion, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicRemitoLineaId As String = "remito_linea_id"
    ''' <summary>
    ''' Uses the same integer parsing as vFacturaAnticipoIdAdic: absent or non-numeric text gives 0.
    ''' </summary>
    Public Property vRemitoLineaIdAdic() As Integer
        Get
            Dim res As String = getAdicional(vNombreAdicRemitoLineaId)
            If IsNumeric(res) Then
                Return CInt(res)
            End If
            Return Nothing
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdicRemitoLineaId, value)
        End Set
    End Property

End Class
