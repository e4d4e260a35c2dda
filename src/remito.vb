' Adds display and lookup members to the delivery note (remito) for grids, reports and checks
' before saving. Most read-only properties choose between a business entity and an internal branch
' on either side of the note, usually preferring the entity when its id is set. Several results
' depend on the session's current branch. Others are taken from the note lines in lst_RemitoLinea,
' often only from the first line. The isExist-style properties each run a COUNT query on the
' remito table over the session connection and return True when at least one row matches.
Imports MySql.Data.MySqlClient

Partial Public Class remito

#Region "Constantes"
    ''' <summary>
    ''' Compared with the stored pertenece value in vPertenece and v_UsuarioConfeciono; any other
    ''' non-blank value is treated as external.
    ''' </summary>
    Public Const PERTENECE_INTERNO As String = "INTERNO"
#End Region
    ''' <summary>
    ''' Used only by vContraparte to build the text for an entity counterpart.
    ''' </summary>
    Private _form_config As formulario_configuracion
    ''' <summary>
    ''' Backing store for the private _v_PrimerDepositoDestino property, which wraps it for the
    ''' public v_PrimerDepositoDestino.
    ''' </summary>
    Private __v_PrimerDepositoDestino As String
#Region "Propiedades"

    Private _v_DestinoDescripcion As String
    Private _v_origenDescripcion As String

#End Region

#Region "Overrides"


#End Region
#Region "Funciones"
    ''' <summary>
    ''' Names the other party from the point of view of sucursal_id. The origin test runs first, so
    ''' when origin and destination are both that branch, the destination branch name is returned.
    ''' Example: origin 3, destination 0, sucursal_id 3 gives the destination entity's first
    ''' provider (or Nothing) through _form_config.GetString. A branch on neither side gets "De: …
    ''' A: …" built from the origin and destination texts.
    ''' </summary>
    Public ReadOnly Property vContraparte(ByVal sucursal_id As Integer) As String
        Get
            Dim retorno As String
            If sucursal_origen_id = sucursal_id Then
                If sucursal_destino_id > 0 Then
                    retorno = Sucursal_destino.nombre
                Else
                    retorno = _form_config.GetString(If(EntidadDestino.lst_Proveedor.Any(), EntidadDestino.lst_Proveedor.First(), Nothing), "Ver Proveedor", EntidadDestino.ApeyNom)
                End If

            ElseIf sucursal_destino_id = sucursal_id Then
                If sucursal_origen_id > 0 Then
                    retorno = Sucursal_origen.nombre
                Else
                    retorno = _form_config.GetString(If(EntidadOrigen.lst_Proveedor.Any(), EntidadOrigen.lst_Proveedor.First(), Nothing), "Ver Proveedor", EntidadOrigen.ApeyNom)
                End If
            Else
                retorno = "De: " & v_OrigenDelRemito & " A: " & v_DestinoDelRemito
            End If
            Return retorno
        End Get
    End Property

    ''' <summary>
    ''' Same as the overload above, using the session's current branch as the viewpoint.
    ''' </summary>
    Public ReadOnly Property vContraparte As String
        Get
            Return vContraparte(ClsVariablesSesion.Instancia.Sucursal.id)
        End Get
    End Property

    Public ReadOnly Property v_EntidadDestino_AyN As String
        Get
            ' The id is converted to Boolean, so any nonzero id counts as set, and an unset
            ' destination gives "" instead of touching EntidadDestino.
            If entidad_destino_id Then
                Return EntidadDestino.vAyN
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_EntidadDestino_ApeyNom As String
        Get
            ' Same nonzero test as v_EntidadDestino_AyN; returns the full name form instead of
            ' vAyN.
            If entidad_destino_id Then
                Return EntidadDestino.ApeyNom
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Collects the stock item of every line whose stock id is above zero, in line order; repeated
    ''' items are added once per line.
    ''' </summary>
    Public ReadOnly Property lst_Productos_stk As List(Of producto_stk)
        Get
            Dim retorno As New List(Of producto_stk)
            For Each rl In lst_RemitoLinea
                If rl.Producto_Stk.id > 0 Then retorno.Add(rl.Producto_Stk)
            Next
            Return retorno
        End Get
    End Property

    Public ReadOnly Property v_EmpresaSucursalOrigen
        Get
            ' Nonzero origin branch id only; otherwise Nothing is returned, not an empty string.
            If sucursal_origen_id Then
                Return Sucursal_origen.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property v_SucursalEmpresaOrigen
        Get
            If sucursal_origen_id Then
                Return Sucursal_origen.v_SucursalEmpresa
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' Destination counterpart of v_EmpresaSucursalOrigen, with the same nonzero test and Nothing
    ''' fallback.
    ''' </summary>
    Public ReadOnly Property v_EmpresaSucursalDestino As Object
        Get
            If sucursal_destino_id Then
                Return Sucursal_destino.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows the first line that has a nonzero remito_linea_id back to the note that line came
    ''' from, and returns that note's origin text. With no such line the result is "", not Nothing.
    ''' </summary>
    Public ReadOnly Property v_EmpresaSucursalOriginal As Object
        Get
            If lst_RemitoLinea.Any() Then
                If lst_RemitoLinea.Exists(Function(rl) rl.remito_linea_id) Then
                    Return lst_RemitoLinea.Find(Function(l) l.remito_linea_id).Remito_Linea.Remito.v_EmpresaSucursalOrigen
                End If
            End If

            Return ""
        End Get
    End Property

    Public ReadOnly Property vDestino
        Get
            Return v_DestinoDelRemito
        End Get
    End Property

    ''' <summary>
    ''' A line linked to another note wins over a line linked to an invoice; in each case only the
    ''' first matching line is read. Example: lines linked to invoice lines only give "Fact. Nro. "
    ''' plus that invoice's accounting number.
    ''' </summary>
    Public ReadOnly Property vComprobanteAsoc As Object
        Get
            Dim retorno = ""
            If lst_RemitoLinea.Any() Then
                If lst_RemitoLinea.Exists(Function(rl) rl.remito_linea_id) Then
                    retorno = "Rem. Nro. " & lst_RemitoLinea.Find(Function(l) l.remito_linea_id).Remito_Linea.Remito.num_remito
                ElseIf lst_RemitoLinea.Exists(Function(rl) rl.factura_linea_id) Then
                    retorno = "Fact. Nro. " & lst_RemitoLinea.Find(Function(l) l.factura_linea_id > 0).Factura_Linea.Factura.vNroComprobanteContable
                End If
            End If

            Return retorno
        End Get
    End Property

