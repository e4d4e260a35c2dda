' Maps rows of the MySQL table comunicacion to comunicacion objects and writes them back. Every
' shared Fill method builds a SELECT, fills a DataTable through a MySqlDataAdapter and hands it to
' CargarLista, which calls CargarFila once per row. FillBycomunicacion instead loads a single row
' into the current instance. Insert, Update, InsertUpdate and Delete pass the instance and the
' table name to dbTABLAS. Related category, state, entity, lines and audit records are read lazily
' on first property access and then cached, using ClsEnumerados lists or the session connection
' from ClsVariablesSesion.
Imports MySql.Data.MySqlClient
Public Class comunicacion
    Public Property id As Integer
    Public Property fecha_hora As Date
    Public Property calificacion As Decimal
    Public Property entidad_id As Integer
    Public Property comunicacion_cat_id As Integer
    Public Property comunicacion_estado_id As Integer
    Public Property fecha_vencimiento As Date
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache behind Comunicacion_cat. Once filled it is never rebuilt, so changing
    ''' comunicacion_cat_id afterwards has no effect unless the property is first set to Nothing.
    ''' </summary>
    Private _Comunicacion_cat As comunicacion_cat
    ''' <summary>
    ''' Looks the category up in the shared ClsEnumerados.Instancia.lst_ComunicacionCat list, with
    ''' no database query. When the id is 0 or not in the list, an empty comunicacion_cat is
    ''' returned and cached.
    ''' </summary>
    Public Property Comunicacion_cat As comunicacion_cat
        Get
            If _Comunicacion_cat Is Nothing Then
                _Comunicacion_cat = New comunicacion_cat
                If Me.comunicacion_cat_id > 0 Then
                    Dim tmpComunicacion_cat = ClsEnumerados.Instancia.lst_ComunicacionCat.Find(Function(x) x.id = Me.comunicacion_cat_id)
                    If Not tmpComunicacion_cat Is Nothing Then
                        _Comunicacion_cat = tmpComunicacion_cat
                    End If
                End If
            End If
            Return _Comunicacion_cat
        End Get
        Set(value As comunicacion_cat)
            _Comunicacion_cat = value
        End Set
    End Property
    Private _Comunicacion_estado As comunicacion_estado

    ''' <summary>
    ''' Resolved the same way as Comunicacion_cat, but against lst_ComunicacionEstado. An id of 0 or
    ''' an unknown id caches a new, empty comunicacion_estado.
    ''' </summary>
    Public Property Comunicacion_estado() As comunicacion_estado
        Get
            If _Comunicacion_estado Is Nothing Then
                _Comunicacion_estado = New comunicacion_estado
                If Me.comunicacion_estado_id > 0 Then
                    Dim tmpComunicacion_estado = ClsEnumerados.Instancia.lst_ComunicacionEstado.Find(Function(x) x.id = Me.comunicacion_estado_id)
                    If Not tmpComunicacion_estado Is Nothing Then
                        _Comunicacion_estado = tmpComunicacion_estado
                    End If
                End If
            End If
            Return _Comunicacion_estado
        End Get
        Set(value As comunicacion_estado)
            _Comunicacion_estado = value
        End Set
    End Property
    Private _Entidad As entidad
    ''' <summary>
    ''' Loads the entity on first read through FillByEntidad, using the session connection, and
    ''' caches it. Unlike the category and state, the load runs even when entidad_id is 0.
    ''' </summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                ' Reads the backing field of the auto-property entidad_id, so it sees the same
                ' value as entidad_id.
                _Entidad.FillByEntidad(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property
    Private _lst_ComunicacionLinea As List(Of comunicacion_linea)
    ''' <summary>
    ''' Queries the lines only when the object has a positive id. For an unsaved object an empty
    ''' list is cached, and a later Insert does not refresh it.
    ''' </summary>
    Public Property lst_ComunicacionLinea As List(Of comunicacion_linea)
        Get
            If _lst_ComunicacionLinea Is Nothing Then
                _lst_ComunicacionLinea = New List(Of comunicacion_linea)
                If Me.id > 0 Then
                    _lst_ComunicacionLinea = comunicacion_linea.FillListByComunicacion(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ComunicacionLinea
        End Get
        Set(ByVal value As List(Of comunicacion_linea))
            _lst_ComunicacionLinea = value
        End Set
    End Property
    Private _lst_Auditoria As List(Of auditoria)
    ''' <summary>
    ''' Queries the audit rows on first read with whatever id is current at that moment, including
    ''' 0, and caches the result.
    ''' </summary>
    Public Property lst_Auditoria As List(Of auditoria)
        Get
            If _lst_Auditoria Is Nothing Then
                _lst_Auditoria = auditoria.FillListByComunicacion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Auditoria
        End Get
        Set(ByVal value As List(Of auditoria))
            _lst_Auditoria = value
        End Set
    End Property

#Region "Metodos Fill"
    ''' <summary>
    ''' Table name given to every dbTABLAS call, so insert, update, delete and the column metadata
    ''' all target comunicacion.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "comunicacion"
        End Get
    End Property
    ''' <summary>
    ''' First letter of the table name, "c", the same letter the hand-written queries below use as
    ''' the alias of comunicacion.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Passes the optional primary-key and auto-increment filters to dbTABLAS unchanged. Nothing
    ''' means that filter is not applied.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    ''' <summary>
    ''' Select list placed right after SELECT in every query except FillList. It must produce all
    ''' seven columns that CargarFila reads, or Fila.Item throws.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Default values that CargarFila keeps for any column that comes back as DBNull. The date
    ''' strings are converted implicitly to Date.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.fecha_hora = "1900-01-01 00:00:00"
        Me.comunicacion_estado_id = 0
        Me.calificacion = 0
        Me.entidad_id = 0
        Me.comunicacion_cat_id = 0
        Me.fecha_vencimiento = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Uses its own column list with no table alias, so it does not depend on CAMPOS. It returns
    ''' every row with no filter or order.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            Cmd.CommandText = "SELECT id,fecha_hora,calificacion,entidad_id,comunicacion_cat_id,comunicacion_estado_id,fecha_vencimiento FROM comunicacion"
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByComunicacion_cat(ByVal comunicacion_cat_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            ' The alias c is given so CAMPOS can be used as is. vbNewLine separates FROM from the
            ' WHERE clause appended on the next line.
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion c" & vbNewLine
            Cmd.CommandText += "WHERE comunicacion_cat_id = ?comunicacion_cat_id"
            Cmd.Parameters.AddWithValue("?comunicacion_cat_id", comunicacion_cat_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion c" & vbNewLine
            Cmd.CommandText += "WHERE entidad_id = ?entidad_id"
            Cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comunicacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim c As New comunicacion
                CargarFila(Fila, c)
                Lista.Add(c)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is copied only when it is not DBNull, so a null column keeps the constructor
    ''' default. For example, a NULL fecha_vencimiento stays at 1900-01-01.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comunicacion)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        End If
        If Fila.Item("fecha_hora") IsNot DBNull.Value Then
            ' The value is turned into text and parsed again, so the result depends on the current
            ' culture's date format matching ToString's output.
            O.fecha_hora = DateTime.Parse(Fila.Item("fecha_hora").ToString)
        End If
        If Fila.Item("calificacion") IsNot DBNull.Value Then
            O.calificacion = CDec(Fila.Item("calificacion"))
        End If
        If Fila.Item("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila.Item("entidad_id"))
        End If
        If Fila.Item("comunicacion_cat_id") IsNot DBNull.Value Then
            O.comunicacion_cat_id = CInt(Fila.Item("comunicacion_cat_id"))
        End If
        If Fila.Item("comunicacion_estado_id") IsNot DBNull.Value Then
            O.comunicacion_estado_id = CInt(Fila.Item("comunicacion_estado_id"))
        End If
        If Fila.Item("fecha_vencimiento") IsNot DBNull.Value Then
            O.fecha_vencimiento = DateTime.Parse(Fila.Item("fecha_vencimiento").ToString)
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the fields of this instance with the matching row. When no row is found, the
    ''' current values stay as they were. Cached related objects are not reset.
    ''' </summary>
    Public Sub FillBycomunicacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion c WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the seven column values. EstadoFila and the cached related objects are not
    ''' copied, so the clone loads them again when first read.
    ''' </summary>
    Public Function Clone() As comunicacion
        Dim nObj As New comunicacion
        nObj.id = Me.id
        nObj.fecha_hora = Me.fecha_hora
        nObj.calificacion = Me.calificacion
        nObj.entidad_id = Me.entidad_id
        nObj.comunicacion_cat_id = Me.comunicacion_cat_id
        nObj.comunicacion_estado_id = Me.comunicacion_estado_id
        nObj.fecha_vencimiento = Me.fecha_vencimiento
        Return nObj
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id returned by dbTABLAS replaces the current id. The lazy line list must be cleared
        ' by hand if it was read before the insert.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' The id changes only when dbTABLAS returns a positive value. Otherwise the existing id is
    ''' kept and returned, so the caller always gets the id known after the call.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim ret = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If ret > 0 Then Me.id = ret

        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Goes through the lazy Comunicacion_cat property, so the first call may search the
    ''' ClsEnumerados list. Leading and trailing spaces are trimmed.
    ''' </summary>
    Public ReadOnly Property DescripcionCat() As String
        Get
            Return Me.Comunicacion_cat.descripcion.Trim()
        End Get
    End Property
    Public ReadOnly Property PerteneceCat() As String
        Get
            Return Me.Comunicacion_cat.pertenece.Trim()
        End Get
    End Property
    ''' <summary>
    ''' Line count as text. The first call on a saved object runs the line query.
    ''' </summary>
    Public ReadOnly Property CantDialogos() As String
        Get
            Return Me.lst_ComunicacionLinea.Count.ToString
        End Get
    End Property
    ''' <summary>
    ''' Reading this triggers the lazy Entidad load and its database query.
    ''' </summary>
    Public ReadOnly Property EntidadAyN As String
        Get
            Return Me.Entidad.vAyN
        End Get
    End Property

#End Region
    Public ReadOnly Property vNombreEstado() As String
        Get
            Return Me.Comunicacion_estado.nombre
        End Get
    End Property
    ''' <summary>
    ''' Takes the Motivo description of the line with the latest fechahora. OrderByDescending is
    ''' stable, so on a tie the earlier line in the list wins. First throws
    ''' InvalidOperationException when there are no lines, for example when id is 0.
    ''' </summary>
    Public ReadOnly Property vMotivoUltimoMovimiento() As String
        Get
            Return Me.lst_ComunicacionLinea.OrderByDescending(Function(um) um.fechahora).Select(Function(um) um.Motivo.descripcion).First
        End Get
    End Property
#Region "Custom Methods"
    ''' <summary>
    ''' cl is any line of the communication and is used for the entity, date, motive and branch
    ''' filters. clUlt is only the newest line among the session company's branches and sets the
    ''' order. GROUP BY c.id merges the duplicates caused by several matching cl rows. LIMIT 100
    ''' keeps the 100 communications with the most recent last line. lstCategoria and lstMotivo must
    ''' not be Nothing, because Count is read on them.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, estado As Integer, lstCategoria As List(Of Integer),
                                            lstMotivo As List(Of Integer), pertenece As String, entidad_id As Integer,
                                            vencDesde As Date, vencHasta As Date, filtraVencimiento As Boolean, Optional sucursal_id As Integer = 0, Optional lstPertenece As List(Of String) = Nothing) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            With Cmd
                ' The clUlt subquery inserts the text of StringIdsSucursales directly, so the
                ' newest line is picked only among those branches. A communication with no line
                ' there is dropped by the inner join.
                .CommandText = "SELECT " & CAMPOS & vbNewLine &
                    " FROM comunicacion c " & vbNewLine &
                    " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbNewLine &
                    " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbNewLine &
                    " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbNewLine &
                    " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbNewLine &
                    $" AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id AND sucursal_id IN ({ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales}) ORDER BY fechahora DESC LIMIT 1)" & vbNewLine &
                    " WHERE (c.entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id) " & vbNewLine
                ' The date range applies to the line's fechahora, not to the communication's own
                ' fecha_hora, and only the date part of each bound goes to the helpers.
                .CommandText += " AND cl.fechahora BETWEEN ?desde AND ?hasta "
                .Parameters.AddWithValue("desde", modFunciones.FuncUtiles.FechaHoraDesdeInicio(desde.Date))
                .Parameters.AddWithValue("hasta", modFunciones.FuncUtiles.FechaHoraHastaFin(hasta.Date))
                If filtraVencimiento Then
                    ' Both bounds are midnight and the column is compared with DATE(), so the whole
                    ' vencHasta day is included.
                    .CommandText += " AND DATE(c.fecha_vencimiento) BETWEEN ?vencDesde AND ?vencHasta "
                    .Parameters.AddWithValue("vencDesde", vencDesde.Date)
                    .Parameters.AddWithValue("vencHasta", vencHasta.Date)
                End If
                ' Zero or a negative value means any state.
                If estado > 0 Then
                    .CommandText += " AND c.comunicacion_estado_id = ?estado "
                    .Parameters.AddWithValue("estado", estado)
                End If
                If lstCategoria.Count > 0 Then
                    ' The integer ids are joined into the SQL text. For example, {2, 7} gives "IN
                    ' (2,7)".
                    .CommandText += $" AND c.comunicacion_cat_id IN ({ String.Join(",", lstCategoria.Select(Function(x) x))})"
                End If
                If lstMotivo.Count > 0 Then
                    .CommandText += $" AND cl.motivo_id IN ({String.Join(",", lstMotivo.Select(Function(x) x))})"
                End If
                ' A sucursal_id of 0 means every branch in the session company's list, inserted as
                ' text.
                If sucursal_id <> 0 Then
                    .CommandText += " AND cl.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText += $" AND cl.sucursal_id IN ({ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales})"
                End If
                ' The pertenece filter runs only when pertenece is not blank. When lstPertenece is
                ' given, the pertenece text itself is not used in the query, only its non-blank
                ' check.
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    If lstPertenece Is Nothing Then
                        ' LIKE with the value as given, so it acts as a pattern only if the caller
                        ' includes % or _.
                        .CommandText += " AND cat.pertenece LIKE (?pertenece) " & vbNewLine
                        .Parameters.AddWithValue("pertenece", pertenece)
                    Else
                        ' One named parameter per entry. For example, {"'A'", Nothing} binds
                        ' ?pertenece0 = "A" and ?pertenece1 = "", because single quotes are
                        ' trimmed and Nothing becomes an empty string.
                        Dim nombresPertenece As New List(Of String)
                        For i As Integer = 0 To lstPertenece.Count - 1
                            nombresPertenece.Add("?pertenece" & i)
                            .Parameters.AddWithValue("pertenece" & i, If(lstPertenece(i), "").Trim("'"c))
                        Next
                        .CommandText += $" AND cat.pertenece IN ({String.Join(",", nombresPertenece)}) " & vbNewLine
                    End If
                End If
                .CommandText += " GROUP BY c.id"
                .CommandText += " ORDER BY clUlt.fechahora DESC LIMIT 100 "
                ' Parameters are matched by name, so binding entidad_id after the text is built
                ' still fills both placeholders in the WHERE clause.
                .Parameters.AddWithValue("entidad_id", entidad_id)
                .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the communications whose state has cerrar = 0 and that have at least one line whose
    ''' motive has emerge_dialogo = 1 according to the server function sfGetAdicional. The results
    ''' are not ordered or limited.
    ''' </summary>
    Public Shared Function FillListByEmergentes(ByRef _Conexion As MySqlConnection, ByRef entidadId As Integer, Optional esUsuario As Boolean = False) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & vbNewLine &
                    " FROM comunicacion c " & vbNewLine &
                    " JOIN comunicacion_linea cl on c.id=cl.comunicacion_id" & vbNewLine &
                    " JOIN comunicacion_estado ce on ce.id=c.comunicacion_estado_id" & vbNewLine &
                    " JOIN motivo m on m.id=cl.motivo_id"
                ' When esUsuario is True, only the lines' entidad_id is checked. Otherwise the
                ' entity may also own the communication.
                If esUsuario Then
                    .CommandText += " WHERE (cl.entidad_id=?entidad_id)"
                Else
                    .CommandText += " WHERE (c.entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id)"
                End If
                .CommandText += " And ce.cerrar=0 And sfGetAdicional(m.adicionales,'emerge_dialogo')=1"
                .CommandText += " GROUP BY c.id"
                .Parameters.AddWithValue("entidad_id", entidadId)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Older form of the filter: a single category, a LIKE on an estado column of comunicacion, and
    ''' no motive, due-date or multi-value pertenece options. The joins, branch handling, GROUP BY
    ''' and LIMIT work as in the first FillListByFilter.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, estado As String, categoria_id As Integer, pertenece As String, entidad_id As Integer, Optional sucursal_id As Integer = 0) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & vbNewLine &
                    " FROM comunicacion c " & vbNewLine &
                    " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbNewLine &
                    " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbNewLine &
                    " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbNewLine &
                    " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbNewLine &
                    $" AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id AND sucursal_id IN ({ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales}) ORDER BY fechahora DESC LIMIT 1)" & vbNewLine &
                    " WHERE (c.entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id) " & vbNewLine
                ' DATE() on the column and .Date on both bounds make the range inclusive by whole
                ' days. For example, 5 to 5 March matches every line on 5 March.
                .CommandText += " AND DATE(cl.fechahora) BETWEEN ?desde AND ?hasta "
                .Parameters.AddWithValue("desde", desde.Date)
                .Parameters.AddWithValue("hasta", hasta.Date)
                ' estado must not be Nothing, because Length is read. An empty string skips the
                ' filter, and any other value matches as a substring.
                If estado.Length > 0 Then
                    .CommandText += " AND c.estado like ?estado "
                    .Parameters.AddWithValue("estado", "%" & estado & "%")
                End If
                If categoria_id > 0 Then
                    .CommandText += " AND c.comunicacion_cat_id = ?categoria_id"
                    .Parameters.AddWithValue("categoria_id", categoria_id)
                End If
                If sucursal_id <> 0 Then
                    .CommandText += " AND cl.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText += $" AND cl.sucursal_id IN ({ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales})"
                End If
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    .CommandText += " AND cat.pertenece LIKE ?pertenece " & vbNewLine
                    .Parameters.AddWithValue("pertenece", pertenece)
                End If
                .CommandText += " GROUP BY c.id"
                .CommandText += " ORDER BY clUlt.fechahora DESC LIMIT 100 "
                .Parameters.AddWithValue("entidad_id", entidad_id)
                .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters on the communication's own fecha_hora, not on line dates. The newest line clUlt is
    ''' chosen across all branches, and no branch filter is applied. Results are grouped and capped
    ''' as in FillListByFilter.
    ''' </summary>
    Public Shared Function FillListByFilterUsuario(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, estado As Integer, lstCategoria As List(Of Integer), lstMotivo As List(Of Integer), usuarioId As Integer, vencDesde As Date, vencHasta As Date, filtraVencimiento As Boolean) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & vbNewLine &
                    " FROM comunicacion c " & vbNewLine &
                    " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbNewLine &
                    " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbNewLine &
                    " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbNewLine &
                    " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbNewLine &
                    " AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine &
                    " WHERE DATE(c.fecha_hora) >= DATE(?desde) AND DATE(c.fecha_hora) <= DATE(?hasta) " & vbNewLine
                If filtraVencimiento Then
                    .CommandText += " AND DATE(c.fecha_vencimiento) BETWEEN ?vencDesde AND ?vencHasta "
                    .Parameters.AddWithValue("vencDesde", vencDesde.Date)
                    .Parameters.AddWithValue("vencHasta", vencHasta.Date)
                End If
                ' A usuarioId of 0 or less skips the user filter, and then no usuario_id parameter
                ' is bound.
                If usuarioId > 0 Then
                    .CommandText += " AND (cl.usuario_id=?usuario_id) " & vbNewLine
                    .Parameters.AddWithValue("usuario_id", usuarioId)
                End If
                If estado > 0 Then
                    .CommandText += "AND ce.id = ?comunicacion_estado_id "
                    .Parameters.AddWithValue("comunicacion_estado_id", estado)
                End If
                If lstCategoria.Count > 0 Then
                    .CommandText += " AND c.comunicacion_cat_id IN (" & String.Join(",", lstCategoria.Select(Function(x) x)) & ")"
                End If
                If lstMotivo.Count > 0 Then
                    .CommandText += " AND cl.motivo_id IN (" & String.Join(",", lstMotivo.Select(Function(x) x)) & ")"
                End If
                .CommandText += " GROUP BY c.id"
                .CommandText += " ORDER BY clUlt.fechahora  desc LIMIT 100 "
                .Parameters.AddWithValue("desde", desde)
                .Parameters.AddWithValue("hasta", hasta)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The OR matches communications of the entity, lines of the entity, or lines written by the
    ''' session user. The pertenece filter is always applied, and its value is wrapped in % below.
    ''' </summary>
    Public Shared Function FillListByFilterInterna(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, estado As Integer, lstCategoria As List(Of Integer), lstMotivo As List(Of Integer), pertenece As String, entidad_id As Integer,
                                            vencDesde As Date, vencHasta As Date, filtraVencimiento As Boolean) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & vbNewLine &
                    " FROM comunicacion c " & vbNewLine &
                    " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbNewLine &
                    " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbNewLine &
                    " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbNewLine &
                    " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbNewLine &
                    " AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine &
                    " WHERE (c.entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id OR cl.usuario_id=?usuario_id) " & vbNewLine &
                    " AND DATE(c.fecha_hora) >= DATE(?desde) AND DATE(c.fecha_hora) <= DATE(?hasta) AND cat.pertenece LIKE ?pertenece "
                If filtraVencimiento Then
                    .CommandText += " AND DATE(c.fecha_vencimiento) BETWEEN ?vencDesde AND ?vencHasta "
                    .Parameters.AddWithValue("vencDesde", vencDesde.Date)
                    .Parameters.AddWithValue("vencHasta", vencHasta.Date)
                End If
                If estado > 0 Then
                    .CommandText += "AND ce.id = ?comunicacion_estado_id "
                    .Parameters.AddWithValue("comunicacion_estado_id", estado)
                End If
                If lstCategoria.Count > 0 Then
                    .CommandText += " AND c.comunicacion_cat_id IN (" & String.Join(",", lstCategoria.Select(Function(x) x)) & ")"
                End If
                If lstMotivo.Count > 0 Then
                    .CommandText += " AND cl.motivo_id IN (" & String.Join(",", lstMotivo.Select(Function(x) x)) & ")"
                End If
                .CommandText += " GROUP BY c.id"
                .CommandText += " ORDER BY clUlt.fechahora  desc LIMIT 100 "
                .Parameters.AddWithValue("entidad_id", entidad_id)
                .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)
                ' Wrapping makes a substring match. For example, "ven" becomes "%ven%", and an
                ' empty pertenece becomes "%%", which matches every non-null pertenece.
                .Parameters.AddWithValue("pertenece", "%" & pertenece & "%")
                .Parameters.AddWithValue("desde", desde)
                .Parameters.AddWithValue("hasta", hasta)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' cl is joined only to the newest line of each communication, so the user and date filters
    ''' look only at that line. WHERE 1=1 lets each optional condition start with AND. No order or
    ''' limit is applied.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional usuario_id As Integer = 0) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comunicacion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & vbNewLine &
                    " FROM comunicacion c" & vbNewLine &
                    " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbNewLine &
                    " AND cl.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine &
                    " WHERE 1=1" & vbNewLine
                ' Runs only when usuario_id is not 0. The previous text ends with vbNewLine, which
                ' separates it from the AND that has no leading space.
                If usuario_id <> 0 Then
                    .CommandText += "AND cl.usuario_id = ?usuario_id"
                    .Parameters.AddWithValue("usuario_id", usuario_id)
                End If
                ' A Date left at its default, 01/01/0001, equals Nothing and skips the date
                ' filter. hasta is used only when desde is set.
                If desde <> Nothing Then
                    ' Compares month and day, ignoring the year. Example: 03-01 to 03-31 matches
                    ' 15 March of any year. Each day is moved into desde's year and into hasta's
                    ' year, so a range such as 12-20 to 01-10 keeps both of its ends.
                    .CommandText += " AND (CONCAT(YEAR(?desde),DATE_FORMAT(cl.fechahora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta) OR CONCAT(YEAR(?hasta),DATE_FORMAT(cl.fechahora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta))"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns an empty list without running a query when no ids are given.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal ComunicacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using Cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            If ComunicacionIds.Count > 0 Then
                Dim ids As String = ""
                For Each id As Integer In ComunicacionIds
                    ids += id & ","
                Next
                ' Removes the trailing comma. For example, {5, 9} builds "5,9," and becomes "5,9".
                ' A repeated id still yields one row, because IN matches each row once.
                ids = ids.Remove(ids.Length - 1)
                With Cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM comunicacion c" & vbNewLine & " WHERE c.id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function
#End Region
End Class
