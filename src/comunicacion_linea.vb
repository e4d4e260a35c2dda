' Maps one row of the comunicacion_linea MySQL table onto an object. Column values live in private
' fields behind plain properties. Foreign keys are turned into related objects lazily on first
' read, either by querying through the session connection or by searching cached lists in
' ClsEnumerados. The shared FillList functions run a SELECT over the CAMPOS column list into a
' DataTable, then CargarLista and CargarFila copy each row into a new instance. Writes go through
' the generic dbTABLAS helpers, keyed by the table name, except InsertConFecha, which builds its
' own INSERT and opens its own transaction when none is passed. Each lazy property caches its
' first result, so changing an id afterwards does not refresh the related object already loaded.
Imports MySql.Data.MySqlClient
Public Class comunicacion_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _fechahora As DateTime
    Public Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As DateTime)
            _fechahora = Value
        End Set
    End Property

    Private _observaciones As String
    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal Value As String)
            _observaciones = Value
        End Set
    End Property

    Private _valoracion As String
    Public Property valoracion() As String
        Get
            Return _valoracion
        End Get
        Set(ByVal Value As String)
            _valoracion = Value
        End Set
    End Property

    Private _comunicacion_id As Integer
    Public Property comunicacion_id() As Integer
        Get
            Return _comunicacion_id
        End Get
        Set(ByVal Value As Integer)
            _comunicacion_id = Value
        End Set
    End Property

    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal Value As Integer)
            _entidad_id = Value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_id = Value
        End Set
    End Property

    Private _motivo_id As Integer
    Public Property motivo_id() As Integer
        Get
            Return _motivo_id
        End Get
        Set(ByVal Value As Integer)
            _motivo_id = Value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal Value As Integer)
            _sucursal_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Not set by the constructor, CargarFila or Clone, so it keeps Char's default until a caller
    ''' assigns it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Comunicacion As comunicacion
    Public Property Comunicacion() As comunicacion
        Get
            ' The getter loads only once. After the first read, the cached object is returned even
            ' if comunicacion_id has changed, until the setter replaces it.
            If _Comunicacion Is Nothing Then
                _Comunicacion = New comunicacion
                ' With comunicacion_id 0 (the constructor default or a NULL column) no query runs,
                ' and an empty comunicacion is cached and returned instead of Nothing.
                If _comunicacion_id > 0 Then
                    ' Loads through the session connection from ClsVariablesSesion, not through
                    ' any connection a caller passed to the Fill or Insert methods.
                    _Comunicacion.FillBycomunicacion(_comunicacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Comunicacion
        End Get
        Set(ByVal value As comunicacion)
            _Comunicacion = value
        End Set
    End Property

    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            ' Same lazy pattern as Comunicacion: a non-positive entidad_id yields an empty entidad
            ' rather than Nothing, so Contacto can read from it without a null check.
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _Motivo As motivo
    Public Property Motivo() As motivo
        Get
            If _Motivo Is Nothing Then
                _Motivo = New motivo
                If _motivo_id > 0 Then
                    ' Looked up in ClsEnumerados.Instancia.Motivos. With no match the empty motivo
                    ' created above is kept.
                    _Motivo = If((From m In ClsEnumerados.Instancia.Motivos Where m.id = _motivo_id).FirstOrDefault, _Motivo)
                End If
            End If

            Return _Motivo
        End Get
        Set(ByVal value As motivo)
            _Motivo = value
        End Set
    End Property

    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    ' Searches the cached ClsEnumerados user list instead of the database. An id
                    ' with no match leaves the empty usuario created above in place.
                    Dim lst = (From u In ClsEnumerados.Instancia.lst_Usuario Where u.id = _usuario_id).ToList
                    If lst IsNot Nothing AndAlso lst.Count > 0 Then
                        _Usuario = lst.First
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    ' List.Find returns Nothing when no element matches, so the check below keeps
                    ' the empty sucursal in that case.
                    Dim lst = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If lst IsNot Nothing Then
                        _Sucursal = lst
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Private _lst_Tarea As List(Of tarea)
    Public Property lst_Tarea() As List(Of tarea)
        Get
            ' Keyed by this line's own id, not by a foreign key. An unsaved line (id 0) gets an
            ' empty list, while a saved one gets the list returned by
            ' tarea.FillListByComunicacion_linea.
            If _lst_Tarea Is Nothing Then
                _lst_Tarea = New List(Of tarea)
                If _id > 0 Then
                    _lst_Tarea = tarea.FillListByComunicacion_linea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Tarea
        End Get
        Set(ByVal value As List(Of tarea))
            _lst_Tarea = value
        End Set
    End Property

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' Table name passed to every dbTABLAS call, which uses it to find the column metadata and to
    ''' run the generic insert, update and delete.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "comunicacion_linea"
        End Get
    End Property

    Private Shared ReadOnly Property prefijo As String
        Get
            Return "cl"
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Forwards both optional filters unchanged to dbTABLAS.misColumnas together with this table's
    ''' name.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String) 'Lista de Columnas
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    ''' <summary>
    ''' Column list spliced between "SELECT " and "FROM comunicacion_linea c" in every query below.
    ''' CargarFila reads columns by name, so each column it reads must appear in this list.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' These defaults are what a loaded object keeps for any column that comes back NULL, because
    ''' CargarFila skips DBNull values.
    ''' </summary>
    Public Sub New()
        id = 0
        ' The string is converted to a DateTime when assigned. 1900-01-01 is the value left in
        ' fechahora when the row has no date.
        fechahora = "1900-01-01 00:00:00"
        observaciones = ""
        valoracion = ""
        comunicacion_id = 0
        entidad_id = 0
        usuario_id = 0
        motivo_id = 0
        sucursal_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table, in whatever order the server produces.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comunicacion_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion_linea)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c"

            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            comunicacion_linea.CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' The only list query with an ORDER BY. Lines come back newest fechahora first, while the
    ''' other FillListBy functions leave the order to the server.
    ''' </summary>
    Public Shared Function FillListByComunicacion(ByVal comunicacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion_linea)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c" & vbCrLf

            cmd.CommandText += "WHERE comunicacion_id = ?comunicacion_id ORDER BY fechahora DESC"
            cmd.Parameters.AddWithValue("?comunicacion_id", comunicacion_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            comunicacion_linea.CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion_linea)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c" & vbCrLf

            cmd.CommandText += "WHERE entidad_id = ?entidad_id"
            cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            comunicacion_linea.CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    Public Shared Function FillListByMotivo(ByVal motivo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion_linea)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c" & vbCrLf

            cmd.CommandText += "WHERE motivo_id = ?motivo_id"
            cmd.Parameters.AddWithValue("?motivo_id", motivo_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            comunicacion_linea.CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion_linea)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c" & vbCrLf

            cmd.CommandText += "WHERE usuario_id = ?usuario_id"
            cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            comunicacion_linea.CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and never clears it. An empty DataTable adds nothing, so
    ''' callers get an empty list rather than Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comunicacion_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New comunicacion_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next Fila
        End If
    End Sub

    ''' <summary>
    ''' Each column is read by name, so a column missing from the DataTable makes Item throw. Values
    ''' are assigned from Object and converted to the property type at run time.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comunicacion_linea)
        If Fila.Item("id") IsNot DBNull.Value Then O.id = Fila.Item("id")
        ' The value is turned into text and parsed back. Depending on the driver's settings the
        ' column may arrive as a DateTime or another type, and the text round trip converts either
        ' case to DateTime.
        If Fila.Item("fechahora") IsNot DBNull.Value Then O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString)
        If Fila.Item("observaciones") IsNot DBNull.Value Then O.observaciones = Fila.Item("observaciones")
        If Fila.Item("valoracion") IsNot DBNull.Value Then O.valoracion = Fila.Item("valoracion")
        If Fila.Item("comunicacion_id") IsNot DBNull.Value Then O.comunicacion_id = Fila.Item("comunicacion_id")
        If Fila.Item("entidad_id") IsNot DBNull.Value Then O.entidad_id = Fila.Item("entidad_id")
        If Fila.Item("usuario_id") IsNot DBNull.Value Then O.usuario_id = Fila.Item("usuario_id")
        If Fila.Item("motivo_id") IsNot DBNull.Value Then O.motivo_id = Fila.Item("motivo_id")
        If Fila.Item("sucursal_id") IsNot DBNull.Value Then O.sucursal_id = Fila.Item("sucursal_id")
    End Sub

    ''' <summary>
    ''' Fills this instance in place. When no row has the given id, every property keeps its current
    ''' value and no error is raised.
    ''' </summary>
    Public Sub FillBycomunicacion_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c WHERE id=?id"

            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' id is the table key, so at most the first row is used.
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the column values. Cached related objects and EstadoFila are not copied, so the
    ''' clone loads its relations again on first access.
    ''' </summary>
    Public Function Clone() As comunicacion_linea
        Dim ComunicacionLinea As New comunicacion_linea
        ComunicacionLinea.id = id
        ComunicacionLinea.fechahora = fechahora
        ComunicacionLinea.observaciones = observaciones
        ComunicacionLinea.valoracion = valoracion
        ComunicacionLinea.comunicacion_id = comunicacion_id
        ComunicacionLinea.entidad_id = entidad_id
        ComunicacionLinea.usuario_id = usuario_id
        ComunicacionLinea.motivo_id = motivo_id
        ComunicacionLinea.sucursal_id = sucursal_id
        Return ComunicacionLinea
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' id is replaced by whatever dbTABLAS.Insert returns. Callers use this return value, not a
        ' separate query, to learn the new key.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Unlike Insert, a non-positive result from dbTABLAS.InsertUpdate leaves id unchanged. For
    ''' example, with id 57 and a result of 0, the method returns 57.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim pClave = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If pClave > 0 Then
            Me.id = pClave
        End If
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

    ''' <summary>
    ''' Orden_Linea, Factura, NotaPedido, OrdenPago, Presupuesto and Recibo all follow the lazy
    ''' pattern keyed by this line's own id. Each loads through its FillBy method on the session
    ''' connection and returns an empty object while id is 0.
    ''' </summary>
    Private _Orden_Linea As orden_linea
    Public Property Orden_Linea() As orden_linea
        Get
            If _Orden_Linea Is Nothing Then
                _Orden_Linea = New orden_linea
                If _id > 0 Then
                    _Orden_Linea.FillByComunicacionLinea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden_Linea
        End Get
        Set(ByVal value As orden_linea)
            _Orden_Linea = value
        End Set
    End Property

    Private _Factura As factura
    Public Property Factura() As Factura
        Get
            If _Factura Is Nothing Then
                _Factura = New Factura
                If _id > 0 Then
                    _Factura.FillByComunicacion_linea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(ByVal value As Factura)
            _Factura = value
        End Set
    End Property

    Private _NotaPedido As nota_pedido
    Public Property NotaPedido() As nota_pedido
        Get
            If _NotaPedido Is Nothing Then
                _NotaPedido = New nota_pedido
                If _id > 0 Then
                    _NotaPedido.FillBycomunicacion_linea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _NotaPedido
        End Get
        Set(ByVal value As nota_pedido)
            _NotaPedido = value
        End Set
    End Property

    Private _OrdenPago As orden_pago
    Public Property OrdenPago() As orden_pago
        Get
            If _OrdenPago Is Nothing Then
                _OrdenPago = New orden_pago
                If _id > 0 Then
                    _OrdenPago.FillBycomunicacion_linea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _OrdenPago
        End Get
        Set(ByVal value As orden_pago)
            _OrdenPago = value
        End Set
    End Property

    Private _Presupuesto As presupuesto
    Public Property Presupuesto() As presupuesto
        Get
            If _Presupuesto Is Nothing Then
                _Presupuesto = New presupuesto
                If _id > 0 Then
                    _Presupuesto.FillBycomunicacion_linea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Presupuesto
        End Get
        Set(ByVal value As presupuesto)
            _Presupuesto = value
        End Set
    End Property

    Private _Recibo As recibo
    Public Property Recibo() As recibo
        Get
            If _Recibo Is Nothing Then
                _Recibo = New recibo
                If _id > 0 Then
                    _Recibo.FillBycomunicacion_linea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Recibo
        End Get
        Set(ByVal value As recibo)
            _Recibo = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load keyed by this line's id. Once read, the remito is cached for the life of the
    ''' object.
    ''' </summary>
    Private _Remito As remito
    Public Property Remito() As remito
        Get
            If _Remito Is Nothing Then
                _Remito = New remito
                If _id > 0 Then
                    _Remito.FillBycomunicacion_linea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Remito
        End Get
        Set(ByVal value As remito)
            _Remito = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this goes through the lazy Usuario property, so the first access can trigger the
    ''' cache lookup. With no match it returns the empty usuario's value.
    ''' </summary>
    ReadOnly Property Responsable As String
        Get
            Return Usuario.usuario
        End Get
    End Property

    ''' <summary>
    ''' Reading this can trigger the entidad database load through the Entidad property.
    ''' </summary>
    ReadOnly Property Contacto As String
        Get
            Return Entidad.vAyN
        End Get
    End Property

    ''' <summary>
    ''' Reading this can trigger the Motivo lookup in ClsEnumerados. With no match it returns the
    ''' descripcion of the empty motivo.
    ''' </summary>
    ReadOnly Property MotivoDescripcion As String
        Get
            Return Motivo.descripcion
        End Get
    End Property


    ''' <summary>
    ''' Builds its own INSERT instead of using dbTABLAS. The id column is left out so the database
    ''' assigns it, and fechahora is sent exactly as held in the property.
    ''' </summary>
    Public Function InsertConFecha(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand
            ' Opens the connection only when it is closed. The connection is left open afterwards,
            ' as the comment at the end of the method explains.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Starts and owns a transaction only when the caller passes none. The commit and
            ' rollback below are guarded the same way, so a caller's transaction is never ended
            ' here.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO comunicacion_linea (" &
                                                "fechahora,observaciones,valoracion,comunicacion_id," &
                                                "entidad_id,usuario_id,motivo_id,sucursal_id) VALUES (" &
                                                "?fechahora,?observaciones,?valoracion,?comunicacion_id," &
                                                "?entidad_id,?usuario_id,?motivo_id,?sucursal_id)"

                Param = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime)
                Param.Value = fechahora

                Param = cmd.Parameters.Add("?observaciones", MySqlDbType.Text)
                ' An empty string is stored as NULL. CargarFila skips NULL and leaves the
                ' constructor's "", so the value reads back the same.
                If observaciones = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = observaciones
                End If

                Param = cmd.Parameters.Add("?valoracion", MySqlDbType.VarChar, 20)
                Param.Value = valoracion

                ' The foreign keys are sent as unsigned 32-bit values, so negative ids cannot be
                ' expressed through these parameters.
                Param = cmd.Parameters.Add("?comunicacion_id", MySqlDbType.UInt32, 10)
                Param.Value = comunicacion_id

                Param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Param.Value = entidad_id

                Param = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                Param.Value = usuario_id

                Param = cmd.Parameters.Add("?motivo_id", MySqlDbType.UInt32, 5)
                Param.Value = motivo_id

                Param = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt32, 5)
                Param.Value = sucursal_id

                cmd.ExecuteNonQuery()
                ' On a caller-supplied transaction nothing is committed here; the insert becomes
                ' durable only when the caller commits.
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Only the message is kept. Callers receive a plain Exception, without the
                ' original exception type or inner exception.
                Throw New Exception(ex.Message)
            End Try

            ' Runs only when no exception was thrown, and takes the key generated by the INSERT
            ' this command executed.
            Me.id = cmd.LastInsertedId
            Return Me.id
            'NO GENERA EL CONN.CLOSE() PORQUE SE SUPONE UNA FUNCION DENTRO DE UN FORMULARIO, Y ESTE ES EL QUE TIENE QUE GENERARLO
        End Using
    End Function

    ''' <summary>
    ''' The ids are joined into the SQL text rather than passed as parameters. Being Integers, they
    ''' can only produce digits, minus signs and commas.
    ''' </summary>
    Shared Function FillListByIds(ByVal ComunicacionLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comunicacion_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion_linea)
            ' An empty input list runs no query, which avoids an empty "IN ()" clause, and returns
            ' an empty list.
            If ComunicacionLineaIds.Count > 0 Then
                Dim Ids = ""
                For Each id As Integer In ComunicacionLineaIds
                    Ids += id & ","
                Next
                ' Drops the trailing comma from the loop. For example, ids 3, 8 and 12 build
                ' "3,8,12," and become "3,8,12".
                Ids = Ids.Remove(Ids.Length - 1)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c" & vbCrLf
                    .CommandText += " WHERE c.id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    comunicacion_linea.CargarLista(Dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function


    Shared Function FillListByComunicacionIds(ByVal ComunicacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comunicacion_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of comunicacion_linea)
            If ComunicacionIds.Count > 0 Then
                ' String.Join produces the same comma list as the loop in FillListByIds, with no
                ' trailing comma to strip. For example, ids 4 and 9 give "4,9".
                Dim Ids As String = String.Join(",", ComunicacionIds)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM comunicacion_linea c" & vbCrLf
                    ' Filters on the parent comunicacion, so every line of each listed
                    ' comunicacion is returned, in server order.
                    .CommandText += " WHERE comunicacion_id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    comunicacion_linea.CargarLista(Dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function


    End Class
