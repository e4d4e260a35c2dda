' Holds one ordencompra_linea row: quantity, an amount that includes iva, four discount
' percentages, and ids of the related order, product, gasto_tipo, entity, sucursal, impuesto and
' servicio. The shared FillList functions run a SELECT and load the rows into a DataTable.
' CargarLista and CargarFila then turn each row into a new instance. The instance methods leave
' column mapping, cloning and writes to dbTABLAS, keyed by the table name. Related objects and the
' list of linked comprobante lines load lazily on first read and stay cached in their backing
' fields, and the read-only v properties derive prices, pending quantities and display text from
' them.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class ordencompra_linea

#Region "Variables"


#Region "Properties y Metodos Instancia"
    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property
    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    ''' <summary>
    ''' Ordered quantity; each pending-quantity property below subtracts linked comprobante
    ''' quantities from this value.
    ''' </summary>
    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return _cantidad
        End Get
        Set(ByVal value As Decimal)
            _cantidad = value
        End Set
    End Property
    ''' <summary>
    ''' Unit amount with iva included, since v_PrecioSinIva divides it by 1 + iva / 100 to get the
    ''' net price.
    ''' </summary>
    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal value As Decimal)
            _importe = value
        End Set
    End Property
    Private _vencimiento As Date
    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal value As Date)
            _vencimiento = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a percentage, not a fraction: 21 means 21 percent, so every price formula divides
    ''' it by 100.
    ''' </summary>
    Private _iva As Decimal
    Public Property iva() As Decimal
        Get
            Return _iva
        End Get
        Set(ByVal value As Decimal)
            _iva = value
        End Set
    End Property
    ''' <summary>
    ''' bonif1 to bonif4 are percentages applied one after another in v_PrecioFinal, so 10 and 10
    ''' take 19 percent off in total, not 20.
    ''' </summary>
    Private _bonif1 As Decimal
    Public Property bonif1() As Decimal
        Get
            Return _bonif1
        End Get
        Set(ByVal value As Decimal)
            _bonif1 = value
        End Set
    End Property
    Private _bonif2 As Decimal
    Public Property bonif2() As Decimal
        Get
            Return _bonif2
        End Get
        Set(ByVal value As Decimal)
            _bonif2 = value
        End Set
    End Property
    Private _bonif3 As Decimal
    Public Property bonif3() As Decimal
        Get
            Return _bonif3
        End Get
        Set(ByVal value As Decimal)
            _bonif3 = value
        End Set
    End Property
    Private _bonif4 As Decimal
    Public Property bonif4() As Decimal
        Get
            Return _bonif4
        End Get
        Set(ByVal value As Decimal)
            _bonif4 = value
        End Set
    End Property
    ''' <summary>
    ''' Key read by the Ordencompra getter, which uses it only while the cached object is still
    ''' Nothing.
    ''' </summary>
    Private _ordencompra_id As Int32
    Public Property ordencompra_id() As Int32
        Get
            Return _ordencompra_id
        End Get
        Set(ByVal value As Int32)
            _ordencompra_id = value
        End Set
    End Property
    Private _producto_id As Int32
    Public Property producto_id() As Int32
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Int32)
            _producto_id = value
        End Set
    End Property
    Private _gasto_tipo_id As Int32
    Public Property gasto_tipo_id() As Int32
        Get
            Return _gasto_tipo_id
        End Get
        Set(ByVal value As Int32)
            _gasto_tipo_id = value
        End Set
    End Property
    Private _entidad_id As Int32
    Public Property entidad_id() As Int32
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Int32)
            _entidad_id = value
        End Set
    End Property
    Private _sucursal_id As Int32
    Public Property sucursal_id() As Int32
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Int32)
            _sucursal_id = value
        End Set
    End Property
    Private _impuesto_id As Int32
    Public Property impuesto_id() As Int32
        Get
            Return _impuesto_id
        End Get
        Set(ByVal value As Int32)
            _impuesto_id = value
        End Set
    End Property
    Private _servicio_id As Int32
    Public Property servicio_id() As Int32
        Get
            Return _servicio_id
        End Get
        Set(ByVal value As Int32)
            _servicio_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Ordencompra As ordencompra
    Public Property Ordencompra() As ordencompra
        Get
            ' The first read always caches an object, even an empty one when ordencompra_id is 0.
            ' A later change to ordencompra_id does not reload it unless the property is first set
            ' to Nothing.
            If _Ordencompra Is Nothing Then
                _Ordencompra = New ordencompra
                If _ordencompra_id > 0 Then _Ordencompra.FillByordencompra(_ordencompra_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Ordencompra
        End Get
        Set(ByVal value As ordencompra)
            _Ordencompra = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                ' Same pattern as Ordencompra: an empty producto is cached when producto_id is not
                ' positive, and a filled one is reused on later reads without another query.
                _Producto = New producto
                If _producto_id > 0 Then _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property
    Private _GastoTipo As gasto_tipo
    Public Property GastoTipo() As gasto_tipo
        Get
            If _GastoTipo Is Nothing Then
                _GastoTipo = New gasto_tipo
                ' gasto_tipo comes from the in-memory ClsEnumerados list, not from a query. If no
                ' entry has a matching id, the freshly created empty gasto_tipo stays cached.
                If _gasto_tipo_id > 0 Then
                    With ClsEnumerados.Instancia
                        Dim oList As gasto_tipo
                        oList = .lst_Gasto_tipo.Find(Function(x) x.id = _gasto_tipo_id)
                        If Not oList Is Nothing Then _GastoTipo = oList
                    End With
                End If
            End If
            Return _GastoTipo
        End Get
        Set(ByVal value As gasto_tipo)
            _GastoTipo = value
        End Set
    End Property
    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property
    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                ' Looked up in the cached lst_Sucursal list; an id with no match leaves the empty
                ' sucursal created above.
                If _sucursal_id > 0 Then
                    With ClsEnumerados.Instancia
                        Dim oList As sucursal
                        oList = .lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                        If Not oList Is Nothing Then _Sucursal = oList
                    End With
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Private _Impuesto As impuesto
    Public Property Impuesto() As impuesto
        Get
            If _Impuesto Is Nothing Then
                _Impuesto = New impuesto
                ' Looked up in the cached lst_impuesto list, with the same fallback to an empty
                ' impuesto.
                If _impuesto_id > 0 Then
                    With ClsEnumerados.Instancia
                        Dim oList As impuesto
                        oList = .lst_impuesto.Find(Function(x) x.id = _impuesto_id)
                        If Not oList Is Nothing Then _Impuesto = oList
                    End With
                End If
            End If
            Return _Impuesto
        End Get
        Set(ByVal value As impuesto)
            _Impuesto = value
        End Set
    End Property

    Private _Servicio As servicio
    Public Property Servicio() As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New servicio
                ' Looked up in the cached lstServicio list, with the same fallback to an empty
                ' servicio.
                If _servicio_id > 0 Then
                    With ClsEnumerados.Instancia
                        Dim oList As servicio
                        oList = .lstServicio.Find(Function(x) x.id = _servicio_id)
                        If Not oList Is Nothing Then _Servicio = oList
                    End With
                End If
            End If
            Return _Servicio
        End Get
        Set(ByVal value As servicio)
            _Servicio = value
        End Set
    End Property

    ''' <summary>
    ''' Links from this line to remito and factura lines. Every pending-quantity, number-list and
    ''' tiene property below reads this one cached list, so it is fetched at most once per instance
    ''' unless replaced through the setter.
    ''' </summary>
    Private _lst_ordencompra_linea_comprobante_linea As List(Of ordencompra_linea_comprobante_linea)
    Public Property lst_ordencompra_linea_comprobante_linea() As List(Of ordencompra_linea_comprobante_linea)
        Get
            If _lst_ordencompra_linea_comprobante_linea Is Nothing Then
                _lst_ordencompra_linea_comprobante_linea = New List(Of ordencompra_linea_comprobante_linea)
                ' VB And evaluates both sides, so the lstTables search runs even for an unsaved
                ' line with id 0. Loading needs a positive id and the link table to be listed;
                ' otherwise the empty list stays cached.
                If id > 0 And ClsEnumerados.Instancia.lstTables.Find(Function(x As dbTABLAS) x.name = "ordencompra_linea_comprobante_linea") IsNot Nothing Then _lst_ordencompra_linea_comprobante_linea = ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ordencompra_linea_comprobante_linea
        End Get
        Set(value As List(Of ordencompra_linea_comprobante_linea))
            _lst_ordencompra_linea_comprobante_linea = value
        End Set
    End Property

    Private _lst_remito_linea As List(Of remito_linea)

#End Region

#Region "Properties y Metodos Estaticas"
    ''' <summary>
    ''' Single table name that keys every dbTABLAS lookup in this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "ordencompra_linea"
        End Get
    End Property
    ''' <summary>
    ''' Alias placed after the table name in the SELECT statements; fetched from dbTABLAS on each
    ''' access.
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
    ''' Column list used in the SELECT statements, taken from dbTABLAS for this table.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Column names filtered by the optional flags; FillByordencompra_linea passes True to get the
    ''' primary-key columns.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
#End Region
#End Region
    ''' <summary>
    ''' Every instance, including the one CargarLista builds for each row, is passed with the table
    ''' name to dbTABLAS.Nuevo before callers set any property.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns every row of the table; an empty table gives an empty list, never Nothing. The data
    ''' adapter opens the connection for Fill if it is closed and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim ad As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' FillListBySucursal, FillListByEntidad, FillListByGasto_tipo, FillListByOrdencompra and
    ''' FillListByProducto share one shape: a single equality filter on an id column, bound as a
    ''' parameter, with no match giving an empty list.
    ''' </summary>
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With Comando
                ' CR LF only separates the FROM and WHERE parts of the statement; the filter value
                ' goes in through the ?sucursal_id parameter.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCr & vbLf
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim ad As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCr & vbLf
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim ad As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByGasto_tipo(ByVal gasto_tipo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCr & vbLf
                .CommandText &= "WHERE gasto_tipo_id = ?gasto_tipo_id"
                .Parameters.AddWithValue("?gasto_tipo_id", gasto_tipo_id)
                .Connection = _Conexion
                Dim ad As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByOrdencompra(ByVal ordencompra_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCr & vbLf
                .CommandText &= "WHERE ordencompra_id = ?ordencompra_id"
                .Parameters.AddWithValue("?ordencompra_id", ordencompra_id)
                .Connection = _Conexion
                Dim ad As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto(ByVal producto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCr & vbLf
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim ad As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                ad.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads the lines of several orders in one query by writing the ids into an IN list.
    ''' </summary>
    Public Shared Function FillListByOrdenCompraIds(ordenCompraIDs As List(Of Int32), ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea)

        Using Comando As New MySqlCommand
            Dim Lista As New List(Of ordencompra_linea)
            ' An empty id list returns an empty list without running a query. This also keeps the
            ' Remove call below from running on an empty string.
            If ordenCompraIDs.Count > 0 Then
                Dim listaIDs As String = ""
                With Comando
                    For Each id As Int32 In ordenCompraIDs
                        listaIDs += CStr(id) + ","
                    Next
                    ' Drops the trailing comma: ids 5 and 8 build "5,8," and become "5,8". The
                    ' values are Int32, so only digits, minus signs and commas reach the SQL text.
                    listaIDs = listaIDs.Remove(listaIDs.Length - 1)

                    .CommandText = $"SELECT {CAMPOS}
 FROM ordencompra_linea o 
 WHERE o.ordencompra_id IN ({listaIDs})"
                    .Connection = _Conexion
                    Dim ad As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    ad.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Each row gets its own new instance, so the constructor runs once per row before dbTABLAS
    ''' copies the column values in.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ordencompra_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New ordencompra_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ordencompra_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads this instance in place rather than returning a new one. If no row matches, every field
    ''' keeps its current value.
    ''' </summary>
    Public Sub FillByordencompra_linea(ByVal id As Int32, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                ' The WHERE part is built from the primary-key columns as col=?col, but only ?id
                ' is bound, so the statement depends on the key being the id column.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" + x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim Ad As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Ad.Fill(Dt)
                ' Only the first row returned is used.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates a fresh instance and lets dbTABLAS.Clone copy this one's values into it.
    ''' </summary>
    Public Function Clone() As ordencompra_linea
        Dim o As New ordencompra_linea
        dbTABLAS.Clone(Me, tabla, o)
        Return o
    End Function

    ''' <summary>
    ''' Stores the id returned by dbTABLAS.Insert on this instance as well as returning it. The lazy
    ''' link-list loader needs a positive id, and passing _tran keeps the write inside the caller's
    ''' transaction.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' A result of 0 or less leaves the current id in place, so the caller gets back this
    ''' instance's id whatever dbTABLAS returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim vInsertUpdate As Int32 = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If vInsertUpdate > 0 Then Me.id = vInsertUpdate
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#Region "Funciones Publicas"
    ''' <summary>
    ''' Quantity times the already rounded final unit price, with no further rounding: cantidad 3 at
    ''' 103.46 gives 310.38.
    ''' </summary>
    Public ReadOnly Property v_totallinea As Decimal
        Get
            Return cantidad * v_PrecioFinal
        End Get
    End Property

    ''' <summary>
    ''' Removes iva from importe and rounds to two decimals, halves away from zero. For example,
    ''' importe 121 with iva 21 gives 121 / 1.21 = 100.00.
    ''' </summary>
    Public ReadOnly Property v_PrecioSinIva As Decimal
        Get
            Return System.Math.Round(importe / (1 + (iva / 100)), 2, MidpointRounding.AwayFromZero)
        End Get
    End Property
    Public ReadOnly Property v_PrecioFinal As Decimal
        Get
            ' The four discounts multiply on the net price: 100.00 with bonif1 10 and bonif2 5
            ' gives 100 * 0.90 * 0.95 = 85.50.
            Dim precio As Decimal = v_PrecioSinIva * (1 - (bonif1 / 100)) * (1 - (bonif2 / 100)) * (1 - (bonif3 / 100)) * (1 - (bonif4 / 100))
            ' iva is added back and rounded half away from zero, so 85.50 * 1.21 = 103.455 becomes
            ' 103.46. With every discount at 0 this returns importe only to within the rounding of
            ' both steps.
            Return System.Math.Round(precio * (1 + (iva / 100)), 2, MidpointRounding.AwayFromZero)
        End Get
    End Property
    ''' <summary>
    ''' Reads through the lazy GastoTipo, so with gasto_tipo_id 0 it returns the descripcion of an
    ''' empty gasto_tipo.
    ''' </summary>
    Public ReadOnly Property vGastoTipo As String
        Get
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
    ''' <summary>
    ''' A positive impuesto_id takes precedence over the stored descripcion.
    ''' </summary>
    Public ReadOnly Property vDescripcion As String
        Get
            If impuesto_id > 0 Then
                Return Impuesto.v_nombre
            End If
            Return descripcion
        End Get
    End Property

    Public ReadOnly Property vPeriodo() As String
        Get
            ' Midnight of 1 January 1900 counts as no date and shows as an empty string. Any other
            ' value is formatted with the current culture's short date pattern.
            If vencimiento <> "1900-01-01 00:00:00" Then
                Return vencimiento.ToShortDateString()
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property vServicio As String
        Get
            Return Servicio.descripcion
        End Get
    End Property

    Public ReadOnly Property vGastoOServicio As String
        Get
            ' servicio is checked before gasto_tipo, so a line with both ids set shows the
            ' servicio descripcion.
            If servicio_id > 0 Then Return vServicio
            If gasto_tipo_id > 0 Then Return vGastoTipo
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Ordered quantity minus the quantities on links to remito lines whose remito is not annulled.
    ''' For cantidad 10 with links of 4 and 3, the 3 on an annulled remito, the result is 10 - 4 =
    ''' 6; nothing here stops it going below zero.
    ''' </summary>
    Public ReadOnly Property v_CantidadPendienteRemitoLinea As Decimal
        Get
            Dim cantidadTotal As Decimal = cantidad
            Dim cantidadRemitos As Decimal = lst_ordencompra_linea_comprobante_linea.Where(Function(x As ordencompra_linea_comprobante_linea) x.remito_linea_id <> 0 AndAlso x.Remito_linea.Remito.anulado = False).Sum(Function(x As ordencompra_linea_comprobante_linea) x.cantidad)
            Dim cantidadPendiente As Decimal = cantidadTotal - cantidadRemitos
            Return cantidadPendiente
        End Get
    End Property

    Public ReadOnly Property v_CantidadPendienteFacturaLinea As Decimal
        Get
            Dim cantidadTotal As Decimal = cantidad
            ' A link counts as invoiced only when its factura is not annulled and it also has a
            ' remito line whose remito is not annulled. A link with a factura line and no remito
            ' line is not subtracted.
            Dim cantidadFacturas As Decimal = lst_ordencompra_linea_comprobante_linea.Where(Function(x As ordencompra_linea_comprobante_linea) x.factura_linea_id <> 0 AndAlso x.Factura_linea.Factura.anulado = 0 AndAlso (x.remito_linea_id <> 0 AndAlso Not x.Remito_linea.Remito.anulado)).Sum(Function(x As ordencompra_linea_comprobante_linea) x.cantidad)
            Dim cantidadPendiente As Decimal = cantidadTotal - cantidadFacturas
            Return cantidadPendiente
        End Get
    End Property
    ''' <summary>
    ''' Builds a "Rem.: " text from the distinct numbers of non-annulled remitos linked to this
    ''' line, in order of first appearance. It returns an empty string when there are none.
    ''' </summary>
    Public ReadOnly Property vNroRemitos As String
        Get
            Dim nroRemitos As String = ""
            If lst_ordencompra_linea_comprobante_linea.FindAll(Function(x) x.remito_linea_id > 0 AndAlso x.Remito_linea.Remito.anulado = False).Count > 0 Then
                ' Grouping on num_remito and then selecting the key yields each number once, so
                ' two links to remito 15 add 15 only once.
                For Each [rem] In lst_ordencompra_linea_comprobante_linea.FindAll(Function(x) x.remito_linea_id > 0 AndAlso x.Remito_linea.Remito.anulado = False).ToList.GroupBy(Function(oclcl) oclcl.Remito_linea.Remito.num_remito, Function(num_remito, b) New With {.num_remito = num_remito, .b = b}).Select(Function(b) b.num_remito).ToList
                    nroRemitos &= [rem] & " / "
                Next
                ' Trim drops the last space and TrimEnd then removes the final slash, so "15 / 22
                ' / " becomes "15 / 22 " and keeps one space at the end.
                nroRemitos = "Rem.: " & nroRemitos.Trim().TrimEnd("/")
            End If
            Return nroRemitos
        End Get
    End Property

    ''' <summary>
    ''' Same construction as vNroRemitos, but over nro_factura with the "Fact.: " prefix.
    ''' </summary>
    Public ReadOnly Property vNroFacturas As String
        Get
            Dim nroFacturas As String = ""
            ' The presence test counts only links to invoices that are not annulled. The loop
            ' below lists only invoices that are not annulled.
            If lst_ordencompra_linea_comprobante_linea.FindAll(Function(x) x.factura_linea_id > 0 AndAlso x.Factura_linea.Factura.anulado = 0).Count > 0 Then
                For Each fact In lst_ordencompra_linea_comprobante_linea.FindAll(Function(x) x.factura_linea_id > 0 AndAlso x.Factura_linea.Factura.anulado = 0).ToList.GroupBy(Function(oclcl) oclcl.Factura_linea.Factura.nro_factura, Function(nro_factura, b) New With {.nro_factura = nro_factura, .b = b}).Select(Function(b) b.nro_factura).ToList
                    nroFacturas &= fact & " / "
                Next
                nroFacturas = "Fact.: " & nroFacturas.Trim().TrimEnd("/")
            Else
                ' With no link to a live factura, falls back to the factura recorded on the parent
                ' ordencompra. Reading Me.Ordencompra here may trigger its lazy database load.
                If Me.Ordencompra.factura_id > 0 Then
                    nroFacturas = "Fact.: " & Me.Ordencompra.Factura.nro_factura
                End If
            End If
            Return nroFacturas
        End Get
    End Property

    ''' <summary>
    ''' Plain stored value; nothing in this class computes or reads it, so it holds whatever a
    ''' caller last set.
    ''' </summary>
    Private _vCantidadPendienteParcialFact As Decimal
    Public Property vCantidadPendienteParcialFact() As Decimal
        Get
            Return _vCantidadPendienteParcialFact
        End Get
        Set(ByVal value As Decimal)
            _vCantidadPendienteParcialFact = value
        End Set
    End Property

    Private _vCantidadPendienteParcialRemito
    Public Property vCantidadPendienteParcialRemito() As Decimal
        Get
            Return _vCantidadPendienteParcialRemito
        End Get
        Set(ByVal value As Decimal)
            _vCantidadPendienteParcialRemito = value
        End Set
    End Property

    ''' <summary>
    ''' Counts links to any remito line, annulled remitos included, unlike the pending-quantity
    ''' properties.
    ''' </summary>
    Public ReadOnly Property tieneRemitosAsociados As Boolean
        Get
            If lst_ordencompra_linea_comprobante_linea.Exists(Function(x) x.remito_linea_id > 0) Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Counts links to any factura line, annulled facturas included.
    ''' </summary>
    Public ReadOnly Property tieneFacturasAsociadas As Boolean
        Get
            If lst_ordencompra_linea_comprobante_linea.Exists(Function(x) x.factura_linea_id > 0) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property vCantidad() As Decimal
        Get
            Return cantidad
        End Get
    End Property

    ''' <summary>
    ''' Reads through the lazy Producto, so the first call may query the database for the product.
    ''' </summary>
    Public ReadOnly Property vCodBarra() As String
        Get
            Return Producto.cod_bar
        End Get
    End Property

    Public ReadOnly Property vDescripcionProd() As String
        Get
            Return Producto.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Starts from vCantidadRecibida and subtracts the same invoiced links as
    ''' v_CantidadPendienteFacturaLinea; 8 received with 5 invoiced gives 3.
    ''' </summary>
    Public ReadOnly Property vCantidadPendienteARecibirFact As Decimal
        Get
            Dim cantidadPendiente As Decimal = vCantidadRecibida
            Dim cantidadFacs = lst_ordencompra_linea_comprobante_linea.Where(Function(x As ordencompra_linea_comprobante_linea) x.factura_linea_id <> 0 AndAlso x.Factura_linea.Factura.anulado = 0 AndAlso (x.remito_linea_id <> 0 AndAlso Not x.Remito_linea.Remito.anulado)) _
                .Sum(Function(x As ordencompra_linea_comprobante_linea) x.cantidad)
            cantidadPendiente = cantidadPendiente - cantidadFacs
            Return cantidadPendiente
        End Get
    End Property
    ''' <summary>
    ''' Received quantity minus the quantities on links to non-annulled remitos; nothing here stops
    ''' the result going below zero.
    ''' </summary>
    Public ReadOnly Property vCantidadPendienteARecibirRemito As Decimal
        Get
            Dim cantidadPendiente As Decimal = vCantidadRecibida
            Dim cantidadRems = lst_ordencompra_linea_comprobante_linea.Where(Function(x As ordencompra_linea_comprobante_linea) x.remito_linea_id <> 0 AndAlso Not x.Remito_linea.Remito.anulado) _
                .Sum(Function(x As ordencompra_linea_comprobante_linea) x.cantidad)
            cantidadPendiente = cantidadPendiente - cantidadRems
            Return cantidadPendiente
        End Get
    End Property

    ''' <summary>
    ''' vCantRecibida and vCargada are values that callers set directly. vCantRecibida is separate
    ''' from the computed vCantidadRecibida below.
    ''' </summary>
    Private _vCantRecibida As Decimal
    Public Property vCantRecibida() As Decimal
        Get
            Return _vCantRecibida
        End Get
        Set(ByVal value As Decimal)
            _vCantRecibida = value
        End Set
    End Property
    Private _vCargada As Boolean
    Public Property vCargada() As Boolean
        Get
            Return _vCargada
        End Get
        Set(ByVal value As Boolean)
            _vCargada = value
        End Set
    End Property
    ''' <summary>
    ''' Received quantity is the sum over links that carry neither a factura line nor a remito line;
    ''' with no such links it is 0.
    ''' </summary>
    Public ReadOnly Property vCantidadRecibida() As Decimal
        Get
            Return lst_ordencompra_linea_comprobante_linea.Where(Function(x) x.factura_linea_id = 0 AndAlso x.remito_linea_id = 0).Sum(Function(x) x.cantidad)
        End Get
    End Property
#End Region

End Class
