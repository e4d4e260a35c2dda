Imports MySql.Data.MySqlClient

''' <summary>
''' An account of the chart of accounts; madre_id is the account it hangs from, and only imputable accounts ("S") take entries.
''' </summary>
Public Class cuenta

    Public Property id As Integer
    Public Property descripcion As String
    Public Property madre_id As Integer
    Public Property imputable As String
    Public Property moneda_id As Integer
    Public Property cuenta_a_cobrar_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "cuenta"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of cuenta)
        Return dbTABLAS.Listar(Of cuenta)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cuenta)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBycuenta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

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

    Private _vCuentaACobrar As cuenta
    ''' <summary>
    ''' The account where what is still to be collected into this one waits (cuenta_a_cobrar_id);
    ''' loaded on first read through the session connection, an empty cuenta while the id is 0.
    ''' </summary>
    Public ReadOnly Property vCuentaACobrar As cuenta
        Get
            If _vCuentaACobrar Is Nothing Then
                _vCuentaACobrar = New cuenta
                If cuenta_a_cobrar_id > 0 Then _vCuentaACobrar.FillBycuenta(cuenta_a_cobrar_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _vCuentaACobrar
        End Get
    End Property

    ''' <summary>"id - descripcion".</summary>
    Public ReadOnly Property v_IdDescripcion As String
        Get
            Return id & " - " & descripcion
        End Get
    End Property

End Class
