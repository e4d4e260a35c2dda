' Maps one row of the grupo_dep_deposito table, which links a depot group to a depot or a rubro,
' and loads, saves and describes those rows. Shared query functions fill a DataTable, and
' CargarLista turns each row into an instance through dbTABLAS.CargarFila. Column lists, inserts,
' updates and deletes are passed to dbBase.dbTABLAS, keyed by the table name. Related group, depot
' and rubro objects are looked up lazily in the cached lists of ClsEnumerados.Instancia. The
' read-only v* properties combine those objects into display text and stock counts.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class grupo_dep_deposito
    Public Property id As Integer
    Public Property grupo_dep_id As Integer
    Public Property deposito_id As Integer
    Public Property rubro_id As Integer
    Public Property activo As Boolean
    Public Property orden As Integer
    Public Property tiempo_referencia As TimeSpan

    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cached object for Grupo_dep, filled on the first Get and kept afterwards. A later change to
    ''' grupo_dep_id has no effect until the property is set to Nothing again.
    ''' </summary>
    Private _Grupo_dep As grupo_dep
    Public Property Grupo_dep As grupo_dep
        Get
            ' Never returns Nothing. With no id, or an id that is missing from the cached list, a
            ' blank grupo_dep is cached and returned instead.
            If _Grupo_dep Is Nothing Then
                _Grupo_dep = New grupo_dep
                If _grupo_dep_id > 0 Then
                    ' _grupo_dep_id is the backing field of the grupo_dep_id auto-property, so
                    ' this reads the same value.
                    Dim encontrado = (From g In ClsEnumerados.Instancia.lst_GruposDepSucursal
                                      Where g.id = _grupo_dep_id).FirstOrDefault
                    If encontrado IsNot Nothing Then
                        _Grupo_dep = encontrado
                    End If
                End If
            End If
            Return _Grupo_dep
        End Get
        Set(value As grupo_dep)
            _Grupo_dep = value
        End Set
    End Property

    Private _Deposito As deposito
    Public Property Deposito As deposito
        Get
            ' Same lazy pattern as Grupo_dep, searched in the cached depot list. Callers such as
            ' v_deposito_nombre tell the blank placeholder apart by its id not being greater than
            ' zero.
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                If _deposito_id > 0 Then
                    Dim encontrado = (From d In ClsEnumerados.Instancia.lst_Deposito
                                      Where d.id = _deposito_id).FirstOrDefault
                    If encontrado IsNot Nothing Then
                        _Deposito = encontrado
                    End If
                End If
            End If
            Return _Deposito
        End Get
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property

    Private _Rubro As rubro
    Public Property Rubro As rubro
        Get
            ' Same lazy pattern, searched with List.Find in the cached rubro list.
            If _Rubro Is Nothing Then
                _Rubro = New rubro
                If rubro_id > 0 Then
                    Dim encontrado As rubro = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x As rubro) x.id = rubro_id)
                    If encontrado IsNot Nothing Then
                        _Rubro = encontrado
                    End If
                End If
            End If
            Return _Rubro
        End Get
        Set(value As rubro)
            _Rubro = value
        End Set
    End Property

    Private _lst_ControlDeposito As List(Of control_deposito)
    Public Property lst_ControlDeposito As List(Of control_deposito)
        Get
            ' Queries the database through the session connection on the first read. This happens
            ' only when both ids are positive; otherwise an empty list stays cached.
            If _lst_ControlDeposito Is Nothing Then
                _lst_ControlDeposito = New List(Of control_deposito)
                If grupo_dep_id > 0 And deposito_id > 0 Then
                    _lst_ControlDeposito = control_deposito.FillListByGrupo_dep_deposito(ClsVariablesSesion.Instancia.getConn, grupo_dep_id, deposito_id)
                End If
            End If
            Return _lst_ControlDeposito
        End Get
        Set(value As List(Of control_deposito))
            _lst_ControlDeposito = value
        End Set
    End Property

