Imports MySql.Data.MySqlClient

''' <summary>
''' Commission assigned to a user (seller). ClsEnumerados keeps the list that comision.lstUsuarioComision
''' filters by comision_id.
''' </summary>
Public Class usuario_comision
    Public Property usuario_id As Integer
    Public Property comision_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "usuario_comision"
        End Get
    End Property
    ''' <summary>
    ''' The alias and the column list are Protected. Only FillList in this class, or a type derived
    ''' from it, builds queries with them.
    ''' </summary>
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of usuario_comision)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_comision)
            With Cmd
                ' There is no WHERE, so every row is read. The comision.lstUsuarioComision filter
                ' works from the whole list that ClsEnumerados keeps.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                ' Fill runs the query and fills the DataTable, which CargarLista then turns into
                ' objects.
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of usuario_comision))
        For Each Fila As DataRow In Dt.Rows
            ' Each row gets a new object, so the constructor's dbTABLAS.Nuevo runs before
            ' dbTABLAS.CargarFila copies the row in.
            Dim O As New usuario_comision
            dbTABLAS.CargarFila(O, tabla, Fila)
            Lista.Add(O)
        Next
    End Sub
End Class
