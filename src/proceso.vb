Imports MySql.Data.MySqlClient

''' <summary>
''' One business operation: who did it, where, when; the entries and movements it made hang from it.
''' </summary>
Public Class proceso

    Public Property id As Integer
    Public Property fechahora As Date
    Public Property usuario_id As Integer
    Public Property sucursal_id As Integer
    Public Property caja_operacion_id As Integer
    Public Property observacion As String
    Public Property proceso_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "proceso"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of proceso)
        Return dbTABLAS.Listar(Of proceso)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillByproceso(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Private _Usuario As usuario
    ''' <summary>Loaded on first read through the session connection; an empty usuario while usuario_id is 0.</summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then _Usuario.FillByUsuario(usuario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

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

    Private _CajaOperacion As caja_operacion
    ''' <summary>Loaded on first read through the session connection; an empty caja_operacion while caja_operacion_id is 0.</summary>
    Public Property CajaOperacion As caja_operacion
        Get
            If _CajaOperacion Is Nothing Then
                _CajaOperacion = New caja_operacion
                If caja_operacion_id > 0 Then _CajaOperacion.FillBycaja_operacion(caja_operacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _CajaOperacion
        End Get
        Set(value As caja_operacion)
            _CajaOperacion = value
        End Set
    End Property

    Private _lstBilleteMovimiento As List(Of billete_movimiento)
    Public Property lstBilleteMovimiento As List(Of billete_movimiento)
        Get
            If _lstBilleteMovimiento Is Nothing Then _lstBilleteMovimiento = billete_movimiento.FillListByProceso(id, ClsVariablesSesion.Instancia.getConn)
            Return _lstBilleteMovimiento
        End Get
        Set(value As List(Of billete_movimiento))
            _lstBilleteMovimiento = value
        End Set
    End Property

    Private _lstProceso As List(Of proceso)
    ''' <summary>The processes that hang from this one (their proceso_id), loaded on first read through the session connection.</summary>
    Public Property lstProceso As List(Of proceso)
        Get
            If _lstProceso Is Nothing Then _lstProceso = Listar(ClsVariablesSesion.Instancia.getConn, prefijo & ".proceso_id=?id", New MySqlParameter("?id", id))
            Return _lstProceso
        End Get
        Set(value As List(Of proceso))
            _lstProceso = value
        End Set
    End Property

    Private _lst_libro_diario As List(Of libro_diario)
    ''' <summary>The journal lines of the process, loaded on first read through the session connection.</summary>
    Public Property lst_libro_diario As List(Of libro_diario)
        Get
            If _lst_libro_diario Is Nothing Then _lst_libro_diario = libro_diario.FillListByProcesoIds(New List(Of Integer) From {id}, ClsVariablesSesion.Instancia.getConn)
            Return _lst_libro_diario
        End Get
        Set(value As List(Of libro_diario))
            _lst_libro_diario = value
        End Set
    End Property

    ''' <summary>The rows whose id is in the list; an empty list asks nothing.</summary>
    Public Shared Function FillListByProcesoIds(ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of proceso)
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of proceso)
        Return Listar(_Conexion, prefijo & ".id IN (" & String.Join(",", ids.Select(Function(x, i) "?id" & i)) & ")",
                      ids.Select(Function(x, i) New MySqlParameter("?id" & i, x)).ToArray())
    End Function

End Class
