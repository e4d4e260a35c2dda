Imports MySql.Data.MySqlClient

''' <summary>
''' One opening of a cash register, from apertura to cierre.
''' </summary>
Public Class caja_operacion

    Public Property id As Integer
    Public Property caja_id As Integer
    Public Property usuario_id As Integer
    Public Property cierre As Date

    Private Shared ReadOnly Property tabla As String
        Get
            Return "caja_operacion"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of caja_operacion)
        Return dbTABLAS.Listar(Of caja_operacion)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBycaja_operacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Private _Caja As caja
    ''' <summary>Loaded on first read through the session connection; an empty caja while caja_id is 0.</summary>
    Public Property Caja As caja
        Get
            If _Caja Is Nothing Then
                _Caja = New caja
                If caja_id > 0 Then _Caja.FillBycaja(caja_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Caja
        End Get
        Set(value As caja)
            _Caja = value
        End Set
    End Property

    ''' <summary>Closed once it has a closing time.</summary>
    Public ReadOnly Property vCerrada As Boolean
        Get
            Return cierre <> dbCOLUMNS.getDefaultValue(GetType(Date))
        End Get
    End Property

End Class
