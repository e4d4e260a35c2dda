' Reads, writes and clones rows of the producto_stock_objetivo_deposito table, each holding a
' stock_objetivo decimal for one producto_id/deposito_id pair. The shared Fill methods build a
' SELECT from CAMPOS, tabla and prefijo, fill a DataTable, and pass each row through CargarLista
' and CargarFila into new instances. FillByProductoDeposito loads a single row into the current
' instance instead. Insert, Update, InsertUpdate and Delete hand the instance and its table name
' to dbTABLAS. The Producto, Deposito and UsuarioModificacion properties resolve their id fields
' on first read and then keep that result.
Imports Newtonsoft.Json
Imports modFunciones
Imports modRecursos

Public Class producto_stock_objetivo_deposito
    Public Property id As Integer
    Public Property producto_id As Integer
    Public Property deposito_id As Integer
    Public Property stock_objetivo As Decimal
    Public Property activo As Boolean
    Public Property fecha_alta As DateTime
    Public Property fecha_modificacion As DateTime
    Public Property usuario_id_modificacion As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Backing cache for Producto; it stays Nothing until the getter first runs or a caller assigns
    ''' a value.
    ''' </summary>
    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' The lookup runs only once, so changing producto_id after the first read does not
            ' reload the cached producto.
            If _Producto Is Nothing Then
                _Producto = New producto

                ' With producto_id at 0 or below, the caller gets an empty producto and no query
                ' is made; that empty object is cached too.
                If _producto_id > 0 Then
                    ' Uses the session's connection rather than one passed in, so just reading
                    ' this property can issue a database query.
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    Private _Deposito As deposito
    Public Property Deposito As deposito
        Get
            If _Deposito Is Nothing Then
                _Deposito = New deposito

                If _deposito_id > 0 Then
                    ' Resolves against the in-memory lst_Deposito list instead of the database, so
                    ' only depots already in that list can match.
                    Dim elemento = ClsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = _deposito_id)

                    ' When no id matches, the blank deposito created above is kept and cached, so
                    ' the getter never returns Nothing.
                    If elemento IsNot Nothing Then
                        _Deposito = elemento
                    End If
                End If
            End If

            Return _Deposito
        End Get
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property

    Private _UsuarioModificacion As usuario
    Public Property UsuarioModificacion As usuario
        Get
            If _UsuarioModificacion Is Nothing Then
                _UsuarioModificacion = New usuario

                If _usuario_id_modificacion > 0 Then
                    ' Same pattern as Deposito: the user is searched in the preloaded lst_Usuario
                    ' list, and a miss leaves a blank usuario cached.
                    Dim elemento = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id_modificacion)

                    If elemento IsNot Nothing Then
                        _UsuarioModificacion = elemento
                    End If
                End If
            End If

            Return _UsuarioModificacion
        End Get
        Set(value As usuario)
            _UsuarioModificacion = value
        End Set
    End Property

#Region "Base"

    ''' <summary>
    ''' Table name that every shared helper and CRUD call below passes to dbTABLAS.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_stock_objetivo_deposito"
        End Get
    End Property

    ''' <summary>
    ''' Placed right after the table name in each FROM clause, which is where SQL expects a table
    ''' alias.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    ''' <summary>
    ''' Public here, so outside code can reuse the column list when it builds its own queries on
    ''' this table.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Every instance, including those built by CargarLista and Clone, is first initialised by
    ''' dbTABLAS.Nuevo for this table.
    ''' </summary>
    Sub New()
        Call dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As producto_stock_objetivo_deposito
        ' The clone is a fresh instance, so it goes through the constructor before dbTABLAS.Clone
        ' fills it from Me.
        Dim clon As New producto_stock_objetivo_deposito
        dbTABLAS.Clone(Me, tabla, clon)
        Return clon
    End Function

    ''' <summary>
    ''' Returns every row, with no WHERE clause; an empty table gives an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stock_objetivo_deposito)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stock_objetivo_deposito)

            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    Public Shared Function FillListByDeposito(deposito_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stock_objetivo_deposito)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stock_objetivo_deposito)

            With comm
                ' vbCrLf keeps the alias separate from the WHERE clause that is appended next.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE deposito_id = ?deposito_id"
                ' The id is sent as a MySQL parameter instead of being concatenated into the SQL
                ' text.
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stock_objetivo_deposito)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stock_objetivo_deposito)

            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Fills this instance instead of returning a new one, so the caller creates the object first
    ''' and then calls this on it.
    ''' </summary>
    Public Sub FillByProductoDeposito(producto_id As Integer, deposito_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id AND deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                adapter.Fill(Dt)

                ' Only the first row is used; when no row matches, every property of Me keeps its
                ' previous value.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Each DataRow gets its own new instance, added in the order the rows came back.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_stock_objetivo_deposito))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O = New producto_stock_objetivo_deposito
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_stock_objetivo_deposito)
        Call dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Returns the id property as it stands after dbTABLAS.Insert runs; the call's own return value
    ''' is not used here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Call dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' As with Insert, the result is whatever id holds afterwards, not the value returned by
    ''' dbTABLAS.InsertUpdate.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region
End Class
