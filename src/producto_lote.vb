Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A lot of a product in a depot: its quantity and expiry date (producto.FillListByProductosAVencer
''' lists the lots about to expire).
''' </summary>
Public Class producto_lote
    Public Property id As Integer
    Public Property producto_id As Integer
    Public Property deposito_id As Integer
    Public Property cantidad As Decimal
    ''' <summary>
    ''' FillListByProducto does not filter on this date, so expired lots are returned too.
    ''' </summary>
    Public Property vencimiento As Date
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_lote"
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
    ''' Filters on producto_id alone, so lots in every depot come back, with no ordering requested.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_lote)
        Dim Lista As New List(Of producto_lote)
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
    ''' One new object per row, appended in row order; Lista is not cleared first.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_lote))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New producto_lote
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    ''' <summary>
    ''' Column-to-property copying is left to dbTABLAS.CargarFila by table name.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_lote)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
End Class
