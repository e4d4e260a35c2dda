Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A product in a product group.
''' </summary>
Public Class producto_grupo_linea
    Public Property id As Integer
    Public Property producto_grupo_id As Integer
    Public Property producto_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_grupo_linea"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns the lines of a group whether or not the group has a fecha_baja; only
    ''' FillListByProductoID filters retired groups.
    ''' </summary>
    Public Shared Function FillListByProductoGrupoID(ByVal producto_grupo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_grupo_linea)
        Dim Lista As New List(Of producto_grupo_linea)
        ' The group id is bound as a parameter; the filter text itself never changes.
        CargarLista(Consultar("producto_grupo_id=?producto_grupo_id", _Conexion, New MySqlParameter("?producto_grupo_id", producto_grupo_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    ''' <summary>
    ''' Appends in row order without clearing Lista, so items already in it are kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_grupo_linea))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New producto_grupo_linea
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    ''' <summary>
    ''' Column-to-property copying is left to dbTABLAS.CargarFila by table name.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_grupo_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The groups of a product; without incluirBajas, only those of groups not retired (fecha_baja NULL).
    ''' </summary>
    Public Shared Function FillListByProductoID(ByRef _Conexion As MySqlConnection, ByVal producto_id As Integer, ByVal incluirBajas As Boolean) As List(Of producto_grupo_linea)
        Dim Lista As New List(Of producto_grupo_linea)
        Dim filtro As String = "producto_id=?producto_id"
        ' The retired-group condition is fixed SQL with no values of its own, so ?producto_id
        ' stays the only bound parameter.
        If Not incluirBajas Then filtro &= " AND producto_grupo_id IN (SELECT id FROM producto_grupo WHERE ISNULL(fecha_baja))"
        CargarLista(Consultar(filtro, _Conexion, New MySqlParameter("?producto_id", producto_id)), Lista)
        Return Lista
    End Function
End Class
