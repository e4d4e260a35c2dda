Imports MySql.Data.MySqlClient

''' <summary>
''' A currency a supplier works in.
''' </summary>
Public Class proveedor_moneda

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "proveedor_moneda"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Campos"
    Public Property id As Integer
    Public Property proveedor_id As Integer
    Public Property moneda_id As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Metodos"
    ''' <summary>
    ''' Each instance goes through dbTABLAS.Nuevo with this table name, including the ones
    ''' CargarLista creates per row.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Builds its own SELECT instead of going through dbTABLAS: the CAMPOS columns from the table
    ''' aliased by prefijo, filtered by the supplier id as a parameter. With no ORDER BY the order
    ''' of the currencies is not fixed, and a supplier with no rows gives an empty list. Fill opens
    ''' the connection if it is closed and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillListByProveedor(proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of proveedor_moneda)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of proveedor_moneda)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            cmd.CommandText &= "WHERE proveedor_id = ?proveedor_id"
            cmd.Parameters.AddWithValue("?proveedor_id", proveedor_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one instance per row to the given list, in row order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of proveedor_moneda))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New proveedor_moneda
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As proveedor_moneda)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
#End Region
End Class
