' Maps rows of the inventario table to objects and back, and loads each inventory's related
' deposits, product lines and differences. Shared Fill methods build a MySqlCommand, fill a
' DataTable and pass it through CargarLista and CargarFila, which hand each row to dbTABLAS for
' column mapping; instance methods delegate inserts, updates and deletes to dbTABLAS as well.
' Sucursal, GrupoDep and lstInventarioDeposito load lazily on first read and stay cached until set
' again, which is what Refresh relies on when it clears them. CargarRelaciones must run after the
' deposit list is available, since it bulk-loads product lines and differences for those deposits
' and assigns them in memory.
Imports modFunciones
Imports MySql.Data.MySqlClient
Imports modRecursos

Public Class inventario
    ''' <summary>
    ''' These values are what FillListByFilter and FillListByFilterDiferencias compare against the
    ''' trimmed, upper-cased pertenece column, and PERTENECE_INVENTARIO is their default filter.
    ''' </summary>
    Public Const PERTENECE_INVENTARIO As String = "INVENTARIO"
    Public Const PERTENECE_SERVICIO As String = "SERVICIO"

#Region "CLASE"
    '''<remarks>Atributos Columnas de la tabla en la BD</remarks>
    Public Property id() As Int32
    Public Property fechahora() As DateTime
    Public Property pertenece() As String
    Public Property sucursal_id() As Int32
    Public Property grupo_dep_id() As Int32

    Public Property EstadoFila() As Char

    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            ' The first read caches an object, so later changes to sucursal_id are not seen until
            ' the property is set to Nothing, as Refresh does.
            If _Sucursal Is Nothing Then
                ' An id of 0 or one missing from lst_Sucursal leaves an empty sucursal cached
                ' rather than Nothing, so callers can read its members without a null check.
                _Sucursal = New sucursal
                ' _sucursal_id is the backing field of the sucursal_id auto-property, because
                ' Visual Basic names are case-insensitive.
                If _sucursal_id > 0 Then
                    Dim O As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If O IsNot Nothing Then _Sucursal = O
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Private _GrupoDep As grupo_dep
    Public Property GrupoDep() As grupo_dep
        Get
            If _GrupoDep Is Nothing Then
                ' As with Sucursal, an unknown or zero grupo_dep_id yields a cached empty
                ' grupo_dep, and its description is what vGrupo returns.
                _GrupoDep = New grupo_dep
                If grupo_dep_id > 0 Then
                    Dim O As grupo_dep = ClsEnumerados.Instancia.lst_GruposDepSucursal.Find(Function(x) x.id = grupo_dep_id)
                    If O IsNot Nothing Then _GrupoDep = O
                End If
            End If
            Return _GrupoDep
        End Get
        Set(ByVal value As grupo_dep)
            _GrupoDep = value
        End Set
    End Property

    Private _lstInventarioDeposito As List(Of inventario_deposito)
    Public Property lstInventarioDeposito() As List(Of inventario_deposito)
        Get
            If _lstInventarioDeposito Is Nothing Then
                _lstInventarioDeposito = New List(Of inventario_deposito)
                ' Loads through the session connection on first read, replacing the empty list
                ' created just before, so this getter runs a query whenever the field is Nothing.
                _lstInventarioDeposito = inventario_deposito.FillListByInventario(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstInventarioDeposito
        End Get
        Set(ByVal value As List(Of inventario_deposito))
            _lstInventarioDeposito = value
        End Set
    End Property


#End Region

#Region "PROPIEDADES"
    '''<remarks>Propiedades de TABLA-PREFIJO-COLUMNAS-CAMPOS</remarks>
    Private Shared ReadOnly Property tabla() As String = "inventario"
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
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property
#End Region


#Region "CONSTRUCTOR"
    '''<summary>Constructor de la clase</summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    '''<summary>Clona la clase</summary>
    Public Function Clone() As inventario
        Dim OClone As New inventario
        dbTABLAS.Clone(Me, tabla, OClone)
        Return OClone
    End Function
#End Region

