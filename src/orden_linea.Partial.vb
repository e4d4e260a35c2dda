' Adds display values, cost totals, delay lookups and more loaders to orden_linea. Most read-only
' "v" properties follow the lazy relations of the other part (Orden, Proveedor, Usuario, the
' sucursal objects, lst_orden_extraordinaria and lstMovimiento), so reading one may query the
' session connection the first time. Reception data comes from vOrdenLineaRecepcion, which callers
' assign; until then it is an empty line, the reception texts are empty and the day count runs to
' today. The loaders select by user, supplier, order, communication line or id with the same query
' pattern as the other part.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos

Partial Public Class orden_linea

    <Obsolete("Usar lstMovimiento, ya que la relación es 1 a N, o bien vUltimoMovimiento")>
    Public ReadOnly Property movimiento As movimiento
        Get
            ' Takes the last movement in the order the query returned, without sorting by date,
            ' and caches it apart from lstMovimiento; an empty result leaves an empty movimiento
            ' cached.
            If _movimiento Is Nothing Then
                _movimiento = New movimiento
                Dim lstMov = movimiento.FillListByOrdenLinea(ClsVariablesSesion.Instancia.getConn, id)
                If lstMov.Count > 0 Then
                    _movimiento = lstMov.Last
                End If
            End If
            Return _movimiento
        End Get
    End Property

    Public ReadOnly Property vUltimoMovimiento As movimiento
        Get
            ' Sorting by fechahora and taking the last gives the latest movement; with no
            ' movements a new empty movimiento comes back, never Nothing.
            If lstMovimiento.Count > 0 Then
                Return lstMovimiento _
                    .OrderBy(Function(x) x.fechahora) _
                    .Last
            Else
                Return New movimiento
            End If
        End Get
    End Property

    Public ReadOnly Property vCostoLinea As Decimal
        Get
            Dim sumaTrabajos As Decimal = 0
            ' With extraordinaria entries, the cost is the sum of each linked trabajo's subtotal
            ' cost plus each linked material whose pertenece is TALLER; e.g. a trabajo of 100 and
            ' a TALLER material of 40 give 140. With no entries, the whole order's cost is used,
            ' in its taller version when the order has a taller.
            If lst_orden_extraordinaria.Count > 0 Then

                For Each oe In lst_orden_extraordinaria

                    If oe.orden_trabajo_id > 0 Then
                        sumaTrabajos += oe.Orden_trabajo.vSubTotalCosto

                    End If

                    If oe.orden_material_id > 0 And oe.Orden_material.pertenece = "TALLER" Then
                        sumaTrabajos += oe.Orden_material.v_costo
                    End If

                Next
            Else
                If Orden.v_Taller.id > 0 Then
                    sumaTrabajos = Orden.v_costoConTaller
                Else
                    sumaTrabajos = Orden.v_costoTotal
                End If
            End If

            Return sumaTrabajos
        End Get
    End Property

    Public ReadOnly Property v_costoTotal As Decimal
        Get
            Return Orden.v_costoTotal
        End Get
    End Property

    Public ReadOnly Property v_nro_comprobante_fill As String
        Get
            Return FuncUtiles.CerosAIzq(nro_comprobante, 8)
        End Get
    End Property

    Public ReadOnly Property v_proveedor As String
        Get
            Return Proveedor.v_ProveedorAyN
        End Get
    End Property

    Public ReadOnly Property v_proveedorLegajo As String
        Get
            Return Proveedor.legajo
        End Get
    End Property

    Public ReadOnly Property v_razonsocial As String
        Get
            Return Proveedor.razon_social
        End Get
    End Property

    Public ReadOnly Property vUsuario As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_nro_orden As String
        Get
            Return Orden.nro_orden
        End Get
    End Property

    Public ReadOnly Property v_productos As String
        Get
            Return Orden.v_Productos
        End Get
    End Property

    Public ReadOnly Property v_trabajos As String
        Get
            ' Joins the trabajo name of each entry followed by a space, so two entries "A" and "B"
            ' give "A B " with a trailing space; with no entries the order's own text is used.
            If lst_orden_extraordinaria.Count > 0 Then
                Dim _trabajos = ""
                For Each oe In lst_orden_extraordinaria
                    _trabajos += oe.Orden_trabajo.Trabajo_precio.Trabajo.trabajo & " "
                Next
                Return _trabajos
            Else
                Return Orden.v_trabajos
            End If
        End Get
    End Property

    Public ReadOnly Property v_fecha_compromiso_cliente As Date
        Get
            Return Orden.fecha_compromiso
        End Get
    End Property

    Public ReadOnly Property v_fecha_compromiso_taller As Date
        Get
            Return Orden.fecha_trabajo
        End Get
    End Property

    ''' <summary>
    ''' On first read this holds the same list instance as lst_orden_extraordinaria, not a copy, so
    ''' changes to one show in the other until a different list is assigned.
    ''' </summary>
    Public Property v_lstOrdenExtraordNuevas As List(Of orden_extraordinaria)
        Get
            If _v_lstOrdenExtraordNuevas Is Nothing Then
                _v_lstOrdenExtraordNuevas = lst_orden_extraordinaria
            End If
            Return _v_lstOrdenExtraordNuevas
        End Get
        Set(value As List(Of orden_extraordinaria))
            _v_lstOrdenExtraordNuevas = value
        End Set
    End Property

    Public ReadOnly Property vSucursalOrigen As String
        Get
            Return SucursalOrigen.nombre
        End Get
    End Property

    Public ReadOnly Property vSucursalDestino As String
        Get
            Return Sucursal.nombre
        End Get
    End Property

    Public ReadOnly Property vProveedor As String
        Get
            Return Proveedor.razon_social
        End Get
    End Property

    ''' <summary>
    ''' Picks the supplier only for a received line that has one; otherwise the origin branch.
    ''' vDestino mirrors this for sent lines, so a line ENVIADA to a supplier shows its origin
    ''' branch and the supplier's razon_social as destination.
    ''' </summary>
    Public ReadOnly Property vOrigen As String
        Get
            If proveedor_id > 0 And Me.estado = RECIBIDA_ESTADO Then
                Return vProveedor
            Else
                Return vSucursalOrigen
            End If
        End Get
    End Property

    Public ReadOnly Property vDestino As String
        Get
            If proveedor_id > 0 And Me.estado = ENVIADA Then
                Return vProveedor
            Else
                Return vSucursalDestino
            End If
        End Get
    End Property

    Public Property vOrdenLineaRecepcion As orden_linea
        Get
            ' Never returns Nothing; an unassigned reception is an empty line with id 0, which the
            ' properties below treat as not received.
            If _vOrdenLineaRecepcion Is Nothing Then _vOrdenLineaRecepcion = New orden_linea
            Return _vOrdenLineaRecepcion
        End Get
        Set(value As orden_linea)
            _vOrdenLineaRecepcion = value
        End Set
    End Property

    Public ReadOnly Property vFechaRecepcion As String
        Get
            ' A fechahora equal to the type's default, as an unreceived empty line has, gives
            ' empty text; any other date is formatted with the general short pattern "g".
            Return IIf(vOrdenLineaRecepcion.fechahora = dbCOLUMNS.getDefaultValue(vOrdenLineaRecepcion.fechahora.GetType),
                       "", vOrdenLineaRecepcion.fechahora.ToString("g"))
        End Get
    End Property

    Public ReadOnly Property vUsuarioRecepcion As String
        Get
            If vOrdenLineaRecepcion.id = 0 Then
                Return ""
            Else
                Return vOrdenLineaRecepcion.vUsuario
            End If
        End Get
    End Property

    Public ReadOnly Property vNroRecepcion As String
        Get
            If vOrdenLineaRecepcion.id = 0 Then
                Return ""
            Else
                Return vOrdenLineaRecepcion.nro_comprobante
            End If
        End Get
    End Property

    Public ReadOnly Property vDiasRecepcion As Long
        Get
            ' Counts days from this line's fechahora to the reception date, or to ClsMain.FechaHoy
            ' while unreceived, so an open line's count grows each day; e.g. sent on the 3rd and
            ' received on the 10th at the same hour gives 7.
            Dim fechaRecep As Date = ClsMain.FechaHoy
            If vOrdenLineaRecepcion.id > 0 Then
                fechaRecep = vOrdenLineaRecepcion.fechahora
            End If
            Return DateDiff(DateInterval.Day, Me.fechahora, fechaRecep)
        End Get
    End Property

    ''' <summary>
    ''' Returns the taller-delay caracteristica for the given days, or an empty one if no threshold
    ''' is reached; vCaracteristicaRetrasoSucursal does the same for the branch type.
    ''' </summary>
    Public Shared ReadOnly Property vCaracteristicaRetrasoTaller(dias As Integer) As caracteristica
        Get
            Return vCaracteristicaRetraso(dias, "ORDEN RETRASO.TALLER")
        End Get
    End Property

    Public Shared ReadOnly Property vCaracteristicaRetrasoSucursal(dias As Integer) As caracteristica
        Get
            Return vCaracteristicaRetraso(dias, "ORDEN RETRASO.SUCURSAL")
        End Get
    End Property

    Private Shared ReadOnly Property vCaracteristicaRetraso(dias As Integer, tipoCar As String) As caracteristica
        Get
            Dim ok = caracteristica.getCaracteristicas(tipoCar, False, False, True)

            ' Sorting by recordatorio descending and taking the first nonzero threshold not above
            ' dias picks the highest threshold reached; e.g. thresholds 3, 7 and 15 with dias 10
            ' give the 7 one, and dias 2 gives an empty caracteristica.
            Dim car = ok.OrderByDescending(Function(x) x.recordatorio).ToList.Find(Function(x) x.recordatorio <> 0 And dias >= x.recordatorio)
            If Not car Is Nothing Then
                Return car
            Else
                Return New caracteristica
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clones each extraordinaria entry, so the copy's list shares no entries with this one;
    ''' reading lst_orden_extraordinaria here may query first.
    ''' </summary>
    Public Function CloneAll() As orden_linea
        Dim newOk = Clone()
        With newOk
            .lst_orden_extraordinaria = lst_orden_extraordinaria.Select(Function(x) x.Clone).ToList
        End With
        Return newOk
    End Function

    ''' <summary>
    ''' Returns every line registered by the user, in no fixed order.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Integer,
                            ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_linea)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE o.usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every line of the supplier; 0 matches only rows stored with that value.
    ''' </summary>
    Public Shared Function FillListByProveedor(proveedor_id As Integer,
                            ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_linea)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE o.proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Ordered by fechahora ascending, so the last element is the order's latest line.
    ''' </summary>
    Public Shared Function FillListByOrden(orden_id As Integer,
                            ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_linea)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE o.orden_id = ?orden_id ORDER BY o.fechahora ASC"
                .Parameters.AddWithValue("?orden_id", orden_id)
                .Connection = _Conexion
                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Fills Me from the first returned row even when the order has several lines, and the query
    ''' has no ORDER BY to fix which one; no match leaves Me unchanged.
    ''' </summary>
    Public Sub FillByorden(orden_id As Integer,
                            ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += " WHERE orden_id=?orden_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("orden_id", orden_id)

                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Fills Me from the first line linked to the communication line; no match leaves every
    ''' property unchanged.
    ''' </summary>
    Public Sub FillByComunicacionLinea(comunicacion_linea_id As Integer,
                            ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE o.comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)
                .Connection = _Conexion
                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Reloads Me by primary key; a missing id leaves the current values in place.
    ''' </summary>
    Public Sub FillByOrden_linea(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
End Class
