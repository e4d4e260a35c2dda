Imports MySql.Data.MySqlClient

''' <summary>
''' Expense header: supplier, voucher, dates and state. Its lines are gasto_linea, which inherits
''' this class so that each line carries the header fields read through its join.
''' </summary>
Public Class gasto

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "gasto"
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
    Public Property fecha As Date
    Public Property tipo As String
    Public Property comprobante As String
    Public Property descripcion As String
    Public Property anulado As Boolean
    Public Property vencimiento As Date
    Public Property recordatorio As Integer
    Public Property conciliado As Boolean
    Public Property proveedor_id As Integer
    Public Property proceso_id As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Relaciones"
    ''' <summary>
    ''' Loaded on first read and then cached. An unsaved expense gets an empty list.
    ''' </summary>
    Private _lst_GastoLinea As List(Of gasto_linea)
    Public Property lst_GastoLinea As List(Of gasto_linea)
        Get
            If _lst_GastoLinea Is Nothing Then
                _lst_GastoLinea = New List(Of gasto_linea)
                If id > 0 Then _lst_GastoLinea = gasto_linea.FillListByGasto(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_GastoLinea
        End Get
        Set(value As List(Of gasto_linea))
            _lst_GastoLinea = value
        End Set
    End Property
#End Region

#Region "Metodos"
    ''' <summary>
    ''' Defaults are set here rather than through dbTABLAS.Nuevo because gasto_linea runs this
    ''' constructor too. 1900-01-01 is the "no date" marker gasto_linea also uses.
    ''' </summary>
    Public Sub New()
        id = 0
        fecha = "1900-01-01 00:00:00"
        tipo = ""
        comprobante = ""
        descripcion = ""
        vencimiento = "1900-01-01 00:00:00"
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gasto)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBygasto(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When no row matches, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
