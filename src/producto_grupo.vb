' Maps rows of the producto_grupo table to objects and back, handing the column list, row loading,
' cloning and insert, update and delete work to the shared dbTABLAS helpers keyed by the table
' name. The shared FillList, FillListByParameters and FillListByIds build a SELECT over CAMPOS,
' using the table's first letter as its alias, fill a DataTable and turn each row into a new
' instance through CargarLista and CargarFila. The related group lines and the main product are
' loaded lazily through the session connection on first read and then cached on the instance.
' Whether a group is active depends only on fecha_baja still holding its type's default value.
Imports modFunciones
Imports MySql.Data.MySqlClient
Public Class producto_grupo
    Public Property id As Integer
    Public Property nombre As String
    Public Property detalle As String
    Public Property tipo As String

    ''' <summary>
    ''' Representa el Producto principal del Grupo, que no se elige por separado
    ''' Se utiliza para Costos del mismo Grupo que sube por varios niveles
    ''' Se pone solo en caso de que el grupo lo posea
    ''' </summary>
    Public Property producto_id As Integer
    Public Property EstadoFila As Char
    Public Property fecha_baja As Date

#Region "Fk"
    ''' <summary>
    ''' Cached after the first read, so changing id afterwards does not reload the lines; assigning
    ''' Nothing through the setter makes the next read query again by the current id.
    ''' </summary>
    Private _lstLineaProductoGrupo As List(Of producto_grupo_linea)
    Public Property lstLineaProductoGrupo As List(Of producto_grupo_linea)
        Get
            If _lstLineaProductoGrupo Is Nothing Then
                _lstLineaProductoGrupo = producto_grupo_linea.FillListByProductoGrupoID(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstLineaProductoGrupo
        End Get
        Set(value As List(Of producto_grupo_linea))
            _lstLineaProductoGrupo = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' When producto_id is zero or negative an empty producto is created and cached instead
            ' of Nothing, so callers can read its members without a null check.
            If _Producto Is Nothing Then
                _Producto = New producto
                If Me.producto_id > 0 Then
                    _Producto.FillByproducto(Me.producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' These strings are compared with tipo in vEsExcluyente and can be passed as the Tipo filter
    ''' of the Fill methods.
    ''' </summary>
    Public Const TIPO_COMPONENTES_DE_COSTO = "COMPONENTES DE COSTO"
    Public Const TIPO_VENCIMIENTOS_PROCESOS_AUTOMATICOS = "VENCIMIENTOS PROCESOS AUTOMATICOS"
    Public ReadOnly Property vEsExcluyente As Boolean
        Get
            ' Only an exact match with TIPO_COMPONENTES_DE_COSTO gives True; any other value,
            ' including Nothing or an empty string, gives False.
            Select Case tipo
                Case TIPO_COMPONENTES_DE_COSTO
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Private _lstComponentesGrupoActualizables As List(Of String)
    Public ReadOnly Property vlstComponentesGrupoActualizables As List(Of String)
        Get
            ' Built once per instance with four fixed names, and the same list object is returned
            ' on every read, so items a caller adds or removes stay on that instance.
            If _lstComponentesGrupoActualizables Is Nothing Then
                _lstComponentesGrupoActualizables = New List(Of String)
                _lstComponentesGrupoActualizables.Add("COSTO BRUTO")
                _lstComponentesGrupoActualizables.Add("UTILIDAD")
                _lstComponentesGrupoActualizables.Add("IVA")
                _lstComponentesGrupoActualizables.Add("PRECIO VENTA")
            End If
            Return _lstComponentesGrupoActualizables
        End Get
    End Property
    Private _vListaTipoProdCalculoActualizar As List(Of tipo_producto_calculo)
    Public Property vListaTipoProdCalculoActualizar As List(Of tipo_producto_calculo)
        Get
            ' Never returns Nothing: a missing list is replaced by an empty one that is stored, so
            ' later reads see the same list.
            If _vListaTipoProdCalculoActualizar Is Nothing Then
                _vListaTipoProdCalculoActualizar = New List(Of tipo_producto_calculo)
            End If
            Return _vListaTipoProdCalculoActualizar
        End Get
        Set(value As List(Of tipo_producto_calculo))
            _vListaTipoProdCalculoActualizar = value
        End Set
    End Property
    Private _lstProdDelGrupoDifCostos As List(Of producto)
    Public Property lstProdDelGrupoDifCostos As List(Of producto)
        Get
            ' Same pattern as above, so callers can add products without creating the list first.
            If _lstProdDelGrupoDifCostos Is Nothing Then
                _lstProdDelGrupoDifCostos = New List(Of producto)
            End If
            Return _lstProdDelGrupoDifCostos
        End Get
        Set(value As List(Of producto))
            _lstProdDelGrupoDifCostos = value
        End Set
    End Property
#Region "Campos Optcionales"
    Public ReadOnly Property vActivo As Boolean
        Get
            ' Compared with whatever dbCOLUMNS.getDefaultValue reports for the Date type, so any
            ' other date in fecha_baja marks the group as inactive.
            If fecha_baja = dbCOLUMNS.getDefaultValue(fecha_baja.GetType) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property vStrFechaBaja As String
        Get
            If vActivo = False Then
                ' The "g" format gives the general short date and short time in the current
                ' culture; active groups give an empty string.
                Return fecha_baja.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property
#End Region

#Region "Variables Generales Comunes de cada objeto"

    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_grupo"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' For "producto_grupo" this yields "p", the alias the hard-coded "p.fecha_baja" and
            ' "p.tipo" filters below depend on.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Nullable(Of Boolean) = Nothing, Optional ByVal esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region


#Region "Constructor"
    Public Sub New()
        ' Initial field values come from dbTABLAS.Nuevo for this table, so a new instance starts
        ' with whatever defaults that helper assigns.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As producto_grupo
        Dim fila As New producto_grupo
        ' Copying is done by dbTABLAS.Clone into a fresh instance, whose constructor has already
        ' run dbTABLAS.Nuevo.
        dbTABLAS.Clone(Me, tabla, fila)
        Return fila
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection, Optional TraerDadosBaja As Boolean = False) As List(Of producto_grupo)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of producto_grupo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' By default only rows with a null fecha_baja are returned; passing True drops the
                ' filter and returns every row.
                If TraerDadosBaja = False Then
                    .CommandText &= " WHERE ISNULL(p.fecha_baja)"
                End If
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function
    ''' <summary>
    ''' devuelve una lista de Objetos producto_grupo
    ''' </summary>
    ''' <param name="DadosDeBaja">indica que solo si es TRUE trae los dados de baja y si es False trae solos los NO dados de baja, para traer todos NO completar o colocar NOTHING</param>
    Public Shared Function FillListByParameters(ByRef _Conexion As MySqlConnection, Optional Tipo As String = "", Optional DadosDeBaja As Boolean? = Nothing, Optional lstProdId As List(Of Integer) = Nothing) As List(Of producto_grupo)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of producto_grupo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The always-true condition lets each optional filter be appended with AND whether
                ' or not an earlier one applied.
                .CommandText &= " WHERE 1=1"
                If Not String.IsNullOrWhiteSpace(Tipo) Then
                    .CommandText &= " AND p.tipo =?tipo"
                    .Parameters.AddWithValue("?tipo", Tipo)
                End If
                ' Three states: Nothing applies no filter, True returns only rows with a
                ' fecha_baja, and False returns only rows without one.
                If DadosDeBaja IsNot Nothing Then
                    If DadosDeBaja = True Then
                        .CommandText &= " AND NOT ISNULL(p.fecha_baja)"
                    Else
                        .CommandText &= " AND ISNULL(p.fecha_baja)"
                    End If
                End If

                ' An empty or missing list skips the filter instead of producing an empty IN
                ' clause; for ids 3 and 7 the text becomes "AND producto_id IN ( 3,7)".
                If lstProdId IsNot Nothing AndAlso lstProdId.Any Then
                    .CommandText &= " AND producto_id IN ( " & String.Join(",", lstProdId.Select(Function(x) x)) & ")"
                End If

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_grupo))
        ' Rows are appended to the list passed in without clearing it, and an empty table leaves
        ' that list unchanged.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows()
                Dim O As New producto_grupo
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_grupo)

        dbTABLAS.CargarFila(O, producto_grupo.tabla, Fila)
    End Sub

#End Region


#Region "Rutinas Fill"

    Public Sub FillByproducto_grupo(id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' Each primary key column becomes "column=?column", but only the ?id parameter is
                ' supplied, so the query relies on id being the single key column.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(esPrimary:=True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' When no row matches, the instance keeps the values it already had and no error
                ' is raised.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region "Creadas x Desarrollador"


    ''' <summary>
    ''' Trae una Lista de Productos Grupos que coinciden con los Id(s) de Producto Grupo del Parametro
    ''' </summary>
    ''' <param name="ProdGrupoIds">Lista de Productos Grupos Id(s)</param>
    Public Shared Function FillListByIds(ProdGrupoIds As List(Of Integer), ByRef _Conexion As MySqlConnection, Optional tipo As String = "") As List(Of producto_grupo)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of producto_grupo)
            ' An empty id list returns an empty list without running any query; ids 4 and 9 become
            ' "id IN(4,9)".
            If ProdGrupoIds.Count > 0 Then
                Dim strPGIds As String = String.Join(",", ProdGrupoIds)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                    .CommandText &= "WHERE " & "id IN(" & strPGIds & ") " & vbCrLf
                    ' The type filter is optional; a blank or whitespace tipo leaves it out.
                    If Not String.IsNullOrWhiteSpace(tipo) Then
                        .CommandText &= " AND tipo = ?tipo "
                        .Parameters.AddWithValue("?tipo", tipo)
                    End If

                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If

            Return Lista
        End Using
    End Function
#End Region

#Region "Rutinas Insert, Update y Delete"
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id is overwritten with the value returned by dbTABLAS.Insert, and that same value is
        ' returned.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)

        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim tmpID = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id; a result of zero or less keeps the current id, which
        ' is then returned.
        If tmpID > 0 Then Me.id = tmpID

        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Both Update and Delete pass the instance and table name to dbTABLAS and return that
        ' helper's Boolean result unchanged.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region


End Class
