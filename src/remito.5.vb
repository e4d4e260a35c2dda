' Computed properties of remito that turn its ids, linked entities, branches and line list
' (lst_RemitoLinea) into display text, totals and flags, plus a few COUNT(*) queries run on the
' session connection from ClsVariablesSesion. Several results depend on the current session
' branch, so the same remito can read as EGRESO at one branch and INGRESO at another. Text
' properties build on each other: vContraparte falls back to v_OrigenDelRemito and
' v_DestinoDelRemito, and vPerteneceTipo joins vPertenece and v_Tipo. isNotEntregado reloads this
' object through FillByremito before it tests v_entregado. Most line-based values come from the
' first line, or the first matching line, of lst_RemitoLinea.
Partial Public Class remito

    ''' <summary>
    ''' Returns the other side of the movement as seen from the given branch. If that branch is the
    ''' origin, the result is the destination branch name. When there is no destination branch (id 0
    ''' or less), it is the destination entity's text from _form_config.GetString, passing its first
    ''' supplier or Nothing. The destination case mirrors this. Example: origin 3, destination 5,
    ''' sucursal_id 5 gives Sucursal_origen.nombre, while sucursal_id 7 gives "De: ... A: ...". If
    ''' origin and destination are equal, the origin branch is tested first and wins.
    ''' </summary>
    Public ReadOnly Property vContraparte(ByVal sucursal_id As Integer) As String
        Get
            Dim vret As String

            If sucursal_origen_id = sucursal_id Then
                If sucursal_destino_id > 0 Then
                    vret = Sucursal_destino.nombre
                Else
                    vret = _form_config.GetString(If(EntidadDestino.lst_Proveedor.Any, EntidadDestino.lst_Proveedor.First(), Nothing), "Ver Proveedor", EntidadDestino.ApeyNom)
                End If

            ElseIf sucursal_destino_id = sucursal_id Then
                If sucursal_origen_id > 0 Then
                    vret = Sucursal_origen.nombre
                Else
                    vret = _form_config.GetString(If(EntidadOrigen.lst_Proveedor.Any, EntidadOrigen.lst_Proveedor.First(), Nothing), "Ver Proveedor", EntidadOrigen.ApeyNom)
                End If
            Else
                ' The branch takes part in neither side, so both ends are shown. The destination
                ' uses the short branch name, without the company.
                vret = "De: " & v_OrigenDelRemito & " A: " & v_DestinoDelRemito
            End If
            Return vret
        End Get
    End Property
    ''' <summary>
    ''' Same as the overload, using the branch of the current session.
    ''' </summary>
    Public ReadOnly Property vContraparte As String
        Get
            Return vContraparte(ClsVariablesSesion.Instancia.Sucursal.id)
        End Get
    End Property

    Public ReadOnly Property v_EntidadDestino_AyN As String
        Get
            Dim vret As String = ""
            ' The integer id is converted to Boolean, so any nonzero id counts as set. An id of 0
            ' returns "" without touching EntidadDestino.
            If entidad_destino_id Then
                vret = EntidadDestino.vAyN
            End If

            Return vret
        End Get
    End Property
    Public ReadOnly Property v_EntidadDestino_ApeyNom As String
        Get
            Dim vret As String = ""
            ' Uses the same nonzero test as v_EntidadDestino_AyN, but returns ApeyNom instead of
            ' vAyN.
            If entidad_destino_id Then
                vret = EntidadDestino.ApeyNom
            End If

            Return vret
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on every read, so changes to the returned list do not reach the remito.
    ''' Lines whose stock item has id 0 or less are skipped. Two lines that point at the same stock
    ''' item both add it.
    ''' </summary>
    Public ReadOnly Property lst_Productos_stk As List(Of producto_stk)
        Get
            lst_Productos_stk = New List(Of producto_stk)
            For Each prod As remito_linea In lst_RemitoLinea
                If prod.Producto_Stk.id > 0 Then
                    lst_Productos_stk.Add(prod.Producto_Stk)
                End If

            Next
        End Get
    End Property

    ''' <summary>
    ''' Untyped, so it returns Object. A nonzero origin branch id gives the branch's company/branch
    ''' text, and 0 gives Nothing.
    ''' </summary>
    Public ReadOnly Property v_EmpresaSucursalOrigen()
        Get
            If sucursal_origen_id Then
                Return Sucursal_origen.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property v_SucursalEmpresaOrigen()
        Get
            If sucursal_origen_id Then
                Return Sucursal_origen.v_SucursalEmpresa
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Mirrors v_EmpresaSucursalOrigen for the destination branch and also returns Nothing when the
    ''' id is 0.
    ''' </summary>
    Public ReadOnly Property v_EmpresaSucursalDestino()
        Get
            If sucursal_destino_id Then
                Return Sucursal_destino.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Follows the first line that links to another remito line back to that line's own remito and
    ''' returns its origin text. With no such link it returns "", but the linked remito can still
    ''' yield Nothing when its origin id is 0.
    ''' </summary>
    Public ReadOnly Property v_EmpresaSucursalOriginal()
        Get
            If lst_RemitoLinea.Any AndAlso lst_RemitoLinea.Exists(Function(rl) rl.remito_linea_id <> 0) Then
                Dim rl As remito_linea = lst_RemitoLinea.Find(Function(l) l.remito_linea_id <> 0)
                Return rl.Remito_Linea.Remito.v_EmpresaSucursalOrigen
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Alias of v_DestinoDelRemito without the company name.
    ''' </summary>
    Public ReadOnly Property vDestino()
        Get
            Return v_DestinoDelRemito
        End Get
    End Property

