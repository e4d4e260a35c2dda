' Models one line of a payment order stored in the orden_pago_linea table, pointing at a factura,
' a gasto or an orden through whichever of their ids is positive, and carrying extra key/value
' data that is read through an adicional helper. The shared FillList methods build a SELECT from
' the column list that dbTABLAS gives for the table, fill a DataTable and map each row into a new
' instance through CargarLista and CargarFila. Insert, Update, InsertUpdate, Delete and Clone hand
' the instance and table name to dbTABLAS. Reference properties load their related record on first
' read and keep it cached. crearLibroDiario turns the line into a libro_diario credit entry, and
' CoincidenAdicionales compares a libro_diario against the same extra values.
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports System.Data

Public Class orden_pago_linea

    Property fecha As DateTime

    Private _comprobante As String

    ''' <summary>
    ''' Display number of the source document followed by its date in parentheses as day/month/year.
    ''' Factura wins over gasto, and gasto wins over orden; an id of zero or less is skipped. With
    ''' no source document it falls back to descripcion. Reading a branch triggers the lazy database
    ''' load of that reference.
    ''' </summary>
    Public ReadOnly Property nroComprobante() As String
        Get
            'facturas, ordenes, gastos
            If factura_id > 0 Then
                Return Factura.nro_factura & " (" & Format(Factura.fecha, "dd/MM/yyyy") & ")"
            Else
                If gasto_id > 0 Then
                    Return Gasto.comprobante & " (" & Format(Gasto.fecha, "dd/MM/yyyy") & ")"
                Else
                    If orden_id > 0 Then
                        Return Orden.nro_orden & " (" & Format(Orden.fecha_hora, "dd/MM/yyyy") & ")"
                    Else
                        Return descripcion
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same order as nroComprobante but gives a labelled text without a date. The gasto
    ''' branch also appends the gasto's descripcion. It returns an empty string when no id is
    ''' positive.
    ''' </summary>
    ReadOnly Property comprobante() As String
        Get
            'facturas, ordenes, gastos
            If factura_id > 0 Then
                Return "Factura Nro. " & Factura.nro_factura
            Else
                If gasto_id > 0 Then
                    Return "Gasto Nro. " & Gasto.comprobante & " " & Gasto.descripcion
                Else
                    If orden_id > 0 Then
                        Return "Orden Nro. " & Orden.nro_orden
                    Else
                        Return ""
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when all seven values parsed from the adicionales match the entry's fields.
    ''' vCuotas and vProcesoId are copied by crearLibroDiario but are not compared here. Missing or
    ''' unparsable values compare as 0, False or the default date.
    ''' </summary>
    Function CoincidenAdicionales(ByVal ld As libro_diario) As Boolean
        Return vComprobante = ld.comprobante _
               AndAlso vCuentaId = ld.cuenta_id _
               AndAlso vCuota = ld.cuota _
               AndAlso vVencimiento = ld.vencimiento _
               AndAlso vMonedaId = ld.moneda_id _
               AndAlso vConciliado = ld.conciliado _
               AndAlso vSucursalId = ld.sucursal_id
    End Function

    ''' <summary>
    ''' Builds a credit entry: importe goes to haber and to vImporteModificado, and debe is not set.
    ''' The adicional comprobante becomes the entry's comprobante, while this line's descripcion
    ''' becomes the entry's vComprobante. pago_prov_id is copied under the adicional name that
    ''' libro_diario defines.
    ''' </summary>
    Function crearLibroDiario() As libro_diario
        Dim Ap As New libro_diario With {.comprobante = vComprobante, .vComprobante = descripcion, .proceso_id = vProcesoId}
        Ap.setAdicional(libro_diario.vNombreAdicPagoProvID, getAdicional("pago_prov_id"))
        Ap.cuenta_id = vCuentaId
        Ap.cuota = vCuota
        Ap.cuotas = vCuotas
        Ap.vencimiento = vVencimiento
        Ap.moneda_id = vMonedaId
        Ap.conciliado = vConciliado
        Ap.sucursal_id = vSucursalId
        Ap.haber = importe
        Ap.vImporteModificado = importe
        Return Ap
    End Function

    ''' <summary>
    ''' Taken from the adicional "cuenta_id", not from the cuenta_id field. Text that is not
    ''' numeric, including a missing value, gives 0. "12" gives 12, and a fractional text is rounded
    ''' by CInt rather than truncated.
    ''' </summary>
    ReadOnly Property vCuentaId() As Integer
        Get
            Dim cid = getAdicional("cuenta_id")
            If IsNumeric(cid) Then
                Return CInt(cid)
            Else
                Return 0
            End If
        End Get
    End Property
    ReadOnly Property vComprobante() As String
        Get
            Return getAdicional("comprobante")
        End Get
    End Property
    ''' <summary>
    ''' Same parsing as vCuentaId: the adicional "cuota" as an integer, or 0 when it is not numeric.
    ''' </summary>
    ReadOnly Property vCuota() As Integer
        Get
            Dim cid = getAdicional("cuota")
            If IsNumeric(cid) Then
                Return CInt(cid)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Total number of instalments from the adicional "cuotas", or 0 when it is not numeric.
    ''' crearLibroDiario copies it, but CoincidenAdicionales does not compare it.
    ''' </summary>
    ReadOnly Property vCuotas() As Integer
        Get
            Dim cid = getAdicional("cuotas")
            If IsNumeric(cid) Then
                Return CInt(cid)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Process id from the adicional, or 0. It is used only to seed the new entry in
    ''' crearLibroDiario.
    ''' </summary>
    ReadOnly Property vProcesoId() As Integer
        Get
            Dim cid = getAdicional("proceso_id")
            If IsNumeric(cid) Then
                Return CInt(cid)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' When the text does not parse as a date, the result is the DateTime default that dbCOLUMNS
    ''' reports. A line with no vencimiento therefore matches entries that hold that same default.
    ''' </summary>
    ReadOnly Property vVencimiento() As Date
        Get
            Dim cid = getAdicional("vencimiento")
            Dim d As DateTime
            If DateTime.TryParse(cid, d) = False Then
                Return dbCOLUMNS.getDefaultValue(GetType(DateTime))
            End If
            Return d
        End Get
    End Property

    ''' <summary>
    ''' Currency id from the adicional, or 0 when it is not numeric.
    ''' </summary>
    ReadOnly Property vMonedaId() As Integer
        Get
            Dim cid = getAdicional("moneda_id")
            If IsNumeric(cid) Then
                Return CInt(cid)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only numeric text is converted. "0" gives False and any other number gives True. Any
    ''' non-numeric text gives False.
    ''' </summary>
    ReadOnly Property vConciliado() As Boolean
        Get
            Dim cid = getAdicional("conciliado")
            If IsNumeric(cid) Then
                Return CBool(cid)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Branch id from the adicional, or 0 when it is not numeric.
    ''' </summary>
    ReadOnly Property vSucursalId() As Integer
        Get
            Dim cid = getAdicional("sucursal_id")
            If IsNumeric(cid) Then
                Return CInt(cid)
            Else
                Return 0
            End If
        End Get
    End Property


