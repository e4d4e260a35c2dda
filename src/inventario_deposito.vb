' Maps one row of the inventario_deposito table, which links an inventory to a depot, to an object
' and keeps its related data within reach. Static queries build lists of instances by running a
' SELECT into a DataTable and handing each row to dbTABLAS.CargarFila, while inserts, updates,
' deletes, cloning and construction are likewise handed to dbTABLAS under the table name. Related
' users, the depot, the inventory and the child lists load lazily on first read and are then
' cached in their backing fields. The read-only "v" properties build display values from that
' cached data, and Refresh clears the cache and reloads the row.
Imports MySql.Data.MySqlClient
Public Class inventario_deposito

#Region "Atributos"
    Private _inventario_id As Int32
    Private _deposito_id As Int32
    Private _registrado As Int32
    Private _iniciado As DateTime
    Private _controlado As DateTime
    Private _adicionales As String
    Private _usuario_id As Int32
    Private _responsable_id As Int32
    Private _EstadoFila As Char

    ''' <summary>
    ''' Lazily filled caches for the related objects and child lists; each stays as first loaded
    ''' until its property is set again, for example to Nothing by Refresh.
    ''' </summary>
    Private _Usuario As usuario
    Private _Responsable As usuario
    Private _Deposito As deposito
    Private _Inventario As inventario
    Private _lst_InventarioDepositoProducto As List(Of inventario_deposito_producto)
    Private _lstInventarioDepositoRubro As List(Of inventario_deposito_rubro)
    Private _lstInventarioDiferencia As List(Of inventario_diferencia)
#End Region

