' Maps one row of the inventario_deposito table, keyed by inventario_id plus deposito_id, to an
' object, and loads those rows from MySQL. The CRUD region builds SELECT text from the shared
' dbTABLAS column metadata, fills a DataTable, and hands each row to dbTABLAS.CargarFila, while
' Insert, Update and Delete are delegated to dbTABLAS entirely. Related objects (users, deposit,
' inventory, product, rubro and difference lists) are loaded lazily on first read and cached in
' private fields. The "v" properties combine those cached objects into display values. Refresh
' clears every publicly settable property so the lazy caches reload, then re-reads the row.
Imports MySql.Data.MySqlClient

Public Class inventario_deposito

    Private _inventario_id As Int32
    Private _deposito_id As Int32
    Private _registrado As Int32
    Private _iniciado As Date
    Private _controlado As Date
    Private _adicionales As String
    Private _usuario_id As Int32
    Private _responsable_id As Int32
    Private _EstadoFila As Char

    ''' <summary>
    ''' Caches for the lazy lookups below; Nothing means "not loaded yet", and each getter replaces
    ''' it with a found or placeholder object.
    ''' </summary>
    Private _Usuario As usuario
    Private _Responsable As usuario
    Private _Deposito As deposito
    Private _Inventario As inventario

    ''' <summary>
    ''' Child collections loaded on first access from the connection in ClsVariablesSesion, using
    ''' both key ids.
    ''' </summary>
    Private _lst_InventarioDepositoProducto As List(Of inventario_deposito_producto)
    Private _lstInventarioDepositoRubro As List(Of inventario_deposito_rubro)
    Private _lstInventarioDiferencia As List(Of inventario_diferencia)

    Public Property inventario_id() As Int32
        Get
            Return Me._inventario_id
        End Get
        Set(ByVal value As Int32)
            Me._inventario_id = value
        End Set
    End Property
    Public Property deposito_id() As Int32
        Get
            Return Me._deposito_id
        End Get
        Set(ByVal value As Int32)
            Me._deposito_id = value
        End Set
    End Property
    Public Property registrado() As Int32
        Get
            Return Me._registrado
        End Get
        Set(ByVal value As Int32)
            Me._registrado = value
        End Set
    End Property
    Public Property iniciado() As Date
        Get
            Return Me._iniciado
        End Get
        Set(ByVal value As Date)
            Me._iniciado = value
        End Set
    End Property
    Public Property controlado() As Date
        Get
            Return Me._controlado
        End Get
        Set(ByVal value As Date)
            Me._controlado = value
        End Set
    End Property
    Public Property adicionales() As String
        Get
            Return Me._adicionales
        End Get
        Set(ByVal value As String)
            Me._adicionales = value
        End Set
    End Property
    Public Property usuario_id() As Int32
        Get
            Return Me._usuario_id
        End Get
        Set(ByVal value As Int32)
            Me._usuario_id = value
        End Set
    End Property
    Public Property responsable_id() As Int32
        Get
            Return Me._responsable_id
        End Get
        Set(ByVal value As Int32)
            Me._responsable_id = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' If usuario_id is 0 or not found in ClsEnumerados.Instancia.lst_Usuario, an empty usuario is
    ''' cached and returned instead of Nothing, so callers such as v_Usuario never get a null
    ''' object.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            ' Once cached, the value is not looked up again even if usuario_id changes later;
            ' setting the property to Nothing (as Refresh does) forces a new lookup.
            If Me._Usuario Is Nothing Then
                Me._Usuario = New usuario
                If Me._usuario_id > 0 Then
                    Dim _Usuario As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x As usuario) x.id = Me._usuario_id)
                    If _Usuario IsNot Nothing Then
                        Me._Usuario = _Usuario
                    End If
                End If
            End If
            Return Me._Usuario
        End Get
        Set(ByVal value As usuario)
            Me._Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Same cached lookup as Usuario, but keyed by responsable_id; a missing or zero id yields a
    ''' blank usuario rather than Nothing.
    ''' </summary>
    Public Property Responsable() As usuario
        Get
            If Me._Responsable Is Nothing Then
                Me._Responsable = New usuario
                If Me.responsable_id > 0 Then
                    Dim _Area As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x As usuario) x.id = Me.responsable_id)
                    If _Area IsNot Nothing Then
                        Me._Responsable = _Area
                    End If
                End If
            End If
            Return Me._Responsable
        End Get
        Set(ByVal value As usuario)
            Me._Responsable = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the deposit from the in-memory list ClsEnumerados.Instancia.lst_Deposito, not from
    ''' the database, and falls back to an empty deposito.
    ''' </summary>
    Public Property Deposito() As deposito
        Get
            If Me._Deposito Is Nothing Then
                Me._Deposito = New deposito
                If Me._deposito_id > 0 Then
                    Dim _Deposito As deposito = ClsEnumerados.Instancia.lst_Deposito.Find(Function(x As deposito) x.id = Me._deposito_id)
                    If _Deposito IsNot Nothing Then
                        Me._Deposito = _Deposito
                    End If
                End If
            End If
            Return Me._Deposito
        End Get
        Set(ByVal value As deposito)
            Me._Deposito = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the user and deposit lookups, this one reads from the database through the session
    ''' connection on first access.
    ''' </summary>
    Public Property Inventario As inventario
        Get
            If Me._Inventario Is Nothing Then
                Me._Inventario = New inventario
                If Me._inventario_id > 0 Then
                    ' When no row matches, the new inventario keeps whatever state its own
                    ' constructor gives it.
                    Me._Inventario.FillByinventario(Me._inventario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Inventario
        End Get
        Set(ByVal value As inventario)
            Me._Inventario = value
        End Set
    End Property
    ''' <summary>
    ''' When either id is 0 or less, an empty list is cached, so later reads do not query the
    ''' database until the property is reset.
    ''' </summary>
    Public Property lst_InventarioDepositoProducto As List(Of inventario_deposito_producto)
        Get
            If Me._lst_InventarioDepositoProducto Is Nothing Then
                Me._lst_InventarioDepositoProducto = New List(Of inventario_deposito_producto)
                ' Both keys must be positive; for example, inventario_id 5 with deposito_id 0
                ' caches an empty list without querying.
                If Me.inventario_id > 0 And Me.deposito_id > 0 Then
                    Me._lst_InventarioDepositoProducto = inventario_deposito_producto.FillListByInventarioDeposito(Me.inventario_id, Me.deposito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._lst_InventarioDepositoProducto
        End Get
        Set(ByVal value As List(Of inventario_deposito_producto))
            Me._lst_InventarioDepositoProducto = value
        End Set
    End Property

    Public Property lstInventarioDepositoRubro As List(Of inventario_deposito_rubro)
        Get
            If Me._lstInventarioDepositoRubro Is Nothing Then
                Me._lstInventarioDepositoRubro = New List(Of inventario_deposito_rubro)
                If Me.inventario_id > 0 And Me.deposito_id > 0 Then
                    Me._lstInventarioDepositoRubro = inventario_deposito_rubro.FillListByInventarioDeposito(Me.inventario_id, Me.deposito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._lstInventarioDepositoRubro
        End Get
        Set(ByVal value As List(Of inventario_deposito_rubro))
            Me._lstInventarioDepositoRubro = value
        End Set
    End Property

    Public Property lstInventarioDiferencia As List(Of inventario_diferencia)
        Get
            If Me._lstInventarioDiferencia Is Nothing Then
                Me._lstInventarioDiferencia = New List(Of inventario_diferencia)
                If Me.deposito_id > 0 And Me.inventario_id > 0 Then
                    Me._lstInventarioDiferencia = inventario_diferencia.FillListByInventarioDeposito(inventario_id, deposito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._lstInventarioDiferencia
        End Get
        Set(ByVal value As List(Of inventario_diferencia))
            Me._lstInventarioDiferencia = value
        End Set
    End Property

#Region "dbTABLAS-crud"
    ''' <summary>
    ''' Table name passed to every dbTABLAS helper; the column list, prefix and CRUD behaviour all
    ''' derive from it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "inventario_deposito"
        End Get
    End Property
    ''' <summary>
    ''' Appended right after the table name in each FROM clause, so in the SQL it acts as the table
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
    ''' <summary>
    ''' Each optional filter is a nullable Boolean, so Nothing leaves that filter off in the call to
    ''' dbTABLAS.
    ''' </summary>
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

    ''' <summary>
    ''' dbTABLAS.Nuevo receives the instance and table name to set up its initial values. Field
    ''' initializers such as _adicional run before this body.
    ''' </summary>
    Public Sub New()
        Call dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The copy is made by dbTABLAS from the table's column metadata into a fresh instance.
    ''' </summary>
    Public Function Clone() As inventario_deposito
        Dim nuevo As New inventario_deposito
        dbTABLAS.Clone(Me, tabla, nuevo)
        Return nuevo
    End Function


    ''' <summary>
    ''' There is no WHERE clause, so every row in the table is loaded; an empty table returns an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every row recorded under the given usuario_id, possibly across several inventories
    ''' and deposits.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The same query pattern as FillListByUsuario, filtered on deposito_id.
    ''' </summary>
    Public Shared Function FillListByDeposito(deposito_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lists every deposit row of one inventory; each result still lazy-loads its own related
    ''' objects when they are first read.
    ''' </summary>
    Public Shared Function FillListByInventario(inventario_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE inventario_id = ?inventario_id"
                .Parameters.AddWithValue("?inventario_id", inventario_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list passed in rather than creating one, so callers get the same list back
    ''' with one object per DataRow.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario_deposito))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New inventario_deposito
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Column-to-property copying is done by dbTABLAS.CargarFila from the table metadata.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario_deposito)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads the row into this existing instance. When no row matches, the object is left unchanged
    ''' and no error is raised.
    ''' </summary>
    Public Sub FillByinventario_deposito(inventario_id As Int32, deposito_id As Int32, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += " WHERE inventario_id=?inventario_id AND deposito_id=?deposito_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("inventario_id", inventario_id)
                .Parameters.AddWithValue("deposito_id", deposito_id)
                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                ' Only the first row is used, since the two ids together pick out one row.
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Returns this object's inventario_id after dbTABLAS.Insert runs, not a count of affected
    ''' rows.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.inventario_id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Like Insert, the return value is the current inventario_id, whichever operation dbTABLAS
    ''' performed.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return Me.inventario_id
    End Function
    ''' <summary>
    ''' The Boolean result comes directly from dbTABLAS.Delete.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region


#Region "adicionales"
    ''' <summary>
    ''' Every getAdicional, setAdicional and hasAdicional call below is forwarded to this helper,
    ''' which is built with the owning instance.
    ''' </summary>
    Private _adicional As adicional = New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        Call _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(nombreAdicional As String, valores As String())
        Call _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Shared ReadOnly Property vNombreAdicDepositoCompleto As String
        Get
            Return "deposito_completo"
        End Get
    End Property
    ''' <summary>
    ''' True only when the stored value is exactly "1"; "0", an empty string or any other value
    ''' reads as False.
    ''' </summary>
    Public ReadOnly Property vDepositoCompleto As Boolean
        Get
            Dim val = Me.getAdicional(vNombreAdicDepositoCompleto)
            Return val = "1"
        End Get
    End Property

    ''' <summary>
    ''' Stores the flag as the text "1" or "0", which vDepositoCompleto then reads back.
    ''' </summary>
    Public Sub setDepositoCompleto(valor As Boolean)
        Me.setAdicional(vNombreAdicDepositoCompleto, IIf(valor, "1", "0"))
    End Sub

#End Region

#Region "FUNCIONES VIRTUALES"
    ''' <summary>
    ''' Never fails on a missing user, because Usuario returns an empty usuario in that case.
    ''' </summary>
    Public ReadOnly Property v_Usuario As String
        Get
            Return Me.Usuario.ApeyNom
        End Get
    End Property
    Public ReadOnly Property vResponsable As String
        Get
            Return Me.Responsable.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_Deposito As String
        Get
            Return Me.Deposito.nombre
        End Get
    End Property
    Public ReadOnly Property v_DepositoDescripcion As String
        Get
            Return Me.Deposito.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Reading this triggers the lazy database load of Inventario if it has not happened yet.
    ''' </summary>
    Public ReadOnly Property v_FechaHora() As Date
        Get
            Return Me.Inventario.fechahora()
        End Get
    End Property

    ''' <summary>
    ''' Totals the fisico counts of all products for this inventory and deposit; an empty list gives
    ''' 0.
    ''' </summary>
    Public ReadOnly Property vFisico As Integer
        Get
            Return Me.lst_InventarioDepositoProducto.Sum(Function(x) x.fisico)
        End Get
    End Property

    ''' <summary>
    ''' Same sum over sistema, so vFisico minus vSistema gives the overall count difference.
    ''' </summary>
    Public ReadOnly Property vSistema As Integer
        Get
            Return Me.lst_InventarioDepositoProducto.Sum(Function(x) x.sistema)
        End Get
    End Property

    ''' <summary>
    ''' Builds one line per difference, as "description: situacion | solucion", each ending in CRLF;
    ''' no differences gives an empty string.
    ''' </summary>
    Public ReadOnly Property v_Diferencias As String
        Get
            Dim val As String = ""
            For Each item In Me.lstInventarioDiferencia()
                val = val & item.Error_stock.descripcion & ": " & item.situacion & " | " & item.solucion & vbCrLf
            Next
            Return val
        End Get
    End Property

    ''' <summary>
    ''' A complete-deposit count skips the rubro list entirely; otherwise each rubro's text is
    ''' joined with ", ".
    ''' </summary>
    Public ReadOnly Property vDetalle As String
        Get
            If vDepositoCompleto Then
                Return "Depósito completo. "
            Else
                Return String.Join(", ", Me.lstInventarioDepositoRubro.Select(Function(x) x.Rubro(" ", ": ")))
            End If
        End Get
    End Property

    ''' <summary>
    ''' A Date compared with Nothing is compared with its default value, so a controlado never
    ''' assigned counts as not controlled.
    ''' </summary>
    Public ReadOnly Property vControlado As Boolean
        Get
            Return Me.controlado <> Nothing
        End Get
    End Property

    ''' <summary>
    ''' Empty until the count is controlled. A same-day start shows only the time, for example
    ''' "14:05", while a start on another day uses the culture's short date and time pattern "g".
    ''' </summary>
    Public ReadOnly Property vHoraIniciado As String
        Get
            If vControlado Then
                ' Compares only the date parts, so the time of day on either value does not affect
                ' the choice.
                If Me.Inventario.fechahora.Date = Me.iniciado.Date Then
                    Return Me.iniciado.ToString("HH:mm")
                Else
                    Return Me.iniciado.ToString("g")
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Before control the text starts with "(pendiente)"; afterwards it starts with the start time
    ''' from vHoraIniciado.
    ''' </summary>
    Public ReadOnly Property vDetalleUsuarioConto As String
        Get
            If vControlado Then
                Return vHoraIniciado & " " & Me.v_Usuario
            Else
                Return "(pendiente) " & Me.v_Usuario
            End If
        End Get
    End Property



    ''' <summary>
    ''' Elapsed time from iniciado to controlado; for example, 10:00 to 10:45 gives 00:45:00.
    ''' </summary>
    Public ReadOnly Property vDuracion As TimeSpan
        Get
            If vControlado Then
                Return controlado - iniciado
            Else
                ' Nothing for a TimeSpan is TimeSpan.Zero, so an uncontrolled count reports a zero
                ' duration.
                Return Nothing
            End If
        End Get
    End Property
#End Region


    ''' <summary>
    ''' The keys are saved first because the loop resets inventario_id and deposito_id to 0 along
    ''' with everything else.
    ''' </summary>
    Public Sub Refresh()
        Dim ClaveFija1 As Int32 = Me.inventario_id
        Dim ClaveFija2 As Int32 = Me.deposito_id
        ' Only properties with a public setter are reset; read-only "v" properties have no setter
        ' and are skipped.
        For Each propI As Reflection.PropertyInfo In Me.GetType.GetProperties
            If propI.CanWrite AndAlso propI.GetSetMethod().IsPublic Then
                ' Setting a value-type property to Nothing stores its default (0 for the ids, the
                ' minimum Date for dates), and setting a lazy reference property to Nothing makes
                ' it reload on next access.
                propI.SetValue(Me, Nothing)
            End If
        Next
        ' Reloads the columns from the database using the saved keys; related objects and lists
        ' stay unloaded until they are read again.
        Me.FillByinventario_deposito(ClaveFija1, ClaveFija2, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Ids are joined straight into the SQL text, so {3, 7} gives "IN (3,7)". An empty list gives
    ''' no rows.
    ''' </summary>
    Public Shared Function FillListByIds(InventarioIds As List(Of Int32), ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)
            ' Returning before the SQL is built means an "IN ()" clause is never sent to the
            ' server.
            If InventarioIds.Count = 0 Then Return Lista
            With _Command
                ' Produces a comma list such as "3,7" from the Int32 values, which the next lines
                ' place inside the IN clause.
                Dim ids = String.Join(",", InventarioIds)
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += $"WHERE inventario_id IN ({ids})"
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

End Class
