Imports MySql.Data.MySqlClient

''' <summary>
''' A warehouse of a branch, in a sector.
''' </summary>
Public Class deposito

    Public Property id As Integer
    Public Property nombre As String
    Public Property descripcion As String
    Public Property sucursal_id As Integer
    Public Property sector_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "deposito"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of deposito)
        Return dbTABLAS.Listar(Of deposito)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of deposito)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBydeposito(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    ''' <summary>"nombre - descripcion".</summary>
    Public ReadOnly Property v_NombreDesc As String
        Get
            Return nombre & If(String.IsNullOrWhiteSpace(descripcion), "", " - " & descripcion)
        End Get
    End Property
    ''' <summary>"id - nombre".</summary>
    Public ReadOnly Property v_NroNombre As String
        Get
            Return id & " - " & nombre
        End Get
    End Property

    Private _Sector As sector
    ''' <summary>Taken from the cached sectors; an empty sector when sector_id is not among them.</summary>
    Public Property Sector As sector
        Get
            If _Sector Is Nothing Then
                _Sector = ClsEnumerados.Instancia.lst_Sector.Find(Function(x) x.id = sector_id)
                If _Sector Is Nothing Then _Sector = New sector
            End If
            Return _Sector
        End Get
        Set(value As sector)
            _Sector = value
        End Set
    End Property
    Public ReadOnly Property v_SectorNombre As String
        Get
            Return Sector.nombre
        End Get
    End Property
    ''' <summary>The name of the branch of the warehouse's sector.</summary>
    Public ReadOnly Property v_SucursalNombre As String
        Get
            Return Sector.Sucursal.nombre
        End Get
    End Property

    Private _lst_DepositoEntidad As List(Of deposito_entidad)
    ''' <summary>The entities the warehouse is assigned to, loaded on first read through the session connection.</summary>
    Public Property lst_DepositoEntidad As List(Of deposito_entidad)
        Get
            If _lst_DepositoEntidad Is Nothing Then
                _lst_DepositoEntidad = deposito_entidad.FillListByDeposito(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_DepositoEntidad
        End Get
        Set(value As List(Of deposito_entidad))
            _lst_DepositoEntidad = value
        End Set
    End Property

    Private _vStockActual As Integer?
    ''' <summary>
    ''' The units held in the warehouse now: those whose last movement is an INGRESO into it. Read
    ''' once and kept until clearStockActual.
    ''' </summary>
    Public ReadOnly Property vStockActual As Integer
        Get
            If Not _vStockActual.HasValue Then
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM producto_stk ps" & vbCrLf &
                                              " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf &
                                              " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
                                              " WHERE me.efecto = 'INGRESO' AND m.deposito_id=?id", ClsVariablesSesion.Instancia.getConn)
                    cmd.Parameters.AddWithValue("?id", id)
                    _vStockActual = CInt(cmd.ExecuteScalar())
                End Using
            End If
            Return _vStockActual.Value
        End Get
    End Property
    Public Sub clearStockActual()
        _vStockActual = Nothing
    End Sub

End Class