#Region "Propiedades"
    Public Property inventario_id As Int32
        Get
            Return _inventario_id
        End Get
        Set(value As Int32)
            _inventario_id = value
        End Set
    End Property
    Public Property deposito_id As Int32
        Get
            Return _deposito_id
        End Get
        Set(value As Int32)
            _deposito_id = value
        End Set
    End Property
    Public Property registrado As Int32
        Get
            Return _registrado
        End Get
        Set(value As Int32)
            _registrado = value
        End Set
    End Property
    Public Property iniciado As DateTime
        Get
            Return _iniciado
        End Get
        Set(value As DateTime)
            _iniciado = value
        End Set
    End Property
    Public Property controlado As DateTime
        Get
            Return _controlado
        End Get
        Set(value As DateTime)
            _controlado = value
        End Set
    End Property
    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(value As String)
            _adicionales = value
        End Set
    End Property
    Public Property usuario_id As Int32
        Get
            Return _usuario_id
        End Get
        Set(value As Int32)
            _usuario_id = value
        End Set
    End Property
    Public Property responsable_id As Int32
        Get
            Return _responsable_id
        End Get
        Set(value As Int32)
            _responsable_id = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' On first read this creates a blank usuario and swaps in the match from the shared
    ''' clsEnumerados user list when usuario_id is positive. If no user matches, the blank object is
    ''' cached, so changing usuario_id afterwards has no effect until the property is cleared.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    Dim U = clsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If U IsNot Nothing Then _Usuario = U
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    ''' <summary>
    ''' Resolved the same way as Usuario, but keyed on responsable_id; a zero or unknown id leaves a
    ''' blank usuario cached.
    ''' </summary>
    Public Property Responsable As usuario
        Get
            If _Responsable Is Nothing Then
                _Responsable = New usuario
                If responsable_id > 0 Then
                    Dim U = clsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = responsable_id)
                    If U IsNot Nothing Then _Responsable = U
                End If
            End If
            Return _Responsable
        End Get
        Set(value As usuario)
            _Responsable = value
        End Set
    End Property
    ''' <summary>
    ''' Looks up the depot in the shared clsEnumerados list rather than in the database; an id of
    ''' zero or one not in that list leaves a blank deposito cached.
    ''' </summary>
    Public Property Deposito As deposito
        Get
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                If _deposito_id > 0 Then
                    Dim D = clsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = _deposito_id)
                    If D IsNot Nothing Then _Deposito = D
                End If
            End If
            Return _Deposito
        End Get
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the lookups above, this reads the inventory from the database through the session
    ''' connection on first access. With an inventario_id of zero, a blank inventario is returned
    ''' instead.
    ''' </summary>
    Public Property Inventario As inventario
        Get
            If _Inventario Is Nothing Then
                _Inventario = New inventario
                If _inventario_id > 0 Then
                    _Inventario.FillByinventario(_inventario_id, clsVariablesSesion.Instancia.getConn)

                End If
            End If
            Return _Inventario
        End Get
        Set(value As inventario)
            _Inventario = value
        End Set
    End Property
    ''' <summary>
    ''' The query runs only when both ids are positive; otherwise an empty list is cached, and that
    ''' empty list is kept even if the ids are set later.
    ''' </summary>
    Public Property lst_InventarioDepositoProducto As List(Of inventario_deposito_producto)
        Get
            If _lst_InventarioDepositoProducto Is Nothing Then
                _lst_InventarioDepositoProducto = New List(Of inventario_deposito_producto)
                If inventario_id > 0 And deposito_id > 0 Then
                    _lst_InventarioDepositoProducto = inventario_deposito_producto.FillListByInventarioDeposito(inventario_id, deposito_id, clsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_InventarioDepositoProducto
        End Get
        Set(value As List(Of inventario_deposito_producto))
            _lst_InventarioDepositoProducto = value
        End Set
    End Property
    ''' <summary>
    ''' Loaded and cached under the same rule as the product list: both ids must be positive,
    ''' otherwise an empty list stays cached.
    ''' </summary>
    Public Property lstInventarioDepositoRubro As List(Of inventario_deposito_rubro)
        Get
            If _lstInventarioDepositoRubro Is Nothing Then
                _lstInventarioDepositoRubro = New List(Of inventario_deposito_rubro)
                If inventario_id > 0 And deposito_id > 0 Then
                    _lstInventarioDepositoRubro = inventario_deposito_rubro.FillListByInventarioDeposito(inventario_id, deposito_id, clsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstInventarioDepositoRubro
        End Get
        Set(value As List(Of inventario_deposito_rubro))
            _lstInventarioDepositoRubro = value
        End Set
    End Property
    ''' <summary>
    ''' Source of v_Diferencias; it follows the same two-id rule and caching as the other child
    ''' lists.
    ''' </summary>
    Public Property lstInventarioDiferencia As List(Of inventario_diferencia)
        Get
            If _lstInventarioDiferencia Is Nothing Then
                _lstInventarioDiferencia = New List(Of inventario_diferencia)
                If deposito_id > 0 And inventario_id > 0 Then
                    Dim lst = inventario_diferencia.FillListByInventarioDeposito(inventario_id, deposito_id, clsVariablesSesion.Instancia.getConn)
                    _lstInventarioDiferencia = lst
                End If
            End If
            Return _lstInventarioDiferencia
        End Get
        Set(value As List(Of inventario_diferencia))
            _lstInventarioDiferencia = value
        End Set
    End Property


#End Region

#Region "Campos Foraneos"

#End Region

#Region "Propiedades de Lectura"

#End Region

#Region "Metodos COMPARTIDOS"
    ''' <summary>
    ''' Table name used as the key for every dbTABLAS lookup and in each FROM clause of the queries
    ''' below.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "inventario_deposito"
        End Get
    End Property
    ''' <summary>
    ''' In the queries the prefix follows the table name in the FROM clause, so SQL treats it as the
    ''' table alias.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Column names filtered by the optional primary-key and auto-increment flags; Nothing for a
    ''' flag is passed on to dbTABLAS unchanged.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The column list used in every SELECT of this class, supplied by dbTABLAS for this table.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region
#Region "Constructores"

    ''' <summary>
    ''' Leaves field initialisation to dbTABLAS.Nuevo, keyed on the table name.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns a new instance whose fields are copied by dbTABLAS; the copy and the original are
    ''' separate objects.
    ''' </summary>
    Public Function Clone() As inventario_deposito
        Dim _inventario_deposito As New inventario_deposito
        dbTABLAS.Clone(Me, tabla, _inventario_deposito)
        Return _inventario_deposito
    End Function

#End Region

#Region "Metodos"

