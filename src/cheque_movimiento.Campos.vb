' Holds the columns of one cheque_movimiento row as plain properties, along with related objects
' that are loaded lazily, one for each foreign key. Each related getter works only while its
' backing field is Nothing. On that first read it creates an empty instance and fills it on the
' session connection from ClsVariablesSesion, but only when the matching id is greater than zero.
' It then caches the instance. Movimiento_estado and Sucursal are looked up in the in-memory lists
' of ClsEnumerados instead of being queried. The id setters never clear these caches, so ids must
' be set before the related property is first read, or the related object must be assigned through
' its own setter.
Partial Public Class cheque_movimiento

#Region "PROPIEDADES MAPEADAS A BD"
    ''' <summary>
    ''' Key of the row. It is 0 on a new object, and InsertUpdate in the other part of the class
    ''' treats 0 as a row not yet inserted.
    ''' </summary>
    Private _id As Integer
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Insert overwrites this with ClsMain.FechaHora, and so does InsertUpdate for a new row, so a
    ''' value set here before saving a new row does not survive the save.
    ''' </summary>
    Private _fechahora As DateTime
    Public Property fechahora As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal value As DateTime)
            _fechahora = value
        End Set
    End Property

    ''' <summary>
    ''' The foreign-key fields from here on use 0 for "no link". Each lazy getter in the next region
    ''' loads only when its id is greater than zero.
    ''' </summary>
    Private _movimiento_estado_id As Integer
    Public Property movimiento_estado_id As Integer
        Get
            Return _movimiento_estado_id
        End Get
        Set(ByVal value As Integer)
            _movimiento_estado_id = value
        End Set
    End Property

    Private _cheque_id As Integer
    Public Property cheque_id As Integer
        Get
            Return _cheque_id
        End Get
        Set(ByVal value As Integer)
            _cheque_id = value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
        End Set
    End Property

    Private _entidad_id As Integer
    Public Property entidad_id As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property

    Private _prestamo_linea_id As Integer
    ''' <summary>
    ''' Read by the Prestamo_linea getter together with prestamo_id, because the line is filled
    ''' using both keys.
    ''' </summary>
    Public Property prestamo_linea_id As Integer
        Get
            Return _prestamo_linea_id
        End Get
        Set(ByVal value As Integer)
            _prestamo_linea_id = value
        End Set
    End Property

    Private _prestamo_id As Integer
    Public Property prestamo_id As Integer
        Get
            Return _prestamo_id
        End Get
        Set(ByVal value As Integer)
            _prestamo_id = value
        End Set
    End Property

    Private _pago_id As Integer
    Public Property pago_id As Integer
        Get
            Return _pago_id
        End Get
        Set(ByVal value As Integer)
            _pago_id = value
        End Set
    End Property

    Private _pago_prov_id As Integer
    Public Property pago_prov_id As Integer
        Get
            Return _pago_prov_id
        End Get
        Set(ByVal value As Integer)
            _pago_prov_id = value
        End Set
    End Property

    Private _tarjeta_liquidacion_id As Integer
    Public Property tarjeta_liquidacion_id As Integer
        Get
            Return _tarjeta_liquidacion_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_liquidacion_id = value
        End Set
    End Property

    Private _transferencia_linea_id As Integer
    Public Property transferencia_linea_id As Integer
        Get
            Return _transferencia_linea_id
        End Get
        Set(ByVal value As Integer)
            _transferencia_linea_id = value
        End Set
    End Property

    Private _factura_linea_id As Integer
    Public Property factura_linea_id As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(ByVal value As Integer)
            _factura_linea_id = value
        End Set
    End Property

    Private _banco_operacion_id As Integer
    Public Property banco_operacion_id As Integer
        Get
            Return _banco_operacion_id
        End Get
        Set(ByVal value As Integer)
            _banco_operacion_id = value
        End Set
    End Property

    Private _libro_diario_id As Integer
    Public Property libro_diario_id As Integer
        Get
            Return _libro_diario_id
        End Get
        Set(ByVal value As Integer)
            _libro_diario_id = value
        End Set
    End Property

    ''' <summary>
    ''' When this is still 0, Insert fills it from the session's caja operation if that operation
    ''' exists and is not closed.
    ''' </summary>
    Private _caja_operacion_id As Integer
    Public Property caja_operacion_id As Integer
        Get
            Return _caja_operacion_id
        End Get
        Set(ByVal value As Integer)
            _caja_operacion_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

