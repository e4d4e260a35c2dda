Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A product category counted in the inventory of a depot (when the depot is not counted whole).
''' </summary>
Public Class inventario_deposito_rubro
    ''' <summary>
    ''' No id property is declared. A row is identified by inventario_id, deposito_id and rubro_id
    ''' together.
    ''' </summary>
    Public Property inventario_id As Integer
    Public Property deposito_id As Integer
    Public Property rubro_id As Integer
    Public Property EstadoFila As Char
    Private _Rubro As rubro
    Public Property Rubro As rubro
        Get
            If _Rubro Is Nothing Then
                ' The category is taken from the ClsEnumerados list rather than the database. An
                ' unknown rubro_id yields an empty rubro, which is then cached, so the search runs
                ' only once.
                _Rubro = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = rubro_id)
                If _Rubro Is Nothing Then _Rubro = New rubro
            End If
            Return _Rubro
        End Get
        Set(value As rubro)
            _Rubro = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "inventario_deposito_rubro"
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
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    ''' <summary>
    ''' Each row becomes a new inventario_deposito_rubro filled by CargarFila and is appended to the
    ''' caller's list in table order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario_deposito_rubro))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New inventario_deposito_rubro
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario_deposito_rubro)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Both ids are bound as parameters and must match together. When no rows match, the list comes
    ''' back empty.
    ''' </summary>
    Public Shared Function FillListByInventarioDeposito(ByVal inventario_id As Integer, ByVal deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito_rubro)
        Dim Lista As New List(Of inventario_deposito_rubro)
        CargarLista(Consultar("inventario_id=?inventario_id AND deposito_id=?deposito_id", _Conexion, New MySqlParameter("?inventario_id", inventario_id), New MySqlParameter("?deposito_id", deposito_id)), Lista)
        Return Lista
    End Function
End Class
