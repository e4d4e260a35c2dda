Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A picture of a product or of a procedure (tramite).
''' </summary>
Public Class foto
    Public Property id As Integer
    Public Property producto_id As Integer
    Public Property tramite_id As Integer
    Public Property fechahora As Date
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "foto"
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

    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of foto)
        Dim Lista As New List(Of foto)
        ' The id is sent as the ?producto_id parameter that the filter text names, not spliced
        ' into the SQL.
        CargarLista(Consultar("producto_id=?producto_id", _Conexion, New MySqlParameter("?producto_id", producto_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    ''' <summary>
    ''' Each row becomes a new foto filled by CargarFila and is appended in the order the table
    ''' holds them. An empty table leaves the caller's list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of foto))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New foto
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As foto)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Shared Function FillListByTramite(ByVal tramite_id As Integer) As List(Of foto)
        Dim Lista As New List(Of foto)
        ' Unlike FillListByProducto, this takes no connection argument and always queries through
        ' the session's connection.
        CargarLista(Consultar("tramite_id=?tramite_id", ClsVariablesSesion.Instancia.getConn, New MySqlParameter("?tramite_id", tramite_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' Pictures of these products; a desde other than Date.MinValue keeps those taken from then on.
    ''' </summary>
    Public Shared Function FillListByProductoIds(ByVal lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection, ByVal desde As Date) As List(Of foto)
        Dim Lista As New List(Of foto)
        ' A null or empty id list returns an empty list before any query is built.
        If lstIds Is Nothing OrElse Not lstIds.Any Then Return Lista
        ' FIND_IN_SET looks up producto_id in one comma-joined string, so ids {3, 17} go as "3,17"
        ' in a single parameter and one query covers the whole list.
        Dim filtro As String = "FIND_IN_SET(producto_id,?ids)"
        If desde <> Date.MinValue Then filtro &= " AND fechahora>=?desde"
        ' The ?desde parameter is always added, but the filter text names it only when the date
        ' test was appended above.
        CargarLista(Consultar(filtro, _Conexion, New MySqlParameter("?ids", String.Join(",", lstIds)), New MySqlParameter("?desde", desde)), Lista)
        Return Lista
    End Function
End Class
