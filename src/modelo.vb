Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A product model; producto_modelo and trabajo_modelo link products and jobs to it.
''' </summary>
Public Class modelo
    Public Property id As Integer
    Public Property nombre As String
    Public Property descripcion As String
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Every shared helper below receives this table name, so the column list, the queries and the
    ''' row loading for modelo are all keyed on it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "modelo"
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
        ' Each object that CargarLista builds passes through this constructor before CargarFila
        ' writes its row into it.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modelo)
        Dim Lista As New List(Of modelo)
        ' An empty filter means no WHERE, so every row of the table becomes one modelo; an empty
        ' table gives an empty list rather than Nothing.
        CargarLista(Consultar("", _Conexion), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modelo))
        ' Rows are appended to the list passed in, which is not cleared first, so any items
        ' already in it stay ahead of the new ones.
        For Each Fila As DataRow In Dt.Rows
            Dim O As New modelo
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modelo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
End Class
