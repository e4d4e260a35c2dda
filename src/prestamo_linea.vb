Imports MySql.Data.MySqlClient

''' <summary>
''' One payment line of a loan: the amount and the payment method it was given or paid with.
''' </summary>
Public Class prestamo_linea

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "prestamo_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo rather than from the first letter of the table
            ' name.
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
    Public Property prestamo_id As Integer
    Public Property forma_pago_id As Integer
    Public Property importe As Decimal
    Public Property EstadoFila As Char
#End Region

#Region "Relaciones"
    Private _Forma_pago As forma_pago
    Public Property Forma_pago As forma_pago
        Get
            ' Resolved once and cached, from the in-memory Formas_Pago list with no query.
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                ' With forma_pago_id 0, or an id not in the list, an empty forma_pago stays
                ' cached, and it is not looked up again if forma_pago_id changes later.
                If forma_pago_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.id = forma_pago_id)
                    If o IsNot Nothing Then _Forma_pago = o
                End If
            End If
            Return _Forma_pago
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
        End Set
    End Property

    ''' <summary>
    ''' importe converted to pesos through the currency of the payment method.
    ''' </summary>
    Public ReadOnly Property v_ImportePeso As Decimal
        Get
            ' Recomputed on each read from the current importe, through the currency that
            ' Forma_pago resolves to.
            Return Forma_pago.Moneda.Cotizar(importe)
        End Get
    End Property
#End Region

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillListByPrestamo(prestamo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prestamo_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of prestamo_linea)
            ' vbCrLf breaks the line so that the WHERE added next is kept apart from the alias.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            ' The column is not qualified by the alias, which works because only one table is in
            ' FROM.
            cmd.CommandText &= "WHERE prestamo_id = ?prestamo_id"
            cmd.Parameters.AddWithValue("?prestamo_id", prestamo_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' One prestamo_linea per row; for a loan with no lines the list comes back empty.
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prestamo_linea))
        For Each Fila As DataRow In Dt.Rows
            ' A new object for each row, so the list items share no state.
            Dim O As New prestamo_linea
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prestamo_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The row is found by its own id together with its loan's id. When no row matches, this object
    ''' keeps its current values.
    ''' </summary>
    Public Sub FillByprestamo_linea(Id As Integer, prestamo_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' Both ids must match, so a line id that belongs to another loan loads nothing.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id AND " & prefijo & ".prestamo_id=?prestamo_id"
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Parameters.AddWithValue("?prestamo_id", prestamo_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first row is loaded into this object; with no match its values stay.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
