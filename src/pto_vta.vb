Imports MySql.Data.MySqlClient

''' <summary>
''' A point of sale: its number and whether it prints on a fiscal printer.
''' </summary>
Public Class pto_vta

    Public Property id As Integer
    Public Property nro As Integer
    Public Property sucursal_id As Integer
    Public Property tipo As String
    Public Property activo As Boolean

    Private Shared ReadOnly Property tabla As String
        Get
            Return "pto_vta"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of pto_vta)
        Return dbTABLAS.Listar(Of pto_vta)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pto_vta)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBypto_vta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Private _Sucursal As sucursal
    ''' <summary>Loaded on first read through the session connection; an empty sucursal while sucursal_id is 0.</summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If sucursal_id > 0 Then _Sucursal.FillBysucursal(sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    ''' <summary>The number with four digits: 3 gives "0003".</summary>
    Public ReadOnly Property vNro As String
        Get
            Return nro.ToString("0000")
        End Get
    End Property
    Public ReadOnly Property vEsFiscal As Boolean
        Get
            Return tipo = "FISCAL"
        End Get
    End Property
    Public ReadOnly Property vEsImpresoraFiscal As Boolean
        Get
            Return vEsFiscal
        End Get
    End Property
    Public Shared Function FillActivos(ByRef _Conexion As MySqlConnection) As List(Of pto_vta)
        Return Listar(_Conexion, prefijo & ".activo=1")
    End Function

End Class
