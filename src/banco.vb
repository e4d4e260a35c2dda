Imports MySql.Data.MySqlClient

''' <summary>
''' Bank. ClsEnumerados keeps the list of banks, ordered by orden, and tarjeta_banco and
''' banco_sucursal look their bank up in it by id.
''' </summary>
Public Class banco

#Region "Propiedades"
    ''' <summary>
    ''' The table name is the one key this class passes to every dbTABLAS helper, so the alias, the
    ''' column list, new-object setup and row loading all follow from it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "banco"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias written right after the table name in the FROM clause.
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
    Public Property nombre As String
    Public Property nro_banco As Integer
    Public Property orden As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Metodos"
    Public Sub New()
        ' Each instance, including each one that CargarLista builds, goes through dbTABLAS.Nuevo
        ' with the table name before any row values are loaded into it.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The query has no WHERE or ORDER BY, so every bank comes back in the order the server
    ''' returns, and any ordering by orden is not done here.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of banco)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            ' Fill opens the connection when it is closed and closes it again afterwards, so the
            ' caller may pass it either way.
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Builds one new banco per row, in row order, so the list keeps the order of the DataTable.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New banco
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
#End Region
End Class
