' Reads and writes invoice-line rows of the MySQL table "factura_linea" (aliased "fl") and derives
' values from them and their related rows. Each FillList* method builds a SELECT from CAMPOS and
' the alias, fills a DataTable through a MySqlDataAdapter and turns every row into an object via
' CargarLista and CargarFila; Insert, Update, InsertUpdate and Delete pass the object and table
' name to dbTABLAS. Related lists and the credit/debit link load on first read with the session
' connection and stay cached in their fields. Named extra values live as strings in a per-instance
' adicional store, and typed properties parse them, giving 0 or "" when absent.
#Region "Imports"

Imports MySql.Data.MySqlClient
Imports System.Linq

#End Region

Partial Public Class factura_linea

#Region "Propiedades"

    ''' <summary>
    ''' Loaded lazily: on the first read the field becomes an empty list, and it is filled from the
    ''' database only for a saved line (id &gt; 0) when "factura_linea_remito_linea" appears in
    ''' ClsEnumerados.Instancia.lstTables. The list is then cached, so later database changes show
    ''' only after the setter is given Nothing or a new list. The getter never returns Nothing.
    ''' </summary>
    Public Property lst_factura_Linea_Remito_Linea As List(Of factura_linea_remito_linea)
        Get
            If _lst_Factura_Linea_Remito_Linea Is Nothing Then
                _lst_Factura_Linea_Remito_Linea = New List(Of factura_linea_remito_linea)
                If id > 0 And ClsEnumerados.Instancia.lstTables.Find(Function(x) x.name = "factura_linea_remito_linea") IsNot Nothing Then
                    _lst_Factura_Linea_Remito_Linea = factura_linea_remito_linea.FillListByFactura_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Factura_Linea_Remito_Linea
        End Get
        Set(value As List(Of factura_linea_remito_linea))
            _lst_Factura_Linea_Remito_Linea = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy, cached pattern as lst_factura_Linea_Remito_Linea, guarded by the presence of
    ''' "ordencompra_linea_comprobante_linea" in lstTables and by id &gt; 0.
    ''' </summary>
    Public Property lst_ordencompra_linea_comprobante_linea As List(Of ordencompra_linea_comprobante_linea)
        Get
            If _lst_ordencompra_linea_comprobante_linea Is Nothing Then
                _lst_ordencompra_linea_comprobante_linea = New List(Of ordencompra_linea_comprobante_linea)
                If id > 0 And ClsEnumerados.Instancia.lstTables.Find(Function(x) x.name = "ordencompra_linea_comprobante_linea") IsNot Nothing Then
                    _lst_ordencompra_linea_comprobante_linea = ordencompra_linea_comprobante_linea.FillListByFactura_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ordencompra_linea_comprobante_linea
        End Get
        Set(value As List(Of ordencompra_linea_comprobante_linea))
            _lst_ordencompra_linea_comprobante_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Table name given to every dbTABLAS call in this class; the queries here also use it in their
    ''' FROM clauses.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "factura_linea"
        End Get
    End Property

    ''' <summary>
    ''' Alias written after the table name in every FROM clause here; CAMPOS rewrites column
    ''' prefixes to match it.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return "fl"
        End Get
    End Property
    ''' <summary>
    ''' Column metadata for this table, taken from dbTABLAS by table name.
    ''' </summary>
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Column names filtered through dbTABLAS; Nothing for either flag is passed through unchanged,
    ''' along with a fixed True.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing,
                                                   Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The column list registered in dbTABLAS carries that table's own prefix; replacing
    ''' "&lt;prefix&gt;." with "fl." makes it fit the "factura_linea fl" alias. If the registered
    ''' prefix were "x", "x.id,x.cantidad" would become "fl.id,fl.cantidad".
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property

#End Region