#Region "Select"
    ''' <summary>
    ''' Reads every row of the table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)

            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comando)
                Dim _Tabla As New DataTable

                _Adaptador.Fill(_Tabla)
                CargarLista(_Tabla, Lista)

            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters on usuario_id through a bound parameter; returns an empty list when no row matches.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)

            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comando)
                Dim _Tabla As New DataTable

                _Adaptador.Fill(_Tabla)

                CargarLista(_Tabla, Lista)

            End With

            Return Lista
        End Using
    End Function
    Public Shared Function FillListByDeposito(deposito_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)

            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comando)
                Dim _Tabla As New DataTable

                _Adaptador.Fill(_Tabla)

                CargarLista(_Tabla, Lista)

            End With

            Return Lista
        End Using
    End Function
    Public Shared Function FillListByInventario(inventario_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)

            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE inventario_id = ?inventario_id"
                .Parameters.AddWithValue("?inventario_id", inventario_id)
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comando)
                Dim _Tabla As New DataTable

                _Adaptador.Fill(_Tabla)

                CargarLista(_Tabla, Lista)

            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Turns each DataRow into a new instance and appends it to the caller's list, so rows arrive
    ''' in the order the query returned them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario_deposito))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As New inventario_deposito
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario_deposito)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads the row matching both key columns into this instance. When no row matches, the current
    ''' fields are left untouched, so callers cannot tell "not found" from the result alone.
    ''' </summary>
    Public Sub FillByinventario_deposito(inventario_id As Int32, deposito_id As Int32, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE inventario_id=?inventario_id AND deposito_id=?deposito_id"
                .Connection = _Conexion

                .Parameters.AddWithValue("inventario_id", inventario_id)
                .Parameters.AddWithValue("deposito_id", deposito_id)

                Dim _Adaptador As New MySqlDataAdapter(_Comando)
                Dim _Tabla As New DataTable
                _Adaptador.Fill(_Tabla)

                ' Only the first row is used; at most one is expected for a given pair of ids.
                If _Tabla.Rows.Count > 0 Then
                    Dim Fila = _Tabla.Rows(0)
                    CargarFila(Fila, Me)
                End If

            End With
        End Using
    End Sub
#End Region

#Region "Insert/Update/Delete"
    ''' <summary>
    ''' Returns the inventario_id field as it stands after dbTABLAS.Insert has run, not a count of
    ''' affected rows.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return _inventario_id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' The return value is the inventario_id field after dbTABLAS.InsertUpdate, as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return _inventario_id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

#Region "Adicionales"
    ''' <summary>
    ''' Helper built around this instance; the get, set and has methods below all go through it.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function


    ''' <summary>
    ''' Name of the extra entry that marks the whole depot as counted.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicDepositoCompleto As String
        Get
            Return "deposito_completo" 'si existe y es 1 el Depósito está completo
        End Get
    End Property
    ''' <summary>
    ''' True only when the stored value is exactly "1"; a missing entry or "0" gives False.
    ''' </summary>
    Public ReadOnly Property vDepositoCompleto() As Boolean
        Get
            Return getAdicional(vNombreAdicDepositoCompleto) = "1"
        End Get
    End Property
    ''' <summary>
    ''' Stores "1" for True and "0" for False, which vDepositoCompleto reads back.
    ''' </summary>
    Public Sub setDepositoCompleto(valor As Boolean)
        Me.setAdicional(vNombreAdicDepositoCompleto, IIf(valor, "1", "0"))
    End Sub


#End Region

#End Region

