Imports MySql.Data.MySqlClient

''' <summary>
''' One item moved by a transfer between branches or cash boxes: cash in one currency, or a cheque,
''' card coupon, voucher or account payment.
''' </summary>
Public Class transferencia_linea

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "transferencia_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo. FillBytransferencia_linea uses it to qualify
            ' id.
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
    Public Property transferencia_id As Integer
    Public Property importe As Decimal
    Public Property moneda_id As Integer
    ''' <summary>
    ''' Each of these four ids is 0 when the line does not carry that kind of item. vEsEfectivo and
    ''' v_detalle read the line's kind from them.
    ''' </summary>
    Public Property cheque_id As Integer
    Public Property pago_tarjeta_id As Integer
    Public Property pago_vale_id As Integer
    Public Property pago_cuenta_id As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Relaciones"
    Private _Moneda As moneda
    Public Property Moneda As moneda
        Get
            ' Resolution starts from an empty moneda and replaces it only when moneda_id is above
            ' 0 and the list ClsEnumerados keeps has that id. The getter therefore never returns
            ' Nothing, and the result is cached.
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                If moneda_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = moneda_id)
                    If o IsNot Nothing Then _Moneda = o
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property

    ''' <summary>
    ''' A line that carries no cheque, coupon, voucher or account payment is cash.
    ''' </summary>
    Public ReadOnly Property vEsEfectivo As Boolean
        Get
            ' Cash means all four ids are exactly 0. A line with pago_cuenta_id 5 and the other
            ' three at 0 is not cash.
            Return cheque_id = 0 AndAlso pago_tarjeta_id = 0 AndAlso pago_vale_id = 0 AndAlso pago_cuenta_id = 0
        End Get
    End Property
    Public ReadOnly Property v_importePeso As Decimal
        Get
            ' The amount is converted by the resolved currency's Cotizar. When no currency
            ' matched, the empty moneda from the getter does the conversion.
            Return Moneda.Cotizar(importe)
        End Get
    End Property
    ''' <summary>
    ''' Kind of the line, the key transferencia groups its summary by. Cash is told apart by
    ''' currency.
    ''' </summary>
    Public ReadOnly Property v_detalle As String
        Get
            ' The checks run in a fixed order, and the first id above 0 decides the kind. A line
            ' with both cheque_id and pago_vale_id set reports "CHEQUES".
            If cheque_id > 0 Then Return "CHEQUES"
            If pago_tarjeta_id > 0 Then Return "CUPONES"
            If pago_vale_id > 0 Then Return "VALES"
            If pago_cuenta_id > 0 Then Return "TRANSFERENCIAS A RENDIR"
            ' When no id is above 0, the kind is cash with the currency's name added, so each
            ' currency forms its own group in transferencia's summary.
            Return "EFECTIVO " & Moneda.nombre
        End Get
    End Property
#End Region

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillListByTransferencia(transferencia_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of transferencia_linea)
        ' Each public loader gives FillListBy a fixed column name together with the id to match.
        Return FillListBy("transferencia_id", transferencia_id, _Conexion)
    End Function

    Public Shared Function FillListByPago_tarjeta(pago_tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of transferencia_linea)
        Return FillListBy("pago_tarjeta_id", pago_tarjeta_id, _Conexion)
    End Function

    Public Shared Function FillListByPago_vale(pago_vale_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of transferencia_linea)
        Return FillListBy("pago_vale_id", pago_vale_id, _Conexion)
    End Function

    ''' <summary>The lines whose column (named by the loaders above) holds the id.</summary>
    Private Shared Function FillListBy(columna As String, id As Integer, ByRef _Conexion As MySqlConnection) As List(Of transferencia_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of transferencia_linea)
            ' The column name is pasted into the SQL text and only the id is bound. Whatever
            ' reaches FillListBy must therefore be a column of transferencia_linea.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            cmd.CommandText &= "WHERE " & columna & " = ?id"
            cmd.Parameters.AddWithValue("?id", id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Every row that Fill returned becomes a transferencia_linea, in the table's order.
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of transferencia_linea))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New transferencia_linea
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As transferencia_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBytransferencia_linea(Id As Integer, ByRef _Conexion As MySqlConnection)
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
