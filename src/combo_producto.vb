' Maps rows of the combo_producto table to objects that link a combo to one of its products, with
' quantity and weighting, and adds derived price, bonus and stock values used at the point of
' sale. The shared Fill methods build SELECT text from CAMPOS, tabla and prefijo, fill a DataTable
' and hand each row to CargarLista and CargarFila, which leave column mapping to dbTABLAS. Insert,
' update and delete also go through dbTABLAS, keyed on the table name. Producto and Combo are
' loaded lazily through the session connection and cached, while vlstProdStock queries stock again
' on every read. Extra named values live in an adicional helper bound to this instance.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos

Public Class combo_producto

#Region "Atributos"
    Private _combo_id As Int32
    Private _cantidad As System.Decimal
    Private _ponderacion As System.Decimal
    Private _producto_id As Int32
    Private _adicionales As String
    Private _EstadoFila As Char
#End Region

#Region "Propiedades"
    Public Property combo_id() As Int32
        Get
            Return _combo_id
        End Get
        Set(ByVal value As Int32)
            _combo_id = value
        End Set
    End Property
    Public Property cantidad() As System.Decimal
        Get
            Return _cantidad
        End Get
        Set(ByVal value As System.Decimal)
            _cantidad = value
        End Set
    End Property
    Public Property ponderacion() As System.Decimal
        Get
            Return _ponderacion
        End Get
        Set(ByVal value As System.Decimal)
            _ponderacion = value
        End Set
    End Property

    Public Property producto_id() As Int32
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Int32)
            _producto_id = value
        End Set
    End Property
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' The object is created once and then cached. When producto_id is 0 or negative, an
            ' empty producto is returned without querying. A later change to producto_id does not
            ' reload it unless the property is first set to Nothing.
            If _Producto Is Nothing Then
                _Producto = New producto
                If Me._producto_id > 0 Then
                    _Producto.FillByproducto(Me._producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property

    Private _Combo As combo
    Public Property Combo As combo
        Get
            ' Same lazy pattern as Producto. A combo_id of 0 or less yields an empty combo. The
            ' cached instance survives later changes to combo_id.
            If _Combo Is Nothing Then
                _Combo = New combo
                If Me._combo_id > 0 Then
                    _Combo.FillByCombo(Me._combo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Combo
        End Get
        Set(ByVal value As combo)
            _Combo = value
        End Set
    End Property
#End Region

#Region "Funciones Generadas"
    ''' <summary>
    ''' The table name is the key passed to every dbTABLAS call, so the column list, the alias and
    ''' all CRUD operations follow from this one string.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "combo_producto"
        End Get
    End Property

    ''' <summary>
    ''' The prefix is written after the table name in every FROM clause, so it acts as the table
    ''' alias. The IN filters below also use it to qualify their columns.
    ''' </summary>
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas((tabla))
        End Get
    End Property

    ''' <summary>
    ''' The optional nullable flags are forwarded unchanged to dbTABLAS.misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary? As Boolean = Nothing, Optional ByVal esAutoIncrement? As Boolean = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' VB runs field initializers before the constructor body, so _adicional already exists and
    ''' points at this instance when dbTABLAS.Nuevo runs.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Reads every row with no filter. An empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of combo_producto)
        Using mCmd As New MySqlCommand
            Dim _Lista As New List(Of combo_producto)
            With mCmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(mCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    Public Shared Function FillListByProducto(ByVal producto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of combo_producto)
        Using mCmd As New MySqlCommand
            Dim _Lista As New List(Of combo_producto)
            With mCmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id"

                ' The value goes in as a bound parameter, so producto_id never becomes part of the
                ' SQL text.
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(mCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    Public Shared Function FillListByCombo(ByVal combo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of combo_producto)
        Using mCmd As New MySqlCommand
            Dim _Lista As New List(Of combo_producto)
            With mCmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE combo_id = ?combo_id"

                .Parameters.AddWithValue("?combo_id", combo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(mCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Rows are appended to the list the caller passes in, which is never cleared or replaced.
    ''' Callers here always pass a fresh list. A table with no rows leaves the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of combo_producto))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New combo_producto
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Which column goes into which property is decided entirely by dbTABLAS.CargarFila for this
    ''' table.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As combo_producto)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads into the current instance rather than returning a new one. Only the first matching row
    ''' is used. If nothing matches, every field keeps its previous value, so callers cannot tell a
    ''' miss from a hit by the return.
    ''' </summary>
    Public Sub FillBycombo_producto(ByVal comboId As Int32, ByVal productoId As Int32, ByRef _Conexion As MySqlConnection)
        Using mCmd As New MySqlCommand
            With mCmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE (combo_id=?combo_id AND producto_id=?producto_id) "
                .Connection = _Conexion
                .Parameters.AddWithValue("combo_id", comboId)
                .Parameters.AddWithValue("producto_id", productoId)
                Dim Da As New MySqlDataAdapter(mCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The copy is made by dbTABLAS into a newly constructed object, which gets its own adicional
    ''' helper from its constructor.
    ''' </summary>
    Public Function Clone() As combo_producto
        Dim obj As New combo_producto

        dbTABLAS.Clone(Me, tabla, obj)

        Return obj
    End Function

    ''' <summary>
    ''' Returns whatever producto_id holds after dbTABLAS.Insert finishes, not a value the insert
    ''' itself reports.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.producto_id
    End Function

    ''' <summary>
    ''' The Boolean result comes straight from dbTABLAS.Update. The optional transaction is passed
    ''' along so the caller can group this change with others.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Like Insert, the return is the current producto_id after dbTABLAS.InsertUpdate runs.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return Me.producto_id
    End Function

    ''' <summary>
    ''' The Boolean result comes straight from dbTABLAS.Delete, with the same optional transaction.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

#Region "Metodos de Adicionales"
    ''' <summary>
    ''' Every extra-value method delegates to _adicional, which was built with a reference to this
    ''' object.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Function getAdicionales(ByVal nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function

    ''' <summary>
    ''' A class-level Dim is a private instance field, so each combo_producto gets its own adicional
    ''' helper.
    ''' </summary>
    Dim _adicional As New adicional(Me)

#End Region


    ''' <summary>
    ''' The name of the extra value that holds the reference flag, read and written by
    ''' vEsReferenciaAdic.
    ''' </summary>
    Private _vNombreAdicEsReferencia As String = "es_referencia"

    Public ReadOnly Property vNombreAdicEsReferencia As String
        Get
            Return _vNombreAdicEsReferencia
        End Get
    End Property

    ''' <summary>
    ''' Stored as the text "1" or "0". Reading treats anything except exactly "1" as False,
    ''' including a missing value.
    ''' </summary>
    Public Property vEsReferenciaAdic() As Boolean
        Get
            Return Me.getAdicional(vNombreAdicEsReferencia) = "1"
        End Get
        Set(ByVal value As Boolean)
            Me.setAdicional(vNombreAdicEsReferencia, IIf(value, "1", "0"))
        End Set
    End Property

    ''' <summary>
    ''' Reading this triggers the lazy load of Combo, which queries the database the first time.
    ''' </summary>
    Public ReadOnly Property v_ComboCodNombre() As String
        Get
            Return Me.Combo.v_CodBar & " - " & Combo.nombre
        End Get
    End Property

    Public ReadOnly Property v_Descripcion() As String
        Get
            Return Me.Producto.descripcion
        End Get
    End Property
    Public ReadOnly Property v_CodBar() As String
        Get
            Return Me.Producto.cod_bar
        End Get
    End Property
    Public ReadOnly Property v_PrecioVta() As Decimal
        Get
            Return Me.Producto.vPrecioVta
        End Get
    End Property

    ''' <summary>
    ''' Each mention of vlstProdStock runs its query again, so this getter hits the database twice:
    ''' once for Count and once for First. The cost is taken from the first stock row at the session
    ''' branch. With no stock rows it is 0.
    ''' </summary>
    Public ReadOnly Property vCostoProd() As Decimal
        Get
            If Me.vlstProdStock.Count > 0 Then
                Return Me.vlstProdStock.First.costo
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Only stock rows gate this; with none at the session branch the bonus is 0. Any
    ''' tipo_descuento other than "porcentaje" (compared in lowercase) counts as a fixed amount.
    ''' ponderacion is the percentage share of the combo discount given to this product.
    ''' </summary>
    Public ReadOnly Property vBonificacion() As Decimal
        Get
            If Me.vlstProdStock.Count > 0 Then
                Dim nBonificacionFinal As Decimal
                If Me.Combo.tipo_descuento.ToLower = "porcentaje" Then
                    ' Example: vPrecioComboReal 200, valor_descuento 10 and ponderacion 50 give
                    ' (200*10/100) = 20, then 20*50/100 = 10.
                    nBonificacionFinal = (((Me.Combo.vPrecioComboReal * Me.Combo.valor_descuento) / 100) * Me.ponderacion) / 100
                Else
                    ' Example: valor_descuento 30 and ponderacion 40 give 30*40/100 = 12.
                    nBonificacionFinal = (Me.Combo.valor_descuento * Me.ponderacion) / 100
                End If


                Return nBonificacionFinal
            Else
                Return 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Example: a first stock row priced 100 with a bonus of 10 gives 90. A bonus of 0 or less
    ''' returns 0, not the plain price. vBonificacion is computed twice here, and each time it
    ''' queries stock again.
    ''' </summary>
    Public ReadOnly Property vPrecioBonif() As Decimal
        Get
            If Me.vBonificacion > 0 Then
                Return Me.vlstProdStock.First.precio - Me.vBonificacion
            Else
                Return 0
            End If
        End Get
    End Property
    Private _vStock As Integer
    Public Property vStock() As Integer
        Get
            Return _vStock
        End Get
        Set(ByVal value As Integer)
            _vStock = value
        End Set
    End Property
    ''' <summary>
    ''' A new query runs on every read, using the session branch and deposit 0. The argument left
    ''' out takes the callee's default.
    ''' </summary>
    Public ReadOnly Property vlstProdStock() As List(Of producto_stk)
        Get
            Return producto_stk.FillListByProdSucProp(Me.producto_id, ClsVariablesSesion.Instancia.Sucursal.id, ClsVariablesSesion.Instancia.getConn, , 0)
        End Get
    End Property

    ''' <summary>
    ''' Same query as vlstProdStock, but the caller picks the branch and the deposit.
    ''' </summary>
    Public ReadOnly Property vLstPS(ByVal sucursal_id As Integer, ByVal deposito_id As Integer) As List(Of producto_stk)
        Get
            Return producto_stk.FillListByProdSucProp(Me.producto_id, sucursal_id, ClsVariablesSesion.Instancia.getConn, , deposito_id)
        End Get
    End Property

    ''' <summary>
    ''' Counts stock rows, not quantities. Example: 5 stock rows and a lstPd holding 2 rows for this
    ''' product plus 1 for another gives 5 - 2 = 3. Nothing or an empty list gives the full row
    ''' count.
    ''' </summary>
    Public Sub Setear_vStock(lstPd As List(Of producto_stk))
        If lstPd IsNot Nothing AndAlso lstPd.Count > 0 Then
            _vStock = Me.vlstProdStock.Count - lstPd.Where(Function(ps) ps.producto_id = producto_id).ToList.Count
        Else
            _vStock = Me.vlstProdStock.Count
        End If
    End Sub

#Region "Campos para punto de venta"
    ''' <summary>
    ''' Selection state used at the point of sale, set and read by callers while a combo is being
    ''' put together.
    ''' </summary>
    Private _comboProductoSeleccionado As Boolean
    Public Property v_ComboProductoSeleccionado As Boolean
        Get
            Return _comboProductoSeleccionado
        End Get
        Set(value As Boolean)
            _comboProductoSeleccionado = value
        End Set
    End Property
    Private _CantidadSeleccionada As Decimal
    Public Property v_CantidadSeleccionada As Decimal
        Get
            Return _CantidadSeleccionada
        End Get
        Set(value As Decimal)
            _CantidadSeleccionada = value
        End Set
    End Property
    Private _vLstProdStkSeleccionados As List(Of producto_stk)
    Public Property vLstProdStkSeleccionados As List(Of producto_stk)
        Get
            ' Created on first read, so the getter never returns Nothing, even after the property
            ' is set to Nothing.
            If _vLstProdStkSeleccionados Is Nothing Then
                _vLstProdStkSeleccionados = New List(Of producto_stk)
            End If
            Return _vLstProdStkSeleccionados
        End Get
        Set(value As List(Of producto_stk))
            _vLstProdStkSeleccionados = value
        End Set
    End Property
#End Region

    Public Shared Function FillListByComboIds(ByVal ComboIds As List(Of Int32), ByRef _Conexion As MySqlConnection) As List(Of combo_producto)
        Using mCmd As New MySqlCommand
            Dim _Lista As New List(Of combo_producto)

            ' With no ids, no query runs and an empty list comes back, so the SQL never ends in an
            ' empty "IN ()".
            If ComboIds.Count > 0 Then
                ' The Int32 values are joined as text. For example, {3, 7} becomes "IN (3,7)", so
                ' the SQL text carries only digits, minus signs and commas.
                Dim sComboId = String.Join(",", ComboIds)

                With mCmd
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                    .CommandText &= String.Format("WHERE {0}.combo_id IN (", prefijo) & sComboId & ")"

                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(mCmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, _Lista)
                End With
            End If

            Return _Lista
        End Using
    End Function

    Public Shared Function FillListByProductoIds(ByVal ProductoIds As List(Of Int32), ByRef _Conexion As MySqlConnection) As List(Of combo_producto)
        Using mCmd As New MySqlCommand
            Dim _Lista As New List(Of combo_producto)

            ' Same guard as FillListByComboIds: an empty id list returns an empty result without
            ' querying.
            If ProductoIds.Count > 0 Then
                Dim sProdId = String.Join(",", ProductoIds)
                With mCmd
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                    ' The product ids are joined into the IN list in the same way. For example,
                    ' {12} becomes "IN (12)".
                    .CommandText &= String.Format("WHERE {0}.producto_id IN (", prefijo) & sProdId & ")"

                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(mCmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, _Lista)
                End With
            End If

            Return _Lista
        End Using
    End Function

End Class
