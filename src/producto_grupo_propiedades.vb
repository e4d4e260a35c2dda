' Adds derived and navigation properties to producto_grupo: status flags read from tipo and
' fecha_baja, lists created empty on demand, and two related-data properties. On first read, the
' related-data properties load through ClsVariablesSesion.Instancia.getConn and cache the result,
' so later reads do not query again.
Imports MySql.Data.MySqlClient


Partial Public Class producto_grupo

#Region "PROPIEDADES ESPECIFICAS DE LA CLASE"

    Public ReadOnly Property vEsExcluyente As Boolean
        Get
            ' True only when tipo equals TIPO_COMPONENTES_DE_COSTO. Any other value, including
            ' Nothing, gives False.
            Select Case tipo
                Case TIPO_COMPONENTES_DE_COSTO
                    Return True
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property vlstComponentesGrupoActualizables As List(Of String)
        Get
            ' The list is built once on first read and the same instance is returned afterwards,
            ' so changes made by a caller persist on this object.
            If _lstComponentesGrupoActualizables Is Nothing Then
                _lstComponentesGrupoActualizables = New List(Of String)
                _lstComponentesGrupoActualizables.Add("COSTO BRUTO")
                _lstComponentesGrupoActualizables.Add("UTILIDAD")
                _lstComponentesGrupoActualizables.Add("IVA")
                _lstComponentesGrupoActualizables.Add("PRECIO VENTA")
            End If
            Return _lstComponentesGrupoActualizables
        End Get
    End Property

    Public Property vListaTipoProdCalculoActualizar As List(Of tipo_producto_calculo)
        Get
            ' The getter never returns Nothing. Assigning Nothing makes the next read create a
            ' fresh empty list.
            If _vListaTipoProdCalculoActualizar Is Nothing Then _vListaTipoProdCalculoActualizar = New List(Of tipo_producto_calculo)
            Return _vListaTipoProdCalculoActualizar
        End Get
        Set(value As List(Of tipo_producto_calculo))
            _vListaTipoProdCalculoActualizar = value
        End Set
    End Property

    Public Property lstProdDelGrupoDifCostos As List(Of producto)
        Get
            If _lstProdDelGrupoDifCostos Is Nothing Then _lstProdDelGrupoDifCostos = New List(Of producto)
            Return _lstProdDelGrupoDifCostos
        End Get
        Set(value As List(Of producto))
            _lstProdDelGrupoDifCostos = value
        End Set
    End Property

    Public ReadOnly Property vActivo As Boolean
        Get
            ' A group counts as active while fecha_baja still equals the default value dbCOLUMNS
            ' reports for DateTime.
            If fecha_baja = dbCOLUMNS.getDefaultValue(fecha_baja.GetType) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property vStrFechaBaja As String
        Get
            If Not vActivo Then
                ' Uses the "g" short date and time pattern of the current culture. Active groups
                ' give an empty string.
                Return fecha_baja.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property


#Region "Propiedades Externas Mapeadas"

    Public Property lstLineaProductoGrupo As List(Of producto_grupo_linea)
        Get
            If _lstLineaProductoGrupo Is Nothing Then
                _lstLineaProductoGrupo = New List(Of producto_grupo_linea)
                ' The first read loads the lines for the current id and caches them. Changing id
                ' later does not reload them unless this property is first set to Nothing.
                _lstLineaProductoGrupo = producto_grupo_linea.FillListByProductoGrupoID(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstLineaProductoGrupo
        End Get
        Set(value As List(Of producto_grupo_linea))
            _lstLineaProductoGrupo = value
        End Set
    End Property

    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                ' Without a positive producto_id, an empty producto is cached and returned. It is
                ' not reloaded if producto_id changes later.
                If _producto_id > 0 Then _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property


#End Region

#End Region


End Class
