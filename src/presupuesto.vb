Imports MySql.Data.MySqlClient

''' <summary>
''' A quote to a customer (entidad_id), with its lines (presupuesto_linea) and characteristics; a
''' procedure (tramite) follows it.
''' </summary>
Public Class presupuesto
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _nro_presupuesto As String
    Public Property nro_presupuesto() As String
        Get
            Return Me._nro_presupuesto
        End Get
        Set(ByVal Value As String)
            Me._nro_presupuesto = Value
        End Set
    End Property

    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return Me._entidad_id
        End Get
        Set(ByVal Value As Integer)
            Me._entidad_id = Value
        End Set
    End Property

    Private _Cliente As cliente
    ''' <summary>The customer quoted, by entidad_id.</summary>
    Public Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If entidad_id > 0 Then _Cliente.FillBycliente(entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(ByVal value As cliente)
            _Cliente = value
        End Set
    End Property
    Private _lstPresupuestoLinea As List(Of presupuesto_linea)
    Public Property lstPresupuestoLinea() As List(Of presupuesto_linea)
        Get
            If _lstPresupuestoLinea Is Nothing Then
                _lstPresupuestoLinea = New List(Of presupuesto_linea)
                If id > 0 Then _lstPresupuestoLinea = presupuesto_linea.FillListByPresupuestoIds(New List(Of Integer) From {id}, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstPresupuestoLinea
        End Get
        Set(ByVal value As List(Of presupuesto_linea))
            _lstPresupuestoLinea = value
        End Set
    End Property
    Private _lst_PresupuestoCaracteristica As List(Of presupuesto_caracteristica)
    Public Property lst_PresupuestoCaracteristica() As List(Of presupuesto_caracteristica)
        Get
            If _lst_PresupuestoCaracteristica Is Nothing Then
                _lst_PresupuestoCaracteristica = New List(Of presupuesto_caracteristica)
                If id > 0 Then _lst_PresupuestoCaracteristica = presupuesto_caracteristica.FillListByPresupuesto(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PresupuestoCaracteristica
        End Get
        Set(ByVal value As List(Of presupuesto_caracteristica))
            _lst_PresupuestoCaracteristica = value
        End Set
    End Property

    Private _EquipoEstadoPresupuesto As equipo_estado_operacion
    ''' <summary>The operation that ties the quote to a state of the customer's equipment.</summary>
    Public ReadOnly Property EquipoEstadoPresupuesto() As equipo_estado_operacion
        Get
            If _EquipoEstadoPresupuesto Is Nothing Then
                _EquipoEstadoPresupuesto = New equipo_estado_operacion
                If id > 0 Then _EquipoEstadoPresupuesto.FillByPresupuesto(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _EquipoEstadoPresupuesto
        End Get
    End Property

    ''' <summary>The sum of the lines: quantity times price.</summary>
    Public ReadOnly Property vPrecioTotal() As Decimal
        Get
            Return lstPresupuestoLinea.Sum(Function(l) l.cantidad * l.precio)
        End Get
    End Property
    Public ReadOnly Property vCliente() As String
        Get
            Return Cliente.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' The situation the customer gave the quote (e.g. CONFIRMADO): the description of its
    ''' PRESUPUESTO.SITUACION characteristic still in force (no end, not removed); "" when none.
    ''' </summary>
    Public ReadOnly Property v_TramiteClienteConfirmado() As String
        Get
            Dim sinFecha As Date = dbCOLUMNS.getDefaultValue(GetType(Date))
            Dim pc = lst_PresupuestoCaracteristica.LastOrDefault(Function(x) Not x.baja AndAlso x.fin = sinFecha AndAlso x.Caracteristica.tipo = "PRESUPUESTO.SITUACION")
            Return If(pc Is Nothing, "", pc.Caracteristica.descripcion)
        End Get
    End Property
    ''' <summary>The numbers of the invoices that bill the lines, each once, joined by "/".</summary>
    Public ReadOnly Property v_FacturasNro() As String
        Get
            Return String.Join("/", lstPresupuestoLinea.SelectMany(Function(l) l.lstFacturaLinea).Select(Function(fl) fl.Factura.vNroComprobante).Distinct)
        End Get
    End Property
    ''' <summary>The numbers of the work orders that carry out the lines (work and parts), each once, joined by "/".</summary>
    Public ReadOnly Property vOrdenesTrabajoNro() As String
        Get
            Dim ordenes = lstPresupuestoLinea.SelectMany(Function(l) l.lstOrdenTrabajo.Select(Function(ot) ot.Orden)).
                Concat(lstPresupuestoLinea.SelectMany(Function(l) l.lstOrdenProducto.Select(Function(op) op.Orden)))
            Return String.Join("/", ordenes.Select(Function(o) o.nro_orden).Distinct)
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "presupuesto"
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
        Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The rows under the condition, its ?valor bound to the value; a list of ids stands for
    ''' "IN (?valor)" one parameter each, and an empty list gives no rows.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of presupuesto)
        Return dbTABLAS.ListarDonde(Of presupuesto)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillBypresupuesto(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Sub FillBycomunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("comunicacion_linea_id = ?valor", comunicacion_linea_id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByIds(ByVal ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of presupuesto)
        Return FillListWhere("id IN (?valor)", ids, _Conexion)
    End Function
End Class