#Region "Definicion de la tabla"
    'IMPORTANTE: sólo modificar a partir de esta linea
    Private Shared ReadOnly Property tabla As String
        Get
            Return "grupo_dep_deposito"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' Text placed after the table name in every FROM clause of this class.
            Return dbBase.dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbBase.dbCOLUMNS)
        Get
            Return dbBase.dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbBase.dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here, including the joined query in
    ''' FillListUnidadesDelGrupo.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbBase.dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    '---------------------------------------------------
    Public Sub New()
        ' Initialization of each new instance is passed to dbTABLAS for this table, so CargarLista
        ' and Clone get instances prepared this way.
        dbBase.dbTABLAS.Nuevo(Me, tabla)
    End Sub
    '---------------------------------------------------
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of grupo_dep_deposito)
        Using comm As New MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    '---------------------------------------------------
    Public Shared Function FillListByDeposito(ByVal deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of grupo_dep_deposito)
        Using comm As New MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' Parameterized filter. An id with no matching rows gives an empty list, not
                ' Nothing.
                .CommandText += "WHERE deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    '---------------------------------------------------
    Public Shared Function FillListByGrupo_dep(ByRef _Conexion As MySqlConnection, ByVal grupo_dep_id As Integer) As List(Of grupo_dep_deposito)
        Using comm As New MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE grupo_dep_id = ?grupo_dep_id"
                .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    '---------------------------------------------------
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of grupo_dep_deposito))
        ' Builds one new instance per DataRow, in the order the rows were returned. An empty table
        ' leaves Lista unchanged.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New grupo_dep_deposito
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    '---------------------------------------------------
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As grupo_dep_deposito)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    '---------------------------------------------------
    Public Sub FillBygrupo_dep_deposito(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", id)
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    '---------------------------------------------------
    Public Function Clone() As grupo_dep_deposito
        Dim O = New grupo_dep_deposito
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function
    '---------------------------------------------------
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Returns the id property as it stands after dbTABLAS.Insert has run.
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    '---------------------------------------------------
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    '---------------------------------------------------
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Like Insert, the result is the id property after the call, not a value returned by
        ' dbTABLAS.
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    '-------------------------------------------------------
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    '---------------------------------------------------
    ' FIN DE LA ZONA DE TRABAJO
#End Region

    Public ReadOnly Property vDescripcion As String
        Get
            ' A depot takes precedence over a rubro. For example, deposito_id 3 with rubro_id 5
            ' gives the depot name, rubro_id 5 alone gives vRubro, and neither gives an empty
            ' string.
            If deposito_id > 0 Then
                Return v_deposito_nombre
            ElseIf rubro_id > 0 Then
                Return vRubro
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vRubro As String
        Get
            ' Passes the two separator strings to the rubro object returned by the lazy Rubro
            ' property.
            Return Rubro(" ", ": ")
        End Get
    End Property

    Public ReadOnly Property v_deposito_nombre As String
        Get
            ' Guards against the blank placeholder from the Deposito getter, whose id is not
            ' positive, so an unknown depot gives an empty string.
            If Deposito.id > 0 Then
                Return Deposito.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_deposito_descripcion As String
        Get
            If Deposito.id > 0 Then
                Return Deposito.descripcion
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_sector_nombre As String
        Get
            ' Reaches through Deposito to its Sector, so only the depot is checked here.
            If Deposito.id > 0 Then
                Return Deposito.Sector.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vStockActual As Integer
        Get
            ' For a group whose pertenece is "SERVICIO", stock is the number of orders currently
            ' in the depot. That count is queried from the database on every read, and a
            ' rubro-only row gives 0.
            If Grupo_dep.pertenece = "SERVICIO" Then
                If deposito_id > 0 Then
                    Return modEntities.orden.FillListOrdenesEnDeposito(ClsVariablesSesion.Instancia.getConn, deposito_id).Count
                End If
            Else
                ' For other groups the depot's stock comes first, then the rubro's. For example,
                ' deposito_id 0 with rubro_id 7 returns Rubro.vStockActual, and both ids at 0 fall
                ' through to 0.
                If deposito_id > 0 Then
                    Return Deposito.vStockActual
                ElseIf rubro_id > 0 Then
                    Return Rubro.vStockActual
                End If
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns one entry per stock product whose latest movement is an ingreso into a depot of the
    ''' given group. Rows are built from CAMPOS over the joined tables, so each entry is one
    ''' grupo_dep_deposito row repeated once per product.
    ''' </summary>
    Shared Function FillListUnidadesDelGrupo(ByRef _Conexion As MySqlConnection, grupo_dep_id As Integer) As List(Of grupo_dep_deposito)
        Using comm As New MySqlCommand
            Dim lst As New List(Of grupo_dep_deposito)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps" & vbCrLf
                ' The correlated subquery keeps only the latest movement of each producto_stk,
                ' ordered by fechahora, so products whose newest movement is not an ingreso are
                ' excluded.
                .CommandText += "JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                .CommandText += "JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf
                ' Ties the movement's depot to this table. Two products whose last ingreso went
                ' into depot 4 of group 2 give two entries for depot 4.
                .CommandText += "JOIN grupo_dep_deposito g ON g.deposito_id = m.deposito_id" & vbCrLf
                .CommandText += "WHERE g.grupo_dep_id = ?grupo_dep_id AND me.efecto = 'INGRESO'"
                .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
End Class
