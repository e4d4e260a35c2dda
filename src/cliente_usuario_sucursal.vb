' Maps rows of the cliente_usuario_sucursal table to objects and hands column lists, row loading,
' cloning, insert, update and delete to shared dbTABLAS helpers, all keyed by the table name. The
' static FillList methods build a SELECT from CAMPOS, the table name and prefijo, fill a
' DataTable, then pass it to CargarLista, which creates one instance per row through CargarFila.
' The related cliente, sucursal, empresa and usuario objects load lazily on first read: the client
' from the database over the session connection, the others from in-memory lists in ClsEnumerados.
' Named extra values go through an adicional object built with this instance, and the PERMISO_ROL
' entry among them holds role permissions.
Imports MySql.Data.MySqlClient
Imports modEntities.dbTABLAS
Imports modEntities.dbCOLUMNS
Public Class cliente_usuario_sucursal
	Public Property id As Integer

    Public Property cliente_id As Integer
    Public Property sucursal_id As Integer
    Public Property empresa_id As Integer
    Public Property usuario_id As Integer
    Public Property adicionales As String
    Public Property EstadoFila As Char
    Private _Cliente As cliente
    Private _Sucursal As sucursal
    Private _Empresa As empresa
    Private _Usuario As usuario
    ''' <summary>
    ''' Created as a field initializer, so it already exists when the constructor body calls Nuevo.
    ''' </summary>
    Private _adicional As New adicional(Me)

    ''' <summary>
    ''' Every shared helper call and every query in the class passes this name, so prefijo, the
    ''' column lists and CAMPOS are all derived from it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "cliente_usuario_sucursal"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return get_prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return get_lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' On the first read this creates an empty cliente and fills it from the database only when
    ''' cliente_id is above zero. The object is then cached, so a later change to cliente_id does
    ''' not reload it unless the property is first set to Nothing. The setter replaces the cache
    ''' without changing cliente_id.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente()
                If _cliente_id > 0 Then
                    _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property
    ''' <summary>
    ''' No database call here: the branch is looked up in the preloaded ClsEnumerados list. If
    ''' sucursal_id is 0, or for example 5 but not in the list, a blank sucursal is cached and
    ''' returned instead of Nothing.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal()
                If _sucursal_id > 0 Then
                    Dim vEntity As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If vEntity IsNot Nothing Then
                        _Sucursal = vEntity
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as Sucursal, but it searches the Empresas list by empresa_id.
    ''' </summary>
    Public Property Empresa As empresa
        Get
            If _Empresa Is Nothing Then
                _Empresa = New empresa()
                If empresa_id > 0 Then
                    Dim vEntity As empresa = ClsEnumerados.Instancia.Empresas.Find(Function(x) x.id = empresa_id)
                    If vEntity IsNot Nothing Then
                        _Empresa = vEntity
                    End If
                End If
            End If
            Return _Empresa
        End Get
        Set(value As empresa)
            _Empresa = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern, searching lst_Usuario; an unknown usuario_id leaves a blank usuario
    ''' cached.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario()
                If _usuario_id > 0 Then
                    Dim vEntity As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If vEntity IsNot Nothing Then
                        _Usuario = vEntity
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Nuevo receives the instance and the table name, so initial values come from the shared
    ''' helper rather than from this class.
    ''' </summary>
    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The copy first runs the normal constructor and is then overwritten field by field by
    ''' dbTABLAS.Clone for this table.
    ''' </summary>
    Public Function Clone() As cliente_usuario_sucursal
        Dim o As New cliente_usuario_sucursal()
        dbTABLAS.Clone(Me, tabla, o)
        Return o
    End Function

    ''' <summary>
    ''' No WHERE clause, so every row in the table is returned; an empty table yields an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_usuario_sucursal)
        Using Comando As New MySqlCommand()
            Dim Lista As New List(Of cliente_usuario_sucursal)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(Comando)
                Dim DT As New DataTable
                DA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The filter value is sent as a ?sucursal_id parameter rather than concatenated.
    ''' FillListByCliente and FillListByUsuario follow the same pattern on their own column.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_usuario_sucursal)
        Using Comando As New MySqlCommand()
            Dim Lista As New List(Of cliente_usuario_sucursal)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(Comando)
                Dim DT As New DataTable
                DA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_usuario_sucursal)
        Using Comando As New MySqlCommand()
            Dim Lista As New List(Of cliente_usuario_sucursal)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(Comando)
                Dim DT As New DataTable
                DA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_usuario_sucursal)
        Using Comando As New MySqlCommand()
            Dim Lista As New List(Of cliente_usuario_sucursal)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim DA As New MySqlDataAdapter(Comando)
                Dim DT As New DataTable
                DA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given without clearing it, one new instance per row in row order;
    ''' zero rows leave the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_usuario_sucursal))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows()
                Dim o As New cliente_usuario_sucursal()
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_usuario_sucursal)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads into the current instance rather than returning a new one. Only the first matching row
    ''' is used. When no row matches, the object keeps its previous values, so this method gives the
    ''' caller no sign that the id was missing.
    ''' </summary>
    Public Sub FillBycliente_usuario_sucursal(id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand()
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim DA As New MySqlDataAdapter(Comando)
                Dim DT As New DataTable
                DA.Fill(DT)
                If DT.Rows.Count > 0 Then
                    Dim Fila As DataRow = DT.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' id is replaced only when the helper returns a positive value; otherwise the existing id is
    ''' returned unchanged. For example, a result of 0 on a new object gives 0.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim vId = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        If vId > 0 Then
            id = vId
        End If
        Return id
    End Function

    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Same id rule as Insert: a positive result from the helper becomes the new id, anything else
    ''' leaves id as it was.
    ''' </summary>
    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim vVal As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If vVal > 0 Then
            id = vVal
        End If
        Return id
    End Function

    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' The helper result is assigned to the function name, which Visual Basic returns as the
        ' value.
        Delete = dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    ''' <summary>
    ''' Key under which role permissions are stored among the additional values. Every permission
    ''' member below goes through it.
    ''' </summary>
    Private ReadOnly Property vNombreAdicionalPermiso As String
        Get
            Return "PERMISO_ROL"
        End Get
    End Property
    Public ReadOnly Property vPermisoRol As String
        Get
            Return getAdicional(vNombreAdicionalPermiso)
        End Get
    End Property
    ''' <summary>
    ''' As the default property, obj("X") tells whether permission X is recorded under the
    ''' PERMISO_ROL entry.
    ''' </summary>
    Default Public ReadOnly Property vTienePermisoRol(permiso As String) As Boolean
        Get
            Return hasAdicional(vNombreAdicionalPermiso, permiso)
        End Get
    End Property
    ''' <summary>
    ''' Uses the single-string overload of setAdicional, so it passes one value under the permission
    ''' key.
    ''' </summary>
    Public Sub setPermisoRol(permiso As String)
        setAdicional(vNombreAdicionalPermiso, permiso)
    End Sub

	''' <summary>
	''' Reading this triggers the lazy Usuario load, so an unknown usuario_id returns the name field
	''' of a blank usuario.
	''' </summary>
	Public ReadOnly Property vUsuario As String
		Get
			Return Usuario.ApeyNom
		End Get
	End Property
	''' <summary>
	''' A sucursal_id of zero or less is shown as applying to every branch. Any positive id reads
	''' the name through the lazy Sucursal lookup, which can be blank if the id is not in the list.
	''' </summary>
	Public ReadOnly Property vAplicableA As String
		Get
			If sucursal_id > 0 Then
				Return Sucursal.nombre
			Else
				Return "Todas las sucursales"
			End If
		End Get
	End Property

    ''' <summary>
    ''' Builds an IN list from the ids, e.g. [3, 7] gives "3,7,", and the trailing comma is then cut
    ''' to "3,7". An empty id list skips the query and returns an empty list. Unlike the other
    ''' filters, the column here is qualified as c.cliente_id.
    ''' </summary>
    Public Shared Function FillListByEntidadIds(ClienteIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of cliente_usuario_sucursal)
        Using Comando As New MySqlCommand()
            Dim Lista As New List(Of cliente_usuario_sucursal)
            If ClienteIds.Count > 0 Then
                Dim vIn As String = ""
                For Each vId As Integer In ClienteIds
                    vIn &= vId & ","
                Next
                ' The Count check above guarantees at least one "id," was added, so removing the
                ' last character always removes the trailing comma.
                vIn = vIn.Remove(vIn.Length - 1)
                With Comando
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                    .CommandText &= " where c.cliente_id IN (" & vIn & ")"
                    .Connection = _Conexion
                    Dim DA As New MySqlDataAdapter(Comando)
                    Dim DT As New DataTable
                    DA.Fill(DT)
                    CargarLista(DT, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
