Imports MySql.Data.MySqlClient

''' <summary>
''' Link row between a commission and a customer category.
''' </summary>
Public Class comision_cliente_categoria
    Public Property comision_id As Integer
    Public Property cliente_categoria_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision_cliente_categoria"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Reads all category links of one commission; a commission with no links gives an empty list,
    ''' never Nothing.
    ''' </summary>
    Public Shared Function FillListByComision(ByVal comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_cliente_categoria)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision_cliente_categoria)
            With Cmd
                ' vbCrLf only separates the alias from WHERE as whitespace; the comision_id column
                ' is written without the alias.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & "WHERE comision_id=?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            ' Returning inside Using still disposes the command; by then the list has been filled
            ' from the DataTable, so it is unaffected.
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_cliente_categoria))
        ' Creates one new object per row, fills it with dbTABLAS.CargarFila and appends it in row
        ' order.
        For Each Fila As DataRow In Dt.Rows
            Dim O As New comision_cliente_categoria
            dbTABLAS.CargarFila(O, tabla, Fila)
            Lista.Add(O)
        Next
    End Sub
End Class
