Imports MySql.Data.MySqlClient

''' <summary>
''' A withholding (retencion) made on a payment order, with its certificate number (nro_retencion).
''' </summary>
Public Class orden_pago_retencion
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _fecha As DateTime
    Public Property fecha() As DateTime
        Get
            Return Me._fecha
        End Get
        Set(ByVal Value As DateTime)
            Me._fecha = Value
        End Set
    End Property

    Private _nro_retencion As String
    Public Property nro_retencion() As String
        Get
            Return Me._nro_retencion
        End Get
        Set(ByVal Value As String)
            Me._nro_retencion = Value
        End Set
    End Property

    ''' <summary>
    ''' The amount withheld. Both v_Disponible values start from it.
    ''' </summary>
    Private _importe_retenido As Decimal
    Public Property importe_retenido() As Decimal
        Get
            Return Me._importe_retenido
        End Get
        Set(ByVal Value As Decimal)
            Me._importe_retenido = Value
        End Set
    End Property

    Private _orden_pago_id As Integer
    Public Property orden_pago_id() As Integer
        Get
            Return Me._orden_pago_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_pago_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Looked up in the in-memory list in ClsEnumerados rather than in the database.
    ''' </summary>
    Private _retencion_id As Integer
    Public Property retencion_id() As Integer
        Get
            Return Me._retencion_id
        End Get
        Set(ByVal Value As Integer)
            Me._retencion_id = Value
        End Set
    End Property

    Private _Retencion As retencion
    Public ReadOnly Property Retencion() As retencion
        Get
            If _Retencion Is Nothing Then
                ' Find returns Nothing when no cached retencion has this id, and the next line
                ' falls back to a blank one. Callers therefore always get an object, though it is
                ' only looked up once.
                _Retencion = ClsEnumerados.Instancia.lstRetencion.Find(Function(x) x.id = retencion_id)
                If _Retencion Is Nothing Then _Retencion = New retencion
            End If
            Return _Retencion
        End Get
    End Property
    Private _lst_PagoProvProceso As List(Of pago_prov_proceso)
    ''' <summary>The assignments (pago_prov_proceso) of this withholding of this payment order.</summary>
    Private ReadOnly Property lst_PagoProvProceso() As List(Of pago_prov_proceso)
        Get
            If _lst_PagoProvProceso Is Nothing Then
                ' Wraps the single payment order and withholding ids in one-item lists so the
                ' shared list query can be reused. The result is cached for all four v_Asignado
                ' and v_Disponible properties.
                _lst_PagoProvProceso = pago_prov_proceso.FillListByRetencionIds(New List(Of Integer) From {orden_pago_id}, New List(Of Integer) From {retencion_id}, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PagoProvProceso
        End Get
    End Property

    ''' <summary>The withholding and its certificate number: "Ganancias 0001-00000123".</summary>
    Public ReadOnly Property v_RetencionComprobante() As String
        Get
            ' Trim drops the joining space when one part is empty. For example, a withholding name
            ' "IVA" with an empty number gives "IVA" rather than "IVA ".
            Return Trim(Retencion.nombre & " " & nro_retencion)
        End Get
    End Property
    ''' <summary>As pago_prov's: the withheld amount not yet assigned to processes marked conciliado.</summary>
    Public ReadOnly Property v_DisponibleC() As Decimal
        Get
            ' For example, importe_retenido 1000 with conciliado assignments of 300 and 200 gives
            ' 500.
            Return importe_retenido - v_AsignadoC
        End Get
    End Property
    ''' <summary>Same as v_DisponibleC, but counting assignments marked reg_real.</summary>
    Public ReadOnly Property v_DisponibleR() As Decimal
        Get
            Return importe_retenido - v_AsignadoR
        End Get
    End Property
    Public ReadOnly Property v_AsignadoC() As Decimal
        Get
            ' Only assignments with conciliado set are summed. An assignment marked both
            ' conciliado and reg_real counts in both v_AsignadoC and v_AsignadoR, since each
            ' filters on its own flag.
            Return lst_PagoProvProceso.FindAll(Function(x) x.conciliado).Sum(Function(x) x.importe)
        End Get
    End Property
    Public ReadOnly Property v_AsignadoR() As Decimal
        Get
            ' The same sum as v_AsignadoC, but filtered on reg_real.
            Return lst_PagoProvProceso.FindAll(Function(x) x.reg_real).Sum(Function(x) x.importe)
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_pago_retencion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Runs for every new instance, including the rows dbTABLAS.ListarDonde builds.
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_retencion)
        Return dbTABLAS.ListarDonde(Of orden_pago_retencion)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByOrden_pago(ByVal orden_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago_retencion)
        ' Returns every withholding row of the payment order. The only filter is orden_pago_id, so
        ' rows are not screened for cancellation here.
        Return FillListWhere("orden_pago_id = ?valor", orden_pago_id, _Conexion)
    End Function
End Class