#End Region

#Region "PROPIEDADES DE SOLO LECTURA"
    Private _Tarjeta_liquidacion As tarjeta_liquidacion
    ''' <summary>
    ''' On the first read with tarjeta_liquidacion_id at 0, an empty tarjeta_liquidacion is cached.
    ''' Setting the id later does not reload it, because the object is rebuilt only while the field
    ''' is Nothing.
    ''' </summary>
    Public Property Tarjeta_liquidacion As tarjeta_liquidacion
        Get
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion

                ' The fill runs on the shared session connection, not on any connection or
                ' transaction the caller is working with.
                If _tarjeta_liquidacion_id > 0 Then _Tarjeta_liquidacion.FillBytarjeta_liquidacion(_tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(ByVal value As tarjeta_liquidacion)
            ' Assigning replaces the cached object but leaves tarjeta_liquidacion_id as it was, so
            ' the object and the id can refer to different rows.
            _Tarjeta_liquidacion = value
        End Set
    End Property

    Private _Cheque As cheque
    ''' <summary>
    ''' Same lazy pattern keyed on cheque_id, so a Cheque read before cheque_id is set stays empty.
    ''' </summary>
    Public Property Cheque As cheque
        Get
            If _Cheque Is Nothing Then
                _Cheque = New cheque
                If cheque_id > 0 Then _Cheque.FillBycheque(cheque_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cheque
        End Get
        Set(ByVal value As cheque)
            _Cheque = value
        End Set
    End Property

    Private _Entidad As entidad
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _Movimiento_estado As movimiento_estado
    ''' <summary>
    ''' Resolved from ClsEnumerados.Instancia.lst_Movimiento_Estado in memory, with no database
    ''' query.
    ''' </summary>
    Public Property Movimiento_estado As movimiento_estado
        Get
            If _Movimiento_estado Is Nothing Then
                _Movimiento_estado = New movimiento_estado
                If _movimiento_estado_id > 0 Then
                    ' Find returns the list entry itself, so the cached object is shared with the
                    ' enumeration list and with any other movement that resolved the same id.
                    Dim aux As movimiento_estado = ClsEnumerados.Instancia.lst_Movimiento_Estado.Find(Function(x) x.id = _movimiento_estado_id)
                    ' When no entry has the id, the blank movimiento_estado created above stays
                    ' cached. For example, an id of 9 that is missing from the list yields an
                    ' empty object, not Nothing.
                    If aux IsNot Nothing Then _Movimiento_estado = aux
                End If
            End If
            Return _Movimiento_estado
        End Get
        Set(ByVal value As movimiento_estado)
            _Movimiento_estado = value
        End Set
    End Property

    Private _Pago As pago
    Public Property Pago As pago
        Get
            If _Pago Is Nothing Then
                _Pago = New pago
                If _pago_id > 0 Then _Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago
        End Get
        Set(ByVal value As pago)
            _Pago = value
        End Set
    End Property

    Private _Pago_prov As pago_prov
    ''' <summary>
    ''' Filled through FillBypago_prov of the related type when pago_prov_id is positive, and
    ''' otherwise left empty.
    ''' </summary>
    Public Property Pago_prov As pago_prov
        Get
            If _Pago_prov Is Nothing Then
                _Pago_prov = New pago_prov
                If _pago_prov_id > 0 Then _Pago_prov.FillBypago_prov(_pago_prov_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago_prov
        End Get
        Set(ByVal value As pago_prov)
            _Pago_prov = value
        End Set
    End Property

    Private _Prestamo_linea As prestamo_linea
    ''' <summary>
    ''' The load condition checks only prestamo_linea_id, yet both keys are passed to the fill, so
    ''' prestamo_id must already hold the loan's id when this is first read.
    ''' </summary>
    Public Property Prestamo_linea As prestamo_linea
        Get
            If _Prestamo_linea Is Nothing Then
                _Prestamo_linea = New prestamo_linea
                If _prestamo_linea_id > 0 Then
                    _Prestamo_linea.FillByprestamo_linea(_prestamo_linea_id, _prestamo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Prestamo_linea
        End Get
        Set(ByVal value As prestamo_linea)
            _Prestamo_linea = value
        End Set
    End Property

    Private _Sucursal As sucursal
    ''' <summary>
    ''' Resolved from ClsEnumerados.Instancia.lst_Sucursal in the same way as Movimiento_estado. A
    ''' missing id leaves an empty sucursal cached, and a found one is the shared list entry.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim aux As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                    If aux IsNot Nothing Then _Sucursal = aux
                End If

            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Private _Transferencia_linea As transferencia_linea
    ''' <summary>
    ''' Loaded by transferencia_linea_id alone on the session connection.
    ''' </summary>
    Public Property Transferencia_linea As transferencia_linea
        Get
            If _Transferencia_linea Is Nothing Then
                _Transferencia_linea = New transferencia_linea
                If _transferencia_linea_id > 0 Then
                    _Transferencia_linea.FillBytransferencia_linea(_transferencia_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Transferencia_linea
        End Get
        Set(ByVal value As transferencia_linea)
            _Transferencia_linea = value
        End Set
    End Property

    Private _Factura_linea As factura_linea
    ''' <summary>
    ''' An empty factura_linea is returned whenever factura_linea_id is 0 or negative, so callers
    ''' always get a non-Nothing object.
    ''' </summary>
    Public Property Factura_linea As factura_linea
        Get
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then
                    If factura_linea_id > 0 Then _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(ByVal value As factura_linea)
            _Factura_linea = value
        End Set
    End Property

    Private _Banco_Operacion As banco_operacion
    ''' <summary>
    ''' Loaded by banco_operacion_id. A value of 0 gives a blank banco_operacion that later id
    ''' changes will not refresh.
    ''' </summary>
    Public Property Banco_Operacion As banco_operacion
        Get
            If _Banco_Operacion Is Nothing Then
                _Banco_Operacion = New banco_operacion
                If banco_operacion_id > 0 Then
                    _Banco_Operacion.FillBybanco_operacion(banco_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Banco_Operacion
        End Get
        Set(ByVal value As banco_operacion)
            _Banco_Operacion = value
        End Set
    End Property

    Private _LibroDiario As libro_diario
    ''' <summary>
    ''' Loaded by libro_diario_id through FillBylibro_diario of the related type.
    ''' </summary>
    Public Property LibroDiario As libro_diario
        Get
            If _LibroDiario Is Nothing Then
                _LibroDiario = New libro_diario
                If _libro_diario_id > 0 Then
                    _LibroDiario.FillBylibro_diario(_libro_diario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _LibroDiario
        End Get
        Set(ByVal value As libro_diario)
            _LibroDiario = value
        End Set
    End Property

    Private _CajaOperacion As caja_operacion
    ''' <summary>
    ''' Insert may set caja_operacion_id from the session. If this property was read before that, it
    ''' keeps the empty object cached earlier.
    ''' </summary>
    Public Property CajaOperacion As caja_operacion
        Get
            If _CajaOperacion Is Nothing Then
                _CajaOperacion = New caja_operacion
                If caja_operacion_id > 0 Then
                    _CajaOperacion.FillBycaja_operacion(caja_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _CajaOperacion
        End Get
        Set(ByVal value As caja_operacion)
            _CajaOperacion = value
        End Set
    End Property

#End Region

End Class