#Region "Constructores"
    ''' <summary>
    ''' Every instance, including each one CargarLista builds per row, is first set up by
    ''' dbTABLAS.Nuevo for this table.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, factura_linea.tabla)
    End Sub
    ''' <summary>
    ''' dbTABLAS.Clone fills the new object from this one for the table; libro_diario_tmp and
    ''' v_deposito_id are then assigned separately. Lazily loaded lists and the cached credit/debit
    ''' link are not assigned here, so the copy loads its own on first read.
    ''' </summary>
    Public Function Clone() As factura_linea
        Dim novo As New factura_linea
        dbTABLAS.Clone(Me, factura_linea.tabla, novo)
        novo.libro_diario_tmp = Me.libro_diario_tmp
        novo.v_deposito_id = Me.v_deposito_id
        Return novo
    End Function
#End Region

#Region "Listas"
    ''' <summary>
    ''' All rows, with no filter. The adapter's Fill opens the connection when it is closed and
    ''' closes it again afterwards; with no rows the result is an empty list. The FillListBy*
    ''' methods below repeat this shape with a single-parameter WHERE.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using _Comm As New MySqlCommand
            Dim _Tabla As New List(Of factura_linea)
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    ''' <summary>
    ''' Lines of one invoice. The parameter keeps the value out of the SQL text; an id that matches
    ''' nothing gives an empty list.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using _Comm As New MySqlCommand
            Dim _Tabla As New List(Of factura_linea)
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    ''' <summary>
    ''' Same shape as FillListByFactura, filtered on contrato_id.
    ''' </summary>
    Public Shared Function FillListByContrato(ByVal contrato_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using _Comm As New MySqlCommand
            Dim _Tabla As New List(Of factura_linea)
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               "WHERE contrato_id = ?contrato_id"
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    ''' <summary>
    ''' Same shape, filtered on producto_stk_id.
    ''' </summary>
    Public Shared Function FillListByProducto_stk(ByVal producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using _Comm As New MySqlCommand
            Dim _Tabla As New List(Of factura_linea)
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               "WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    ''' <summary>
    ''' Same shape, filtered on promocion_linea_id.
    ''' </summary>
    Public Shared Function FillListByPromocion_linea(ByVal promocion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using _Comm As New MySqlCommand
            Dim _Tabla As New List(Of factura_linea)
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               "WHERE promocion_linea_id = ?promocion_linea_id"
                .Parameters.AddWithValue("?promocion_linea_id", promocion_linea_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    ''' <summary>
    ''' Same shape, filtered on orden_id; FillListByOrdenIds does the same for several orders in one
    ''' query.
    ''' </summary>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Using _Comm As New MySqlCommand
            Dim _Tabla As New List(Of factura_linea)
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               "WHERE orden_id = ?orden_id"
                .Parameters.AddWithValue("?orden_id", orden_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    ''' <summary>
    ''' Unlike the other filters, takes no connection and always uses the session connection from
    ''' ClsVariablesSesion.
    ''' </summary>
    Public Shared Function FillListByPresupuestoLinea(ByVal presupuesto_linea_id As Integer) As List(Of factura_linea)
        Using _Comm As New MySqlCommand
            Dim _Tabla As New List(Of factura_linea)
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS & " " &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               "WHERE presupuesto_linea_id = ?presupuesto_linea_id"
                .Parameters.AddWithValue("?presupuesto_linea_id", presupuesto_linea_id)
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function


    ''' <summary>
    ''' The lines whose column is one of the ids, in one query (one parameter an id); an empty list
    ''' gives no lines.
    ''' </summary>
    Private Shared Function FillListByColumnaIds(ByVal columna As String, ByVal ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Dim _Tabla As New List(Of factura_linea)
        ' Returning before the query avoids building "IN ()", which MySQL rejects; Nothing is
        ' treated like an empty list.
        If ids Is Nothing OrElse ids.Count = 0 Then Return _Tabla
        Using _Comm As New MySqlCommand
            With _Comm
                ' columna is put into the text as is, so callers pass a literal column name. Ids
                ' {7, 9, 7} give "IN (?id0,?id1,?id2)" with values 7, 9, 7; duplicates only add
                ' parameters, and each matching row still comes back once.
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               "WHERE " & columna & " IN (" & String.Join(",", ids.Select(Function(x, i) "?id" & i)) & ")"
                ' Names must match the placeholders built above from the same index i, one
                ' parameter per position.
                For i = 0 To ids.Count - 1
                    .Parameters.AddWithValue("?id" & i, ids(i))
                Next
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comm)
                Dim _Data As New DataTable
                _Adaptador.Fill(_Data)

                factura_linea.CargarLista(_Data, _Tabla)
            End With
        End Using
        Return _Tabla
    End Function
    ''' <summary>
    ''' Lines by their own ids, in one query.
    ''' </summary>
    Public Shared Function FillListByFacturaLineaIDS(ByVal FacturaLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Return FillListByColumnaIds("id", FacturaLineaIds, _Conexion)
    End Function
    Public Shared Function FillListByOrdenIds(ByVal OrdenIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_linea)
        Return FillListByColumnaIds("orden_id", OrdenIds, _Conexion)
    End Function
    ''' <summary>
    ''' Like FillListByPresupuestoLinea, with the session connection, for several quote lines.
    ''' </summary>
    Public Shared Function FillListByPresupuestoLineaIDS(ByVal PresupuestoLineaIds As List(Of Integer)) As List(Of factura_linea)
        Return FillListByColumnaIds("presupuesto_linea_id", PresupuestoLineaIds, ClsVariablesSesion.Instancia.getConn)
    End Function

    ''' <summary>
    ''' Gives the lines their invoices, read in one query, so that lines of one invoice share it.
    ''' </summary>
    Public Shared Sub CargarRelaciones(ByVal lst As List(Of factura_linea))
        ' Only distinct positive ids are queried: lines with factura_id 5, 5, 0 and 8 lead to one
        ' query for {5, 8}, and both lines with 5 receive the same factura object. A line with id
        ' 0, or whose invoice is not found, keeps its current Factura.
        Dim lstFactura = factura.FillListByIds(lst.Select(Function(x) x.factura_id).Where(Function(x) x > 0).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
        For Each fl In lst
            Dim f = lstFactura.Find(Function(x) x.id = fl.factura_id)
            If f IsNot Nothing Then fl.Factura = f
        Next
    End Sub

    ''' <summary>
    ''' Appends to Lista without clearing it, one new object per row in row order; an empty table
    ''' adds nothing.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New factura_linea
                O.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

#End Region

#Region "Ententes"
    ''' <summary>
    ''' Fills O rather than necessarily Me; CargarLista passes the new object as both.
    ''' </summary>
    Public Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_linea)
        dbTABLAS.CargarFila(O, factura_linea.tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads this instance from the row with the given id; when no row matches, the object is left
    ''' as it was.
    ''' </summary>
    Public Sub FillByfactura_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comm As New MySqlCommand
            With _Comm
                .CommandText = "SELECT " & factura_linea.CAMPOS &
                               " FROM " & factura_linea.tabla & " " & factura_linea.prefijo & vbCrLf &
                               " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim _Tabla As New DataTable
                Dim _Adp As New MySqlDataAdapter(_Comm)
                _Adp.Fill(_Tabla)

                If _Tabla.Rows.Count > 0 Then
                    Me.CargarFila(_Tabla.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The id returned by dbTABLAS.Insert overwrites Me.id and is also the function's result.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, factura_linea.tabla, _Conexion, _tran)
        Return Me.id
    End Function
    ''' <summary>
    ''' The Boolean result comes directly from dbTABLAS.Update for this table.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, factura_linea.tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' The id changes only for a positive result: if dbTABLAS returns 0 for a line whose id is 42,
    ''' id stays 42 and 42 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim idInsUpd As Integer = dbTABLAS.InsertUpdate(Me, factura_linea.tabla, _Conexion, _tran)
        If idInsUpd > 0 Then Me.id = idInsUpd
        Return Me.id
    End Function
    ''' <summary>
    ''' Removal goes through dbTABLAS with this table name; the optional transaction is passed along
    ''' as given.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, factura_linea.tabla, _Conexion, _tran)
    End Function
#End Region

#Region "Adicional"

    ''' <summary>
    ''' Each instance gets its own store, built with a reference to this line; every
    ''' getAdicional/setAdicional call below goes through it.
    ''' </summary>
    Private _adicional As New adicional(Me)

    Private _vFletePorcAct As Decimal = 0
    Private _vFleteImpcAct As Decimal = 0
    Private _vFletePorcentaje As Decimal = 0
    Private _vFleteImporte As Decimal = 0
    Private _v_orden_entrega_linea_id As Integer = 0

    Private _np_id_auxiliar As Integer = 0
    Private _np_id_reserva_linea As Integer = 0

    ''' <summary>
    ''' Backing field of v_deposito_id; Clone copies it explicitly.
    ''' </summary>
    Private _v_deposito_id As Integer = 0

#Region "Metodos Adicionales"

    ''' <summary>
    ''' Returns the stored text; the typed properties below parse it and fall back to 0 when it is
    ''' not numeric.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    ''' <summary>
    ''' Overloads for text, Decimal, Decimal arrays and text arrays all pass straight to the store.
    ''' </summary>
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As Decimal())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    ''' <summary>
    ''' Asks the store whether the named value holds unValor.
    ''' </summary>
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' Names currently held in this line's store.
    ''' </summary>
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales
    End Function

    ''' <summary>
    ''' The vNombreAdic* properties are the fixed keys used with getAdicional/setAdicional, so
    ''' readers and writers agree on the names.
    ''' </summary>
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

    Public Shared ReadOnly Property vNombreAdicPorcPromocion As String
        Get
            Return "porcentaje_promocion"
        End Get
    End Property

    ''' <summary>
    ''' Ends in "_" because it is only a prefix: vAdicPromocionFactura(12) uses the key
    ''' "promocion_factura_12".
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicPromocionFactura As String
        Get
            Return "promocion_factura_"
        End Get
    End Property

    ''' <summary>
    ''' Used as a prefix with no separator, so vAdicPromocionFacturaOriginal(12) uses the key
    ''' "promocion_original_factura12".
    ''' </summary>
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
    ''' Missing or non-numeric text reads as 0; the setter stores through the Decimal overload of
    ''' setAdicional.
    ''' </summary>
    Public Property vAdicListaPrecioId As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicListaPrecioId)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicListaPrecioId, value)
        End Set
    End Property

    ''' <summary>
    ''' Never returns Nothing: an id of 0, or one not in the cached
    ''' ClsEnumerados.Instancia.lstListaPrecio, gives a new empty lista_precio.
    ''' </summary>
    Public ReadOnly Property vAdicListaPrecio As lista_precio
        Get
            Dim vlista_precio_id = vAdicListaPrecioId
            If vlista_precio_id > 0 Then
                Dim _lista_precio = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(x) vlista_precio_id = x.id)
                If _lista_precio IsNot Nothing Then Return _lista_precio
            End If
            Return New lista_precio
        End Get
    End Property

    ''' <summary>
    ''' Read-only; non-numeric or missing text gives 0.
    ''' </summary>
    Public ReadOnly Property vAdicImporteFinanciado As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicImporteFinanciado)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read-only; non-numeric or missing text gives 0.
    ''' </summary>
    Public ReadOnly Property vAdicPorcInteres As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicPorcInteres)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
    End Property


    <Obsolete("Usar v_CantidadRemanente")>
    Public ReadOnly Property vCantDescargada As Decimal
        Get
            ' Quantity less the quantity on the credit/debit link; with no link CredDeb is an
            ' empty object, so its v_NCcantidad is used as is.
            Return cantidad - CredDeb.v_NCcantidad
        End Get
    End Property

    Public ReadOnly Property vNombreSucursal As String
        Get
            ' Goes through Factura and its Sucursal on each read.
            Return Factura.Sucursal.descripcion
        End Get
    End Property

    Public ReadOnly Property vSucursalOrigenId As Integer
        Get
            ' The stored value is the id of a libro_diario row; an empty value gives 0 without a
            ' query.
            Dim vOrigen As String = getAdicional("libro_diario_origen")
            If String.IsNullOrEmpty(vOrigen) Then Return 0

            Dim lLibroDiarioOrigenId As New List(Of Integer)
            ' The text is converted to Integer when added, so it must be a whole number.
            lLibroDiarioOrigenId.Add(vOrigen)
            ' Queries the database on every read; nothing is cached. With no matching row the
            ' result is 0.
            Dim vLdOrigen As List(Of libro_diario) = libro_diario.FillListByIds(lLibroDiarioOrigenId, ClsVariablesSesion.Instancia.getConn)
            If vLdOrigen IsNot Nothing AndAlso vLdOrigen.Count > 0 Then
                Return vLdOrigen.First.sucursal_id
            End If
            Return 0
        End Get
    End Property

    Public Property vAdicPorcPromocion As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicPorcPromocion)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicPorcPromocion, value)
        End Set
    End Property

    ''' <summary>
    ''' One value per promotion line, keyed by prefix plus id; the Decimal id is turned into text by
    ''' the concatenation, so 12 becomes "12".
    ''' </summary>
    Public Property vAdicPromocionFactura(ByVal promocion_linea_id As Decimal) As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicPromocionFactura & promocion_linea_id)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicPromocionFactura & promocion_linea_id, value)
        End Set
    End Property


    ''' <summary>
    ''' Same per-promotion-line storage, under the key without a separator.
    ''' </summary>
    Public Property vAdicPromocionFacturaOriginal(ByVal promocion_linea_id As Decimal) As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicPromocionFacturaOriginal & promocion_linea_id)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicPromocionFacturaOriginal & promocion_linea_id, value)
        End Set
    End Property

    ''' <summary>
    ''' Non-numeric or missing text gives 0.
    ''' </summary>
    Public Property vPromoQuitadaEnNCAdic As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicPromoQuitadaEnNC)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicPromoQuitadaEnNC, value)
        End Set
    End Property

    ''' <summary>
    ''' Non-numeric or missing text gives 0.
    ''' </summary>
    Public Property vPromoSeniaNCAdic As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicPromoSeniaNC)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicPromoSeniaNC, value)
        End Set
    End Property

    ''' <summary>
    ''' Non-numeric or missing text gives 0.
    ''' </summary>
    Public Property vAdicImporteOriginal As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicImporteOriginal)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicImporteOriginal, value)
        End Set
    End Property

    ''' <summary>
    ''' The key comes from the shared field _vNombreAdicUtilidad; the same applies to the other keys
    ''' that follow.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicUtilidad As String
        Get
            Return _vNombreAdicUtilidad
        End Get
    End Property
    ''' <summary>
    ''' Non-numeric or missing text gives 0.
    ''' </summary>
    Public Property vAdicUtilidad As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicUtilidad)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicUtilidad, value)
        End Set
    End Property


    Public Shared ReadOnly Property vNombreAdicIVA As String
        Get
            Return _vNombreAdicIVA
        End Get
    End Property
    ''' <summary>
    ''' Non-numeric or missing text gives 0.
    ''' </summary>
    Public Property vAdicIVA As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicIVA)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicIVA, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicPrecioCalculadoNuevo As String
        Get
            Return _vNombreAdicPrecioCalculadoNuevo
        End Get
    End Property
    ''' <summary>
    ''' Stored as "1" or "0"; only the exact text "1" reads as True, so a missing value reads as
    ''' False.
    ''' </summary>
    Public Property vAdicPrecioCalculadoNuevo As Boolean
        Get
            Return "1" = getAdicional(vNombreAdicPrecioCalculadoNuevo)
        End Get
        Set(ByVal value As Boolean)
            Me.setAdicional(vNombreAdicPrecioCalculadoNuevo, IIf(value, "1", "0"))
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicPrecioFijoNuevo As String
        Get
            Return _vNombreAdicPrecioFijoNuevo
        End Get
    End Property
    ''' <summary>
    ''' Non-numeric or missing text gives 0.
    ''' </summary>
    Public Property vAdicPrecioFijoNuevo As Decimal
        Get
            Dim varL As String = getAdicional(vNombreAdicPrecioFijoNuevo)
            If IsNumeric(varL) Then
                Return CDec(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicPrecioFijoNuevo, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicCodProv As String
        Get
            Return _vNombreAdicCodProv
        End Get
    End Property
    ''' <summary>
    ''' Plain text, with no parsing.
    ''' </summary>
    Public Property vCodProvAdic As String
        Get
            Return getAdicional(vNombreAdicCodProv)
        End Get
        Set(ByVal value As String)
            Me.setAdicional(vNombreAdicCodProv, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicFacturaAnticipoId As String
        Get
            Return _vNombreAdicFacturaAnticipoId
        End Get
    End Property
    ''' <summary>
    ''' CInt rounds numeric text to the nearest whole number, with halves going to the even number:
    ''' "3.6" reads as 4 and "2.5" as 2; non-numeric text reads as 0. The Integer setter value
    ''' widens to Decimal, so the Decimal overload of setAdicional is chosen.
    ''' </summary>
    Public Property vFacturaAnticipoIdAdic As Integer
        Get
            Dim varL As String = getAdicional(vNombreAdicFacturaAnticipoId)
            If IsNumeric(varL) Then
                Return CInt(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            Me.setAdicional(vNombreAdicFacturaAnticipoId, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicTipoBonificacion As String
        Get
            Return _vNombreAdicTipoBonificacion
        End Get
    End Property
    ''' <summary>
    ''' Plain text, with no parsing.
    ''' </summary>
    Public Property vTipoBonif As String
        Get
            Return getAdicional(vNombreAdicTipoBonificacion)
        End Get
        Set(ByVal value As String)
            Me.setAdicional(vNombreAdicTipoBonificacion, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicValorBonificacion As String
        Get
            Return _vNombreAdicValorBonificacion
        End Get
    End Property
    Public Property vValorBonif As Decimal
        Get
            ' Only an empty value reads as 0; unlike the other numeric properties, any other text
            ' goes straight to CDec, so it must be numeric or the read throws.
            If getAdicional(vNombreAdicValorBonificacion) = "" Then Return 0
            Return CDec(getAdicional(vNombreAdicValorBonificacion))
        End Get
        Set(ByVal value As Decimal)
            Me.setAdicional(vNombreAdicValorBonificacion, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicRemitoLineaId As String
        Get
            Return _vNombreAdicRemitoLineaId
        End Get
    End Property
    ''' <summary>
    ''' Same parsing as vFacturaAnticipoIdAdic: CInt of numeric text, else 0.
    ''' </summary>
    Public Property vRemitoLineaIdAdic As Integer
        Get
            Dim varL As String = getAdicional(vNombreAdicRemitoLineaId)
            If IsNumeric(varL) Then
                Return CInt(varL)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            Me.setAdicional(vNombreAdicRemitoLineaId, value)
        End Set
    End Property

    ''' <summary>
    ''' A new remito_linea on every read, loaded only when the stored id is positive; otherwise it
    ''' is returned empty.
    ''' </summary>
    Public ReadOnly Property vRemitoDirectoLineaAdic As remito_linea
        Get
            Dim l_remito_linea As New remito_linea
            If vRemitoLineaIdAdic > 0 Then l_remito_linea.FillByremito_linea(vRemitoLineaIdAdic, ClsVariablesSesion.Instancia.getConn)
            Return l_remito_linea
        End Get
    End Property

#End Region

#End Region

#Region "Valores"
    ''' <summary>
    ''' Held only in memory, never read from or written to the table; Clone copies it.
    ''' </summary>
    Public Property libro_diario_tmp As libro_diario
        Get
            Return _libro_diario_tmp
        End Get
        Set(value As libro_diario)
            _libro_diario_tmp = value
        End Set
    End Property
    ''' <summary>
    ''' In-memory value, not loaded from the table here; Clone copies it.
    ''' </summary>
    Public Property v_deposito_id As Integer
        Get
            Return _v_deposito_id
        End Get
        Set(value As Integer)
            _v_deposito_id = value
        End Set
    End Property

    ''' <summary>The unit price converted at today's rate.</summary>
    Public ReadOnly Property PrecioPeso As Decimal
        Get
            Return Moneda.Cotizar(precio)
        End Get
    End Property
    ''' <summary>The number of the invoice, as v_PrefijoTipoNro shows it.</summary>
    Public ReadOnly Property v_FacturaNro As String
        Get
            Return Factura.v_PrefijoTipoNro
        End Get
    End Property
    ''' <summary>
    ''' Read from the invoice on each access.
    ''' </summary>
    Public ReadOnly Property v_ClienteAyN As String
        Get
            Return Factura.AyNentidad
        End Get
    End Property

    ''' <summary>
    ''' The credit or debit link of the line: the one that credits it (cred_deb.factura_linea_id is
    ''' this line), or, for a line of a note, the one it belongs to (cred_deb_linea_id is this line).
    ''' An empty link when there is none.
    ''' </summary>
    Public ReadOnly Property CredDeb As cred_deb
        Get
            ' Tried in order: the first entry of lst_CredDeb, then for a saved line the link found
            ' by FillListByNotaCreditoLinea, then an empty cred_deb. The property has no setter,
            ' so the first result, empty or not, stays for the life of this object.
            If _CredDeb Is Nothing Then
                _CredDeb = lst_CredDeb.FirstOrDefault
                If _CredDeb Is Nothing AndAlso id > 0 Then _CredDeb = cred_deb.FillListByNotaCreditoLinea(id, ClsVariablesSesion.Instancia.getConn).FirstOrDefault
                If _CredDeb Is Nothing Then _CredDeb = New cred_deb
            End If
            Return _CredDeb
        End Get
    End Property

    ''' <summary>The delivery-order lines that deliver this line.</summary>
    Public Property lst_OrdenEntregaLinea As List(Of orden_entrega_linea)
        Get
            ' Lazily loaded and cached like lst_factura_Linea_Remito_Linea, but without the
            ' lstTables check; an unsaved line gets an empty list.
            If _lst_OrdenEntregaLinea Is Nothing Then
                _lst_OrdenEntregaLinea = New List(Of orden_entrega_linea)
                If id > 0 Then _lst_OrdenEntregaLinea = orden_entrega_linea.FillListByFactura_linea(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_OrdenEntregaLinea
        End Get
        Set(value As List(Of orden_entrega_linea))
            _lst_OrdenEntregaLinea = value
        End Set
    End Property

    ''' <summary>
    ''' The quantity no delivery note has carried yet: cantidad less the quantities of the links to
    ''' delivery-note lines (factura_linea_remito_linea), or, with no links, of the delivery-note
    ''' lines that point at this line directly. Links of 4 and 3 on 10 give 3.
    ''' </summary>
    Public ReadOnly Property v_CantidadPendienteRemitoLinea As Decimal
        Get
            ' Links take precedence: once any link exists, lst_Remito_Linea is ignored. The result
            ' can go below zero: cantidad 10 with links of 6 and 5 gives -1. With no links and no
            ' delivery-note lines it equals cantidad.
            If lst_factura_Linea_Remito_Linea.Count > 0 Then Return cantidad - lst_factura_Linea_Remito_Linea.Sum(Function(x) x.cantidad)
            Return cantidad - lst_Remito_Linea.Sum(Function(x) x.cantidad)
        End Get
    End Property

    ''' <summary>
    ''' For a line of a credit note whose delivery notes carry another quantity than it credits,
    ''' both quantities ("NC: 3 / Remito: 2"); else "".
    ''' </summary>
    Public Function getDiferenciaLineaNCyRemito() As String
        ' Only sale and purchase credit notes are compared; every other invoice type gives "".
        If Factura.tipo_factura <> factura.TIPO_NC_VENTA AndAlso Factura.tipo_factura <> factura.TIPO_NC_COMPRA Then Return ""
        ' The quantity delivery notes carried: cantidad 3 with 1 still pending gives 2, so the
        ' result is "NC: 3 / Remito: 2".
        Dim cantidadRemito As Decimal = cantidad - v_CantidadPendienteRemitoLinea
        If cantidadRemito = cantidad Then Return ""
        ' "0.##" drops trailing zeros and keeps at most two decimals, so 2.50 shows as "2.5".
        Return String.Format("NC: {0:0.##} / Remito: {1:0.##}", cantidad, cantidadRemito)
    End Function
#End Region

End Class
