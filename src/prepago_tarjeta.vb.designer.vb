Imports MySql.Data.MySqlClient

Partial Public Class prepago_tarjeta
#Region "Atributos"
            Private _adicional as adicional

            Dim _id As Integer
    Dim _cupon As Integer
    Dim _lote As Integer
    Dim _cuotas As Integer
    Dim _conciliado As Boolean
    Dim _fecha As Date
    Dim _vencimiento As Date
    Dim _controlado As Date
    Dim _porcentaje_comercio As Decimal
    Dim _porcentaje_banco As Decimal
    Dim _porcentaje_tarjeta As Decimal
    Dim _tope_cliente As Decimal
    Dim _adicionales As String
    Dim _pago_id As Integer
    Dim _lote_id As Integer
    Dim _tarjeta_cobro_id As Integer
    Dim _tarjeta_banco_id As Integer
    Dim _tarjeta_promocion_id As Integer
#End Region
#Region "Propiedades"
    Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
            _id = value
        End Set
    End Property
Public Property cupon() As Integer
	Get
		Return _cupon
	End Get
	Set(value As Integer)
        _cupon = value
    End Set
End Property
Public Property lote() As Integer
	Get
		Return _lote
	End Get
	Set(value As Integer)
        _lote = value
    End Set
End Property
Public Property cuotas() As Integer
	Get
		Return _cuotas
	End Get
	Set(value As Integer)
        _cuotas = value
    End Set
End Property
Public Property conciliado() As Boolean
	Get
		Return _conciliado
	End Get
	Set(value As Boolean)
        _conciliado = value
    End Set
End Property
Public Property fecha() As Date
	Get
		Return _fecha
	End Get
	Set(value As Date)
        _fecha = value
    End Set
End Property
Public Property vencimiento() As Date
	Get
		Return _vencimiento
	End Get
	Set(value As Date)
        _vencimiento = value
    End Set
End Property
Public Property controlado() As Date
	Get
		Return _controlado
	End Get
	Set(value As Date)
        _controlado = value
    End Set
End Property
Public Property porcentaje_comercio() As Decimal
	Get
		Return _porcentaje_comercio
	End Get
	Set(value As Decimal)
        _porcentaje_comercio = value
    End Set
End Property
Public Property porcentaje_banco() As Decimal
	Get
		Return _porcentaje_banco
	End Get
	Set(value As Decimal)
        _porcentaje_banco = value
    End Set
End Property
Public Property porcentaje_tarjeta() As Decimal
	Get
		Return _porcentaje_tarjeta
	End Get
	Set(value As Decimal)
        _porcentaje_tarjeta = value
    End Set
End Property
Public Property tope_cliente() As Decimal
	Get
		Return _tope_cliente
	End Get
	Set(value As Decimal)
        _tope_cliente = value
    End Set
End Property
Public Property adicionales() As String
	Get
		Return _adicionales
	End Get
	Set(value As String)
        _adicionales = value
    End Set
End Property
Public Property pago_id() As Integer
	Get
		Return _pago_id
	End Get
	Set(value As Integer)
        _pago_id = value
    End Set
End Property
Public Property lote_id() As Integer
	Get
		Return _lote_id
	End Get
	Set(value As Integer)
        _lote_id = value
    End Set
End Property
Public Property tarjeta_cobro_id() As Integer
	Get
		Return _tarjeta_cobro_id
	End Get
	Set(value As Integer)
        _tarjeta_cobro_id = value
    End Set
End Property
Public Property tarjeta_banco_id() As Integer
	Get
		Return _tarjeta_banco_id
	End Get
	Set(value As Integer)
        _tarjeta_banco_id = value
    End Set
End Property
Public Property tarjeta_promocion_id() As Integer
	Get
		Return _tarjeta_promocion_id
	End Get
	Set(value As Integer)
        _tarjeta_promocion_id = value
    End Set
End Property
#End Region

#Region "campos para acceder a objetos relacionados"
    Dim _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Dim _Tarjeta_Banco As tarjeta_banco
    Public Property Tarjeta_Banco() As tarjeta_banco
        Get
            If _Tarjeta_Banco Is Nothing Then
                _Tarjeta_Banco = New tarjeta_banco
                If Me.tarjeta_banco_id > 0 Then _Tarjeta_Banco.FillBytarjeta_banco(tarjeta_banco_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_Banco
        End Get
        Set(ByVal value As tarjeta_banco)
            _Tarjeta_Banco = value
        End Set
    End Property
    Dim _Prefactura_pago As prefactura_pago
    Public Property Prefactura_pago() As prefactura_pago
        Get
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If Me._pago_id > 0 Then _Prefactura_pago.FillByprefactura_pago(_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Prefactura_pago
        End Get
        Set(ByVal value As prefactura_pago)
            _Prefactura_pago = value
        End Set
    End Property
#End Region

#Region "Tabla"
    Private Shared ReadOnly Property tabla() As String
        Get
            Dim miTabla As String = "prepago_tarjeta"
            Return miTabla
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        _adicional = New adicional(Me)
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
#End Region

#Region "Metodos"
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prepago_tarjeta)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of prepago_tarjeta)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Shared Function FillListByPrefactura_pago(ByVal pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prepago_tarjeta)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of prepago_tarjeta)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                    & "WHERE pago_id = ?pago_id"
                .Parameters.AddWithValue("?pago_id", pago_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prepago_tarjeta))
        If Dt.Rows.Count > 0 Then
            For Each miDR As DataRow In Dt.Rows
                Dim o As New prepago_tarjeta
                CargarFila(miDR, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_tarjeta)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub


    Public Sub FillByprepago_tarjeta(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                    & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim miDR As DataRow
                    miDR = Dt.Rows(0)
                    CargarFila(miDR, Me)
                End If
            End With
        End Using
    End Sub
    Public Sub FillPrepago_tarjetaByPago(ByVal pagoID As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf _
                    & " WHERE pago_id=?pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", pagoID)
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim miDR As DataRow
                    miDR = Dt.Rows(0)
                    CargarFila(miDR, Me)
                End If
            End With
        End Using
    End Sub

    Public Function Clone() As prepago_tarjeta
        Dim nuevo As New prepago_tarjeta
        dbTABLAS.Clone(Me, tabla, nuevo)
        Return nuevo
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim v_result As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If v_result > 0 Then
            Me.id = v_result
        End If
        Return Me.id
    End Function

    Public Shadows Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region
End Class
