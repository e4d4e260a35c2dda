' Maps rows of the orden_material table (a material charged against an orden, with cantidad,
' importe, bonificacion and pertenece) to objects and writes them back. The static FillList
' methods run a SELECT over CAMPOS and fill a DataTable. They pass it to CargarLista, which
' creates one object per row and lets CargarFila copy every column. The related orden, material,
' promotion line, invoice link and extraordinary-order list are loaded on first read by their
' properties, either from the shared lists in ClsEnumerados or through the session connection.
' Insert, Update, InsertUpdate and Delete write the row inside the caller's transaction if one is
' passed, or else in a transaction they open and finish themselves.
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles

Public Class orden_material
    Private _id As Integer
    Private _cantidad As Decimal
    Private _importe As Decimal
    ''' <summary>
    ''' Compared against "CLIENTE" by v_costo, vSubTotal and v_delCliente; any other value,
    ''' including the empty default, counts as a row that is charged.
    ''' </summary>
    Private _pertenece As String
    Private _bonificacion As Decimal
    Private _orden_id As Integer
    Private _material_id As Integer
    ''' <summary>
    ''' Zero means no promotion: the write methods store it as NULL, and CargarFila turns a NULL
    ''' column back into 0.
    ''' </summary>
    Private _promocion_linea_id As Integer
    ''' <summary>
    ''' Copied by Clone, but none of the load or write methods read or set it.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Caches for the related objects; Nothing means not loaded yet, and each property getter fills
    ''' its cache on first read and keeps it until it is set again.
    ''' </summary>
    Private _Orden As orden
    Private _Material As material
    Private _FacturaLineaOrden As factura_linea_orden
    Private _PromocionLinea As promocion_linea
    Private _lstOrdenExtraordinaria As List(Of orden_extraordinaria)

    ''' <summary>
    ''' Builds display text for the promotion: it is empty unless PromocionLinea.id is positive,
    ''' otherwise it holds the descripcion, then a two-decimal percentage for PORCENTAJE types, then
    ''' bonificacion in currency format. For example, descuento 10 and bonificacion 5 under an en-US
    ''' culture append " (10.00%): $5.00".
    ''' </summary>
    Public ReadOnly Property vPromocionImp As String
        Get
            Dim promo = ""
            With PromocionLinea
                If .id > 0 Then
                    promo = .descripcion
                    ' Exact, case-sensitive match; other tipo values show only the description and
                    ' the amount.
                    If .tipo = "PORCENTAJE" Then
                        promo &= " (" & String.Format("{0:N2}", .descuento) & "%)"
                    End If
                    promo &= ": " & String.Format("{0:c}", bonificacion)
                End If
            End With
            Return promo
        End Get
    End Property

    Public ReadOnly Property vAsignado As Boolean
        Get
            ' True when any line in Orden.lst_OrdenLinea holds an extraordinary entry whose
            ' orden_material_id equals this object's id. Reading it loads Orden on first use, and
            ' with id 0 it matches entries whose orden_material_id is also 0.
            Return (Orden.lst_OrdenLinea.Exists(Function(x) x.lst_orden_extraordinaria.Exists(Function(y) y.orden_material_id = id)))
        End Get
    End Property

    Public ReadOnly Property v_OrdenNro As String
        Get
            ' Reading this can trigger a database query, because the Orden getter loads by
            ' orden_id on first access.
            Return Orden.nro_orden
        End Get
    End Property

    ''' <summary>
    ''' For example, cantidad 3 with v_Precio 12.50 gives 37.50, while a CLIENTE row gives 0
    ''' whatever the quantity.
    ''' </summary>
    Public ReadOnly Property v_costo As Decimal
        Get
            ' Devuelvo el costo, siempre y cuando el material no pertenezca al cliente
            Return If(pertenece = "CLIENTE", 0, cantidad * Material.v_Precio)
        End Get
    End Property

    Public ReadOnly Property v_costoJC As String
        Get
            ' The cost is rounded to two decimals before it goes to codJulioCesar, so fractions of
            ' a cent never reach it.
            Return codJulioCesar(Math.Round(v_costo, 2))
        End Get
    End Property

    Public ReadOnly Property v_material As String
        Get
            Return Material.material
        End Get
    End Property

    Public ReadOnly Property v_materialImporte As String
        Get
            ' Uses vSubTotal, so CLIENTE rows show "$ 0"; cantidad and the subtotal use default
            ' string conversion, so the decimal separator follows the current culture.
            Return "(" & cantidad & " " & Material.material & ") $ " & vSubTotal
        End Get
    End Property

    Public ReadOnly Property v_MaterialPerteneceImporte As String
        Get
            Return "(" & cantidad & " " & Material.material & " - " & pertenece & ") $ " & vSubTotal
        End Get
    End Property

    Public ReadOnly Property v_MaterialPerteneceCosto As String
        Get
            ' Same layout as v_MaterialPerteneceImporte, but it ends with the text from v_costoJC
            ' instead of the subtotal.
            Return "(" & cantidad & " " & Material.material & " - " & pertenece & ") $ " & v_costoJC
        End Get
    End Property

    Public ReadOnly Property v_delCliente As String
        Get
            ' Non-client rows get a single space rather than an empty string.
            Return If(pertenece = "CLIENTE", "Si", " ")
        End Get
    End Property

    Public ReadOnly Property vCotizacion As Decimal
        Get
            Return Material.v_cotizacion
        End Get
    End Property

    ''' <summary>
    ''' For example, importe 150 and bonificacion 20 give 130, and the same values on a CLIENTE row
    ''' give 0.
    ''' </summary>
    Public ReadOnly Property vSubTotal As Decimal
        Get
            ' Devuelvo subtotal solo si es del estudio
            ' caso contrario devuelvo cero
            Return If(pertenece = "CLIENTE", 0, importe - bonificacion)
        End Get
    End Property

    Public ReadOnly Property vCoeficiente As Decimal
        Get
            ' Ratio of the charged amount to list cost. For example, importe 150, cantidad 2 and
            ' v_Precio 50 give 1.5, and CalcularPrecio(50, 2, 1.5) returns 150 again. A zero list
            ' price or a zero quantity yields 0.
            Return If(Material.v_Precio <> 0 AndAlso cantidad <> 0, importe / (cantidad * Material.v_Precio), 0)
        End Get
    End Property

    ''' <summary>
    ''' Loads rows for several orden ids with a single IN query. An empty id list returns an empty
    ''' list without building or running a command.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(OrdenIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_material)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of orden_material)
            If OrdenIDs.Count > 0 Then
                With Comm
                    Dim strIds As String
                    For Each id As Integer In OrdenIDs
                        ' strIds starts as Nothing, which the & operator treats as empty, so
                        ' {3,7,9} builds "3,7,9," over three passes.
                        strIds &= id & ","
                    Next
                    ' Drops the trailing comma, giving "3,7,9"; the Count check above guarantees
                    ' at least one id was appended, so the string is never Nothing here.
                    strIds = strIds.Remove(strIds.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM orden_material o
 WHERE orden_id IN (" & strIds & ")"
                    .Connection = _Conexion

                    ' DataAdapter.Fill opens a closed connection for the query and closes it again
                    ' afterwards, so these readers don't need the connection to be open
                    ' beforehand.
                    Dim da As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, Lista)
                End With
            End If

            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Multiplies precio by cantidad and coeficiente and rounds half away from zero. For example,
    ''' 10.005 × 1 × 1 gives 10.01 where banker's rounding would give 10.00, and it gives 10 when
    ''' whole numbers are configured.
    ''' </summary>
    Public Shared Function CalcularPrecio(precio As Decimal, cantidad As Decimal, coeficiente As Decimal) As Decimal
        Dim decimales As Integer = 2
        ' The parameter is read on every call, so a change takes effect at once. Only the exact
        ' value "1" switches to zero decimals; anything else keeps two.
        If parametro.GetValor("PRECIO MATERIAL REDONDO", "0", "Indica si el precio de los materiales será redondeado a un número entero. 1=Sí; 0=No.", ClsEnumerados.Acceso.ALTO, "SERVICIO") = "1" Then
            decimales = 0
        End If
        Return Math.Round((precio * cantidad) * coeficiente, decimales, MidpointRounding.AwayFromZero)
    End Function

