Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A job the workshop does, in a job category and a product category. trabajo holds its name.
''' </summary>
Public Class trabajo
    Public Property id As Integer
    Public Property trabajo As String
    Public Property grupo As String
    Public Property trabajo_categoria_id As Integer
    Public Property rubro_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "trabajo"
        End Get
    End Property
    ''' <summary>
    ''' This is Protected, so only this class and types derived from it can read the dbTABLAS alias.
    ''' </summary>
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

    Public Shared Function FillListByTrabajoCategoria(ByVal trabajo_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of trabajo)
        Dim Lista As New List(Of trabajo)
        ' The filter column is not qualified with the alias. Consultar gives back a DataTable, and
        ' CargarLista turns each of its rows into a trabajo, in the table's order.
        CargarLista(Consultar("trabajo_categoria_id=?trabajo_categoria_id", _Conexion, New MySqlParameter("?trabajo_categoria_id", trabajo_categoria_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        ' The filter text and its parameters go to dbTABLAS.Consultar. Every read of this class
        ' except FillListStringGrupos goes through here.
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of trabajo))
        ' Each row gets a fresh trabajo, so the constructor's dbTABLAS.Nuevo runs before
        ' CargarFila fills it from the row.
        For Each Fila As DataRow In Dt.Rows
            Dim O As New trabajo
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As trabajo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' This loads into the current instance instead of returning a new one. When no row matches,
    ''' the object keeps its values; when rows match, the first one is used.
    ''' </summary>
    Public Sub FillBytrabajo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim Dt As DataTable = Consultar("id=?id", _Conexion, New MySqlParameter("?id", Id))
        If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
    End Sub
    ''' <summary>
    ''' The job groups in use, each once, in alphabetical order.
    ''' </summary>
    Public Shared Function FillListStringGrupos(ByRef _Conexion As MySqlConnection) As List(Of String)
        ' The NOT ISNULL filter keeps DBNull out of CStr below, which would throw on it. An
        ' empty-string group is not filtered and still appears in the list.
        Using cmd As New MySqlCommand("SELECT DISTINCT grupo FROM trabajo WHERE NOT ISNULL(grupo) ORDER BY grupo", _Conexion)
            Dim Dt As New DataTable
            Dim da As New MySqlDataAdapter(cmd)
            da.Fill(Dt)
            Return Dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("grupo"))).ToList
        End Using
    End Function
End Class
