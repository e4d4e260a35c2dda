Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A group of depots of a branch (grupo_dep_deposito lists its depots and categories).
''' </summary>
Public Class grupo_dep
    Public Property id As Integer
    Public Property descripcion As String
    Public Property pertenece As String
    Public Property sucursal_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "grupo_dep"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' The table alias comes from dbTABLAS.prefijo rather than from the table name's first
            ' letter.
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
    ''' Each row becomes a new grupo_dep filled by CargarFila and is appended in table order.
    ''' FillListBySucursal passes in a list that starts empty.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of grupo_dep))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New grupo_dep
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As grupo_dep)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The connection comes first in this signature, before sucursal_id. A branch with no groups
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function FillListBySucursal(ByRef _Conexion As MySqlConnection, ByVal sucursal_id As Integer) As List(Of grupo_dep)
        Dim Lista As New List(Of grupo_dep)
        ' The branch id is bound as ?sucursal_id, the name used in the filter text that Consultar
        ' places after WHERE.
        CargarLista(Consultar("sucursal_id=?sucursal_id", _Conexion, New MySqlParameter("?sucursal_id", sucursal_id)), Lista)
        Return Lista
    End Function
End Class