#Region "Remito Asociados"
    ''' <summary>
    ''' A link to another remito line takes priority over a link to an invoice line, so a remito
    ''' with both shows only "Rem. Nro. ...". With neither link, or no lines, it returns "". The
    ''' value is declared as Object but is always a String.
    ''' </summary>
    Public ReadOnly Property vComprobanteAsoc As Object
        Get
            Dim vret As String = ""
            If lst_RemitoLinea.Any Then
                If lst_RemitoLinea.Exists(Function(rl) rl.remito_linea_id <> 0) Then
                    Return "Rem. Nro. " & lst_RemitoLinea.Find(Function(l) l.remito_linea_id <> 0).Remito_Linea.Remito.num_remito
                Else
                    If lst_RemitoLinea.Exists(Function(rl) rl.factura_linea_id <> 0) Then
                        Return "Fact. Nro. " & lst_RemitoLinea.Find(Function(l) l.factura_linea_id > 0).Factura_Linea.Factura.vNroComprobanteContable
                    End If
                End If
            End If
            Return vret
        End Get
    End Property

    ''' <summary>
    ''' Plain stored text, set from outside. v_OrigenDelRemito and v_DestinoDelRemito do not read
    ''' it.
    ''' </summary>
    Public Property v_DestinoDescripcion As String
        Get
            Return _v_DestinoDescripcion
        End Get
        Set(value As String)
            _v_DestinoDescripcion = value
        End Set
    End Property
    Public Property v_OrigenDescripcion As String
        Get
            Return _v_origenDescripcion
        End Get
        Set(value As String)
            _v_origenDescripcion = value
        End Set
    End Property
#End Region
#Region "control de cliente proveedor"
    ''' <summary>
    ''' Entity ids decide first, and the origin entity wins: with both entity ids set the result is
    ''' INGRESO. Without entities, the branches are compared with the session branch and the origin
    ''' is tested first, so a move inside one branch reads as EGRESO. If neither branch matches, the
    ''' result is "".
    ''' </summary>
    Public ReadOnly Property v_Tipo() As String
        Get
            Dim ret As String = ""
            If entidad_origen_id > 0 Then
                ret = "INGRESO"
            ElseIf entidad_destino_id > 0 Then
                ret = "EGRESO"
            Else
                If Sucursal_origen.id = ClsVariablesSesion.Instancia.Sucursal.id Then
                    ret = "EGRESO"
                ElseIf Sucursal_destino.id = ClsVariablesSesion.Instancia.Sucursal.id Then
                    ret = "INGRESO"
                End If
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Checks the destination entity first, the reverse of v_Tipo. With both entity ids set, v_Tipo
    ''' says INGRESO while this says EGRESO. There is no branch fallback, so branch-only remitos
    ''' give "".
    ''' </summary>
    Public ReadOnly Property vTipoXEntidad() As String
        Get
            Dim vret As String = ""
            If entidad_destino_id > 0 Then
                vret = "EGRESO"
            ElseIf entidad_origen_id > 0 Then
                vret = "INGRESO"
            End If
            Return vret
        End Get
    End Property

    ''' <summary>
    ''' A non-blank stored pertenece wins: PERTENECE_INTERNO is kept, and any other value becomes
    ''' "EXTERNO". When it is blank, having any entity on either side makes it EXTERNO, and
    ''' otherwise it is PERTENECE_INTERNO.
    ''' </summary>
    Public ReadOnly Property vPertenece() As String
        Get
            Dim vret As String
            If Not String.IsNullOrWhiteSpace(pertenece) Then
                If pertenece = PERTENECE_INTERNO Then
                    vret = pertenece
                Else
                    vret = "EXTERNO"
                End If
            Else
                If entidad_origen_id > 0 Or entidad_destino_id > 0 Then
                    vret = "EXTERNO"
                Else
                    vret = PERTENECE_INTERNO
                End If
            End If
            Return vret
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Gives values such as "EXTERNO INGRESO". When v_Tipo is "", the result ends with a trailing
    ''' space.
    ''' </summary>
    Public ReadOnly Property vPerteneceTipo As String
        Get
            Return vPertenece & " " & v_Tipo
        End Get
    End Property

#Region "CONSULTAS"

    ''' <summary>
    ''' Counts every row with this num_remito, whatever the branch, entity or annulment, so a saved
    ''' remito counts itself. ExecuteScalar's COUNT comes back as Object and is compared with 0
    ''' through late binding. The Using disposes only the command, not the shared session
    ''' connection.
    ''' </summary>
    Public ReadOnly Property isExistOnlyNro() As Boolean
        Get
            Using command As New MySql.Data.MySqlClient.MySqlCommand
                Dim lst As New List(Of remito)
                With command
                    .CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito "

                    .Parameters.AddWithValue("num_remito", num_remito)

                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim dr As Object = .ExecuteScalar()
                    If dr > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Narrows the count to the same origin entity and leaves out annulled rows. It does not
    ''' exclude this remito's own id, so once saved it finds itself.
    ''' </summary>
    Public ReadOnly Property isExistDeEntidadOrigen() As Boolean
        Get
            Using command As New MySql.Data.MySqlClient.MySqlCommand
                Dim lst As New List(Of remito)
                With command
                    .CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito AND entidad_origen_id=?entidad_origen_id AND NOT anulado"

                    .Parameters.AddWithValue("num_remito", num_remito)
                    .Parameters.AddWithValue("entidad_origen_id", entidad_origen_id)

                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim dr As Object = .ExecuteScalar()
                    If dr > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Same filter as isExistDeEntidadOrigen, but id &lt;&gt; ?id leaves out this row. Only other
    ''' non-annulled remitos with the same number from the same origin entity make it true.
    ''' </summary>
    Public ReadOnly Property ExisteRemitoOrigenIgual() As Boolean
        Get
            Using command As New MySql.Data.MySqlClient.MySqlCommand
                Dim lst As New List(Of remito)
                With command
                    .CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito AND entidad_origen_id=?entidad_origen_id AND NOT anulado AND id <> ?id"

                    .Parameters.AddWithValue("num_remito", num_remito)
                    .Parameters.AddWithValue("entidad_origen_id", entidad_origen_id)
                    .Parameters.AddWithValue("id", id)

                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim dr As Object = .ExecuteScalar()
                    If dr > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Scopes the count by origin branch and by the kind of destination. A remito going to an
    ''' entity matches only rows with an entity destination and no branch destination; any other
    ''' remito matches only rows to a branch with no entity. Annulled rows are counted.
    ''' </summary>
    Public ReadOnly Property isExist() As Boolean
        Get
            Using command As New MySql.Data.MySqlClient.MySqlCommand
                Dim lst As New List(Of remito)
                With command
                    .CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito AND sucursal_origen_id=?sucursal_origen_id"
                    If entidad_destino_id > 0 Then
                        .CommandText &= " AND NOT ISNULL(entidad_destino_id) AND ISNULL(sucursal_destino_id)"
                    Else
                        .CommandText &= " AND NOT ISNULL(sucursal_destino_id) AND ISNULL(entidad_destino_id)"
                    End If

                    .Parameters.AddWithValue("num_remito", num_remito)
                    .Parameters.AddWithValue("sucursal_origen_id", sucursal_origen_id)

                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim dr As Object = .ExecuteScalar()
                    If dr > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property
    Public ReadOnly Property isNotEntregado As Boolean
        Get
            ' Refreshes from the database by default.
            Return isNotEntregado(True)
        End Get
    End Property
    ''' <summary>
    ''' rm is Me, not a copy, so a refresh writes the database values into this same object through
    ''' FillByremito. The remito counts as not delivered when v_entregado is the empty string.
    ''' </summary>
    Public ReadOnly Property isNotEntregado(ByVal refrescar As Boolean) As Boolean
        Get
            Dim itsNot As Boolean = False
            Dim rm As remito = Me
            If refrescar = True Then
                rm.FillByremito(rm.id, ClsVariablesSesion.Instancia.getConn)
            End If

            If rm.v_entregado = "" Then
                itsNot = True
            End If
            Return itsNot
        End Get
    End Property

    Public ReadOnly Property v_fecha As String
        Get
            ' Formatted with the short date pattern of the current culture.
            Return fechahora.ToShortDateString
        End Get
    End Property
    ''' <summary>
    ''' The first line decides the grouping for all lines. If it has a stock item, lines are grouped
    ''' by producto_stk_id, and lines with id 0 fall into one group. Otherwise lines are grouped by
    ''' description. Each group adds "(lines) code description, ". Example: two lines of stock 8 and
    ''' one of stock 9 give "(2) &lt;code8&gt; &lt;desc8&gt;, (1) &lt;code9&gt; &lt;desc9&gt;". The
    ''' count is the number of lines, not the sum of cantidad.
    ''' </summary>
    Public ReadOnly Property v_detalle As String
        Get
            Dim vRetdeta As String = ""
            If lst_RemitoLinea.Count > 0 Then
                If lst_RemitoLinea.First.producto_stk_id > 0 Then
                    For Each item In (From lin In lst_RemitoLinea
                                      Group By producto_stk_id = lin.producto_stk_id Into Group
                                      Select First = Group.First, Count = Group.Count).ToList

                        vRetdeta &= "(" & item.Count & ") " & item.First.v_CodigoBarra & " " & item.First.descripcion & ", "
                    Next
                Else
                    For Each item In (From lin In lst_RemitoLinea
                                      Group By descripcion = lin.descripcion Into Group
                                      Select First = Group.First, Count = Group.Count).ToList
                        vRetdeta &= "(" & item.Count & ") " & item.First.descripcion & ", "
                    Next
                End If
                ' Strips the final ", ". A non-empty list always yields at least one group, so the
                ' string has those two characters.
                vRetdeta = vRetdeta.Substring(0, vRetdeta.Length - 2)
            End If

            Return vRetdeta
        End Get
    End Property

    Public ReadOnly Property v_entregadoTotal As Boolean
        Get
            ' True when no line is pending, including an empty list. vPendiente is the exact
            ' negation.
            Return Not lst_RemitoLinea.Exists(Function(x) x.v_pendiente)
        End Get
    End Property

    Public ReadOnly Property v_ClienteSucursal As String
        Get
            Return ClienteSucursal.v_NombreDireccion
        End Get
    End Property
    ''' <summary>
    ''' retorna el nombre de cliente o de la sucursal destino
    ''' </summary>
    Public ReadOnly Property vStrSucursalCliente As String
        Get
            ' A client branch takes priority over the destination branch. With neither, the result
            ' is "".
            Dim ret As String = ""
            If cliente_sucursal_id > 0 Then
                ret = ClienteSucursal.vClienteProveedorApeyNom
            ElseIf sucursal_destino_id > 0 Then
                ret = Sucursal_destino.nombre
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' retorna la direccion del cliente o de la sucursal destino
    ''' </summary>
    Public ReadOnly Property vDireccion As String
        Get
            Dim ret As String = ""
            If cliente_sucursal_id > 0 Then
                ret = ClienteSucursal.vDireccion
            ElseIf sucursal_destino_id > 0 Then
                ret = Sucursal_destino.direccion
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' retorna el nombre de la zona del cliente o de la sucursal destino
    ''' </summary>
    Public ReadOnly Property vZona As String
        Get
            Dim ret As String = ""
            If cliente_sucursal_id > 0 Then
                ret = ClienteSucursal.vZonaNombre
            ElseIf sucursal_destino_id > 0 Then
                Dim s As New zona
                s = zona.getZona(Sucursal_destino.latitud, Sucursal_destino.longitud)
                ret = s.nombre
            Else
                ret = ""
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Adds each line's product weight value once. It is not multiplied by cantidad, so a line with
    ''' cantidad 3 adds the weight a single time. A Nothing or empty list gives 0.
    ''' </summary>
    Public ReadOnly Property vTotalPropPeso() As Decimal
        Get
            If lst_RemitoLinea Is Nothing OrElse lst_RemitoLinea.Count = 0 Then
                vTotalPropPeso = 0
            Else
                vTotalPropPeso = lst_RemitoLinea.Sum(Function(l) l.Producto.vPropiedadProductoPesoValor)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Unlike the weight and volume totals, this sums the quantities of the lines themselves.
    ''' </summary>
    Public ReadOnly Property vCant() As Decimal
        Get
            If lst_RemitoLinea Is Nothing OrElse lst_RemitoLinea.Count = 0 Then
                vCant = 0
            Else
                vCant = lst_RemitoLinea.Sum(Function(l) l.cantidad)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same per-line rule as vTotalPropPeso, using the volume value. Quantities are not applied.
    ''' </summary>
    Public ReadOnly Property vTotalPropVolumen() As Decimal
        Get
            If lst_RemitoLinea Is Nothing OrElse lst_RemitoLinea.Count = 0 Then
                vTotalPropVolumen = 0
            Else
                vTotalPropVolumen = lst_RemitoLinea.Sum(Function(l) l.Producto.vPropiedadProductoVolumenValor)
            End If
        End Get
    End Property


    ''' <summary>
    ''' retorna el punto de destino del remito, ya sea cliente sucursal que la sucursal destino
    ''' </summary>
    Public ReadOnly Property vPuntoClienteOSucursalDestino() As punto
        Get
            ' The client branch's stored point wins. Otherwise a point is built from the
            ' destination branch coordinates. With neither, a default-constructed punto is
            ' returned.
            If cliente_sucursal_id > 0 Then
                Return ClienteSucursal.punto
            ElseIf sucursal_destino_id > 0 Then
                Return New punto(Sucursal_destino.latitud, Sucursal_destino.longitud)
            End If
            Return New punto
        End Get
    End Property


    Public ReadOnly Property vNroComprobante() As String
        Get
            Return num_remito
        End Get
    End Property
    ''' <summary>
    ''' An origin entity is preferred over an origin branch. For a branch it returns the
    ''' company/branch text, and with neither it returns "".
    ''' </summary>
    Public ReadOnly Property v_OrigenDelRemito() As String
        Get
            Dim ret As String = ""
            If entidad_origen_id > 0 Then
                ret = EntidadOrigen.vAyN
            ElseIf sucursal_origen_id > 0 Then
                ret = Sucursal_origen.v_EmpresaSucursal
            End If
            Return ret
        End Get
    End Property
    Public ReadOnly Property v_DestinoDelRemito() As String
        Get
            Return v_DestinoDelRemito(False)
        End Get
    End Property
    ''' <summary>
    ''' The flag only matters for branch destinations: True gives the company/branch text, False the
    ''' branch name alone. An entity destination always gives vAyN.
    ''' </summary>
    Public ReadOnly Property v_DestinoDelRemito(ByVal ConNombreEmpresa As Boolean) As String
        Get
            Dim ret As String = ""
            If entidad_destino_id > 0 Then
                ret = EntidadDestino.vAyN
            ElseIf sucursal_destino_id > 0 Then
                If ConNombreEmpresa Then
                    ret = Sucursal_destino.v_EmpresaSucursal
                Else
                    ret = Sucursal_destino.nombre
                End If
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' The default text remains unless there is a destination entity, so remitos sent to a branch
    ''' get it. For an entity, the client branch address with observation is preferred over the
    ''' entity's domicilio.
    ''' </summary>
    Public ReadOnly Property v_DireccionDestinoDelCliente()
        Get
            Dim v_direccionObs As String = "Sin destino establecido"
            If entidad_destino_id > 0 Then
                If cliente_sucursal_id > 0 Then
                    v_direccionObs = ClienteSucursal.v_DireccionObservacion
                Else
                    v_direccionObs = EntidadDestino.domicilio
                End If
            End If
            Return v_direccionObs
        End Get
    End Property

    ''' <summary>
    ''' The number is read from the order of the first line that has an order link. For an
    ''' annulled note the reference is cut from the observations:
    ''' "O.E.: " plus up to 13 more characters, 19 in all. A shorter tail, such as "O.E.: 12345" (11
    ''' characters), is returned whole.
    ''' </summary>
    Public ReadOnly Property v_NroOrdenEntrega As String
        Get
            ' Both order link ids on a line must be positive. The same Find is run a second time
            ' to reach the order number.
            If lst_RemitoLinea.Find(Function(x) x.OrdenEntregaRetiroLinea.orden_entrega_linea_id > 0 And x.OrdenEntregaRetiroLinea.orden_entrega_retiro_id > 0) IsNot Nothing Then
                Return lst_RemitoLinea.Find(Function(x) x.OrdenEntregaRetiroLinea.orden_entrega_linea_id > 0 And x.OrdenEntregaRetiroLinea.orden_entrega_retiro_id > 0).OrdenEntregaRetiroLinea.Orden_entrega_linea.Orden_entrega.nro_orden
            ElseIf anulado Then
                Dim vRet = "Anulado"
                If observaciones.Contains("O.E.: ") Then
                    Dim largo = observaciones.Count - observaciones.IndexOf("O.E.: ")
                    If largo < 19 Then
                        vRet = observaciones.Substring(observaciones.IndexOf("O.E.: "), largo)
                    Else
                        vRet = observaciones.Substring(observaciones.IndexOf("O.E.: "), 19)
                    End If
                End If
                Return vRet
            Else
                Return "Sin Orden Entrega"
            End If

        End Get
    End Property

    Public ReadOnly Property v_Usuario() As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' Only remitos whose pertenece equals PERTENECE_INTERNO consult vIdUsuarioConfecionoAdic. That
    ''' id is looked up in ClsEnumerados.Instancia.lst_Usuario, and if it is 0 or not found, the
    ''' remito's own Usuario is used.
    ''' </summary>
    Public ReadOnly Property v_UsuarioConfeciono() As String
        Get
            If pertenece = PERTENECE_INTERNO Then
                If vIdUsuarioConfecionoAdic > 0 Then
                    Dim u As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = vIdUsuarioConfecionoAdic)
                    If u IsNot Nothing Then
                        Return u.ApeyNom
                    Else
                        Return Usuario.ApeyNom
                    End If
                Else
                    Return Usuario.ApeyNom
                End If
            Else
                Return Usuario.ApeyNom
            End If
        End Get
    End Property

    Public ReadOnly Property v_ReposicionOrigen() As String
        Get
            ' Applies only when origin and destination branch are equal and are the session
            ' branch, and there is at least one line. Deposit names come from the first line only.
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.v_DepositoOrigenNombre
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_ReposicionDestino() As String
        Get
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.v_DepositoDestinoNombre
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same condition as v_ReposicionOrigen, but returns the deposit id, or 0 instead of "".
    ''' </summary>
    Public ReadOnly Property v_ReposicionOrigenId() As Integer
        Get
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.deposito_origen_id
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property v_ReposicionDestinoId() As Integer
        Get
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.deposito_destino_id
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property EsTransporteDeHoja As Boolean
        Get
            EsTransporteDeHoja = False
            ' True only for a remito with exactly one line whose description contains the marker
            ' text. Any second line makes it False.
            If lst_RemitoLinea.Count = 1 AndAlso lst_RemitoLinea.Find(Function(x) x.descripcion.Contains("Remito principal nro.: ")) IsNot Nothing Then
                EsTransporteDeHoja = True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Backing store for the override of v_PrimerDepositoDestino.
    ''' </summary>
    Private Property _v_PrimerDepositoDestino As String
    ''' <summary>
    ''' A non-empty assigned value overrides the computed name. Empty or Nothing falls back to the
    ''' first line's destination deposit. Count is used as Boolean, so any nonzero count reads the
    ''' first line.
    ''' </summary>
    Public Property v_PrimerDepositoDestino() As String
        Get
            If _v_PrimerDepositoDestino = "" Then
                If lst_RemitoLinea.Count Then
                    Return lst_RemitoLinea.First.Deposito_Destino.nombre
                Else
                    Return ""
                End If
            Else
                Return _v_PrimerDepositoDestino
            End If
        End Get
        Set(value As String)
            _v_PrimerDepositoDestino = value
        End Set
    End Property

    ''' <summary>
    ''' Has no override, unlike v_PrimerDepositoDestino. Reads the first line's origin deposit, or
    ''' gives "" with no lines.
    ''' </summary>
    Public ReadOnly Property v_PrimerDepositoOrigen() As String
        Get
            If lst_RemitoLinea.Count Then
                Return lst_RemitoLinea.First.Deposito_Origen.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vPendiente As Boolean
        Get
            Return lst_RemitoLinea.Exists(Function(x) x.v_pendiente)
        End Get
    End Property

    Public ReadOnly Property vDiferenciaNCyRemito As String
        Get
            ' Any single line with non-blank difference text is enough to return the fixed
            ' message.
            If lst_RemitoLinea.Exists(Function(x) Not String.IsNullOrWhiteSpace(x.getDiferenciaLineaNCyRemito)) Then
                Return "El Remito difiere de la NC"
            Else
                Return ""
            End If
        End Get
    End Property

#End Region

    Public ReadOnly Property vExcluirControl As String
        Get
            ' Turns the stored flag into SI or NO text.
            If excluir_control_factura Then
                Return "SI"
            Else
                Return "NO"
            End If
        End Get
    End Property
    Public ReadOnly Property vTieneOrdenCompra As Boolean
        Get
            Dim vRet = False
            For Each ln In lst_RemitoLinea
                ' Count is used as Boolean. The loop stops at the first line with any purchase
                ' order link.
                If ln.lst_ordencompra_linea_comprobante_linea.Count Then
                    vRet = True
                    Exit For
                End If
            Next
            vTieneOrdenCompra = vRet
        End Get
    End Property

    Public ReadOnly Property vNroOrdenCompra As String
        Get
            ' Joins the order numbers with " | ". An empty vLstOrdenCompra gives "".
            Return String.Join(" | ", vLstOrdenCompra.Select(Function(x) x.nro_orden))
        End Get
    End Property

End Class
