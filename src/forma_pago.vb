Imports MySql.Data.MySqlClient

''' <summary>
''' A way of paying, in a currency, booked to an account.
''' </summary>
Public Class forma_pago

    Public Property id As Integer
    Public Property nombre As String
    Public Property abreviatura As String
    Public Property tipo As String
    Public Property moneda_id As Integer
    Public Property cuenta_id As Integer
    Public Property aplicable As String
    Public Property planilla_caja As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "forma_pago"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of forma_pago)
        Return dbTABLAS.Listar(Of forma_pago)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of forma_pago)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillByforma_pago(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Private _Moneda As moneda
    ''' <summary>Loaded on first read through the session connection; an empty moneda while moneda_id is 0.</summary>
    Public Property Moneda As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                If moneda_id > 0 Then _Moneda.FillBymoneda(moneda_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property

    Private _Cuenta As cuenta
    ''' <summary>Loaded on first read through the session connection; an empty cuenta while cuenta_id is 0.</summary>
    Public Property Cuenta As cuenta
        Get
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If cuenta_id > 0 Then _Cuenta.FillBycuenta(cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property

End Class
