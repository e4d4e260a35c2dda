' Models one inventory count for a branch as a record of the "inventario" table, with lazy links
' to its branch, its deposit group and its per-deposit entries. Column lists, row loading, clone
' and insert/update/delete are handed to dbTABLAS under the table name, so this class mostly
' builds SELECT statements and turns each result row into an instance through CargarLista and
' CargarFila. Filter queries read the branch from the session, not from their parameters. Display
' properties (vDetalle, vResponsables, vAsignados, vDuracion) read lstInventarioDeposito, which
' loads on first use. CargarRelaciones then fills the product rows and differences under each
' deposit entry.
Imports MySql.Data.MySqlClient

Public Class inventario
#Region "Propiedades"
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Private _fechahora As Date
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property

    Private _pertenece As String
    Public Property pertenece() As String
        Get
            Return _pertenece
        End Get
        Set(ByVal value As String)
            _pertenece = value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
        End Set
    End Property

    Private _grupo_dep_id As Integer
    Public Property grupo_dep_id() As Integer
        Get
            Return _grupo_dep_id
        End Get
        Set(ByVal value As Integer)
            _grupo_dep_id = value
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

    ''' <summary>
    ''' Backing field for Sucursal; once the getter has set it, even to an empty placeholder, later
    ''' changes to sucursal_id are not picked up until it is reset to Nothing (for example by
    ''' Refresh).
    ''' </summary>
    Private _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            ' On first read an empty sucursal is used as a fallback, so callers never get Nothing;
            ' when sucursal_id is positive and matches an entry in the shared ClsEnumerados list,
            ' that shared instance is returned instead.
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim Mypadre = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If Mypadre IsNot Nothing Then
                        _Sucursal = Mypadre
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Private _GrupoDep As grupo_dep
    Public Property GrupoDep As grupo_dep
        Get
            ' Same lazy pattern as Sucursal: an empty grupo_dep when grupo_dep_id is 0 or not
            ' found in the shared group list, otherwise the shared list entry.
            If _GrupoDep Is Nothing Then
                _GrupoDep = New grupo_dep
                If grupo_dep_id > 0 Then
                    Dim Mypadre = ClsEnumerados.Instancia.lst_GruposDepSucursal.Find(Function(x) x.id = grupo_dep_id)
                    If Mypadre IsNot Nothing Then
                        _GrupoDep = Mypadre
                    End If
                End If
            End If
            Return _GrupoDep
        End Get
        Set(value As grupo_dep)
            _GrupoDep = value
        End Set
    End Property

    Private _lstInventarioDeposito As List(Of inventario_deposito)
    Public Property lstInventarioDeposito() As List(Of inventario_deposito)
        Get
            ' Loaded once, on first access, by inventory id through the session connection; later
            ' reads reuse the list until it is set to Nothing.
            If _lstInventarioDeposito Is Nothing Then
                _lstInventarioDeposito = inventario_deposito.FillListByInventario(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstInventarioDeposito
        End Get
        Set(ByVal value As List(Of inventario_deposito))
            _lstInventarioDeposito = value
        End Set
    End Property

#End Region

#Region "Propiedades-Tablas"
    ''' <summary>
    ''' Values stored in the pertenece column; PERTENECE_INVENTARIO is the default filter of both
    ''' FillListByFilter methods.
    ''' </summary>
    Public Const PERTENECE_INVENTARIO As String = "INVENTARIO"
    Public Const PERTENECE_SERVICIO As String = "SERVICIO"
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "inventario"
        End Get
    End Property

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
    ''' Both filters default to Nothing and are passed through to dbTABLAS unchanged, together with
    ''' a fixed True.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary? As Boolean = Nothing, Optional ByVal esAutoIncrement? As Boolean = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

#End Region

#Region "Constructor"
    Sub New()
        ' dbTABLAS prepares the new instance from the column definitions of the "inventario"
        ' table.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As inventario
        Dim MyClone As New inventario
        ' The copy starts from a normal constructed instance, and dbTABLAS then copies values into
        ' it by the table's column list.
        dbTABLAS.Clone(Me, tabla, MyClone)
        Return MyClone
    End Function

#End Region

#Region "Metodos Generador"

#Region "Select"

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of inventario)
        Using Detail As New MySqlCommand
            Dim Result As New List(Of inventario)
            With Detail
                ' The table is aliased with its registered prefix, so CAMPOS can name the columns
                ' through that prefix.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Detail)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Result)
            End With
            Return Result
        End Using
    End Function

    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario)
        Using Detail As New MySqlCommand
            Dim Result As New List(Of inventario)
            With Detail
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                ' The branch id is sent as a parameter; the SQL text holds only the placeholder.
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Detail)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Result)
            End With
            Return Result
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario))
        ' An empty result adds nothing, leaving the caller's list as it was.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New inventario
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario)
        ' Column-to-property mapping is done by dbTABLAS, so every SELECT here must return the
        ' CAMPOS column list.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByinventario(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Detail As New MySqlCommand
            With Detail
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(Detail)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' When no row matches, the instance keeps its current values rather than being
                ' cleared.
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region "Insert"
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The key returned by dbTABLAS is stored in id, so the object can be used for updates or
        ' child records right after inserting.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
#End Region

#Region "Update"
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#Region "InsertUpdate"
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Key As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive key overwrites id; for example a return of 0 keeps an existing id of 15,
        ' and the method returns 15.
        If Key > 0 Then Me.id = Key
        Return Me.id
    End Function
#End Region

#Region "Delete"
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#End Region

#Region "Funciones Generador"

    Public ReadOnly Property vDetalle() As String
        Get
            ' A grouped inventory shows its group description; otherwise it shows the deposit
            ' count, for example 3 entries give "3 Depósitos", which loads lstInventarioDeposito
            ' if needed.
            If grupo_dep_id > 0 Then
                Return vGrupo
            Else
                Return lstInventarioDeposito.Count & " Depósitos"
            End If
        End Get
    End Property

    Public ReadOnly Property vGrupo() As String
        Get
            Return GrupoDep.descripcion
        End Get
    End Property

    Public ReadOnly Property vResponsables() As String
        Get
            ' Entries are grouped by responsable_id so each responsible person appears once; the
            ' names are sorted alphabetically and joined with ", ".
            Return String.Join(", ", From id In lstInventarioDeposito
                                     Group By id.responsable_id Into Group
                                     Select Group.First.Responsable.ApeyNom
                                     Order By ApeyNom)
        End Get
    End Property

    Public ReadOnly Property vAsignados() As String
        Get
            ' Counts entries per usuario_id and sorts by count ascending, then by name: three
            ' entries for A and one for B give "1 B, 3 A".
            Return String.Join(", ", From id In lstInventarioDeposito
                                     Group By id.usuario_id Into Group
                                     Select cant = Group.Count, usu = Group.First.v_Usuario
                                     Order By cant, usu
                                     Select cant & " " & usu)
        End Get
    End Property

    Public ReadOnly Property vDuracion() As TimeSpan
        Get
            ' Adds only the durations of entries whose vControlado is true; an empty or fully
            ' uncontrolled list returns a zero TimeSpan.
            Dim acumulador As New TimeSpan
            For Each inv In lstInventarioDeposito
                If inv.vControlado Then
                    acumulador += inv.vDuracion
                End If
            Next
            Return acumulador
        End Get
    End Property

    Public Sub Refresh()
        ' id is saved first because the loop below resets it along with every other writable
        ' property.
        Dim Id As Integer = Me.id
        For Each _property As Reflection.PropertyInfo In Me.GetType.GetProperties()
            ' Only public properties with a public setter are reset; read-only display properties
            ' are skipped. Setting the lazy properties to Nothing makes their getters load again
            ' on next access.
            If _property.CanWrite AndAlso _property.GetSetMethod.IsPublic Then
                _property.SetValue(Me, Nothing, Nothing)
            End If
        Next

        ' Reloads the stored row with the session connection, so Refresh depends on that
        ' connection being usable.
        FillByinventario(Id, ClsVariablesSesion.Instancia.getConn)
    End Sub

#End Region

#Region "SELECT FILTER"

    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection,
                                            ByVal desde As Date, ByVal hasta As Date,
                                            Optional usuario_id As Integer = 0, Optional grupo_id As Integer = 0, Optional ByVal pertenece As String = PERTENECE_INVENTARIO) As List(Of inventario)
        Using Detail As New MySqlCommand
            Dim Result As New List(Of inventario)
            Dim agrupa As Boolean = False
            With Detail
                ' The explicit alias "i" is required because the conditions below qualify columns
                ' as i. and id.
                .CommandText = "SELECT " & CAMPOS & " FROM inventario i" & vbCrLf
                ' The deposit join is added only when filtering by user, since the user may be
                ' either the responsible person or the assigned user of a deposit entry.
                If usuario_id <> 0 Then
                    agrupa = True
                    .CommandText &= " JOIN inventario_deposito id ON id.inventario_id=i.id" & vbCrLf
                End If
                ' DATE() and .Date compare whole days, so both ends are inclusive: desde at 18:00
                ' on day 3 and hasta at 08:00 on day 5 match every record from day 3 through day
                ' 5.
                .CommandText &= "WHERE DATE(i.fechahora) BETWEEN ?desde AND ?hasta AND i.sucursal_id=?sucursal_id" & vbCrLf
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                ' The branch always comes from the session, so results are limited to the current
                ' branch whatever the caller passes.
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                If usuario_id <> 0 Then
                    .CommandText &= " AND (id.responsable_id=?usuario_id OR id.usuario_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                If grupo_id <> 0 Then
                    .CommandText &= " AND i.grupo_dep_id=?grupo_id"
                    .Parameters.AddWithValue("?grupo_id", grupo_id)
                End If
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    ' Both sides are trimmed and upper-cased, and the value has no wildcard, so
                    ' "inventario " matches stored "INVENTARIO"; an empty or blank pertenece drops
                    ' this filter and returns every kind.
                    .CommandText &= " AND TRIM(UPPER(i.pertenece)) LIKE ?pertenece"
                    .Parameters.AddWithValue("?pertenece", pertenece.Trim.ToUpper)
                End If
                ' A user can match several deposit entries of one inventory, so grouping by i.id
                ' returns each inventory once.
                If agrupa Then .CommandText &= vbCrLf & " GROUP BY i.id"
                .CommandText &= vbCrLf & " ORDER BY i.fechahora DESC"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Detail)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Result)
            End With
            Return Result
        End Using
    End Function

    Public Shared Function FillListByFilterDiferencias(ByRef _Conexion As MySqlConnection,
                                                       Optional usuario_id As Integer = 0, Optional grupo_id As Integer = 0, Optional ByVal pertenece As String = PERTENECE_INVENTARIO) As List(Of inventario)
        Using Detail As New MySqlCommand
            Dim Result As New List(Of inventario)
            With Detail
                .CommandText = "SELECT " & CAMPOS & " FROM inventario i" & vbCrLf
                Dim agrupa As Integer = 1
                ' Inner joins keep only inventories that have deposit entries with product rows.
                .CommandText &= " JOIN inventario_deposito id ON id.inventario_id=i.id" & vbCrLf
                .CommandText &= " Join inventario_deposito_producto idp ON idp.inventario_id = id.inventario_id And idp.deposito_id = id.deposito_id" & vbCrLf
                ' The left join with the ISNULL check, together with fisico <> sistema, keeps
                ' product rows whose counted and system quantities differ and that have no
                ' inventario_diferencia row yet.
                .CommandText &= " LEFT JOIN inventario_diferencia idif ON idif.inventario_deposito_producto_id=idp.id" & vbCrLf
                .CommandText &= "WHERE i.sucursal_id=?sucursal_id AND idp.fisico <> idp.sistema AND ISNULL(idif.id)" & vbCrLf
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                If usuario_id <> 0 Then
                    .CommandText &= " AND (id.responsable_id=?usuario_id OR id.usuario_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                If grupo_id <> 0 Then
                    .CommandText &= " AND i.grupo_dep_id=?grupo_id"
                    .Parameters.AddWithValue("?grupo_id", grupo_id)
                End If
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    .CommandText &= " AND TRIM(UPPER(i.pertenece)) LIKE ?pertenece"
                    .Parameters.AddWithValue("?pertenece", pertenece.Trim.ToUpper)
                End If
                ' agrupa is always 1 here, so grouping is always applied; the joins return one row
                ' per differing product, and grouping collapses them to one row per inventory.
                If agrupa <> 0 Then .CommandText &= vbCrLf & " GROUP BY i.id"
                .CommandText &= vbCrLf & " ORDER BY i.fechahora DESC"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Detail)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Result)
            End With
            Return Result
        End Using
    End Function

    Public Shared Function FillListByIds(ByVal InventarioIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of inventario)
        Using Detail As New MySqlCommand
            Dim Result As New List(Of inventario)
            ' An empty id list returns an empty result without querying; trimming the trailing
            ' comma below would fail on an empty string.
            If InventarioIDs.Count > 0 Then
                With Detail
                    Dim ids As String = ""
                    For Each inv As Integer In InventarioIDs
                        ' Builds a comma list from the integers, for example 4 and 7 give "4,7,"
                        ' and then "4,7" after the last comma is removed.
                        ids &= inv & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM inventario i " & vbCrLf
                    .CommandText &= " WHERE id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Detail)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Result)
                End With
            End If
            Return Result
        End Using
    End Function
#End Region

    Public Shared Sub CargarRelaciones(ByVal i As inventario)
        Dim lst_InventarioDeposito As New List(Of inventario_deposito)
        Dim lstInventarioDiferencia As New List(Of inventario_diferencia) 'se llenan las diferencias para el deposito y el producto
        Dim lstInventarioDepositoProducto As New List(Of inventario_deposito_producto)

        ' Product rows for all deposit entries are loaded in a single query, and their differences
        ' in a second one, then split up in memory below rather than queried per deposit.
        lstInventarioDepositoProducto = inventario_deposito_producto.FillListByInventarioDepositoIds(i.lstInventarioDeposito, ClsVariablesSesion.Instancia.getConn)
        lstInventarioDiferencia = inventario_diferencia.FillListByInventarioDepositoProductoIds(lstInventarioDepositoProducto.Select(Function(it) it.id).ToList, ClsVariablesSesion.Instancia.getConn)

        For Each id As inventario_deposito In i.lstInventarioDeposito
            ' A product row belongs to a deposit entry when both inventario_id and deposito_id
            ' match, the same pair the tables are joined on in FillListByFilterDiferencias.
            id.lst_InventarioDepositoProducto = lstInventarioDepositoProducto.FindAll(Function(x) x.inventario_id = id.inventario_id And x.deposito_id = id.deposito_id)
            ' Deposit-level differences are matched through their dep_inventario_id and
            ' dep_deposito_id fields, not through the product row.
            id.lstInventarioDiferencia = lstInventarioDiferencia.FindAll(Function(x) x.dep_inventario_id = id.inventario_id And x.dep_deposito_id = id.deposito_id)
            If Not id.lstInventarioDiferencia.Any Then
                id.lstInventarioDiferencia = New List(Of inventario_diferencia)
            End If
            For Each idp As inventario_deposito_producto In id.lst_InventarioDepositoProducto
                ' Each product row gets only the differences whose inventario_deposito_producto_id
                ' equals its own id.
                idp.lst_InventarioDiferencia = lstInventarioDiferencia.FindAll(Function(x) x.inventario_deposito_producto_id = idp.id)
                If Not idp.lst_InventarioDiferencia.Any Then
                    idp.lst_InventarioDiferencia = New List(Of inventario_diferencia)
                End If
            Next
        Next
    End Sub

End Class