#End Region
#Region "Propertys Calculadas"

    ''' <summary>
    ''' Plain stored value; nothing in this class fills it.
    ''' </summary>
    Public Overloads Property v_DestinoDescripcion As String
        Get
            Return _v_DestinoDescripcion
        End Get
        Set(value As String)
            _v_DestinoDescripcion = value
        End Set
    End Property
    Public Overloads Property v_OrigenDescripcion As String
        Get
            Return _v_origenDescripcion
        End Get
        Set(value As String)
            _v_origenDescripcion = value
        End Set
    End Property

    ''' <summary>
    ''' Entity ids are checked before branches, origin entity first, so a note with both entities
    ''' set is INGRESO here. Without entities the session branch decides: origin branch gives
    ''' EGRESO, destination branch gives INGRESO, any other branch gives "".
    ''' </summary>
    Public ReadOnly Property v_Tipo As String
        Get
            If entidad_origen_id > 0 Then
                Return "INGRESO"
            ElseIf entidad_destino_id > 0 Then
                Return "EGRESO"
            Else
                If Sucursal_origen.id = ClsVariablesSesion.Instancia.Sucursal.id Then
                    Return "EGRESO"
                ElseIf Sucursal_destino.id = ClsVariablesSesion.Instancia.Sucursal.id Then
                    Return "INGRESO"
                Else
                    Return ""
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Checks the destination entity first, so a note with both entities gives EGRESO here but
    ''' INGRESO in v_Tipo; no branch is consulted.
    ''' </summary>
    Public ReadOnly Property vTipoXEntidad As String
        Get
            If entidad_destino_id > 0 Then
                Return "EGRESO"
            ElseIf entidad_origen_id > 0 Then
                Return "INGRESO"
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' A stored pertenece value takes priority: INTERNO is kept and any other non-blank text
    ''' becomes EXTERNO. When it is blank, an entity on either side makes the note EXTERNO, and
    ''' otherwise it is INTERNO.
    ''' </summary>
    Public ReadOnly Property vPertenece As String
        Get
            If Not String.IsNullOrWhiteSpace(pertenece) Then
                If pertenece = PERTENECE_INTERNO Then
                    Return pertenece
                Else
                    Return "EXTERNO"
                End If
            Else
                If entidad_origen_id > 0 Or entidad_destino_id > 0 Then Return "EXTERNO"
            End If
            Return PERTENECE_INTERNO
        End Get
    End Property

    ''' <summary>
    ''' Joins the two texts with a space, for example "EXTERNO INGRESO"; an empty v_Tipo leaves a
    ''' trailing space.
    ''' </summary>
    Public ReadOnly Property vPerteneceTipo As String
        Get
            Return Me.vPertenece & " " & Me.v_Tipo
        End Get
    End Property

    ''' <summary>
    ''' Matches on num_remito alone across all rows, including voided ones and this note's own saved
    ''' row.
    ''' </summary>
    Public ReadOnly Property isExistOnlyNro As Boolean
        Get
            Using sqlComm As New MySqlCommand
                Dim lista As New List(Of remito)

                sqlComm.CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito "
                With sqlComm
                    .Parameters.AddWithValue("num_remito", num_remito)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    If .ExecuteScalar > 0 Then
                        Return True
                    End If
                End With
                Return False
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Ignores voided rows but does not exclude this note's own id, so a note already saved counts
    ''' itself.
    ''' </summary>
    Public ReadOnly Property isExistDeEntidadOrigen As Boolean
        Get
            Using sqlComm As New MySqlCommand
                Dim lista As New List(Of remito)

                sqlComm.CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito AND entidad_origen_id=?entidad_origen_id AND NOT anulado"
                With sqlComm
                    .Parameters.AddWithValue("num_remito", num_remito)
                    .Parameters.AddWithValue("entidad_origen_id", entidad_origen_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    If .ExecuteScalar > 0 Then
                        Return True
                    End If
                End With
                Return False
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Same filter as isExistDeEntidadOrigen but excludes this note's own id, so an edited note is
    ''' only compared with other notes.
    ''' </summary>
    Public ReadOnly Property ExisteRemitoOrigenIgual As Boolean
        Get
            Using sqlComm As New MySqlCommand
                Dim lista As New List(Of remito)

                sqlComm.CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito AND entidad_origen_id=?entidad_origen_id AND NOT anulado AND id <> ?id"
                With sqlComm
                    .Parameters.AddWithValue("num_remito", num_remito)
                    .Parameters.AddWithValue("entidad_origen_id", entidad_origen_id)
                    .Parameters.AddWithValue("id", id)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    If .ExecuteScalar > 0 Then
                        Return True
                    End If
                End With
                Return False
            End Using
        End Get
    End Property


    ''' <summary>
    ''' The note number must match within the same origin branch and the same kind of destination.
    ''' When entidad_destino_id is above zero, only rows with an entity destination and no branch
    ''' destination match. Otherwise only rows with a branch destination and no entity destination
    ''' match.
    ''' </summary>
    Public ReadOnly Property isExist As Boolean
        Get
            Using sqlComm As New MySqlCommand
                Dim lista As New List(Of remito)

                With sqlComm
                    .CommandText = "SELECT COUNT(*) FROM remito WHERE num_remito = ?num_remito AND sucursal_origen_id=?sucursal_origen_id"
                    If entidad_destino_id > 0 Then
                        .CommandText &= " AND NOT ISNULL(entidad_destino_id) AND ISNULL(sucursal_destino_id)"
                    Else
                        .CommandText &= " AND NOT ISNULL(sucursal_destino_id) AND ISNULL(entidad_destino_id)"
                    End If
                    .Parameters.AddWithValue("num_remito", num_remito)
                    .Parameters.AddWithValue("sucursal_origen_id", sucursal_origen_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    If .ExecuteScalar > 0 Then
                        Return True
                    End If
                End With
                Return False
            End Using
        End Get
    End Property

    ''' <summary>
    ''' With refrescar left True, FillByremito is called with this id and the session connection
    ''' before v_entregado is read; pass False to test the value already held. An empty v_entregado
    ''' means not delivered.
    ''' </summary>
    Public ReadOnly Property isNotEntregado(Optional refrescar As Boolean = True) As Boolean
        Get
            Dim retorno As Boolean = False
            With Me
                If refrescar Then .FillByremito(id, ClsVariablesSesion.Instancia.getConn)
                If .v_entregado = "" Then retorno = True
            End With

            Return retorno
        End Get
    End Property

