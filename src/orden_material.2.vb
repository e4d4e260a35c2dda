' Maps one material line of an order between the orden_material table and an object, and derives
' display strings, costs and ratios from it. The shared loaders build a SELECT from the CAMPOS
' column list and fill a DataTable. CargarLista then turns each row into an object through
' CargarFila, which maps DBNull to 0 or an empty string. Related objects load lazily on first
' read. The order, the invoice link and the extraordinary orders are queried over the session
' connection, while the material and the promotion line come from cached lists in ClsEnumerados.
' Insert, Update, InsertUpdate and Delete each open the connection if it is closed, then either
' join the caller's transaction or run and finish their own.
Imports MySql.Data.MySqlClient
''' <summary>
''' Objects start blank from New and are filled by CargarFila, FillByorden_material or direct
''' property sets; items with pertenece "CLIENTE" count as zero in the cost and subtotal properties.
''' </summary>
Public Class orden_material
    Private _id As Integer
    Private _cantidad As Decimal
    Private _importe As Decimal
    Private _pertenece As String
    Private _bonificacion As Decimal
    Private _orden_id As Integer
    Private _material_id As Integer
    Private _promocion_linea_id As Integer
    ''' <summary>
    ''' Not read or written by any SQL here; only Clone carries it over to the copy.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Cached related objects: Nothing means not loaded yet, and each getter below fills its field
    ''' on first read and keeps that object until the setter replaces it.
    ''' </summary>
    Private _Orden As modEntities.orden
    Private _Material As modEntities.material
    Private _FacturaLineaOrden As modEntities.factura_linea_orden
    Private _PromocionLinea As modEntities.promocion_linea
    Private _lstOrdenExtraordinaria As List(Of modEntities.orden_extraordinaria)

    ''' <summary>
    ''' Builds "description (rate%): amount" from the promotion line. For example, descripcion
    ''' "Verano", tipo PORCENTAJE, descuento 10 and bonificacion 25 give "Verano (10.00%): "
    ''' followed by 25 in the current culture's currency format. When the promotion line's id is not
    ''' positive, the result is an empty string.
    ''' </summary>
    Public ReadOnly Property vPromocionImp As String
        Get
            Dim res As String = ""
            With PromocionLinea
                If .id > 0 Then
                    res = .descripcion
                    ' Only percentage promotions show the rate; any other tipo shows just the
                    ' description and the amount.
                    If .tipo = "PORCENTAJE" Then
                        res = res + " (" + String.Format("{0:N2}", .descuento) + "%)"
                    End If
                    res = res + ": " + String.Format("{0:c}", bonificacion)
                End If
            End With
            Return res
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property vAsignado() As Boolean
        Get
            ' True when any line of the parent order holds an extraordinary-order entry whose
            ' orden_material_id equals this row's id. Reading it forces the lazy Orden load, which
            ' may query the database.
            Return Orden.lst_OrdenLinea.Exists(Function(x)
                                             Return x.lst_orden_extraordinaria.Exists(Function(y)
                                                                                          Return y.orden_material_id = Me.id
                                                                                      End Function)

                                         End Function)

        End Get
    End Property
    ''' <summary>
    ''' Forces the lazy Orden load on first use.
    ''' </summary>
    Public ReadOnly Property v_OrdenNro() As String
        Get
            Return Me.Orden.nro_orden
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property v_costo() As Decimal
        Get
            ' Cost at the material's list price, e.g. cantidad 3 × v_Precio 12.50 = 37.50;
            ' client-owned items cost 0 whatever their quantity.
            If pertenece = "CLIENTE" Then
                Return 0
            Else
                Return cantidad * Material.v_Precio
            End If
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property v_costoJC() As String
        Get
            ' The cost is rounded to two decimals before it goes to codJulioCesar, so 37.456 is
            ' passed as 37.46; the string that call returns is the result.
            Return modFunciones.FuncUtiles.codJulioCesar(Math.Round(Me.v_costo, 2))
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property v_material() As String

        Get
            Return Me.Material.material
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property v_materialImporte() As String

        Get
            ' Text such as "(2 Name) $ 90" for cantidad 2, importe 100 and bonificacion 10. CStr
            ' formats the numbers with the current culture and whatever scale the Decimal holds.
            Return "(" + CStr(cantidad) + " " + Material.material + ") $ " + CStr(vSubTotal)
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property v_MaterialPerteneceImporte() As String

        Get
            ' Same as v_materialImporte with the owner added; client-owned items show $ 0 because
            ' vSubTotal is 0 for them.
            Return "(" + CStr(cantidad) + " " + Material.material + " - " + pertenece + ") $ " + CStr(vSubTotal)
        End Get
    End Property
    Public ReadOnly Property v_MaterialPerteneceCosto() As String

        Get
            ' Same layout as v_MaterialPerteneceImporte, but ends with the string from v_costoJC
            ' instead of the subtotal.
            Return "(" + CStr(cantidad) + " " + Material.material + " - " + pertenece + ") $ " + v_costoJC
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property v_delCliente() As String
        Get
            ' Returns "Si" for client-owned items and a single space otherwise.
            If Me.pertenece = "CLIENTE" Then
                Return "Si"
            Else
                Return " "
            End If
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property vCotizacion() As Decimal
        Get
            ' Delegates to the material, so it triggers the lazy Material lookup.
            Return Me.Material.v_cotizacion
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property vSubTotal() As Decimal
        Get
            ' Net charge for the line, e.g. importe 100 − bonificacion 10 = 90. It is not clamped,
            ' so a bonificacion above importe gives a negative subtotal. Client-owned items give
            ' 0.
            If Me.pertenece = "CLIENTE" Then
                Return 0
            Else
                Return Me.importe - Me.bonificacion
            End If
        End Get
    End Property

    'Campo auxiliar:
    Public ReadOnly Property vCoeficiente() As Decimal
        Get
            ' Ratio of the charged amount to list cost, e.g. importe 110, cantidad 2, precio 50
            ' gives 1.1. A zero price or a zero quantity yields 0.
            If Material.v_Precio <> 0 AndAlso cantidad <> 0 Then
                ' Uses importe before bonificacion is subtracted, so the ratio reflects the gross
                ' charge.
                Return importe / (cantidad * Material.v_Precio)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loads the rows of several orders in one query. An empty id list returns an empty list
    ''' without touching the database.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(OrdenIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of modEntities.orden_material)
        Using myCommand As New MySqlCommand
            Dim Lista As New List(Of modEntities.orden_material)
            If OrdenIDs.Count > 0 Then
                With myCommand
                    Dim ids As String
                    For Each J In OrdenIDs
                        ' ids starts as Nothing, which VB concatenation treats as empty; {5, 8,
                        ' 13} builds "5,8,13,".
                        ids = ids + CStr(J) + ","
                    Next
                    ' Drops the trailing comma; Count > 0 guarantees there is one. The text holds
                    ' only Integer digits, minus signs and commas.
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " + modEntities.orden_material.CAMPOS + " FROM orden_material o" + vbCrLf +
                                   " WHERE orden_id IN (" + ids + ")"
                    .Connection = _Conexion
                    Dim myDA As New MySqlDataAdapter(myCommand)
                    Dim myDt As New DataTable
                    myDA.Fill(myDt)
                    CargarLista(myDt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns precio × cantidad × coeficiente, rounded away from zero. For example, 10.25 × 3 ×
    ''' 1.1 = 33.825 gives 33.83 with two decimals, or 34 when the parameter asks for whole numbers.
    ''' </summary>
    Public Shared Function CalcularPrecio(precio As Decimal, cantidad As Decimal, coeficiente As Decimal) As Decimal
        Dim valorRedondeo As Integer = 2
        ' Reads the setting "PRECIO MATERIAL REDONDO" through parametro.GetValor, passing "0" as
        ' its second argument.
        Dim esMaterialRedondo = parametro.GetValor("PRECIO MATERIAL REDONDO", "0", "Indica si el precio de los materiales será redondeado a un número entero. 1=Sí; 0=No.", ClsEnumerados.Acceso.ALTO, "SERVICIO")
        ' Only the exact string "1" switches to whole-number rounding; any other value keeps two
        ' decimals.
        If "1" = esMaterialRedondo Then valorRedondeo = 0
        Return Math.Round((precio * cantidad) * coeficiente, valorRedondeo, MidpointRounding.AwayFromZero)
    End Function

    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(value As Integer)
            Me._id = value
        End Set
    End Property

    Public Property cantidad() As Decimal
        Get
            Return Me._cantidad
        End Get
        Set(value As Decimal)
            Me._cantidad = value
        End Set
    End Property

    Public Property importe() As Decimal
        Get
            Return Me._importe
        End Get
        Set(value As Decimal)
            Me._importe = value
        End Set
    End Property

    ''' <summary>
    ''' Compared against "CLIENTE" by the derived properties and sent to the database as an Enum
    ''' parameter, so it must hold a value the column accepts.
    ''' </summary>
    Public Property pertenece() As String
        Get
            Return Me._pertenece
        End Get
        Set(value As String)
            Me._pertenece = value
        End Set
    End Property

    Public Property bonificacion() As Decimal
        Get
            Return Me._bonificacion
        End Get
        Set(value As Decimal)
            Me._bonificacion = value
        End Set
    End Property

    Public Property orden_id() As Integer
        Get
            Return Me._orden_id
        End Get
        Set(value As Integer)
            Me._orden_id = value
        End Set
    End Property

    Public Property material_id() As Integer
        Get
            Return Me._material_id
        End Get
        Set(value As Integer)
            Me._material_id = value
        End Set
    End Property

    ''' <summary>
    ''' 0 means no promotion: the save methods write it as NULL, and CargarFila reads NULL back as
    ''' 0.
    ''' </summary>
    Public Property promocion_linea_id() As Integer
        Get
            Return Me._promocion_linea_id
        End Get
        Set(value As Integer)
            Me._promocion_linea_id = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' On first read, creates an orden and fills it by orden_id over the session connection.
    ''' Changing orden_id afterwards does not refresh the cached object; assign Orden or Nothing to
    ''' reset it.
    ''' </summary>
    Public Property Orden() As modEntities.orden
        Get
            If _Orden Is Nothing Then
                Me._Orden = New modEntities.orden
                With ClsVariablesSesion.Instancia
                    Me._Orden.FillByorden(_orden_id, .getConn)
                End With
            End If
            Return _Orden
        End Get
        Set(value As modEntities.orden)
            Me._Orden = value
        End Set
    End Property

    ''' <summary>
    ''' Looks the material up in the cached list from ClsEnumerados rather than the database. When
    ''' material_id is 0 or not found, a new blank material is returned and cached, so setting
    ''' material_id later has no effect until this property is reset.
    ''' </summary>
    Public Property Material() As modEntities.material
        Get
            If _Material Is Nothing Then
                Me._Material = New modEntities.material
                If Me._material_id > 0 Then
                    Dim ObjAuxiliar As modEntities.material
                    ObjAuxiliar = ClsEnumerados.Instancia.lstMaterial.Find(Function(x)
                                                                               Return x.id = _material_id
                                                                           End Function)
                    If ObjAuxiliar IsNot Nothing Then
                        Me._Material = ObjAuxiliar
                    End If
                End If
            End If
            Return _Material
        End Get
        Set(value As modEntities.material)
            Me._Material = value
        End Set
    End Property

    ''' <summary>
    ''' Queries the invoice link by this row's id. Unsaved rows (id 0) get a blank object without a
    ''' query, and that blank stays cached after Insert assigns an id.
    ''' </summary>
    Public Property FacturaLineaOrden() As modEntities.factura_linea_orden
        Get
            If _FacturaLineaOrden Is Nothing Then
                Me._FacturaLineaOrden = New modEntities.factura_linea_orden
                If Me.id > 0 Then
                    With ClsVariablesSesion.Instancia
                        Me._FacturaLineaOrden.FillByOrdenMaterial(Me.id, .getConn)
                    End With
                End If
            End If
            Return _FacturaLineaOrden
        End Get
        Set(value As modEntities.factura_linea_orden)
            Me._FacturaLineaOrden = value
        End Set
    End Property
    ''' <summary>
    ''' Same cached-list lookup as Material, against lstPromocionLinea. A missing or zero
    ''' promocion_linea_id leaves a blank promotion line, which vPromocionImp then renders as an
    ''' empty string.
    ''' </summary>
    Public Property PromocionLinea() As modEntities.promocion_linea
        Get
            If _PromocionLinea Is Nothing Then
                Me._PromocionLinea = New modEntities.promocion_linea
                If Me._promocion_linea_id > 0 Then
                    Dim ObjAuxiliar As modEntities.promocion_linea
                    ObjAuxiliar = ClsEnumerados.Instancia.lstPromocionLinea.Find(Function(x)
                                                                              Return x.id = promocion_linea_id
                                                                                 End Function)
                    If ObjAuxiliar IsNot Nothing Then
                        Me._PromocionLinea = ObjAuxiliar
                    End If
                End If
            End If
            Return _PromocionLinea
        End Get
        Set(value As modEntities.promocion_linea)
            Me._PromocionLinea = value
        End Set
    End Property


    ''' <summary>
    ''' Unsaved rows get an empty list. Otherwise the list is replaced by the result of
    ''' FillListByOrden_material for this row's id.
    ''' </summary>
    Public Property lstOrdenExtraordinaria() As List(Of modEntities.orden_extraordinaria)
        Get
            If _lstOrdenExtraordinaria Is Nothing Then
                Me._lstOrdenExtraordinaria = New List(Of modEntities.orden_extraordinaria)
                If Me.id > 0 Then
                    With ClsVariablesSesion.Instancia
                        Me._lstOrdenExtraordinaria = modEntities.orden_extraordinaria.FillListByOrden_material(Me.id, .getConn)
                    End With
                End If
            End If
            Return _lstOrdenExtraordinaria
        End Get
        Set(value As List(Of modEntities.orden_extraordinaria))
            Me._lstOrdenExtraordinaria = value
        End Set
    End Property


    ''' <summary>
    ''' Every column carries the alias o, so each SELECT here must alias orden_material as o.
    ''' CargarFila reads these same columns by their bare names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "o.id,o.cantidad,o.importe,o.pertenece,o.bonificacion,o.orden_id,o.material_id,o.promocion_linea_id"
        End Get
    End Property
    ''' <summary>
    ''' Sets every persisted field to its empty default. Related objects stay Nothing so their
    ''' getters load on demand, and EstadoFila keeps the Char default.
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
    ''' Loads every row of the table without a filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modEntities.orden_material)
        Using myCommand As New MySqlCommand
            Dim Lista As New List(Of modEntities.orden_material)
            With myCommand
                .CommandText = "SELECT " + CAMPOS +
                  " FROM orden_material o"
                .Connection = _Conexion
                Dim myDA As New MySqlDataAdapter(myCommand)
                Dim myDt As New DataTable
                myDA.Fill(myDt)
                CargarLista(myDt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads the lines of one order through a bound parameter.
    ''' </summary>
    Public Shared Function FillListByOrden(orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.orden_material)
        Using myCommand As New MySqlCommand
            Dim Lista As New List(Of modEntities.orden_material)
            With myCommand
                .CommandText = "SELECT " + CAMPOS +
                  " FROM orden_material o" + vbCrLf
                ' The vbCrLf added above separates the FROM clause from this WHERE.
                .CommandText += "WHERE o.orden_id = ?orden_id"
                .Parameters.AddWithValue("?orden_id", orden_id)
                .Connection = _Conexion
                Dim myDA As New MySqlDataAdapter(myCommand)
                Dim myDt As New DataTable
                myDA.Fill(myDt)
                CargarLista(myDt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads every order line that uses the given material.
    ''' </summary>
    Public Shared Function FillListByMaterial(material_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.orden_material)
        Using myCommand As New MySqlCommand
            Dim Lista As New List(Of modEntities.orden_material)
            With myCommand
                .CommandText = "SELECT " + CAMPOS +
                  " FROM orden_material o" + vbCrLf
                .CommandText += "WHERE material_id = ?material_id"
                .Parameters.AddWithValue("?material_id", material_id)
                .Connection = _Conexion
                Dim myDA As New MySqlDataAdapter(myCommand)
                Dim myDt As New DataTable
                myDA.Fill(myDt)
                CargarLista(myDt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it receives rather than creating one, so callers get an empty list when
    ''' the table has no rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.orden_material))
        If Dt.Rows.Count > 0 Then
            Dim myOrdenMaterial As modEntities.orden_material
            For Each myRow As DataRow In Dt.Rows
                myOrdenMaterial = New modEntities.orden_material
                CargarFila(myRow, myOrdenMaterial)
                Lista.Add(myOrdenMaterial)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies each column into the object, mapping DBNull to 0 or "". Cached related objects are
    ''' not touched, so an object refilled in place keeps the order, material and other relations it
    ''' had loaded before.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.orden_material)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("cantidad") IsNot DBNull.Value Then
            O.cantidad = CDec(Fila("cantidad"))
        Else
            O.cantidad = 0
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = 0
        End If
        If Fila("bonificacion") IsNot DBNull.Value Then
            O.bonificacion = CDec(Fila("bonificacion"))
        Else
            O.bonificacion = 0
        End If
        If Fila("pertenece") IsNot DBNull.Value Then
            O.pertenece = CStr(Fila("pertenece"))
        Else
            O.pertenece = ""
        End If
        If Fila("orden_id") IsNot DBNull.Value Then
            O.orden_id = CInt(Fila("orden_id"))
        Else
            O.orden_id = 0
        End If
        If Fila("material_id") IsNot DBNull.Value Then
            O.material_id = CInt(Fila("material_id"))
        Else
            O.material_id = 0
        End If
        If Fila("promocion_linea_id") IsNot DBNull.Value Then
            O.promocion_linea_id = CInt(Fila("promocion_linea_id"))
        Else
            O.promocion_linea_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Refills this object from the row with the given id; if none matches, the object is left as
    ''' it was.
    ''' </summary>
    Public Sub FillByorden_material(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using myCommand As New MySqlCommand
            With myCommand
                .CommandText = "SELECT " + CAMPOS +
                  " FROM orden_material o WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim myDa As New MySqlDataAdapter(myCommand)
                Dim myDt As New DataTable
                myDa.Fill(myDt)
                If myDt.Rows.Count > 0 Then
                    CargarFila(myDt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but none of the cached related objects, so the clone
    ''' loads its own relations lazily on first read.
    ''' </summary>
    Public Function Clone() As modEntities.orden_material
        Dim myObjeto As New modEntities.orden_material
        With myObjeto
            .id = Me.id
            .cantidad = Me.cantidad
            .importe = Me.importe
            .pertenece = Me.pertenece
            .bonificacion = Me.bonificacion
            .orden_id = Me.orden_id
            .material_id = Me.material_id
            .promocion_linea_id = Me.promocion_linea_id
            .EstadoFila = Me.EstadoFila
        End With
        Return myObjeto
    End Function
    ''' <summary>
    ''' Inserts without an id, reads the generated one from LastInsertedId, stores it in id and
    ''' returns it. With no caller transaction it begins, commits or rolls back its own; with one,
    ''' it leaves commit and rollback to the caller. Callers receive a plain Exception that carries
    ''' only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim myP As New MySqlParameter
        Dim myTran As MySqlTransaction
        Using myCommand As New MySqlCommand
            ' The connection is opened if needed but not closed here, so it stays open for the
            ' caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTran = _Conexion.BeginTransaction()
            Else
                myTran = _tran
            End If
            myCommand.Transaction = myTran
            myCommand.Connection = _Conexion
            Try
                With myCommand
                    .CommandText = "INSERT INTO orden_material (cantidad,importe,pertenece,bonificacion,orden_id,material_id,promocion_linea_id) VALUES (?cantidad,?importe,?pertenece,?bonificacion,?orden_id,?material_id,?promocion_linea_id)"
                    myP = .Parameters.Add("?cantidad", MySqlDbType.Decimal, 3)
                    myP.Value = cantidad
                    myP = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                    myP.Value = importe
                    myP = .Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                    myP.Value = pertenece
                    myP = .Parameters.Add("?bonificacion", MySqlDbType.Decimal, 10)
                    myP.Value = bonificacion
                    myP = .Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
                    myP.Value = orden_id
                    myP = .Parameters.Add("?material_id", MySqlDbType.UInt24, 5)
                    myP.Value = material_id
                    myP = .Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32, 10)
                    ' 0 is written as NULL so the column holds no promotion reference.
                    If promocion_linea_id = 0 Then
                        myP.Value = DBNull.Value
                    Else
                        myP.Value = promocion_linea_id
                    End If
                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then myTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute, since the Catch always rethrows.
            Me.id = CInt(myCommand.LastInsertedId)
            Return CInt(myCommand.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row matching id. It returns True even when no row matched;
    ''' failures throw instead of returning False.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim myP As New MySqlParameter
        Dim myTran As MySqlTransaction
        Using myCommand As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTran = _Conexion.BeginTransaction()
            Else
                myTran = _tran
            End If
            myCommand.Transaction = myTran
            myCommand.Connection = _Conexion
            Try
                With myCommand
                    .CommandText = "UPDATE orden_material SET cantidad=?cantidad,importe=?importe,pertenece=?pertenece,bonificacion=?bonificacion,orden_id=?orden_id,material_id=?material_id,promocion_linea_id=?promocion_linea_id WHERE id=?id"
                    myP = .Parameters.Add("?id", MySqlDbType.Int32, 10)
                    myP.Value = id
                    myP = .Parameters.Add("?cantidad", MySqlDbType.Decimal, 3)
                    myP.Value = cantidad
                    myP = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                    myP.Value = importe
                    myP = .Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                    myP.Value = pertenece
                    myP = .Parameters.Add("?bonificacion", MySqlDbType.Decimal, 10)
                    myP.Value = bonificacion
                    myP = .Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
                    myP.Value = orden_id
                    myP = .Parameters.Add("?material_id", MySqlDbType.UInt24, 5)
                    myP.Value = material_id
                    myP = .Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32, 10)
                    If promocion_linea_id = 0 Then
                        myP.Value = DBNull.Value
                    Else
                        myP.Value = promocion_linea_id
                    End If
                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then myTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
  ''' <summary>
  ''' Sends the current id. If a row with that key exists, ON DUPLICATE KEY UPDATE rewrites its
  ''' columns; otherwise a new row is inserted. Transaction handling and error rethrowing are the
  ''' same as in Insert.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim myP As New MySqlParameter
        Dim myTran As MySqlTransaction
        Using myCommand As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTran = _Conexion.BeginTransaction()
            Else
                myTran = _tran
            End If
            myCommand.Transaction = myTran
            myCommand.Connection = _Conexion
            Try
                With myCommand
                    .CommandText = "INSERT INTO orden_material (id,cantidad,importe,pertenece,bonificacion,orden_id,material_id,promocion_linea_id) VALUES (?id,?cantidad,?importe,?pertenece,?bonificacion,?orden_id,?material_id,?promocion_linea_id)" + vbCrLf +
                    " ON DUPLICATE KEY UPDATE cantidad=?cantidad,importe=?importe,pertenece=?pertenece,bonificacion=?bonificacion,orden_id=?orden_id,material_id=?material_id,promocion_linea_id=?promocion_linea_id"
                    myP = .Parameters.Add("?id", MySqlDbType.Int32, 10)
                    myP.Value = id
                    myP = .Parameters.Add("?cantidad", MySqlDbType.Decimal, 3)
                    myP.Value = cantidad
                    myP = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                    myP.Value = importe
                    myP = .Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                    myP.Value = pertenece
                    myP = .Parameters.Add("?bonificacion", MySqlDbType.Decimal, 10)
                    myP.Value = bonificacion
                    myP = .Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
                    myP.Value = orden_id
                    myP = .Parameters.Add("?material_id", MySqlDbType.UInt24, 5)
                    myP.Value = material_id
                    myP = .Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32, 10)
                    If promocion_linea_id = 0 Then
                        myP.Value = DBNull.Value
                    Else
                        myP.Value = promocion_linea_id
                    End If
                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then myTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id changes only when the driver reports a positive inserted id, but the raw value is
            ' returned in every case, so a return of 0 does not by itself mean failure.
            If myCommand.LastInsertedId > 0 Then Me.id = CInt(myCommand.LastInsertedId)
            Return CInt(myCommand.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row matching id and returns True even when no row matched. The object keeps its
    ''' id and field values afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim myP As New MySqlParameter
        Dim myTran As MySqlTransaction
        Using myCommand As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTran = _Conexion.BeginTransaction()
            Else
                myTran = _tran
            End If
            myCommand.Transaction = myTran
            myCommand.Connection = _Conexion
            Try
                With myCommand
                    .CommandText = "DELETE FROM orden_material WHERE id=?id"
                    myP = .Parameters.Add("?id", MySqlDbType.Int32, 10)
                    myP.Value = id
                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then myTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
