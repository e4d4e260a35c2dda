Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A day of the menu calendar; calendario_producto rows hang from it.
''' </summary>
Public Class calendario
    Public Property id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "calendario"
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
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As calendario)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBycalendario(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim Dt As DataTable = Consultar("id=?id", _Conexion, New MySqlParameter("?id", Id))
        If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
    End Sub
End Class
