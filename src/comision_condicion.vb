' Represents a commission condition row from the comision_condicion table: a tipo, lower and upper
' limits, an objetivo, a cuotas count, and ids for a sucursal, producto, rubro, marca and client
' category. Loading and saving follow the same pattern as the other table classes, with
' CargarLista and CargarFila mapping DataTable rows through dbTABLAS by table name. Related
' objects are resolved lazily on first access and then cached. Most come from lists in
' ClsEnumerados.Instancia, while Producto is read with a database query on the session connection.
' v_TipoDescripcion builds a readable label from the first scope id that is set.
Imports MySql.Data
Public Class comision_condicion
    Public Property id As Integer
    Public Property descripcion As String
    Public Property tipo As String
    Public Property limite_inf As Decimal
    Public Property limite_sup As Decimal
    Public Property sucursal_id As Integer
    Public Property producto_id As Integer
    Public Property rubro_id As Integer
    Public Property marca_id As Integer
    Public Property cliente_categoria_id As Integer
    Public Property cuotas As Integer
    Public Property objetivo As Decimal

    Public Property EstadoFila As Char

    Private _Sucursal As sucursal
    ''' <summary>
    ''' The getter never returns Nothing: it gives a blank sucursal when sucursal_id is zero or
    ''' negative or not found in lst_Sucursal. The result is cached, so a later change to
    ''' sucursal_id is not reflected.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal

                If sucursal_id > 0 Then
                    Dim regSucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                    If regSucursal IsNot Nothing Then
                        _Sucursal = regSucursal
                    End If
                End If
            End If

            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Private _Rubro As rubro
    Public Property Rubro As rubro
        Get
            If _Rubro Is Nothing Then
                _Rubro = New rubro

                If rubro_id > 0 Then
                    ' Same cached lookup against lst_Rubro; a missing rubro_id leaves the blank
                    ' rubro in place.
                    Dim rub = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = rubro_id)
                    If rub IsNot Nothing Then
                        _Rubro = rub
                    End If
                End If
            End If

            Return _Rubro
        End Get
        Set(value As rubro)
            _Rubro = value
        End Set
    End Property


    Private _Producto As producto
    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                ' Unlike the other lookups, this one queries the database through FillByproducto
                ' on the connection from ClsVariablesSesion. The first read with producto_id > 0
                ' can therefore hit the database, and the object is cached in _Producto
                ' afterwards.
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


    Private _Marca As marca
    Public Property Marca As marca
        Get
            If _Marca Is Nothing Then
                _Marca = New marca

                If marca_id > 0 Then
                    ' Cached lookup by marca_id in lstMarca, falling back to a blank marca.
                    Dim regMarca = ClsEnumerados.Instancia.lstMarca.Find(Function(x) x.id = marca_id)
                    If regMarca IsNot Nothing Then
                        _Marca = regMarca
                    End If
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

                ' _cliente_categoria_id is the backing field of the auto-implemented
                ' cliente_categoria_id property, so it holds the same value.
                If _cliente_categoria_id > 0 Then
                    Dim regCategoria = ClsEnumerados.Instancia.lstClienteCategoria.Find(Function(x) x.id = _cliente_categoria_id)
                    If regCategoria IsNot Nothing Then
                        _ClienteCategoria = regCategoria
                    End If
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
            If _lstComision_ComisionCondicion Is Nothing Then
                ' FindAll returns a new list, empty rather than Nothing when no link has this
                ' condition's id. The result is therefore always cached, and adding to it does not
                ' change the list in ClsEnumerados. Links added to the cache or a change of id
                ' afterwards are not picked up.
                Dim lstCondicion = ClsEnumerados.Instancia.lstComisionComisionCondicion.FindAll(Function(x) x.comision_condicion_id = Me.id)
                If lstCondicion IsNot Nothing Then
                    _lstComision_ComisionCondicion = lstCondicion
                End If
            End If
            Return _lstComision_ComisionCondicion
        End Get
        Set(value As List(Of comision_comision_condicion))
            _lstComision_ComisionCondicion = value
        End Set
    End Property



#Region "Generador de Clases Metodos Genericos - Viernes, 28 de Junio de 2024 - 02:44 PM"


    Private Shared ReadOnly Property tabla As String
        Get
            ' All dbTABLAS calls here are keyed by this table name.
            Return "comision_condicion"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' FillList and FillBycomision_condicion write the alias c by hand, while
            ' FillBycomision uses this value, so both must agree for CAMPOS to resolve.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property


    Sub New()
        ' Every instance, including each one CargarLista creates per row, goes through
        ' dbTABLAS.Nuevo before its values are loaded.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Function Clone() As comision_condicion
        Dim t As New comision_condicion
        dbTABLAS.Clone(Me, tabla, t)
        Return t
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_condicion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_condicion)()

            With cmd
                ' There is no WHERE clause, so every condition in the table is loaded.
                .CommandText = "SELECT " & CAMPOS & " FROM comision_condicion c"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_condicion))
        ' With no rows, Lista stays empty rather than Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim p As New comision_condicion
                CargarFila(Fila, p)
                Lista.Add(p)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_condicion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub


    Public Sub FillBycomision_condicion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                ' Loads the row whose id equals the argument into Me; if nothing matches, the
                ' current values stay.
                .CommandText = "SELECT " & CAMPOS & " FROM comision_condicion c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Sub FillBycomision(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                ' Runs the same lookup by id as FillBycomision_condicion, but takes the alias from
                ' prefijo; the vbCrLf only breaks the SQL text before WHERE.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Stores the value dbTABLAS.Insert returns into id and returns it, so after the call the
        ' object carries that value as its id.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim retorno As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. For example, if InsertUpdate returns 0 for an object
        ' whose id is 15, id stays 15 and 15 is returned.
        If retorno > 0 Then id = retorno
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region


    Public ReadOnly Property v_TipoDescripcion As String
        Get
            ' The label is tipo followed by " sobre " and the name of the first scope found.
            Dim txt As String = tipo + " sobre "

            ' The order of the checks sets the priority: sucursal, then marca, producto and rubro;
            ' cliente_categoria_id and cuotas are never consulted. For example, tipo "Monto" with
            ' sucursal_id 0 and marca_id 4 gives "Monto sobre " plus that marca's descripcion.
            If sucursal_id > 0 Then
                txt += Sucursal.nombre
            ElseIf marca_id > 0 Then
                txt += Marca.descripcion
            ElseIf producto_id > 0 Then
                ' Reading Producto here may run the database query in its getter the first time.
                txt += Producto.descripcion
            ElseIf rubro_id > 0 Then
                txt += Rubro.descripcion
            Else
                txt += "no definido"
            End If

            Return txt
        End Get
    End Property

    ''' <summary>
    ''' Holds whatever value callers assign; nothing in this class computes it.
    ''' </summary>
    Private _v_resultadoCondicion As Decimal
    Public Property v_resultadoCondicion As Decimal
        Get
            Return _v_resultadoCondicion
        End Get
        Set(value As Decimal)
            _v_resultadoCondicion = value
        End Set
    End Property


End Class