#End Region
    Public ReadOnly Property v_fecha() As String
        Get
            Return fechahora.ToShortDateString
        End Get
    End Property
    ''' <summary>
    ''' Only the first line decides the grouping: with a stock item, lines group by producto_stk_id
    ''' and show barcode and description; otherwise they group by description.
    ''' </summary>
    Public ReadOnly Property v_detalle() As String
        Get
            Dim det As String = ""
            If lst_RemitoLinea.Count > 0 Then
                If lst_RemitoLinea.First.producto_stk_id > 0 Then
                    ' Example: lines for items A, A, B give "(2) codeA descA, (1) codeB descB, ",
                    ' and the trailing ", " is cut below.
                    For Each g In (From lin In lst_RemitoLinea Group By lin.producto_stk_id Into Group Select First = Group.First, Count = Group.Count).ToList
                        det &= "(" & g.Count & ") " & g.First.v_CodigoBarra & " " & g.First.descripcion & ", "
                    Next
                Else
                    For Each g In (From lin In lst_RemitoLinea Group By lin.descripcion Into Group Select First = Group.First, Count = Group.Count).ToList
                        det &= "(" & g.Count & ") " & g.First.descripcion & ", "
                    Next
                End If
                ' Safe because each group appends at least ", " and a non-empty list gives at
                ' least one group; an empty list keeps det as "".
                det = det.Substring(0, det.Length - 2)
            End If

            Return det
        End Get
    End Property
    ''' <summary>
    ''' True when no line reports a pending quantity, including when there are no lines; vPendiente
    ''' returns the opposite.
    ''' </summary>
    Public ReadOnly Property v_entregadoTotal As Boolean
        Get
            Return Not lst_RemitoLinea.Exists(Function(x) x.v_pendiente)
        End Get
    End Property
    Public ReadOnly Property v_ClienteSucursal() As String
        Get
            Return ClienteSucursal.v_NombreDireccion
        End Get
    End Property
    ''' <summary>
    ''' A customer branch wins over a destination branch; with neither, the result is "".
    ''' </summary>
    Public ReadOnly Property vStrSucursalCliente As String
        Get
            Dim retorno As String = ""
            If cliente_sucursal_id > 0 Then
                retorno = ClienteSucursal.vClienteProveedorApeyNom
            ElseIf sucursal_destino_id > 0 Then
                retorno = Sucursal_destino.nombre
            End If
            Return retorno
        End Get
    End Property
    Public ReadOnly Property vDireccion As String
        Get
            Dim retorno As String = ""
            If cliente_sucursal_id > 0 Then
                retorno = ClienteSucursal.vDireccion
            ElseIf sucursal_destino_id > 0 Then
                retorno = Sucursal_destino.direccion
            End If
            Return retorno
        End Get
    End Property
    ''' <summary>
    ''' Branch destinations have no stored zone, so the zone is looked up from the branch's latitude
    ''' and longitude through zona.getZona.
    ''' </summary>
    Public ReadOnly Property vZona As String
        Get
            Dim retorno As String = ""
            If cliente_sucursal_id > 0 Then
                retorno = ClienteSucursal.vZonaNombre
            ElseIf sucursal_destino_id > 0 Then
                Dim z As New zona
                retorno = zona.getZona(Sucursal_destino.latitud, Sucursal_destino.longitud).nombre
            Else
                retorno = ""
            End If
            Return retorno
        End Get
    End Property
    ''' <summary>
    ''' Each line adds its product's weight property value once; cantidad is not applied. A null or
    ''' empty list gives 0.
    ''' </summary>
    Public ReadOnly Property vTotalPropPeso As Decimal
        Get
            If lst_RemitoLinea IsNot Nothing AndAlso lst_RemitoLinea.Count Then
                Return lst_RemitoLinea.Sum(Function(l) l.Producto.vPropiedadProductoPesoValor)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Adds the cantidad of every line; a null or empty list gives 0.
    ''' </summary>
    Public ReadOnly Property vCant As Decimal
        Get
            If lst_RemitoLinea IsNot Nothing AndAlso lst_RemitoLinea.Count Then
                Return lst_RemitoLinea.Sum(Function(l) l.cantidad)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule as vTotalPropPeso, using the product's volume property value.
    ''' </summary>
    Public ReadOnly Property vTotalPropVolumen As Decimal
        Get
            If lst_RemitoLinea IsNot Nothing AndAlso lst_RemitoLinea.Count Then
                Return lst_RemitoLinea.Sum(Function(l) l.Producto.vPropiedadProductoVolumenValor)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Customer branch point first, then a point built from the destination branch coordinates;
    ''' with neither, a new default punto.
    ''' </summary>
    Public ReadOnly Property vPuntoClienteOSucursalDestino As punto
        Get
            If cliente_sucursal_id > 0 Then
                Return ClienteSucursal.punto
            ElseIf sucursal_destino_id > 0 Then
                Return New punto(Sucursal_destino.latitud, Sucursal_destino.longitud)
            Else
                Return New punto
            End If
        End Get
    End Property
    Public ReadOnly Property vNroComprobante As String
        Get
            Return num_remito
        End Get
    End Property
    ''' <summary>
    ''' Entity origin wins over branch origin; with neither, "".
    ''' </summary>
    Public ReadOnly Property v_OrigenDelRemito As String
        Get
            Dim retorno As String = ""
            If entidad_origen_id > 0 Then
                retorno = EntidadOrigen.vAyN
            ElseIf sucursal_origen_id > 0 Then
                retorno = Sucursal_origen.v_EmpresaSucursal
            End If

            Return retorno

        End Get
    End Property
    ''' <summary>
    ''' Entity destination wins over branch destination; ConNombreEmpresa switches the branch text
    ''' from its bare name to the company-and-branch text.
    ''' </summary>
    Public ReadOnly Property v_DestinoDelRemito(Optional ConNombreEmpresa As Boolean = False) As String
        Get
            Dim retorno As String = ""
            If entidad_destino_id > 0 Then
                retorno = EntidadDestino.vAyN
            ElseIf sucursal_destino_id > 0 Then
                If ConNombreEmpresa Then
                    retorno = Sucursal_destino.v_EmpresaSucursal
                Else
                    retorno = Sucursal_destino.nombre
                End If
            End If

            Return retorno
        End Get
    End Property
    ''' <summary>
    ''' Only entity destinations get an address: the customer branch address with observations when
    ''' cliente_sucursal_id is set, otherwise the entity's domicilio. Branch destinations keep the
    ''' default text.
    ''' </summary>
    Public ReadOnly Property v_DireccionDestinoDelCliente
        Get
            Dim Direccion As String = "Sin destino establecido"
            If entidad_destino_id > 0 Then
                If cliente_sucursal_id > 0 Then Direccion = ClienteSucursal.v_DireccionObservacion Else Direccion = EntidadDestino.domicilio
            End If
            Return Direccion
        End Get
    End Property
    Public ReadOnly Property v_NroOrdenEntrega As String
        Get
            ' Any line with both order ids above zero qualifies, and the number is read through
            ' that line. Voided notes without such a line fall back to the order text kept in
            ' observaciones.
            If lst_RemitoLinea.Find(Function(x) x.OrdenEntregaRetiroLinea.orden_entrega_linea_id > 0 And x.OrdenEntregaRetiroLinea.orden_entrega_retiro_id > 0) IsNot Nothing Then
                Return lst_RemitoLinea.Find(Function(x) x.OrdenEntregaRetiroLinea.orden_entrega_linea_id > 0 And x.OrdenEntregaRetiroLinea.orden_entrega_retiro_id > 0).OrdenEntregaRetiroLinea.Orden_entrega_linea.Orden_entrega.nro_orden
            ElseIf anulado Then
                Dim nroAnulado = "Anulado"
                If observaciones.Contains("O.E.: ") Then
                    ' observaciones.Count counts characters, so resta is how many characters
                    ' follow the start of the marker. Example: "Anulado O.E.: 123" has the marker
                    ' at index 8 and length 17, so resta is 9 and the result is "O.E.: 123".
                    Dim resta = observaciones.Count - observaciones.IndexOf("O.E.: ")
                    ' At most 19 characters are taken from the marker onward; shorter tails are
                    ' taken whole so Substring stays inside the string.
                    If resta >= 19 Then
                        nroAnulado = observaciones.Substring(observaciones.IndexOf("O.E.: "), 19)
                    Else
                        nroAnulado = observaciones.Substring(observaciones.IndexOf("O.E.: "), resta)
                    End If
                End If
                Return nroAnulado
            End If

            Return "Sin Orden Entrega"
        End Get
    End Property

    Public ReadOnly Property v_Usuario As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

    ''' <summary>
    ''' Only internal notes use the additional user id, and only when it is above zero and present
    ''' in the cached user list. Every other case falls back to the note's own Usuario.
    ''' </summary>
    Public ReadOnly Property v_UsuarioConfeciono As String
        Get
            If pertenece = PERTENECE_INTERNO Then
                If vIdUsuarioConfecionoAdic > 0 Then
                    Dim luser = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = vIdUsuarioConfecionoAdic)

                    If luser IsNot Nothing Then
                        Return luser.ApeyNom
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

#Region "SUBTRANSPORTE DE REPOSICION"
    ''' <summary>
    ''' Applies only to an internal restock move within the session's branch (same origin and
    ''' destination branch, equal to the session branch) that has lines. The depot is read from the
    ''' first line only; otherwise "".
    ''' </summary>
    Public ReadOnly Property v_ReposicionOrigen As String
        Get
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.v_DepositoOrigenNombre
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_ReposicionDestino As String
        Get
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.v_DepositoDestinoNombre
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same condition as v_ReposicionOrigen, returning the first line's origin depot id or 0.
    ''' </summary>
    Public ReadOnly Property v_ReposicionOrigenId As Integer
        Get
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.deposito_origen_id
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same condition as v_ReposicionOrigen, returning the first line's destination depot id or 0.
    ''' </summary>
    Public ReadOnly Property v_ReposicionDestinoId As Integer
        Get
            If sucursal_origen_id = sucursal_destino_id And sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id And lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.First.deposito_destino_id
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' True only for a note with exactly one line whose description contains the "Remito principal
    ''' nro.: " marker.
    ''' </summary>
    Public ReadOnly Property EsTransporteDeHoja As Boolean
        Get
            Dim retorno As Boolean = False
            If lst_RemitoLinea.Count = 1 Then
                If lst_RemitoLinea.Find(Function(x) x.descripcion.Contains("Remito principal nro.: ")) IsNot Nothing Then
                    retorno = True
                End If
            End If

            Return retorno
        End Get
    End Property
