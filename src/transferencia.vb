' Adds computed, display-ready values and database lookups to the transferencia entity. The
' read-only properties format and total data from related objects: the registering and receiving
' users, the origin and destination branches, the destination box, the linked Proceso and
' lst_TransferenciaLinea. The shared Fill* functions build MySQL queries, fill a DataTable and
' pass it with a new list to CargarLista. Refresh re-reads the current record through
' FillBytransferencia. isExists, UltimoNro and Refresh use the session connection from
' ClsVariablesSesion, while the Fill* functions use the connection they are given.
Imports System.Linq
Imports modEntities.dbTABLAS
Imports modFunciones.FuncUtiles
Imports MySql.Data.MySqlClient
Partial Public Class transferencia
    Public ReadOnly Property vUsuarioOrigenAyN() As String
        Get
            Return UsuarioRegistro.vAyN
        End Get
    End Property
    Public ReadOnly Property vUsuarioDestinoAyN() As String
        Get
            Return UsuarioRecibio.vAyN
        End Get
    End Property
    Public ReadOnly Property vApeyNomRegistro As String
        Get
            Return UsuarioRegistro.ApeyNom
        End Get
    End Property
    Public ReadOnly Property vApeyNomRecibio As String
        Get
            Return UsuarioRecibio.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' Groups the lines by v_detalle and sums their importe field, not v_importePeso. Each result
    ''' keeps the lines of its group in lstTL. The property has no declared type, so callers receive
    ''' an Object holding a list of anonymous items and must use late binding to read it.
    ''' </summary>
    Public ReadOnly Property v_lst_LineasResumen()
        Get
            Return lst_TransferenciaLinea.GroupBy(Function(tl) tl.v_detalle, Function(v_detalle, b) New With {.v_detalle = v_detalle, .Group = b}).Select(Function(x) New With {.importe = x.Group.Sum(Function(x1) x1.importe), .v_detalle = x.Group.First.v_detalle, .lstTL = x.Group.ToList}).ToList
        End Get
    End Property
    Public ReadOnly Property vLstBilletes As List(Of billete)
        Get
            Return Proceso.lstBilleteMovimiento.Select(Function(x) x.Billete).ToList
        End Get
    End Property
    ''' <summary>
    ''' The branch number is passed to CerosAIzq with width 4 and the transfer number with width 8,
    ''' and the two results are joined by a hyphen. This pairing matches the uniqueness key that
    ''' isExists checks.
    ''' </summary>
    Public ReadOnly Property v_nro_transferencia As String
        Get
            Return CerosAIzq(SucursalOrigen.nro, 4, "0", True) & "-" & CerosAIzq(nro_transferencia, 8, "0", True)
        End Get
    End Property
    Public ReadOnly Property v_SucursalOrigen As String
        Get
            Return SucursalOrigen.v_EmpresaSucursal

        End Get
    End Property
    Public ReadOnly Property v_SucursalDestino As String
        Get
            Return SucursalDestino.v_EmpresaSucursal
        End Get
    End Property
    Public ReadOnly Property vCajaOrigen() As String
        Get
            Return Proceso.CajaOperacion.Caja.vNroNombre
        End Get
    End Property
    Public ReadOnly Property vObservacion As String
        Get
            Return Proceso.observacion
        End Get
    End Property
    Public ReadOnly Property vCajaDestino() As String
        Get
            Return CajaDestino.vNroNombre
        End Get
    End Property
    Public ReadOnly Property vSucursalCajaOrigen() As String
        Get
            Return v_SucursalOrigen & " " & vCajaOrigen
        End Get
    End Property
    Public ReadOnly Property vSucursalCajaDestino() As String
        Get
            Return v_SucursalDestino & " " & vCajaDestino
        End Get
    End Property
    ''' <summary>
    ''' Adds v_importePeso over every line, whatever its type. The result is not rounded, unlike
    ''' v_total_Efectivo.
    ''' </summary>
    Public ReadOnly Property v_total_transferencia() As Decimal
        Get
            Dim total As Decimal = 0
            For Each l In lst_TransferenciaLinea
                total = total + l.v_importePeso
            Next
            Return total
        End Get
    End Property
    ''' <summary>
    ''' Only this total is rounded to 2 decimals. The cheque, coupon, voucher and account totals
    ''' below are returned as summed.
    ''' </summary>
    Public ReadOnly Property v_total_Efectivo() As Decimal
        Get
            Return Math.Round(lst_TransferenciaLinea.Where(Function(l) l.vEsEfectivo).Select(Function(l) l.v_importePeso).Sum, 2)
        End Get
    End Property
    Public ReadOnly Property v_total_Cheques() As Decimal
        Get
            ' The line types are told apart by which foreign key is positive, and each total
            ' filters its own key independently of the others.
            Return lst_TransferenciaLinea.Where(Function(l) l.cheque_id > 0).Select(Function(l) l.v_importePeso).Sum
        End Get
    End Property
    Public ReadOnly Property v_total_Cupones() As Decimal
        Get
            Return lst_TransferenciaLinea.Where(Function(l) l.pago_tarjeta_id > 0).Select(Function(l) l.v_importePeso).Sum
        End Get
    End Property
    Public ReadOnly Property v_total_Vales() As Decimal
        Get
            Return lst_TransferenciaLinea.Where(Function(l) l.pago_vale_id > 0).Select(Function(l) l.v_importePeso).Sum
        End Get
    End Property
    Public ReadOnly Property v_total_transferencia_a_rendir() As Decimal
        Get
            Return lst_TransferenciaLinea.Where(Function(l) l.pago_cuenta_id > 0).Select(Function(l) l.v_importePeso).Sum
        End Get

    End Property
    ''' <summary>
    ''' Looks up the pair (sucursal_origen, nro_transferencia) for this instance. ExecuteScalar
    ''' returns Nothing when no row matches, and the late-bound comparison then evaluates to False.
    ''' A stored nro_transferencia of 0 also yields False.
    ''' </summary>
    Public ReadOnly Property isExists As Boolean
        Get
            Using cmd As New MySqlCommand
                cmd.Connection = ClsVariablesSesion.Instancia.getConn
                cmd.CommandText = "SELECT nro_transferencia FROM transferencia " & vbCrLf
                With cmd
                    .CommandText += "WHERE sucursal_origen=?sucursal_origen AND nro_transferencia=?nro_transferencia"
                    .Parameters.AddWithValue("?sucursal_origen", sucursal_origen)
                    .Parameters.AddWithValue("?nro_transferencia", nro_transferencia)
                    If .ExecuteScalar > 0 Then
                        Return True
                    End If
                End With
                Return False
            End Using
        End Get
    End Property
    Public ReadOnly Property vOrigenDestino As String
        Get
            ' And is not short-circuiting, so both ids are read even when the first one is 0. The
            ' result is an empty string unless both branches have a positive id.
            If SucursalOrigen.id > 0 And SucursalDestino.id > 0 Then
                Return SucursalOrigen.nro & "->" & SucursalDestino.nro
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' A transfer counts as generated as soon as its process has at least one libro_diario entry.
    ''' </summary>
    Public ReadOnly Property vGenerada As Boolean
        Get
            Return Proceso.lst_libro_diario.Any
        End Get
    End Property
    ''' <summary>
    ''' Reloads this instance from the database, discarding any values held in memory.
    ''' </summary>
    Public Sub Refresh()
        ' The id is saved first because the loop below also clears id when it is a public writable
        ' property. Without the saved value, the reload would have no key to use.
        Dim idActual As Integer = id
        For Each P In [GetType]().GetProperties
            ' Every property with a public setter is set to Nothing. Value-type properties
            ' therefore take their default value, so nothing loaded earlier can remain once
            ' FillBytransferencia reloads the record.
            If (P.CanWrite AndAlso P.GetSetMethod.IsPublic) Then
                P.SetValue(Me, Nothing, Nothing)
            End If
        Next
        FillBytransferencia(idActual, ClsVariablesSesion.Instancia.getConn)
    End Sub
    ''' <summary>
    ''' Integer filters compared with Nothing act as "not 0", so 0 means "no filter". The
    ''' conContabilidad filter has three states: True keeps only transfers that have ledger entries,
    ''' False keeps only transfers without any, and Nothing ignores the ledger entirely.
    ''' </summary>
    Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional sucursal_origen As Integer = 0, Optional sucursal_destino As Integer = 0, Optional usuario_registro As Integer = 0, Optional usuario_recibio As Integer = 0, Optional sinConfirmar As Boolean = False, Optional conContabilidad As Boolean? = True, Optional caja_id As Integer = 0) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                Dim isJOIN As Boolean = False
                .CommandText = "SELECT " & CAMPOS & " FROM transferencia t" & vbCrLf

                If conContabilidad IsNot Nothing Then
                    isJOIN = True
                    If conContabilidad = True Then
                        ' The inner join drops transfers whose process has no libro_diario row.
                        .CommandText += " JOIN libro_diario l ON l.proceso_id=t.proceso_id" & vbCrLf
                    Else
                        ' The left join keeps every transfer, and the ISNULL(l.id) condition added
                        ' further down then keeps only those without ledger entries.
                        .CommandText += " LEFT JOIN libro_diario l ON l.proceso_id=t.proceso_id" & vbCrLf
                    End If
                End If
                ' The proceso and caja_operacion joins are added only when an origin branch is
                ' given, because co.caja_id is referenced only in that case.
                If caja_id <> 0 AndAlso sucursal_origen <> Nothing Then
                    .CommandText += " LEFT JOIN proceso p ON p.id=t.proceso_id" & vbCrLf
                    .CommandText += " LEFT JOIN caja_operacion co ON co.id=p.caja_operacion_id" & vbCrLf
                End If
                .CommandText += "WHERE 1=1"
                ' Both dates must be set, otherwise no date filter is applied. DATE() drops the
                ' time of day, so both ends of the range include the whole day.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText += " AND DATE(fechahora_origen) BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                If sucursal_origen <> Nothing Then
                    .CommandText += " AND sucursal_origen = ?sucursal_origen"
                    .Parameters.AddWithValue("?sucursal_origen", sucursal_origen)
                End If
                If sucursal_destino <> Nothing Then
                    .CommandText += " AND sucursal_destino = ?sucursal_destino"
                    .Parameters.AddWithValue("?sucursal_destino", sucursal_destino)
                End If
                If usuario_registro <> Nothing Then
                    .CommandText += " AND usuario_registro = ?usuario_registro"
                    .Parameters.AddWithValue("?usuario_registro", usuario_registro)
                End If
                If usuario_recibio <> Nothing Then
                    .CommandText += " AND usuario_recibio = ?usuario_recibio"
                    .Parameters.AddWithValue("?usuario_recibio", usuario_recibio)
                End If
                ' This filter keeps only transfers that nobody has received yet.
                If sinConfirmar = True Then
                    .CommandText += " AND ISNULL(usuario_recibio)"
                End If
                If conContabilidad IsNot Nothing AndAlso conContabilidad = False Then
                    .CommandText += " AND ISNULL(l.id)" & vbCrLf
                End If
                ' The box filter applies to the origin box through caja_operacion, the destination
                ' box through caja_destino_id, or both, depending on which branch filters are set.
                ' If neither branch filter is set, the parameter is added but no condition uses
                ' it.
                If caja_id <> 0 Then
                    If sucursal_origen <> Nothing Then
                        .CommandText += " AND co.caja_id = ?caja_id"
                    End If
                    If sucursal_destino <> Nothing Then
                        .CommandText += " AND t.caja_destino_id = ?caja_id"
                    End If
                    .Parameters.AddWithValue("?caja_id", caja_id)
                End If
                ' A process can have several ledger rows, so the join would repeat each transfer.
                ' Grouping by t.id keeps one row per transfer.
                If isJOIN Then
                    .CommandText += " GROUP BY t.id" & vbCrLf
                End If
                .CommandText += vbCrLf & "ORDER BY fechahora_origen DESC"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function
    ''' <summary>
    ''' Returns the next transfer number for the session's branch. If the highest number is 41 it
    ''' returns 42, and if the branch has no transfers IFNULL makes it 0 + 1 = 1.
    ''' </summary>
    Public Shared Function UltimoNro() As Integer
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT IFNULL(MAX(nro_transferencia),0)+1 FROM transferencia " & vbCrLf
            With cmd
                .CommandText += "WHERE sucursal_origen=?sucursal_origen"
                .Parameters.AddWithValue("?sucursal_origen", ClsVariablesSesion.Instancia.Sucursal.id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Return .ExecuteScalar
            End With
        End Using
    End Function
    Shared Function FillListByIds(TransferenciaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            ' An empty list returns an empty result without querying. This also keeps Remove from
            ' running on an empty string, which would throw.
            If TransferenciaIDs.Count > 0 Then
                With cmd
                    Dim s As String = ""
                    ' The ids are concatenated with trailing commas and the last comma is then
                    ' removed, so [4, 9] becomes "4,9". They are Integers, so they are written
                    ' straight into the IN clause instead of being passed as parameters.
                    For Each i As Integer In TransferenciaIDs
                        s += i & ","
                    Next
                    s = s.Remove(s.Length - 1)
                    .CommandText = "SELECT " + CAMPOS + vbCrLf +
                                      " FROM transferencia t " + vbCrLf +
                                      " WHERE id IN (" + s + ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, l)
                End With
            End If
            Return l
        End Using
    End Function
    ''' <summary>
    ''' Same pattern as FillListByIds, but it matches transfers by the process that created them
    ''' (proceso_id).
    ''' </summary>
    Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim s As String = ""
                    For Each i As Integer In ProcesoIDs
                        s += i & ","
                    Next
                    s = s.Remove(s.Length - 1)
                    .CommandText = "SELECT " + CAMPOS + vbCrLf +
                                      " FROM transferencia t " + vbCrLf +
                                      " WHERE proceso_id IN (" + s + ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, l)
                End With
            End If
            Return l
        End Using
    End Function
    ''' <summary>
    ''' Same pattern again, but it matches on proceso_recibido_id, the process recorded on the
    ''' receiving side.
    ''' </summary>
    Shared Function FillListByProcesoRecibidoIds(ProcesoRecibidoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            If ProcesoRecibidoIDs.Count > 0 Then
                With cmd
                    Dim s As String = ""
                    For Each i As Integer In ProcesoRecibidoIDs
                        s += i & ","
                    Next
                    s = s.Remove(s.Length - 1)
                    .CommandText = "SELECT " + CAMPOS + vbCrLf +
                                      " FROM transferencia t " + vbCrLf +
                                      " WHERE proceso_recibido_id IN (" + s + ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, l)
                End With
            End If
            Return l
        End Using
    End Function

    ''' <summary>
    ''' Finds transfers whose originating process belongs to the given box operation, reached
    ''' through the join on proceso. An id of 0 or less returns an empty list without querying.
    ''' </summary>
    Shared Function FillListByCajaOperacionId(caja_opearcion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            If caja_opearcion_id > 0 Then
                With cmd
                    .CommandText = "SELECT " + CAMPOS + vbCrLf +
                                  " FROM transferencia t " + vbCrLf +
                                  " JOIN proceso p ON p.id=t.proceso_id " + vbCrLf +
                                  " WHERE p.caja_operacion_id =?caja_opearcion_id"

                    With .Parameters
                        .AddWithValue("?caja_opearcion_id", caja_opearcion_id)
                    End With
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, l)
                End With
            End If
            Return l
        End Using
    End Function

End Class
