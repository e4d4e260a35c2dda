Imports MySql.Data.MySqlClient

''' <summary>
''' Expense type, the sibling of ingreso_tipo: the ledger account an expense is booked to.
''' ClsEnumerados lists the ones without baja, and the card-settlement ones by tipo.
''' </summary>
Public Class gasto_tipo

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "gasto_tipo"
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
    Public Property descripcion As String
    Public Property tipo As String
    Public Property cuenta_id As Integer
    Public Property baja As Boolean
    Public Property EstadoFila As Char
#End Region

    ''' <summary>
    ''' Returns the types whose tipo equals the given value, which is passed as a parameter. No
    ''' match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByFilter(tipo As String, ByRef _Conexion As MySqlConnection) As List(Of gasto_tipo)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_tipo)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".tipo = ?tipo"
            cmd.Parameters.AddWithValue("?tipo", tipo)
            cmd.Connection = _Conexion
            ' Fill opens the connection itself when it is closed and closes it again afterwards.
            ' An open connection stays open.
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' No WHERE is added, so rows with baja set are returned too.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of gasto_tipo)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_tipo)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Each row becomes a new gasto_tipo filled by CargarFila and is appended to the caller's list
    ''' in table order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of gasto_tipo))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New gasto_tipo
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gasto_tipo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Fills the current instance in place instead of returning one, so a caller first creates a
    ''' gasto_tipo and then calls this with the id.
    ''' </summary>
    Public Sub FillBygasto_tipo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When no row matches, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first row returned is read into this object.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