#Region "Propiedades"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property cantidad() As Decimal
        Get
            Return _cantidad
        End Get
        Set(ByVal Value As Decimal)
            _cantidad = Value
        End Set
    End Property
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal Value As Decimal)
            _importe = Value
        End Set
    End Property
    Public Property pertenece() As String
        Get
            Return _pertenece
        End Get
        Set(ByVal Value As String)
            _pertenece = Value
        End Set
    End Property
    Public Property bonificacion() As Decimal
        Get
            Return _bonificacion
        End Get
        Set(ByVal Value As Decimal)
            _bonificacion = Value
        End Set
    End Property
    Public Property orden_id() As Integer
        Get
            Return _orden_id
        End Get
        Set(ByVal Value As Integer)
            _orden_id = Value
        End Set
    End Property
    Public Property material_id() As Integer
        Get
            Return _material_id
        End Get
        Set(ByVal Value As Integer)
            _material_id = Value
        End Set
    End Property
    Public Property promocion_linea_id() As Integer
        Get
            Return _promocion_linea_id
        End Get
        Set(ByVal Value As Integer)
            _promocion_linea_id = Value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads the orden by _orden_id with the session connection on first read and then keeps it.
    ''' Later changes to orden_id do not refresh it, and setting Orden does not change orden_id.
    ''' </summary>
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
    ''' Looks the material up only in ClsEnumerados.Instancia.lstMaterial, never in the database.
    ''' When material_id is 0 or not in that list, an empty material is cached and returned, and
    ''' later reads won't retry even if material_id changes.
    ''' </summary>
    Public Property Material As material
        Get
            If _Material Is Nothing Then
                _Material = New material

                If _material_id > 0 Then
                    'Busco primero en el listado general
                    Dim M = ClsEnumerados.Instancia.lstMaterial.Find(Function(x) x.id = _material_id)
                    If Not M Is Nothing Then
                        _Material = M
                    End If
                End If
            End If
            Return _Material
        End Get
        Set(value As material)
            _Material = value
        End Set
    End Property
    ''' <summary>
    ''' Keyed on this row's id, so reading it while id is 0 caches an empty instance that stays
    ''' empty after a later Insert, until it is set explicitly.
    ''' </summary>
    Public Property FacturaLineaOrden As factura_linea_orden
        Get
            If _FacturaLineaOrden Is Nothing Then
                _FacturaLineaOrden = New factura_linea_orden
                If id > 0 Then
                    _FacturaLineaOrden.FillByOrdenMaterial(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _FacturaLineaOrden
        End Get
        Set(value As factura_linea_orden)
            _FacturaLineaOrden = value
        End Set
    End Property
    ''' <summary>
    ''' Resolved only from ClsEnumerados.Instancia.lstPromocionLinea; like Material, a missing id
    ''' leaves an empty instance cached. vPromocionImp treats a result whose id is not positive as
    ''' no promotion.
    ''' </summary>
    Public Property PromocionLinea As promocion_linea
        Get
            If _PromocionLinea Is Nothing Then
                _PromocionLinea = New promocion_linea
                If _promocion_linea_id > 0 Then
                    Dim promo = ClsEnumerados.Instancia.lstPromocionLinea.Find(Function(x) x.id = promocion_linea_id)
                    If Not promo Is Nothing Then
                        _PromocionLinea = promo
                    End If
                End If
            End If
            Return _PromocionLinea
        End Get
        Set(value As promocion_linea)
            _PromocionLinea = value
        End Set
    End Property
    Public Property lstOrdenExtraordinaria As List(Of orden_extraordinaria)
        Get
            If _lstOrdenExtraordinaria Is Nothing Then
                _lstOrdenExtraordinaria = New List(Of orden_extraordinaria)
                If id > 0 Then
                    ' The empty list created above is replaced by the loaded one only for saved
                    ' rows, so unsaved rows keep an empty list that is never refilled.
                    _lstOrdenExtraordinaria = orden_extraordinaria.FillListByOrden_material(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstOrdenExtraordinaria
        End Get
        Set(value As List(Of orden_extraordinaria))
            _lstOrdenExtraordinaria = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Every SELECT here uses this list with the alias o, and CargarFila reads these exact column
    ''' names. A new column must be added here, in CargarFila, in the three write statements and in
    ''' Clone.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "o.id,o.cantidad,o.importe,o.pertenece,o.bonificacion,o.orden_id,o.material_id,o.promocion_linea_id"
        End Get
    End Property

    ''' <summary>
    ''' Starts with zero ids and an empty pertenece, which counts as charged. The related objects
    ''' stay Nothing so their getters load them on demand.
    ''' </summary>
    Public Sub New()
        id = 0
        cantidad = 0
        importe = 0
        pertenece = ""
        bonificacion = 0
        orden_id = 0
        material_id = 0
        promocion_linea_id = 0
    End Sub

    ''' <summary>
    ''' Reads every row of the table with no filter or ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_material)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of orden_material)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_material o"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByOrden(orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_material)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of orden_material)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_material o
" &
                    "WHERE o.orden_id = ?orden_id"
                ' The value is sent as a parameter rather than joined into the SQL text.
                .Parameters.AddWithValue("?orden_id", orden_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByMaterial(material_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_material)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of orden_material)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_material o
" &
                    "WHERE material_id = ?material_id"
                .Parameters.AddWithValue("?material_id", material_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given instead of replacing it, so callers pass a new list. An
    ''' empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_material))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim OBJ As New orden_material

                CargarFila(Fila, OBJ)

                Lista.Add(OBJ)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column into the object, turning DBNull into 0 or an empty string, so pertenece
    ''' loaded from the database is never Nothing. The cached related objects are not touched, so
    ''' reloading into an existing object keeps any Orden or Material loaded for earlier ids.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_material)
        If Fila("id") IsNot DBNull.Value Then
            ' Assigning the Object returned by the row to a typed property relies on late-bound
            ' conversion, so a column type that cannot convert raises an error here.
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Fila("cantidad") IsNot DBNull.Value Then
            O.cantidad = Fila("cantidad")
        Else
            O.cantidad = 0
        End If

        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0
        End If

        If Fila("bonificacion") IsNot DBNull.Value Then
            O.bonificacion = Fila("bonificacion")
        Else
            O.bonificacion = 0
        End If

        If Fila("pertenece") IsNot DBNull.Value Then
            O.pertenece = Fila("pertenece")
        Else
            O.pertenece = ""
        End If

        If Fila("orden_id") IsNot DBNull.Value Then
            O.orden_id = Fila("orden_id")
        Else
            O.orden_id = 0
        End If

        If Fila("material_id") IsNot DBNull.Value Then
            O.material_id = Fila("material_id")
        Else
            O.material_id = 0
        End If

        If Fila("promocion_linea_id") IsNot DBNull.Value Then
            O.promocion_linea_id = Fila("promocion_linea_id")
        Else
            O.promocion_linea_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Reloads this object from the row with the given id. When no row matches, all fields keep
    ''' their current values.
    ''' </summary>
    Public Sub FillByorden_material(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_material o WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If

            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar fields, including id and EstadoFila, but not the cached related objects,
    ''' so the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As orden_material
        Dim Entidad As New orden_material
        Entidad.id = id
        Entidad.cantidad = cantidad
        Entidad.importe = importe
        Entidad.pertenece = pertenece
        Entidad.bonificacion = bonificacion
        Entidad.orden_id = orden_id
        Entidad.material_id = material_id
        Entidad.promocion_linea_id = promocion_linea_id
        Entidad.EstadoFila = EstadoFila


        Return Entidad
    End Function

    ''' <summary>
    ''' Opens the connection if it is closed. Without a caller's transaction it commits on success
    ''' or rolls back on failure itself; with one, commit and rollback are left to the caller. Any
    ''' error is thrown again as a plain Exception with only the message, so the original type and
    ''' stack trace are lost.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _CMD_Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If

            myCmd.Transaction = myTrans
            myCmd.Connection = _Conexion

            Try
                ' id is left out so the database assigns it; the new value is read back from
                ' LastInsertedId after the statement runs.
                myCmd.CommandText = "INSERT INTO orden_material (cantidad,importe,pertenece,bonificacion,orden_id,material_id,promocion_linea_id) VALUES (?cantidad,?importe,?pertenece,?bonificacion,?orden_id,?material_id,?promocion_linea_id)"

                _CMD_Param = myCmd.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 3)
                _CMD_Param.Value = Me.cantidad

                _CMD_Param = myCmd.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                _CMD_Param.Value = Me.importe

                _CMD_Param = myCmd.Parameters.Add("?pertenece", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                _CMD_Param.Value = Me.pertenece

                _CMD_Param = myCmd.Parameters.Add("?bonificacion", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                _CMD_Param.Value = Me.bonificacion

                _CMD_Param = myCmd.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _CMD_Param.Value = Me.orden_id

                _CMD_Param = myCmd.Parameters.Add("?material_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                _CMD_Param.Value = Me.material_id

                _CMD_Param = myCmd.Parameters.Add("?promocion_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' Zero is written as NULL, which CargarFila maps back to 0 on the next load.
                If Me.promocion_linea_id = 0 Then _CMD_Param.Value = DBNull.Value Else _CMD_Param.Value = Me.promocion_linea_id

                myCmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    myTrans.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try


            ' LastInsertedId is a Long narrowed to Integer here, and the same value is returned to
            ' the caller.
            Me.id = myCmd.LastInsertedId

            Return myCmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every column of the row matching id, using the same transaction handling as
    ''' Insert. It returns True whenever no exception occurs, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _CMD_Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If

            myCmd.Transaction = myTrans
            myCmd.Connection = _Conexion

            Try
                myCmd.CommandText = "UPDATE orden_material SET cantidad=?cantidad,importe=?importe,pertenece=?pertenece,bonificacion=?bonificacion,orden_id=?orden_id,material_id=?material_id,promocion_linea_id=?promocion_linea_id WHERE id=?id"
                _CMD_Param = myCmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                _CMD_Param.Value = Me.id

                _CMD_Param = myCmd.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 3)
                _CMD_Param.Value = Me.cantidad

                _CMD_Param = myCmd.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                _CMD_Param.Value = Me.importe

                _CMD_Param = myCmd.Parameters.Add("?pertenece", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                _CMD_Param.Value = Me.pertenece

                _CMD_Param = myCmd.Parameters.Add("?bonificacion", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                _CMD_Param.Value = Me.bonificacion

                _CMD_Param = myCmd.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _CMD_Param.Value = Me.orden_id

                _CMD_Param = myCmd.Parameters.Add("?material_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                _CMD_Param.Value = Me.material_id

                _CMD_Param = myCmd.Parameters.Add("?promocion_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.promocion_linea_id = 0 Then _CMD_Param.Value = DBNull.Value Else _CMD_Param.Value = Me.promocion_linea_id

                myCmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    myTrans.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try


            Return True
        End Using
    End Function

    ''' <summary>
    ''' Sends id explicitly: when a row with that key already exists, ON DUPLICATE KEY UPDATE
    ''' overwrites its other columns instead of failing. The transaction and error handling follow
    ''' Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, _
                                Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _CMD_Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If

            myCmd.Transaction = myTrans
            myCmd.Connection = _Conexion

            Try
                myCmd.CommandText = "INSERT INTO orden_material (id,cantidad,importe,pertenece,bonificacion,orden_id,material_id,promocion_linea_id) VALUES (?id,?cantidad,?importe,?pertenece,?bonificacion,?orden_id,?material_id,?promocion_linea_id)
 ON DUPLICATE KEY UPDATE cantidad=?cantidad,importe=?importe,pertenece=?pertenece,bonificacion=?bonificacion,orden_id=?orden_id,material_id=?material_id,promocion_linea_id=?promocion_linea_id"
                _CMD_Param = myCmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                _CMD_Param.Value = Me.id

                _CMD_Param = myCmd.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 3)
                _CMD_Param.Value = Me.cantidad

                _CMD_Param = myCmd.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                _CMD_Param.Value = Me.importe

                _CMD_Param = myCmd.Parameters.Add("?pertenece", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                _CMD_Param.Value = Me.pertenece

                _CMD_Param = myCmd.Parameters.Add("?bonificacion", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                _CMD_Param.Value = Me.bonificacion

                _CMD_Param = myCmd.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _CMD_Param.Value = Me.orden_id

                _CMD_Param = myCmd.Parameters.Add("?material_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                _CMD_Param.Value = Me.material_id

                _CMD_Param = myCmd.Parameters.Add("?promocion_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.promocion_linea_id = 0 Then _CMD_Param.Value = DBNull.Value Else _CMD_Param.Value = Me.promocion_linea_id

                myCmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    myTrans.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' id is replaced only when LastInsertedId is positive, so a result of 0 leaves the
            ' current id in place.
            If myCmd.LastInsertedId > 0 Then
                Me.id = myCmd.LastInsertedId
            End If

            Return myCmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row matching id, using the same transaction handling as Insert. It returns True
    ''' even when no row matched, and it leaves this object's fields and caches unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, _
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If

            myCmd.Transaction = myTrans
            myCmd.Connection = _Conexion

            Try
                myCmd.CommandText = "DELETE FROM orden_material WHERE id=?id"
                myCmd.Parameters.Add("?id", MySqlDbType.Int32, 10).Value = Me.id
                myCmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using

    End Function

End Class