#Region "Variables Vista"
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
    Public ReadOnly Property v_FechaHora As DateTime
        Get
            Return Me.Inventario.fechahora
        End Get
    End Property
    ''' <summary>
    ''' Sums the physical counts of the product list, which triggers the lazy load; with either id
    ''' at zero the list is empty and the sum is 0.
    ''' </summary>
    Public ReadOnly Property vFisico As Int32
        Get
            Return Me.lst_InventarioDepositoProducto.Sum(Function(x) x.fisico)
        End Get
    End Property
    ''' <summary>
    ''' Same as vFisico, but totals the system quantities.
    ''' </summary>
    Public ReadOnly Property vSistema As Int32
        Get
            Return Me.lst_InventarioDepositoProducto.Sum(Function(x) x.sistema)
        End Get
    End Property
    ''' <summary>
    ''' Produces one line per difference in the form "description: situation | solution" followed by
    ''' CrLf; with no differences the result is an empty string.
    ''' </summary>
    Public ReadOnly Property v_Diferencias As String
        Get
            Dim s = ""
            For Each dif In Me.lstInventarioDiferencia
                s &= dif.Error_stock.descripcion & ": " & dif.situacion & " | " & dif.solucion & vbCrLf
            Next
            Return s
        End Get
    End Property
    ''' <summary>
    ''' A depot marked complete shows only the fixed text; otherwise the rubros are joined with ",
    ''' ", and with no rubros the result is an empty string.
    ''' </summary>
    Public ReadOnly Property vDetalle As String
        Get
            Dim s As String
            If Me.vDepositoCompleto Then
                s = "Depósito completo. "
            Else
                s = String.Join(", ", Me.lstInventarioDepositoRubro.Select(Function(x) x.Rubro(" ", ": ")))
            End If
            Return s
        End Get
    End Property
    ''' <summary>
    ''' A count is treated as controlled once controlado differs from the default value that
    ''' dbCOLUMNS gives for DateTime.
    ''' </summary>
    Public ReadOnly Property vControlado As Boolean
        Get
            Return controlado <> dbCOLUMNS.getDefaultValue(controlado.GetType)
        End Get
    End Property

    ''' <summary>
    ''' Shows only the time when the count started on the inventory's date, for example "14:05"; if
    ''' it started on another day, the general short date-and-time format is used. The result is
    ''' empty while the count is not controlled.
    ''' </summary>
    Public ReadOnly Property vHoraIniciado As String
        Get
            Dim s As String

            If vControlado Then

                If Inventario.fechahora.Date = iniciado.Date Then s = iniciado.ToString("HH:mm") Else s = iniciado.ToString("g")

            Else
                s = ""
            End If

            Return s
        End Get
    End Property
    ''' <summary>
    ''' Example: a controlled count started at 14:05 gives "14:05 " followed by the user's name; an
    ''' uncontrolled one gives "(pendiente) " followed by the name.
    ''' </summary>
    Public ReadOnly Property vDetalleUsuarioConto As String
        Get
            Dim s As String
            If vControlado Then
                s = vHoraIniciado & " " & v_Usuario

            Else
                s = "(pendiente) " & v_Usuario
            End If
            Return s
        End Get
    End Property

    ''' <summary>
    ''' While the count is not controlled, this returns the zero TimeSpan. Example: started 09:00
    ''' and controlled 10:30 gives 1:30:00.
    ''' </summary>
    Public ReadOnly Property vDuracion As TimeSpan
        Get
            Dim t As TimeSpan
            If vControlado Then
                t = controlado - iniciado
            End If
            Return t
        End Get
    End Property

    ''' <summary>
    ''' Saves the key ids first because the loop below resets them along with every other public
    ''' settable property. Int32 values become 0, dates their default, and the cached objects and
    ''' lists Nothing, so they reload on their next read.
    ''' </summary>
    Sub Refresh()
        Dim inventario_id As Int32 = Me.inventario_id
        Dim deposito_id As Int32 = Me.deposito_id
        For Each _Propiedad As Reflection.PropertyInfo In Me.GetType.GetProperties
            If _Propiedad.CanWrite AndAlso _Propiedad.GetSetMethod.IsPublic Then
                _Propiedad.SetValue(Me, Nothing, Nothing)
            End If
        Next
        ' Reloads the row with the saved ids. If the row no longer exists, the ids stay at 0, and
        ' the lazy properties return blank objects and empty lists.
        FillByinventario_deposito(inventario_id, deposito_id, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' The ids are joined straight into the IN list, e.g. {3, 7} becomes "IN (3,7)". An empty list
    ''' gives no rows.
    ''' </summary>
    Public Shared Function FillListByIds(InventarioIds As List(Of Int32), ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of inventario_deposito)
            ' Returning early avoids building "IN ()", which is not valid SQL. Passing Nothing
            ' instead of a list fails at Count.
            If InventarioIds.Count = 0 Then Return Lista
            Dim inIDs = String.Join(",", InventarioIds)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= $"WHERE inventario_id IN ({inIDs})"
                .Connection = _Conexion

                Dim _Adaptador As New MySqlDataAdapter(_Comando)
                Dim _Tabla As New DataTable

                _Adaptador.Fill(_Tabla)
                CargarLista(_Tabla, Lista)

            End With

            Return Lista
        End Using
    End Function

#End Region

End Class
