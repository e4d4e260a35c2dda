Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' State of a stock movement; efecto INGRESO puts the item in its depot, EGRESO takes it out.
''' </summary>
Public Class movimiento_estado
    Public Property id As Integer
    Public Property nombre As String
    Public Property efecto As String
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Maps efecto to a sign for display: "INGRESO" gives "+", "EGRESO" gives "-", and any other
    ''' value, including an empty or Nothing efecto, gives an empty string rather than an error.
    ''' </summary>
    Public ReadOnly Property vEfectoSimbolo As String
        Get
            Select Case efecto
                Case "INGRESO"
                    Return "+"
                Case "EGRESO"
                    Return "-"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            ' Every shared helper below receives this name, so the column list, the alias and the
            ' row loading are all keyed on the movimiento_estado table.
            Return "movimiento_estado"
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of movimiento_estado)
        Dim Lista As New List(Of movimiento_estado)
        ' An empty filter leaves out the WHERE, so every state is loaded, one object per row, each
        ' first built by New and then filled by CargarFila.
        CargarLista(Consultar("", _Conexion), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of movimiento_estado))
        ' Appends to the list passed in without clearing it; FillList always passes a fresh list.
        For Each Fila As DataRow In Dt.Rows
            Dim O As New movimiento_estado
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As movimiento_estado)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
End Class
