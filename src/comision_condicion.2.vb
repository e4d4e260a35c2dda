' Holds one commission condition: tipo, lower and upper limits, objetivo, cuotas, and the ids of a
' sucursal, producto, rubro, marca and client category. As in the link class, data moves from
' MySQL through a DataTable into instances via CargarLista and CargarFila, with column lists and
' writes delegated to dbTABLAS. Related objects are resolved on first read. Most come from the
' cached lists in ClsEnumerados.Instancia, Producto is queried over the session connection, and
' lstComision_ComisionCondicion is filtered from the cached link rows. v_TipoDescripcion builds
' display text from those objects.
Imports MySql.Data.MySqlClient

Public Class comision_condicion
    Public Property id As Int32
    Public Property descripcion As String
    Public Property tipo As String
    Public Property limite_inf As Decimal
    Public Property limite_sup As Decimal
    Public Property sucursal_id As Int32
    Public Property producto_id As Int32
    Public Property rubro_id As Int32
    Public Property marca_id As Int32
    Public Property cliente_categoria_id As Int32
    Public Property cuotas As Int32
    Public Property objetivo As Decimal
    Public Property EstadoFila As Char
    Private _Producto As producto
    Private _Sucursal As sucursal
    Private _Rubro As rubro
    Private _Marca As marca
    Public Property Sucursal() As sucursal
        Get
            ' Lazy and cached. A blank sucursal is kept when sucursal_id is not positive or has no
            ' match in lst_Sucursal, so reading Sucursal.nombre never meets Nothing.
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If sucursal_id > 0 Then
                    Dim enc As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                    If Not enc Is Nothing Then _Sucursal = enc
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Public Property Rubro() As rubro
        Get
            ' Same pattern as Sucursal, over lst_Rubro.
            If _Rubro Is Nothing Then
                _Rubro = New rubro
                If rubro_id > 0 Then
                    Dim enc As rubro = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = rubro_id)
                    If Not enc Is Nothing Then _Rubro = enc
                End If
            End If
            Return _Rubro
        End Get
        Set(value As rubro)
            _Rubro = value
        End Set
    End Property
    Public Property Producto() As producto
        Get
            ' Unlike the other related objects, the producto is loaded from the database by
            ' FillByproducto over ClsVariablesSesion.Instancia.getConn. The first read with a
            ' positive producto_id therefore runs a query on that connection. With producto_id 0,
            ' a blank producto is kept.
            If _Producto Is Nothing Then
                _Producto = New producto
                If producto_id > 0 Then
                    _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    Public Property Marca() As marca
        Get
            ' Same pattern as Sucursal, over lstMarca.
            If _Marca Is Nothing Then
                _Marca = New marca
                If marca_id > 0 Then
                    Dim enc As marca = ClsEnumerados.Instancia.lstMarca.Find(Function(x) x.id = marca_id)
                    If Not enc Is Nothing Then _Marca = enc
                End If
            End If
            Return _Marca
        End Get
        Set(value As marca)
            _Marca = value
        End Set
    End Property

    Private _ClienteCategoria As cliente_categoria
    Public Property ClienteCategoria As cliente_categoria
        Get
            If _ClienteCategoria Is Nothing Then
                _ClienteCategoria = New cliente_categoria
                ' _cliente_categoria_id is the implicit backing field of the cliente_categoria_id
                ' auto-property, so this test reads the same value.
                If _cliente_categoria_id > 0 Then
                    Dim enc As cliente_categoria = ClsEnumerados.Instancia.lstClienteCategoria.Find(Function(x) x.id = _cliente_categoria_id)
                    If Not enc Is Nothing Then _ClienteCategoria = enc
                End If
            End If
            Return _ClienteCategoria
        End Get
        Set(value As cliente_categoria)
            _ClienteCategoria = value
        End Set
    End Property

    Private _lstComision_ComisionCondicion As List(Of comision_comision_condicion)
    Public Property lstComision_ComisionCondicion As List(Of comision_comision_condicion)
        Get
            ' FindAll returns a list even when nothing matches. The first read therefore caches an
            ' empty list for a condition with no links, and for an unsaved condition with id 0 it
            ' collects links whose comision_condicion_id is 0. Rows added to
            ' lstComisionComisionCondicion afterwards are not seen until Nothing is assigned.
            If _lstComision_ComisionCondicion Is Nothing Then
                Dim enc As List(Of comision_comision_condicion) = ClsEnumerados.Instancia.lstComisionComisionCondicion.FindAll(Function(x) x.comision_condicion_id = id)
                If Not enc Is Nothing Then _lstComision_ComisionCondicion = enc
            End If
            Return _lstComision_ComisionCondicion
        End Get
        Set(value As List(Of comision_comision_condicion))
            _lstComision_ComisionCondicion = value
        End Set
    End Property

