Imports MySql.Data.MySqlClient

''' <summary>
''' A cheque, ours or a third party's (pertenece), drawn on a bank account.
''' </summary>
Public Class cheque

    Public Property id As Integer
    Public Property nro_cheque As String
    Public Property importe As Decimal
    Public Property fecha_emision As Date
    Public Property vencimiento As Date
    Public Property pertenece As String
    Public Property banco_sucursal_cuenta_id As Integer
    Public Property tarjeta_liquidacion_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "cheque"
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

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of cheque)
        Return dbTABLAS.Listar(Of cheque)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBycheque(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Private _Banco_Sucursal_Cuenta As banco_sucursal_cuenta
    ''' <summary>Loaded on first read through the session connection; an empty banco_sucursal_cuenta while banco_sucursal_cuenta_id is 0.</summary>
    Public Property Banco_Sucursal_Cuenta As banco_sucursal_cuenta
        Get
            If _Banco_Sucursal_Cuenta Is Nothing Then
                _Banco_Sucursal_Cuenta = New banco_sucursal_cuenta
                If banco_sucursal_cuenta_id > 0 Then _Banco_Sucursal_Cuenta.FillBybanco_sucursal_cuenta(banco_sucursal_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Banco_Sucursal_Cuenta
        End Get
        Set(value As banco_sucursal_cuenta)
            _Banco_Sucursal_Cuenta = value
        End Set
    End Property
    ''' <summary>The name of the bank of the account the cheque is drawn on.</summary>
    Public ReadOnly Property v_Banco As String
        Get
            Return Banco_Sucursal_Cuenta.BancoSucursal.vBanco
        End Get
    End Property

    ''' <summary>The cheques moved by a supplier payment (cheque_movimiento.pago_prov_id).</summary>
    Public Shared Function FillListByPago_prov(pago_prov_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque)
        Return Listar(_Conexion, prefijo & ".id IN (SELECT cheque_id FROM cheque_movimiento WHERE pago_prov_id=?pago_prov_id)", New MySqlParameter("?pago_prov_id", pago_prov_id))
    End Function

    ''' <summary>The rows whose id is in the list; an empty list asks nothing.</summary>
    Public Shared Function FillListByIds(ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of cheque)
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of cheque)
        Return Listar(_Conexion, prefijo & ".id IN (" & String.Join(",", ids.Select(Function(x, i) "?id" & i)) & ")",
                      ids.Select(Function(x, i) New MySqlParameter("?id" & i, x)).ToArray())
    End Function

    Public Sub FillByTarjetaLiquidacion(tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".tarjeta_liquidacion_id=?tarjeta_liquidacion_id", New MySqlParameter("?tarjeta_liquidacion_id", tarjeta_liquidacion_id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

End Class
