' Loads and saves rows of the producto_grupo table as producto_grupo objects. Each query builds a
' SELECT from CAMPOS and the table aliased by Prefijo, runs it through a MySqlDataAdapter into a
' DataTable, and hands the rows to CargarLista and CargarFila, which leave the column mapping to
' dbTABLAS.CargarFila. Insert, Update, InsertUpdate and Delete pass this instance and the table
' name to dbTABLAS, with an optional transaction. Every query and write depends on the shared
' Tabla name, since the column list, field string and alias are all derived from it.
Imports MySql.Data.MySqlClient
Imports modEntities.dbCOLUMNS
Imports modEntities.dbTABLAS

''' <summary>
'''  La entidad para administracion grupos de productos (Tabla producto_grupo) esta integrada en distintos ENTIDADES/Lista: 
''' <list type="bullet">
''' <item><see href="producto_grupo.vb">producto_grupo (producto_grupo.vb)</see></item>
''' <item><see href="producto_grupo_linea.vb">producto_grupo_linea (producto_grupo_linea.vb)</see></item>
''' </list>
''' </summary>
Partial Public Class producto_grupo

    ''' <summary>
    ''' Primary key value; FillByproducto_grupo binds it as ?id, and Insert and InsertUpdate
    ''' overwrite it with the value dbTABLAS returns.
    ''' </summary>
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property nombre As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property

    Public Property detalle As String
        Get
            Return _detalle
        End Get
        Set(value As String)
            _detalle = value
        End Set
    End Property

    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(value As String)
            _tipo = value
        End Set
    End Property

    Public Property producto_id As Integer
        Get
            Return _producto_id
        End Get
        Set(value As Integer)
            _producto_id = value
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
    ''' Deactivation marker: the queries treat a NULL fecha_baja as an active row, and vActivo
    ''' treats the DateTime default as active.
    ''' </summary>
    Public Property fecha_baja As DateTime
        Get
            Return _fecha_baja
        End Get
        Set(value As DateTime)
            _fecha_baja = value
        End Set
    End Property

    Public Sub New()
        ' Every instance passes through dbTABLAS.Nuevo before its fields are loaded, including
        ' those built by CargarLista and Clone.
        Call dbTABLAS.Nuevo(Me, Tabla)
    End Sub

    Public Function Clone() As producto_grupo
        Dim cp As New producto_grupo
        ' cp has already run the constructor, and dbTABLAS.Clone copies this instance's values
        ' into it using the table name.
        dbTABLAS.Clone(Me, Tabla, cp)
        Return cp
    End Function

