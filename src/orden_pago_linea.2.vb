' Maps rows of the orden_pago_linea table to objects and back, with the SQL building, row loading,
' cloning and saving all handed to the shared dbTABLAS helpers keyed by the table name. Shared
' Fill* methods put CAMPOS into a SELECT, fill a DataTable and turn each row into a new instance
' through CargarLista and CargarFila. Each instance keeps a key/value store (_adicional) whose
' text values are parsed into typed v* properties and copied into a libro_diario entry by
' crearLibroDiario. Linked factura, gasto, orden, orden_pago and libro_diario records load lazily
' on first read through the session connection, and cuenta comes from a cached list.
Imports MySql.Data.MySqlClient

Public Class orden_pago_linea

    Property fecha As Date

    Private _comprobante As String

    ''' <summary>
    ''' Created in the constructor with this instance as owner, so every getAdicional, setAdicional
    ''' and hasAdicional call below can delegate to it without a null check.
    ''' </summary>
    Private _adicional As adicional

    ''' <summary>
    ''' Checks the links in a fixed order: factura, then gasto, then orden, then descripcion. With
    ''' factura_id = 5 and gasto_id = 3, only the factura is shown. Reading a linked object here
    ''' triggers its lazy load and so a database query. Dates are formatted as day/month/four-digit
    ''' year.
    ''' </summary>
    Public ReadOnly Property nroComprobante() As String
        Get
            If factura_id > 0 Then
                Return Factura.nro_factura & " (" & Format(Factura.fecha, "dd/MM/yyyy") & ")"
            ElseIf gasto_id > 0 Then
                Return Gasto.comprobante & " (" & Format(Gasto.fecha, "dd/MM/yyyy") & ")"
            ElseIf orden_id > 0 Then
                Return Orden.nro_orden & " (" & Format(Orden.fecha_hora, "dd/MM/yyyy") & ")"
            Else
                Return descripcion
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same factura, gasto, orden order as nroComprobante, but returns an empty string
    ''' when no link is set rather than falling back to descripcion.
    ''' </summary>
    Public ReadOnly Property comprobante() As String
        Get
            If factura_id > 0 Then
                Return "Factura Nro. " & Factura.nro_factura
            ElseIf gasto_id > 0 Then
                Return "Gasto Nro. " & Gasto.comprobante & " " & Gasto.descripcion
            ElseIf orden_id > 0 Then
                Return "Orden Nro. " & Orden.nro_orden
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Compares seven values parsed from the adicional store with the entry's fields. proceso_id,
    ''' cuotas and the amount are not compared, so entries that differ only in those still match.
    ''' </summary>
    Public Function CoincidenAdicionales(ld As libro_diario) As Boolean
        Return vComprobante = ld.comprobante AndAlso
                vCuentaId = ld.cuenta_id AndAlso
                vCuota = ld.cuota AndAlso
                vVencimiento = ld.vencimiento AndAlso
                vMonedaId = ld.moneda_id AndAlso
                vConciliado = ld.conciliado AndAlso
                vSucursalId = ld.sucursal_id
    End Function

    ''' <summary>
    ''' Builds an unsaved journal entry from this line. The store's comprobante goes to
    ''' ld.comprobante while the line's descripcion goes to ld.vComprobante. The whole importe is
    ''' placed on the haber side and also in vImporteModificado.
    ''' </summary>
    Function crearLibroDiario() As libro_diario
        Dim ld As New libro_diario
        ld.comprobante = vComprobante
        ld.vComprobante = descripcion
        ld.proceso_id = vProcesoId
        ld.setAdicional(libro_diario.vNombreAdicPagoProvID, _
                        getAdicional("pago_prov_id"))
        ld.cuenta_id = vCuentaId
        ld.cuota = vCuota
        ld.cuotas = vCuotas
        ld.vencimiento = vVencimiento
        ld.moneda_id = vMonedaId
        ld.conciliado = vConciliado
        ld.sucursal_id = vSucursalId
        ld.haber = importe
        ld.vImporteModificado = importe

        Return ld
    End Function

    ''' <summary>
    ''' Missing or non-numeric text gives 0. Text that passes IsNumeric is converted implicitly, so
    ''' "12.7" becomes 13, and a number beyond the Integer range throws OverflowException.
    ''' </summary>
    ReadOnly Property vCuentaId() As Integer
        Get
            Dim sCuentaId As String = getAdicional("cuenta_id")

            If IsNumeric(sCuentaId) Then
                Return sCuentaId
            End If

            Return 0

        End Get
    End Property

    ReadOnly Property vComprobante() As String
        Get
            Return getAdicional("comprobante")
        End Get
    End Property

    ''' <summary>
    ''' Uses the same parse rule as vCuentaId: 0 unless the text is numeric.
    ''' </summary>
    ReadOnly Property vCuota() As Integer
        Get
            Dim sCuota As String = getAdicional("cuota")

            If IsNumeric(sCuota) Then
                Return sCuota
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Uses the same parse rule as vCuentaId: 0 unless the text is numeric.
    ''' </summary>
    ReadOnly Property vCuotas() As Integer
        Get
            Dim sCuotas As String = getAdicional("cuotas")

            If IsNumeric(sCuotas) Then
                Return sCuotas
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Uses the same parse rule as vCuentaId. The result goes to ld.proceso_id in crearLibroDiario.
    ''' </summary>
    ReadOnly Property vProcesoId() As Integer
        Get
            Dim sProcesoId As String = getAdicional("proceso_id")

            If IsNumeric(sProcesoId) Then
                Return sProcesoId
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Date.TryParse follows the current culture. When parsing fails, the result comes from
    ''' dbCOLUMNS.getDefaultValue for the Date type, not from the Date.MinValue that TryParse leaves
    ''' behind.
    ''' </summary>
    ReadOnly Property vVencimiento() As Date
        Get
            Dim sVencimiento As String = getAdicional("vencimiento")

            Dim vencimiento As Date
            If Not Date.TryParse(sVencimiento, vencimiento) Then
                vencimiento = dbCOLUMNS.getDefaultValue(vencimiento.GetType)
            End If

            Return vencimiento

        End Get
    End Property

    ''' <summary>
    ''' Uses the same parse rule as vCuentaId: 0 unless the text is numeric.
    ''' </summary>
    ReadOnly Property vMonedaId() As Integer
        Get
            Dim sMonedaId As String = getAdicional("moneda_id")

            If IsNumeric(sMonedaId) Then
                Return sMonedaId
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Only numeric text is converted. "0" gives False and any other number, such as "1" or "2",
    ''' gives True. Text such as "True" is not numeric, so it gives False.
    ''' </summary>
    ReadOnly Property vConciliado() As Boolean
        Get
            Dim sConciliado As String = getAdicional("conciliado")

            If IsNumeric(sConciliado) Then
                Return sConciliado
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Uses the same parse rule as vCuentaId: 0 unless the text is numeric.
    ''' </summary>
    ReadOnly Property vSucursalId() As Integer
        Get
            Dim sSucursalId As String = getAdicional("sucursal_id")

            If IsNumeric(sSucursalId) Then
                Return sSucursalId
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' All v* properties read through this method, so the key names used there must match the keys
    ''' written by setAdicional.
    ''' </summary>
    Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    ''' <summary>
    ''' These overloads pass string, decimal and array values unchanged to the store.
    ''' </summary>
    Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Sub setAdicional(nombreAdicional As String, valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Sub setAdicional(nombreAdicional As String, valores As decimal())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' Uses a parameterized query with the fixed alias "o". When no rows match, it returns an empty
    ''' list, never Nothing.
    ''' </summary>
    Public Shared Function FillListByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using cm As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)

            With cm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Follows the same pattern as FillListByFactura, filtered on gasto_id.
    ''' </summary>
    Public Shared Function FillListByGasto(gasto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using cm As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)

            With cm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf
                .CommandText &= "WHERE gasto_id = ?gasto_id"
                .Parameters.AddWithValue("?gasto_id", gasto_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Follows the same pattern as FillListByFactura, filtered on orden_id.
    ''' </summary>
    Public Shared Function FillListByOrden(orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using cm As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)

            With cm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf
                .CommandText &= "WHERE orden_id = ?orden_id"
                .Parameters.AddWithValue("?orden_id", orden_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Follows the same pattern as FillListByFactura, filtered on orden_pago_id.
    ''' </summary>
    Public Shared Function FillListByOrden_pago(orden_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using cm As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)

            With cm
                .CommandText = " SELECT " & CAMPOS & " FROM orden_pago_linea o "
                .CommandText &= " WHERE orden_pago_id = ?orden_pago_id"
                .Parameters.AddWithValue("?orden_pago_id", orden_pago_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' An empty id list returns an empty list without running a query.
    ''' </summary>
    Public Shared Function FillListByOrdenPagoIds(OrdenPagoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using cm As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)

            If OrdenPagoIDs.Count > 0 Then
                With cm
                    Dim ids As String
                    ' The ids are joined as integers into the IN list rather than bound as
                    ' parameters. For {4, 9}, the loop builds "4,9," and the Remove call trims it
                    ' to "4,9". ids starts as Nothing, which the &= operator treats as empty text.
                    For Each i As Integer In OrdenPagoIDs
                        ids &= i & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf
                    .CommandText &= " WHERE orden_pago_id IN (" & ids & ")"
                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If

            Return Lista

        End Using

    End Function

    ''' <summary>
    ''' Insert overwrites this value and InsertUpdate may overwrite it; FillByorden_pago_linea uses
    ''' it as the lookup key.
    ''' </summary>
    Property id As Integer

    Property orden_pago_id As Integer

    Property descripcion As String

    Property importe As Decimal

    Property adicionales As String

    Property factura_id As Integer

    Property gasto_id As Integer

    Property orden_id As Integer

    Property libro_diario_id As Integer

    Property cuenta_id As Integer

    Property EstadoFila As Char

    Private _Factura As factura
    ''' <summary>
    ''' Loads on the first read through the session connection and is then cached. Changing
    ''' factura_id later does not reload it. If factura_id is 0, the load still runs with 0. The
    ''' setter lets a caller supply an object that is already loaded and skip the query.
    ''' </summary>
    Property Factura() As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    Private _Gasto As gasto
    ''' <summary>
    ''' Uses the same lazy, cached loading as Factura, keyed on gasto_id.
    ''' </summary>
    Property Gasto() As gasto
        Get
            If _Gasto Is Nothing Then
                _Gasto = New gasto
                _Gasto.FillBygasto(_gasto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Gasto
        End Get
        Set(value As gasto)
            _Gasto = value
        End Set
    End Property

    Private _Orden As orden
    ''' <summary>
    ''' Uses the same lazy, cached loading as Factura, keyed on orden_id.
    ''' </summary>
    Property Orden() As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property

    Private _Orden_pago As orden_pago
    ''' <summary>
    ''' Uses the same lazy, cached loading as Factura, keyed on orden_pago_id.
    ''' </summary>
    Property Orden_pago() As orden_pago
        Get
            If _Orden_pago Is Nothing Then
                _Orden_pago = New orden_pago
                _Orden_pago.FillByorden_pago(_orden_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_pago
        End Get
        Set(value As orden_pago)
            _Orden_pago = value
        End Set
    End Property

    Private _libro_diario As libro_diario
    ''' <summary>
    ''' Uses the same lazy, cached loading as Factura, keyed on libro_diario_id.
    ''' </summary>
    Property libro_diario() As libro_diario
        Get
            If _libro_diario Is Nothing Then
                _libro_diario = New libro_diario
                _libro_diario.FillBylibro_diario(libro_diario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _libro_diario
        End Get
        Set(value As libro_diario)
            _libro_diario = value
        End Set
    End Property

    Private _cuenta As cuenta
    ''' <summary>
    ''' Looks up the cached ClsEnumerados account list instead of querying the database, so it needs
    ''' no connection.
    ''' </summary>
    Property Cuenta() As cuenta
        Get
            If _cuenta Is Nothing Then
                _cuenta = New cuenta
                ' The cuenta built on the line above is kept when no account in the cached list
                ' matches cuenta_id.
                _cuenta = If(ClsEnumerados.Instancia.Cuentas.FirstOrDefault(Function(c) c.id = cuenta_id), _cuenta)
            End If
            Return _cuenta
        End Get
        Set(value As cuenta)
            _cuenta = value
        End Set
    End Property
#Region "Propiedades Entidad"

    ''' <summary>
    ''' This name is the key passed to every dbTABLAS call, so all column lists, loading and saving
    ''' depend on it.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_pago_linea"
        End Get
    End Property

    ''' <summary>
    ''' Appended after the table name in FillList and FillByorden_pago_linea. The FillListBy*
    ''' queries use the fixed alias "o" instead.
    ''' </summary>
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

    ''' <summary>
    ''' Column list placed in every SELECT in this class, so each query returns the columns
    ''' CargarFila expects.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The store is created before dbTABLAS.Nuevo runs, so it exists for every instance, including
    ''' those built by CargarLista and Clone.
    ''' </summary>
    Public Sub New()
        _adicional = New adicional(Me)
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Reads the whole table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using cm As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)

            With cm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Each row becomes a new instance built through the constructor and filled by
    ''' dbTABLAS.CargarFila. An empty table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_pago_linea))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As New orden_pago_linea
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_pago_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Fills this instance in place. When no row matches, the object keeps its current values and
    ''' no error is raised.
    ''' </summary>
    Public Sub FillByorden_pago_linea(Id As Integer, ByRef _Conexion As MySqlConnection)

        Using cm As New MySqlCommand

            With cm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySqlDataAdapter(cm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If


            End With
        End Using

    End Sub

    ''' <summary>
    ''' The copy is built through the constructor, so it gets its own adicional store before
    ''' dbTABLAS.Clone copies the fields.
    ''' </summary>
    Public Function Clone() As orden_pago_linea
        Dim o As New orden_pago_linea
        dbTABLAS.Clone(Me, tabla, o)
        Return o
    End Function

    ''' <summary>
    ''' Stores the id returned by the helper on this instance and also returns it. Pass _tran to run
    ''' inside a caller's transaction.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' The id is replaced only when the helper returns a positive value. With id = 15 and a result
    ''' of 0, id stays 15 and 15 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim i As Integer
        i = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If i > 0 Then
            Me.id = i
        End If
        Return Me.id
    End Function

    ''' <summary>
    ''' Removes the row through dbTABLAS and returns the helper's result; this object's fields are
    ''' not changed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function


End Class