#Region "Campos Tabla y Columnas"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision_condicion"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo, and FillBycomision places it after the table
            ' name.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            lstColumnas = dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            CAMPOS = dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region

    Public Sub New()
        ' Every instance, including each one CargarLista builds per row, is passed with its table
        ' name to dbTABLAS.Nuevo.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As comision_condicion
        ' Creates a new instance, which goes through New, then hands source, table name and target
        ' to dbTABLAS.Clone.
        Clone = New comision_condicion
        dbTABLAS.Clone(Me, tabla, Clone)
    End Function
    ''' <summary>
    ''' Carga la lista T con todos los registros de la tabla
    ''' </summary>
    ''' <param name="_Conexion">Conexion con la BD</param>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_condicion)
        Using command As MySqlCommand = New MySqlCommand()
            FillList = New List(Of comision_condicion)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM comision_condicion c"
                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                Dim Dt As DataTable = New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, FillList)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Each DataRow becomes a new comision_condicion filled by CargarFila and is appended in the
    ''' order the table returned it. With zero rows, the caller's list stays empty but not Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_condicion))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As New comision_condicion
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_condicion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Rellena el objeto segun la clave principal indicada
    ''' </summary>
    ''' <param name="Id">id en objeto comision_condicion</param>
    ''' <param name="_Conexion">Conexion con la BD</param>
    Public Sub FillBycomision_condicion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        ' The table alias is written here as "c". Only the first returned row is loaded. When no
        ' row has that id, the object keeps the values it had after New.
        Using command As MySqlCommand = New MySqlCommand()
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM comision_condicion c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                Dim Dt As DataTable = New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Rellena el objeto segun la clave principal indicada
    ''' </summary>
    ''' <param name="Id">id en objeto comision_condicion</param>
    ''' <param name="_Conexion">Conexion con la BD</param>
    Public Sub FillBycomision(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        ' Runs the same lookup by this table's id as FillBycomision_condicion; only the alias
        ' comes from prefijo instead of being written in place.
        Using command As MySqlCommand = New MySqlCommand()
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                    " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                Dim Dt As DataTable = New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserta un nuevo registro en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexion con la BD</param>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' Stores whatever dbTABLAS.Insert returns in id and returns it, so a later first read of
        ' lstComision_ComisionCondicion filters on that value.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    ''' <summary>
    ''' Actualiza el registro en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexion con la BD</param>
    ''' <param name="_tran">Transacción abierta</param>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Inserta o actualiza el registro en la base de datos, 
    ''' en función de si existe o no la clave principal
    ''' </summary>
    ''' <param name="_Conexion">Conexion con la BD</param>
    ''' <param name="_tran">Transaccion abierta</param>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' id changes only when dbTABLAS.InsertUpdate returns a positive number. For 0 or a
        ' negative result, the existing id is kept, and the caller gets the object's id either
        ' way.
        Dim ret As Int32 = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If ret > 0 Then id = ret
        Return id
    End Function
    ''' <summary>
    ''' Borra un registro en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexion con la BD</param>
    ''' <param name="_tran">Transaccion abierta</param>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' The text is tipo, then " sobre ", then the name of the first related object with a positive
    ''' id, checked in the order sucursal, marca, producto, rubro. For example, with sucursal_id 0,
    ''' marca_id 5 and producto_id 8, the marca description is used and the producto is never
    ''' queried. cliente_categoria_id and cuotas are ignored. With none of the four ids set, the
    ''' text ends in "no definido".
    ''' </summary>
    Public ReadOnly Property v_TipoDescripcion As String
        Get
            v_TipoDescripcion = tipo + " sobre "
            If sucursal_id > 0 Then
                v_TipoDescripcion += Sucursal.nombre
            ElseIf marca_id > 0 Then
                v_TipoDescripcion += Marca.descripcion
            ElseIf producto_id > 0 Then
                v_TipoDescripcion += Producto.descripcion
            ElseIf rubro_id > 0 Then
                v_TipoDescripcion += Rubro.descripcion
            Else
                v_TipoDescripcion += "no definido"
            End If
        End Get
    End Property

    Private _v_resultadoCondicion As Decimal
    ''' <summary>
    ''' Nothing in this class assigns this value, so it stays 0 until a caller sets it.
    ''' </summary>
    Public Property v_resultadoCondicion As Decimal
        Get
            Return _v_resultadoCondicion
        End Get
        Set(value As Decimal)
            _v_resultadoCondicion = value
        End Set
    End Property
End Class