#End Region
    Private Property _v_PrimerDepositoDestino As String
        Get
            Return __v_PrimerDepositoDestino
        End Get
        Set(value As String)
            __v_PrimerDepositoDestino = value
        End Set
    End Property
    ''' <summary>
    ''' A stored value overrides the computed one. In Visual Basic a Nothing string equals "", so an
    ''' unset value also falls back to the first line's destination depot name, or "" when there are
    ''' no lines.
    ''' </summary>
    Public Overloads Property v_PrimerDepositoDestino As String
        Get
            If _v_PrimerDepositoDestino = "" Then
                If Me.lst_RemitoLinea.Count() Then
                    Return Me.lst_RemitoLinea.First.Deposito_Destino.nombre
                Else
                    Return ""
                End If
            End If
            Return _v_PrimerDepositoDestino
        End Get
        Set(value As String)
            _v_PrimerDepositoDestino = value
        End Set
    End Property
    ''' <summary>
    ''' First line only, with no stored override; "" when there are no lines.
    ''' </summary>
    Public ReadOnly Property v_PrimerDepositoOrigen As String
        Get
            If Me.lst_RemitoLinea.Count() Then
                Return Me.lst_RemitoLinea.First.Deposito_Origen.nombre
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' True as soon as any line reports a pending quantity; False for an empty list.
    ''' </summary>
    Public ReadOnly Property vPendiente As Boolean
        Get
            Return lst_RemitoLinea.Exists(Function(x) x.v_pendiente)
        End Get
    End Property

End Class