#Region "ADICIONAL"

    ''' <summary>
    ''' Built with this instance as owner. Every getAdicional, setAdicional and hasAdicional call,
    ''' and so every v* property, goes through this single object.
    ''' </summary>
    Private _adicional As adicional = New adicional(Me)

    ''' <summary>
    ''' The v* properties parse whatever this returns, so they depend on the value it gives for a
    ''' name that is absent.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    ''' <summary>
    ''' The overloads for a string, a Decimal, a Decimal array and a string array all forward to the
    ''' helper unchanged; the argument type selects the overload.
    ''' </summary>
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As Decimal)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

#End Region

    ''' <summary>
    ''' Uses a parameterised filter on factura_id. If the connection is closed,
    ''' MySqlDataAdapter.Fill opens it and then closes it again. No matching rows give an empty
    ''' list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer,
                                      ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf
            Comando.CommandText += "WHERE factura_id = ?factura_id"
            Comando.Parameters.AddWithValue("?factura_id", factura_id)
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as FillListByFactura, filtered by gasto_id.
    ''' </summary>
    Public Shared Function FillListByGasto(ByVal gasto_id As Integer,
                                       ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf
            Comando.CommandText += "WHERE gasto_id = ?gasto_id"
            Comando.Parameters.AddWithValue("?gasto_id", gasto_id)
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as FillListByFactura, filtered by orden_id.
    ''' </summary>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer,
                                       ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf
            Comando.CommandText += "WHERE orden_id = ?orden_id"
            Comando.Parameters.AddWithValue("?orden_id", orden_id)
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads every line of one payment order; no matching rows give an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden_pago(ByVal orden_pago_id As Integer,
                                      ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)

        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)

            Comando.CommandText = " SELECT " & CAMPOS & " FROM orden_pago_linea o "
            Comando.CommandText += " WHERE orden_pago_id = ?orden_pago_id"
            Comando.Parameters.AddWithValue("?orden_pago_id", orden_pago_id)
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty id list skips the query and returns an empty list, because "IN ()" is not valid
    ''' SQL. The ids are joined as integer text with a trailing comma that is then removed: {3, 8}
    ''' builds "3,8," and then "3,8". Duplicate ids only repeat a value inside IN.
    ''' </summary>
    Public Shared Function FillListByOrdenPagoIds(ByVal OrdenPagoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)
            If OrdenPagoIDs.Count > 0 Then

                With Comando
                    Dim ids = ""
                    For Each id As Integer In OrdenPagoIDs
                        ids &= id & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_pago_linea o " & vbCrLf _
                        & " WHERE orden_pago_id IN (" & ids & ")"

                    .Connection = _Conexion

                    Dim Da As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

#Region "FIELDS"
    ''' <summary>
    ''' Column-backed properties that dbTABLAS fills from a row and reads back when it writes, keyed
    ''' by the table name.
    ''' </summary>
    Private _id As Int32
    Property id As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property

    Private _orden_pago_id As Int32
    Property orden_pago_id As Int32
        Get
            Return _orden_pago_id
        End Get
        Set(value As Int32)
            _orden_pago_id = value
        End Set
    End Property

    Private _descripcion As String
    Property descripcion As String
        Get
            Return _descripcion
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property

    Private _importe As Decimal
    Property importe As Decimal
        Get
            Return _importe
        End Get
        Set(value As Decimal)
            _importe = value
        End Set
    End Property

    Private _adicionales As String
    Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(value As String)
            _adicionales = value
        End Set
    End Property

    ''' <summary>
    ''' Together with gasto_id and orden_id, this selects the source document: the first positive
    ''' one, in the order factura, gasto, orden, drives nroComprobante and comprobante.
    ''' </summary>
    Private _factura_id As Int32
    Property factura_id As Int32
        Get
            Return _factura_id
        End Get
        Set(value As Int32)
            _factura_id = value
        End Set
    End Property

    Private _gasto_id As Int32
    Property gasto_id As Int32
        Get
            Return _gasto_id
        End Get
        Set(value As Int32)
            _gasto_id = value
        End Set
    End Property

    Private _orden_id As Int32
    Property orden_id As Int32
        Get
            Return _orden_id
        End Get
        Set(value As Int32)
            _orden_id = value
        End Set
    End Property

    Private _libro_diario_id As Int32
    Property libro_diario_id As Int32
        Get
            Return _libro_diario_id
        End Get
        Set(value As Int32)
            _libro_diario_id = value
        End Set
    End Property
    ''' <summary>
    ''' Column value used by the Cuenta lookup. It is separate from vCuentaId, which comes from the
    ''' adicionales.
    ''' </summary>
    Private _cuenta_id As Int32
    Property cuenta_id As Int32
        Get
            Return _cuenta_id
        End Get
        Set(value As Int32)
            _cuenta_id = value
        End Set
    End Property


    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property


#End Region

#Region "REFERENCES"
    ''' <summary>
    ''' Loaded on the first read through the session connection and cached afterwards. Changing
    ''' factura_id later does not reload it; assigning Nothing makes the next read load again.
    ''' </summary>
    Private _Factura As factura
    Public Property Factura As factura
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
    ''' <summary>
    ''' Lazy, cached load keyed on gasto_id, like Factura.
    ''' </summary>
    Private _Gasto As gasto
    Public Property Gasto As gasto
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
    ''' <summary>
    ''' Lazy, cached load keyed on orden_id, like Factura.
    ''' </summary>
    Private _Orden As orden
    Public Property Orden As orden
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
    ''' <summary>
    ''' Lazy, cached load of the parent payment order keyed on orden_pago_id.
    ''' </summary>
    Private _Orden_pago As orden_pago
    Public Property Orden_pago As orden_pago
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
    ''' <summary>
    ''' Lazy, cached load keyed on libro_diario_id, like Factura.
    ''' </summary>
    Private _libro_diario As libro_diario
    Public Property libro_diario As libro_diario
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
    ''' Unlike the other references, this one runs no query; it is resolved from the in-memory list
    ''' of cuentas.
    ''' </summary>
    Public Property Cuenta As cuenta
        Get
            If _cuenta Is Nothing Then
                _cuenta = New cuenta
                ' Looked up in ClsEnumerados.Instancia.Cuentas by cuenta_id. With no match the
                ' empty cuenta is kept.
                _cuenta = If((From c In ClsEnumerados.Instancia.Cuentas Where c.id = cuenta_id).FirstOrDefault, _cuenta)
            End If
            Return _cuenta
        End Get
        Set(value As cuenta)
            _cuenta = value
        End Set
    End Property
#End Region


#Region "DB_TABLE"
    ''' <summary>
    ''' Every dbTABLAS call in this class uses this name to find columns, the prefix, and the SQL
    ''' for loading and saving.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_pago_linea"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property
#End Region


#Region "CONSTRUCTORS"

    Public Sub New()
        'dbTABLAS clase para campos reflactivos
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
#End Region


    ''' <summary>
    ''' Loads every row without a filter. Here the table is aliased with prefijo, while the
    ''' FillListBy methods use the alias "o".
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_pago_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_pago_linea)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list that is passed in, so rows add to any items it already holds. An empty
    ''' table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_pago_linea))
        If Dt.Rows.Count > 0 Then
            For Each Row As DataRow In Dt.Rows
                Dim O As New orden_pago_linea
                CargarFila(Row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every mapping from a row to an instance goes through dbTABLAS for this table, so the column
    ''' handling is in one place.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_pago_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads into this instance. Only the first row is used; when no row matches, the instance
    ''' keeps the values it already had.
    ''' </summary>
    Public Sub FillByorden_pago_linea(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates a fresh instance through the constructor and then lets dbTABLAS copy this instance's
    ''' table values into it.
    ''' </summary>
    Public Function Clone() As orden_pago_linea
        Clone = New orden_pago_linea
        dbTABLAS.Clone(Me, tabla, Clone)
    End Function

    ''' <summary>
    ''' Stores the id that dbTABLAS returns on this instance, so later Update or Delete calls target
    ''' the new row.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Overwrites id only when the result is positive. A result of 0 or less leaves the current id,
    ''' so a line with id 15 still returns 15.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Se_inserto = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Se_inserto > 0 Then id = Se_inserto
        Return id
    End Function

    ''' <summary>
    ''' Deletion is done by dbTABLAS for this instance and table, within the transaction when one is
    ''' passed.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function


End Class
