Imports MySql.Data.MySqlClient

''' <summary>
''' A company; its branches are the sucursal rows with its empresa_id.
''' </summary>
Public Class empresa

    Public Property id As Integer
    Public Property nombre As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "empresa"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of empresa)
        Return dbTABLAS.Listar(Of empresa)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of empresa)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillByempresa(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Private _lstSucursal As List(Of sucursal)
    Public Property lstSucursal As List(Of sucursal)
        Get
            If _lstSucursal Is Nothing Then _lstSucursal = sucursal.FillListByEmpresa(id, ClsVariablesSesion.Instancia.getConn)
            Return _lstSucursal
        End Get
        Set(value As List(Of sucursal))
            _lstSucursal = value
        End Set
    End Property
    Public ReadOnly Property Sucursales As List(Of sucursal)
        Get
            Return lstSucursal
        End Get
    End Property
    ''' <summary>The branches one can sign in to: those without the "SIN_LOGIN" permission.</summary>
    Public ReadOnly Property SucursalesConLogin As List(Of sucursal)
        Get
            Return lstSucursal.FindAll(Function(s) Not s.hasAdicional("permiso", "SIN_LOGIN"))
        End Get
    End Property
    ''' <summary>The branch ids joined by commas, for an IN (...) list ("0" when there are none).</summary>
    Public ReadOnly Property StringIdsSucursales As String
        Get
            Return If(lstSucursal.Count = 0, "0", String.Join(",", lstSucursal.Select(Function(s) s.id)))
        End Get
    End Property
    ''' <summary>The same, of the branches whose books are reconciled.</summary>
    Public ReadOnly Property StringIdsSucursalesConciliadas As String
        Get
            Dim lst = lstSucursal.FindAll(Function(s) s.conciliado)
            Return If(lst.Count = 0, "0", String.Join(",", lst.Select(Function(s) s.id)))
        End Get
    End Property

End Class