#Region "FUNCIONES Y PROCEDIMIENTOS PUBLICOS"
    '''<summary>Trae una Lista de MI tabla en la BD</summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of inventario)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of inventario)
            With Cmd
                ' prefijo follows the table name and acts as its alias in the FROM clause.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & ""
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of inventario)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                ' The string above ends in a line break, so WHERE is separated from the alias.
                .CommandText += "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    '''<summary>Carga el Datatable en la Lista pasada por referencia</summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario))
        ' An empty table leaves Lista unchanged; rows are added in the order the query returned
        ' them.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New inventario
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    '''<summary>Carga una Fila en la Clase pasada por referencia</summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    '''<summary>Trae un inventario según la Clave Primaria</summary>
    Public Sub FillByinventario(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim AD As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                ' When no row has this id, the object keeps its current values.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    '''<summary>Inserta la clase en la BD</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Whatever dbTABLAS.Insert returns is stored in id as well as returned, so the object
        ' carries its new key after an insert.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    '''<summary>Actualiza la clase en la BD</summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    '''<summary>Inserta o Actualiza la clase en la BD según corresponda</summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' A result of 0 or less leaves the existing id in place, and that id is what is returned.
        If nId > 0 Then id = nId
        Return id
    End Function
    '''<summary>Borra la clase en la BD</summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#Region "PROPIEDADES PERSONALIZADAS"
    Public ReadOnly Property vDetalle As String
        Get
            ' An inventory tied to a group shows the group description; otherwise it shows the
            ' deposit count, for example "3 Depósitos" for three loaded deposits.
            If grupo_dep_id > 0 Then
                Return vGrupo
            Else
                Return lstInventarioDeposito.Count & " Depósitos"
            End If
        End Get
    End Property
    Public ReadOnly Property vGrupo As String
        Get
            Return GrupoDep.descripcion
        End Get
    End Property
    Public ReadOnly Property vResponsables As String
        Get
            ' Groups deposits by responsable_id so each responsible person appears once, takes the
            ' name from the first deposit of each group, sorts names alphabetically and joins them
            ' with ", ".
            Return String.Join(", ", lstInventarioDeposito.GroupBy(Function(id) id.responsable_id, Function(responsable_id, b) New With {.responsable_id = responsable_id, .id = b}).Select(Function(grp) grp.id.First.Responsable.ApeyNom).OrderBy(Function(ApeyNom) ApeyNom))
        End Get
    End Property
    Public ReadOnly Property vAsignados As String
        Get
            ' Counts deposits per usuario_id and lists "count user" pairs ordered by count
            ' ascending, then by user name; a user with 2 deposits is listed before one with 5.
            Return String.Join(", ", lstInventarioDeposito.GroupBy(Function(id) id.usuario_id, Function(usuario_id, b) New With {.usuario_id = usuario_id, .id = b}).Select(Function(grp) New With {.cant = grp.id.Count, .usu = grp.id.First.v_Usuario}).OrderBy(Function(d) d.cant).ThenBy(Function(d) d.usu).Select(Function(d) d.cant & " " & d.usu))
        End Get
    End Property
    Public ReadOnly Property vDuracion As TimeSpan
        Get
            ' Inside the getter the property name serves as the local accumulator; with no
            ' controlled deposits the result is a zero TimeSpan.
            vDuracion = New TimeSpan
            For Each dep In lstInventarioDeposito
                ' Only deposits whose vControlado is true add their duration.
                If dep.vControlado Then vDuracion += dep.vDuracion
            Next
            Return vDuracion
        End Get
    End Property
    Public Sub Refresh()
        ' id is saved first because the loop below resets it along with every other public
        ' writable property.
        Dim BkpId = id
        For Each pInfo As Reflection.PropertyInfo In Me.GetType.GetProperties
            If pInfo.CanWrite AndAlso pInfo.GetSetMethod().IsPublic Then
                ' Setting Nothing gives value-type properties their default and reference
                ' properties Nothing, which clears the lazy caches so Sucursal, GrupoDep and
                ' lstInventarioDeposito reload on next read.
                pInfo.SetValue(Me, Nothing, Nothing)
            End If
        Next
        ' Reloads the row with the saved id through the session connection; if the row is gone,
        ' the properties stay at their cleared values.
        FillByinventario(BkpId, ClsVariablesSesion.Instancia.getConn)
    End Sub
#End Region

    ''' <summary>
    ''' The branch filter always comes from the session's Sucursal; the other optional filters apply
    ''' only when non-zero or non-blank.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional usuario_id As Integer = 0, Optional grupo_id As Integer = 0, Optional pertenece As String = inventario.PERTENECE_INVENTARIO) As List(Of inventario)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of inventario)
            Dim group As Boolean = False
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM inventario i
"
                If usuario_id <> 0 Then
                    group = True
                    ' Joining deposits gives one row per deposit, which is why group is set and
                    ' GROUP BY i.id is added later, returning each inventory once.
                    .CommandText += " JOIN inventario_deposito id ON id.inventario_id=i.id
"
                End If
                ' DATE() removes the time, so BETWEEN includes both end days; desde and hasta on
                ' the same day return every inventory from that day.
                .CommandText += "WHERE DATE(i.fechahora) BETWEEN ?desde AND ?hasta AND i.sucursal_id=?sucursal_id
"
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                If usuario_id <> 0 Then
                    ' A user matches when they are either the responsible person or the assigned
                    ' user of any deposit in the inventory.
                    .CommandText += " AND (id.responsable_id=?usuario_id OR id.usuario_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                If grupo_id <> 0 Then
                    .CommandText += " AND i.grupo_dep_id=?grupo_id"
                    .Parameters.AddWithValue("?grupo_id", grupo_id)
                End If
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    ' No wildcards are added to the value, so the match behaves as equality unless
                    ' the caller passes % or _ in pertenece; a blank pertenece skips this filter.
                    .CommandText += " AND TRIM(UPPER(i.pertenece)) LIKE ?pertenece"
                    .Parameters.AddWithValue("?pertenece", pertenece.Trim.ToUpper)
                End If
                If group Then .CommandText += "
 GROUP BY i.id"
                .CommandText += "
 ORDER BY i.fechahora DESC"
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns inventories with at least one product line whose counted quantity (fisico) differs
    ''' from the system quantity (sistema) and that has no inventario_diferencia row yet.
    ''' </summary>
    Public Shared Function FillListByFilterDiferencias(ByRef _Conexion As MySqlConnection, Optional usuario_id As Integer = 0, Optional grupo_id As Integer = 0, Optional pertenece As String = inventario.PERTENECE_INVENTARIO) As List(Of inventario)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of inventario)
            Dim group As Boolean = False
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM inventario i
"
                ' The deposit and product joins here are unconditional, so grouping by inventory
                ' is always needed to avoid one result per matching product line.
                group = True
                .CommandText += " JOIN inventario_deposito id ON id.inventario_id=i.id
"
                .CommandText += " Join inventario_deposito_producto idp ON idp.inventario_id = id.inventario_id And idp.deposito_id = id.deposito_id
"
                ' The LEFT JOIN together with ISNULL(idif.id) keeps only product lines that have
                ' no difference record.
                .CommandText += " LEFT JOIN inventario_diferencia idif ON idif.inventario_deposito_producto_id=idp.id
"
                .CommandText += "WHERE i.sucursal_id=?sucursal_id AND idp.fisico <> idp.sistema AND ISNULL(idif.id)
"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                If usuario_id <> 0 Then
                    .CommandText += " AND (id.responsable_id=?usuario_id OR id.usuario_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                If grupo_id <> 0 Then
                    .CommandText += " AND i.grupo_dep_id=?grupo_id"
                    .Parameters.AddWithValue("?grupo_id", grupo_id)
                End If
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    .CommandText += " AND TRIM(UPPER(i.pertenece)) LIKE ?pertenece"
                    .Parameters.AddWithValue("?pertenece", pertenece.Trim.ToUpper)
                End If
                If group Then .CommandText += "
 GROUP BY i.id"
                .CommandText += "
 ORDER BY i.fechahora DESC"
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByIds(ByVal InventarioIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of inventario)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of inventario)
            ' An empty id list returns an empty list without querying.
            If InventarioIDs.Count > 0 Then
                With Cmd
                    Dim Ids As String
                    For Each id As Integer In InventarioIDs
                        Ids += id & ","
                    Next
                    ' Ids starts as Nothing, which concatenation treats as an empty string; for
                    ' {3, 7} the loop builds "3,7," and removing the last character gives "3,7".
                    Ids = Ids.Remove(Ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM inventario i 
 WHERE id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim AD As New MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    AD.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Runs two bulk queries, one for product lines of all deposits and one for their differences,
    ''' and then attaches them to each deposit and product line in memory.
    ''' </summary>
    Public Shared Sub CargarRelaciones(i As inventario)
        Dim LstIdD As List(Of Integer)
        Dim LstInvDiferencia As New List(Of inventario_diferencia)
        Dim LstInvDepProd As New List(Of inventario_deposito_producto)
        ' Reading lstInventarioDeposito here triggers its lazy load if it has not happened yet.
        Dim ids = i.lstInventarioDeposito
        Dim IdsP = inventario_deposito_producto.FillListByInventarioDepositoIds(ids, ClsVariablesSesion.Instancia.getConn)
        LstInvDepProd = IdsP
        LstIdD = LstInvDepProd.Select(Function(it) it.id).ToList
        LstInvDiferencia = inventario_diferencia.FillListByInventarioDepositoProductoIds(LstIdD, ClsVariablesSesion.Instancia.getConn)

        For Each Depo In i.lstInventarioDeposito
            ' Product lines belong to a deposit when both inventario_id and deposito_id match.
            Depo.lst_InventarioDepositoProducto = LstInvDepProd.FindAll(Function(x) x.inventario_id = Depo.inventario_id And x.deposito_id = Depo.deposito_id)
            Depo.lstInventarioDiferencia = LstInvDiferencia.FindAll(Function(x) x.dep_inventario_id = Depo.inventario_id And x.dep_deposito_id = Depo.deposito_id)
            ' Each deposit ends with a list, empty when no differences matched.
            If Not Depo.lstInventarioDiferencia.Any Then Depo.lstInventarioDiferencia = New List(Of inventario_diferencia)
            For Each IdeP In Depo.lst_InventarioDepositoProducto
                ' Differences are also attached per product line by matching
                ' inventario_deposito_producto_id with the product line's id.
                IdeP.lst_InventarioDiferencia = LstInvDiferencia.FindAll(Function(x) x.inventario_deposito_producto_id = IdeP.id)
                If Not IdeP.lst_InventarioDiferencia.Any Then IdeP.lst_InventarioDiferencia = New List(Of inventario_diferencia)
            Next
        Next
    End Sub
End Class