#Region "DECLARACIONES"

    ''' <summary>
    ''' Name table in db
    ''' </summary>
    Private Shared ReadOnly Property Tabla As String
        Get
            Return "producto_grupo"
        End Get
    End Property
    Private Shared ReadOnly Property Prefijo() As String
        Get
            ' The alias is the first letter of the table name, "p". The p.fecha_baja and p.tipo
            ' filters in FillList and FillListByParameters rely on it.
            Return Tabla.Substring(0, 1)
        End Get
    End Property

    ''' <summary>
    ''' Lista con los Nombres de las columnas en la tabla [producto_grupo]
    ''' </summary>
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(Tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property MisColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            ' The nullable flags are forwarded as given. FillByproducto_grupo asks for
            ' esPrimary:=True to build its key condition.
            Return dbTABLAS.MisColumnas(Tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' String con las columnas para usar en la consulta SELECT.
    ''' </summary> 
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(Tabla)
        End Get
    End Property

#End Region

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection, Optional TraerDadosBaja As Boolean = False) As List(Of producto_grupo)
        Using cmd As New MySqlCommand
            Dim _list As New List(Of producto_grupo)
            With cmd
                ' This yields, for example, "SELECT <CAMPOS> FROM producto_grupo p" plus a line
                ' break. Unless TraerDadosBaja is True, the next statement keeps only rows whose
                ' fecha_baja is NULL.
                .CommandText = "SELECT " & CAMPOS & " FROM " & Tabla & " " & Prefijo & vbCrLf

                'filtra dados de baja
                If Not TraerDadosBaja Then .CommandText &= " WHERE ISNULL(p.fecha_baja)"
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                ' If the connection is closed, Fill opens it for the query and closes it again; an
                ' already open connection stays open.
                da.Fill(dt)
                CargarLista(dt, _list)

            End With

            Return _list
        End Using
    End Function

    ''' <summary>
    ''' Every filter is optional. A blank tipo is ignored. DadosDeBaja Nothing returns both states,
    ''' True returns only deactivated rows and False only active ones. A Nothing or empty lstProdId
    ''' adds no product filter.
    ''' </summary>
    Public Shared Function FillListByParameters(ByRef _Conexion As MySqlConnection, Optional tipo As String = "", Optional DadosDeBaja As Boolean? = Nothing, Optional lstProdId As List(Of Integer) = Nothing) As List(Of producto_grupo)
        Using cmd As New MySqlCommand
            Dim _list As New List(Of producto_grupo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & Tabla & " " & Prefijo & vbCrLf

                ' The always-true condition lets each optional filter start with AND, whichever
                ' ones apply.
                .CommandText &= " WHERE 1=1"

                'tipo
                If Not String.IsNullOrWhiteSpace(tipo) Then
                    .CommandText &= " AND p.tipo =?tipo"
                    .Parameters.AddWithValue("?tipo", tipo)
                End If

                'filtra dados de baja
                If DadosDeBaja IsNot Nothing Then
                    If DadosDeBaja Then
                        .CommandText &= " AND NOT ISNULL(p.fecha_baja)"
                    Else
                        .CommandText &= " AND ISNULL(p.fecha_baja)"
                    End If
                End If
                If lstProdId IsNot Nothing AndAlso lstProdId.Any Then
                    ' Unlike tipo, the ids are written into the SQL text. For example, {3,7}
                    ' appends " AND producto_id IN ( 3,7)".
                    .CommandText &= " AND producto_id IN ( " & String.Join(",", lstProdId.Select(Function(x) x)) & ")"
                End If

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, _list)

            End With

            Return _list
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_grupo))
        ' An empty table leaves Lista untouched. Rows are appended, so items the caller already
        ' had are kept.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New producto_grupo
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_grupo)
        dbTABLAS.CargarFila(O, Tabla, Fila)
    End Sub

    Public Sub FillByproducto_grupo(id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' The key condition is built as "col=?col" for each primary column. With the
                ' single key id this gives "id=?id", which matches the parameter added below.
                .CommandText = "SELECT " & CAMPOS _
                    & " FROM " & Tabla & " " & Prefijo _
                    & " WHERE " & String.Join(",", MisColumnas(esPrimary:=True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Only the first row is loaded. If nothing matches, this object keeps its current
                ' values.
                If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)
            End With
        End Using

    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The value returned by dbTABLAS.Insert becomes this object's id and is also returned.
        id = dbTABLAS.Insert(Me, Tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, Tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Funciona en actualizar/insertar tablas de clave simple
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' id is replaced only when dbTABLAS.InsertUpdate returns a positive value. Otherwise the
        ' current id is returned unchanged.
        Dim tmp = dbTABLAS.InsertUpdate(Me, Tabla, _Conexion, _tran)
        If tmp > 0 Then id = tmp
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, Tabla, _Conexion, _tran)
    End Function

    Public Shared Function FillListByIds(ProdGrupoIds As List(Of Integer), ByRef _Conexion As MySqlConnection, Optional tipo As String = "") As List(Of producto_grupo)
        Using cmd As New MySqlCommand
            Dim _list As New List(Of producto_grupo)
            ' An empty id list returns an empty list without querying. A Nothing list raises
            ' NullReferenceException at Count.
            If ProdGrupoIds.Count > 0 Then
                Dim strIds As String = String.Join(",", ProdGrupoIds)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM " & Tabla & " " & Prefijo & vbCrLf
                    ' For ids {4,9} with tipo "X" this gives "WHERE id IN(4,9)" followed by " AND
                    ' tipo = ?tipo". These columns carry no alias prefix.
                    .CommandText &= "WHERE id IN(" & strIds & ") " & vbCrLf

                    'tipo
                    If Not String.IsNullOrWhiteSpace(tipo) Then
                        .CommandText &= " AND tipo = ?tipo "
                        .Parameters.AddWithValue("?tipo", tipo)
                    End If

                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, _list)
                End With
            End If

            Return _list
        End Using
    End Function

End Class
