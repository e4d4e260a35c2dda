' Maps rows of the nota_pedido table to objects and back, using MySQL commands over a connection
' passed in by the caller or taken from the session singleton. Every read path, the shared
' FillList* functions and the instance Fill* methods, runs a SELECT into a DataTable and sends
' each row through CargarFila. CargarFila copies only the non-NULL columns over the constructor
' defaults. The write methods (Insert, Update, InsertUpdate, Delete) turn those same defaults back
' into NULL, so empty strings, zero ids, zero price and the 1900-01-01 date are how a missing
' value looks in memory. Related provider, branch, communication line and line items are fetched
' lazily on first access and then cached on the instance.
Imports MySql.Data.MySqlClient

Public Class nota_pedido
    ''' <summary>
    ''' Base SELECT with the table aliased as np, so any clause appended to it must name columns as
    ''' np.xxx. The trailing space lets callers append JOIN or WHERE text directly. It is used by
    ''' FillListByFilter and FillBycomunicacion_linea.
    ''' </summary>
    Private Const consulta As String = "SELECT np.id,np.nro_pedido,np.tipo,np.fecha_hora,np.fecha_compromiso,np.descripcion,np.observaciones,np.anulado,np.precio,np.proveedor_id,np.sucursal_origen_id,np.sucursal_destino_id,np.comunicacion_linea_id FROM nota_pedido np "
    Private _id As Integer
    ''' <summary>
    ''' A value of 0 means the note has not been stored yet; Insert and InsertUpdate set it from the
    ''' generated key.
    ''' </summary>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Private _nro_pedido As String
    Public Property nro_pedido() As String
        Get
            Return _nro_pedido
        End Get
        Set(ByVal Value As String)
            _nro_pedido = Value
        End Set
    End Property
    Private _tipo As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal Value As String)
            _tipo = Value
        End Set
    End Property
    Private _fecha_hora As DateTime
    Public Property fecha_hora() As DateTime
        Get
            Return _fecha_hora
        End Get
        Set(ByVal Value As DateTime)
            _fecha_hora = Value
        End Set
    End Property
    Private _fecha_compromiso As DateTime
    Public Property fecha_compromiso() As DateTime
        Get
            Return _fecha_compromiso
        End Get
        Set(ByVal Value As DateTime)
            _fecha_compromiso = Value
        End Set
    End Property
    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal Value As String)
            _descripcion = Value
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
    Private _anulado As Boolean
    Public Property anulado() As Boolean
        Get
            Return _anulado
        End Get
        Set(ByVal Value As Boolean)
            _anulado = Value
        End Set
    End Property
    Private _precio As Decimal
    Public Property precio() As Decimal
        Get
            Return _precio
        End Get
        Set(ByVal Value As Decimal)
            _precio = Value
        End Set
    End Property
    Private _proveedor_id As Integer
    Public Property proveedor_id() As Integer
        Get
            Return _proveedor_id
        End Get
        Set(ByVal Value As Integer)
            _proveedor_id = Value
        End Set
    End Property
    Private _sucursal_origen_id As Integer
    Public Property sucursal_origen_id() As Integer
        Get
            Return _sucursal_origen_id
        End Get
        Set(ByVal Value As Integer)
            _sucursal_origen_id = Value
        End Set
    End Property
    Private _sucursal_destino_id As Integer
    Public Property sucursal_destino_id() As Integer
        Get
            Return _sucursal_destino_id
        End Get
        Set(ByVal Value As Integer)
            _sucursal_destino_id = Value
        End Set
    End Property
    Private _comunicacion_linea_id As Integer
    Public Property comunicacion_linea_id() As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(ByVal Value As Integer)
            _comunicacion_linea_id = Value
        End Set
    End Property
    ''' <summary>
    ''' The constructor does not set this, Clone does not copy it, and no query here reads or writes
    ''' it, so it holds the Char default until a caller assigns it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached provider; Nothing means it has not been loaded yet.
    ''' </summary>
    Private _Proveedor As proveedor
    Public Property Proveedor() As proveedor
        Get
            ' Loads once, using whatever proveedor_id holds at first access. Later changes to
            ' proveedor_id do not refresh the cached object unless the setter is given Nothing or
            ' a new object. With proveedor_id 0, a fresh proveedor is still created and
            ' FillByproveedor is called with 0.
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                _Proveedor.FillByproveedor(_proveedor_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proveedor
        End Get
        Set(ByVal Value As proveedor)
            _Proveedor = Value
        End Set
    End Property
    Private _Sucursal_origen As sucursal
    Public Property Sucursal_origen() As sucursal
        Get
            ' Same load-once, cache-afterwards pattern as Proveedor, keyed on sucursal_origen_id
            ' at the first read.
            If _Sucursal_origen Is Nothing Then
                _Sucursal_origen = New sucursal
                _Sucursal_origen.FillBysucursal(_sucursal_origen_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal_origen
        End Get
        Set(ByVal Value As sucursal)
            _Sucursal_origen = Value
        End Set
    End Property
    Private _Sucursal_destino As sucursal
    Public Property Sucursal_destino() As sucursal
        Get
            ' Same pattern keyed on sucursal_destino_id. Origin and destination are cached
            ' separately, so equal ids still produce two loaded objects.
            If _Sucursal_destino Is Nothing Then
                _Sucursal_destino = New sucursal
                _Sucursal_destino.FillBysucursal(_sucursal_destino_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal_destino
        End Get
        Set(ByVal Value As sucursal)
            _Sucursal_destino = Value
        End Set
    End Property
    Private _Comunicacion_linea As comunicacion_linea
    Public Property Comunicacion_linea() As comunicacion_linea
        Get
            ' Same lazy pattern keyed on comunicacion_linea_id as it stands at the first read.
            If _Comunicacion_linea Is Nothing Then
                _Comunicacion_linea = New comunicacion_linea
                _Comunicacion_linea.FillBycomunicacion_linea(_comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Comunicacion_linea
        End Get
        Set(ByVal Value As comunicacion_linea)
            _Comunicacion_linea = Value
        End Set
    End Property
    Private _lst_NotaPedidoLinea As List(Of nota_pedido_linea)
    Public Property lst_NotaPedidoLinea() As List(Of nota_pedido_linea)
        Get
            ' The empty list created first is immediately replaced by the result of
            ' nota_pedido_linea.FillListByNota_pedido for the current id, so a note not yet
            ' inserted (id 0) queries with 0. The result is cached afterwards; assign Nothing to
            ' force a reload after the id changes.
            If _lst_NotaPedidoLinea Is Nothing Then
                _lst_NotaPedidoLinea = New List(Of nota_pedido_linea)
                _lst_NotaPedidoLinea = nota_pedido_linea.FillListByNota_pedido(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_NotaPedidoLinea
        End Get
        Set(ByVal Value As List(Of nota_pedido_linea))
            _lst_NotaPedidoLinea = Value
        End Set
    End Property
    Private _lst_Presupuesto As List(Of presupuesto)
    Public Property lst_Presupuesto() As List(Of presupuesto)
        Get
            ' Unlike the other lazy members, nothing is loaded from the database here. The first
            ' read yields an empty list that callers fill themselves.
            If _lst_Presupuesto Is Nothing Then
                _lst_Presupuesto = New List(Of presupuesto)

            End If
            Return _lst_Presupuesto
        End Get
        Set(ByVal Value As List(Of presupuesto))
            _lst_Presupuesto = Value
        End Set
    End Property

    ''' <summary>
    ''' The &gt; 0 guard keeps display code from triggering the lazy provider query when no provider
    ''' is linked; it returns an empty string instead.
    ''' </summary>
    Public ReadOnly Property v_ProvRazonSocial() As String
        Get
            If proveedor_id > 0 Then
                Return Proveedor.razon_social
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Destination branch label, taken from the sucursal's own v_EmpresaSucursal. It is loaded
    ''' lazily and only when a destination id is set.
    ''' </summary>
    Public ReadOnly Property v_EmpresaSucursal() As String
        Get
            If sucursal_destino_id > 0 Then
                Return Sucursal_destino.v_EmpresaSucursal
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Origin branch label, with the same guard so a zero id never triggers a load.
    ''' </summary>
    Public ReadOnly Property v_OrigenDescripcion() As String
        Get
            If sucursal_origen_id > 0 Then
                Return Sucursal_origen.v_EmpresaSucursal
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' The provider takes precedence: when proveedor_id &gt; 0 its name is returned even if a
    ''' destination branch is also set. Only otherwise does the destination branch label apply. For
    ''' example, proveedor_id 7 with sucursal_destino_id 3 yields the razon_social of provider 7.
    ''' </summary>
    Public ReadOnly Property v_DestinoDescripcion() As String
        Get
            If proveedor_id > 0 Then
                Return Proveedor.razon_social
            ElseIf sucursal_destino_id > 0 Then
                Return Sucursal_destino.v_EmpresaSucursal
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_FechaCompromiso() As String
        Get
            ' Both Date.MinValue (the Date default) and 1900-01-01 (the constructor's value, which
            ' stays in place when the column is NULL) are shown as blank. Any other value is shown
            ' as its date part converted with CStr, so the format follows the current culture.
            If fecha_compromiso <> Date.MinValue AndAlso fecha_compromiso <> New Date(1900, 1, 1) Then
                Return CStr(fecha_compromiso.Date)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets the defaults that CargarFila leaves in place for NULL columns and that the write
    ''' methods map back to NULL: "" for text, 0 for ids and price, and 1900-01-01 midnight for both
    ''' dates. The dates are assigned from a string and rely on VB's implicit conversion to
    ''' DateTime.
    ''' </summary>
    Public Sub New()
        id = 0
        nro_pedido = ""
        tipo = ""
        fecha_hora = "1900-01-01 00:00:00"
        fecha_compromiso = "1900-01-01 00:00:00"
        descripcion = ""
        observaciones = ""
        anulado = False
        precio = 0.0
        proveedor_id = 0
        sucursal_origen_id = 0
        sucursal_destino_id = 0
        comunicacion_linea_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table, unfiltered and in no specified order. An empty table yields
    ''' an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of nota_pedido)
        Using MyCmd As New MySqlCommand
            Dim _Lista As New List(Of nota_pedido)
            With MyCmd
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                ' DataAdapter.Fill opens the connection if it is closed and closes it again
                ' afterwards. Read paths therefore work on a closed connection, unlike the write
                ' methods, which open it explicitly.
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Builds the WHERE clause piece by piece. "WHERE 1=1" lets each optional filter begin with
    ''' AND, and each filter is added only when its argument differs from its default. The anulado
    ''' filter is always applied, so by default only non-voided notes come back and True returns
    ''' only voided ones, never both together.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection,
                                            Optional nro As String = "",
                                            Optional tipo As String = "",
                                            Optional desde As Date = Nothing,
                                            Optional hasta As Date = Nothing,
                                            Optional sucOrigenId As Integer = 0,
                                            Optional sucDestinoId As Integer = 0,
                                            Optional usuarioId As Integer = 0,
                                            Optional anulados As Boolean = False) As List(Of nota_pedido)
        Using MyCmd As New MySqlCommand
            Dim _Lista As New List(Of nota_pedido)
            With MyCmd
                .CommandText = consulta
                ' This is an inner join: notes whose comunicacion_linea_id has no matching
                ' comunicacion_linea row are left out of every result, even when usuarioId is 0.
                .CommandText += " JOIN comunicacion_linea cl ON cl.id = np.comunicacion_linea_id"
                .CommandText += " WHERE 1=1"
                ' The value is wrapped in % wildcards, so it matches anywhere in the number; for
                ' example, nro "12" matches both "1-0012" and "3-1205". Values go in as
                ' parameters, not spliced into the SQL text.
                If nro.Length > 0 Then
                    .CommandText += " AND np.nro_pedido LIKE ?nro"
                    .Parameters.AddWithValue("nro", "%" & nro & "%")
                End If
                If tipo.Length > 0 Then
                    .CommandText += " AND np.tipo LIKE ?tipo"
                    .Parameters.AddWithValue("tipo", "%" & tipo & "%")
                End If
                ' A Date left at Nothing equals Date.MinValue, and the range applies only when
                ' both ends are given; supplying just one leaves dates unfiltered. Comparing
                ' DATE(np.fecha_hora) drops the time, so notes at any hour of the hasta day still
                ' match.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText += " AND DATE(np.fecha_hora) BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("desde", desde)
                    .Parameters.AddWithValue("hasta", hasta)
                End If
                If sucOrigenId > 0 Then
                    .CommandText += " AND np.sucursal_origen_id=?sucursal_origen_id"
                    .Parameters.AddWithValue("sucursal_origen_id", sucOrigenId)
                End If
                If sucDestinoId > 0 Then
                    .CommandText += " AND np.sucursal_destino_id=?sucursal_destino_id"
                    .Parameters.AddWithValue("sucursal_destino_id", sucDestinoId)
                End If

                ' Filters by the user recorded on the joined communication line, not by any column
                ' of the note itself.
                If usuarioId > 0 Then
                    .CommandText += " AND cl.usuario_id=?usuarioId"
                    .Parameters.AddWithValue("?usuarioId", usuarioId)
                End If

                .CommandText += " AND np.anulado = ?anulados"
                .Parameters.AddWithValue("?anulados", anulados)
                ' Newest notes come first, ordered by creation timestamp.
                .CommandText += " ORDER BY np.fecha_hora desc "
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Computes the next order number for the session's branch. It takes the text after the first
    ''' '-' of each nro_pedido, converts it to an unsigned integer, and returns the maximum plus
    ''' one, or 1 when the branch has no notes. Example: "3-0045" gives LOCATE 2 and LENGTH 6, so
    ''' RIGHT(...,4) is "0045", which is 45, and the result is 46. A value with no '-' gives LOCATE
    ''' 0, so the whole string is converted. The method uses only session state, not this instance's
    ''' fields.
    ''' </summary>
    Public Function ReturnLastNro() As Integer
        Using MyCmd As New MySqlCommand
            With MyCmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' The join on sucursal_origen_id, matched against the branch's nro, makes
                ' numbering separate for each originating branch.
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_pedido, LENGTH(nro_pedido) - LOCATE('-', nro_pedido)),UNSIGNED INTEGER))+1,1) AS nuevo
 FROM nota_pedido n JOIN sucursal s on n.sucursal_origen_id = s.id
 WHERE s.nro =?NroSuc"
                .Parameters.AddWithValue("?NroSuc", ClsVariablesSesion.Instancia.Sucursal.nro)
                ' ExecuteScalar returns an Object that is converted implicitly to Integer; the
                ' IFNULL ensures a value exists even when no rows match.
                Dim NextNro As Integer = .ExecuteScalar
                Return NextNro
            End With
        End Using
    End Function

    ''' <summary>
    ''' The line break inside the string literal separates "FROM nota_pedido" from the appended
    ''' WHERE; removing it would glue the table name to the keyword. The next three functions use
    ''' the same layout.
    ''' </summary>
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido)
        Using MyCmd As New MySqlCommand
            Dim _Lista As New List(Of nota_pedido)
            With MyCmd
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                .CommandText += "WHERE proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the notes that originate from one branch, built the same way as FillListByProveedor.
    ''' </summary>
    Public Shared Function FillListBySucursal_origen(ByVal sucursal_origen_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido)
        Using MyCmd As New MySqlCommand
            Dim _Lista As New List(Of nota_pedido)
            With MyCmd
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                .CommandText += "WHERE sucursal_origen_id = ?sucursal_origen_id"
                .Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the notes addressed to one destination branch, built the same way as
    ''' FillListByProveedor.
    ''' </summary>
    Public Shared Function FillListBySucursal_destino(ByVal sucursal_destino_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido)
        Using MyCmd As New MySqlCommand
            Dim _Lista As New List(Of nota_pedido)
            With MyCmd
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                .CommandText += "WHERE sucursal_destino_id = ?sucursal_destino_id"
                .Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every note tied to a communication line. FillBycomunicacion_linea instead loads only
    ''' the first such note into an existing instance.
    ''' </summary>
    Public Shared Function FillListByComunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido)
        Using MyCmd As New MySqlCommand
            Dim _Lista As New List(Of nota_pedido)
            With MyCmd
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                .CommandText += "WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to Lista without clearing it, adding one new nota_pedido per row in table order. A
    ''' table with no rows leaves the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of nota_pedido))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New nota_pedido
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies only non-NULL columns. On a new object a NULL keeps the constructor default; when
    ''' filling an existing instance through FillBynota_pedido, it keeps the previous value. The row
    ''' must contain every column named here or Item throws, and every query in this class selects
    ''' these same thirteen columns.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As nota_pedido)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        End If
        If Fila.Item("nro_pedido") IsNot DBNull.Value Then
            O.nro_pedido = CStr(Fila.Item("nro_pedido"))
        End If
        If Fila.Item("tipo") IsNot DBNull.Value Then
            O.tipo = CStr(Fila.Item("tipo"))
        End If
        If Fila.Item("fecha_hora") IsNot DBNull.Value Then
            ' The value is turned into text and parsed back, so the round trip depends on the
            ' current culture's date format.
            O.fecha_hora = DateTime.Parse(Fila.Item("fecha_hora").ToString())
        End If
        If Fila.Item("fecha_compromiso") IsNot DBNull.Value Then
            O.fecha_compromiso = DateTime.Parse(Fila.Item("fecha_compromiso").ToString())
        End If
        If Fila.Item("descripcion") IsNot DBNull.Value Then
            O.descripcion = CStr(Fila.Item("descripcion"))
        End If
        If Fila.Item("observaciones") IsNot DBNull.Value Then
            O.observaciones = CStr(Fila.Item("observaciones"))
        End If
        If Fila.Item("anulado") IsNot DBNull.Value Then
            O.anulado = CBool(Fila.Item("anulado"))
        End If
        If Fila.Item("precio") IsNot DBNull.Value Then
            O.precio = CDec(Fila.Item("precio"))
        End If
        If Fila.Item("proveedor_id") IsNot DBNull.Value Then
            O.proveedor_id = CInt(Fila.Item("proveedor_id"))
        End If
        If Fila.Item("sucursal_origen_id") IsNot DBNull.Value Then
            O.sucursal_origen_id = CInt(Fila.Item("sucursal_origen_id"))
        End If
        If Fila.Item("sucursal_destino_id") IsNot DBNull.Value Then
            O.sucursal_destino_id = CInt(Fila.Item("sucursal_destino_id"))
        End If
        If Fila.Item("comunicacion_linea_id") IsNot DBNull.Value Then
            O.comunicacion_linea_id = CInt(Fila.Item("comunicacion_linea_id"))
        End If
    End Sub
    ''' <summary>
    ''' Fills this instance in place from the row with the given id. When no row matches, nothing
    ''' changes, so a miss can only be detected by checking the fields afterwards. Cached related
    ''' objects and lists are not cleared.
    ''' </summary>
    Public Sub FillBynota_pedido(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using MyCmd As New MySqlCommand
            With MyCmd
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id" &
                                " FROM nota_pedido" &
                                " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Loads into this instance the first note found for the communication line. There is no ORDER
    ''' BY, so which note is used when several share the line depends on the server.
    ''' </summary>
    Public Sub FillBycomunicacion_linea(ByVal ComunicacionLineaId As Integer, ByRef _Conexion As MySqlConnection)
        Using MyCmd As New MySqlCommand
            With MyCmd
                .CommandText = consulta
                ' The trailing space in consulta keeps the alias "np" apart from this WHERE.
                .CommandText += "WHERE np.comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", ComunicacionLineaId)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MyCmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the thirteen column values only. Cached Proveedor, branches, communication line,
    ''' lists and EstadoFila are not carried over, so the copy reloads its related data lazily on
    ''' first access.
    ''' </summary>
    Public Function Clone() As nota_pedido
        Dim ObjetoNuevo As New nota_pedido
        With ObjetoNuevo
            .id = id
            .nro_pedido = nro_pedido
            .tipo = tipo
            .fecha_hora = fecha_hora
            .fecha_compromiso = fecha_compromiso
            .descripcion = descripcion
            .observaciones = observaciones
            .anulado = anulado
            .precio = precio
            .proveedor_id = proveedor_id
            .sucursal_origen_id = sucursal_origen_id
            .sucursal_destino_id = sucursal_destino_id
            .comunicacion_linea_id = comunicacion_linea_id
        End With
        Return ObjetoNuevo
    End Function
    ''' <summary>
    ''' Inserts this note as a new row, returns the generated id and stores it in id. When _tran is
    ''' Nothing, the method begins its own transaction and commits or rolls it back. When the caller
    ''' passes a transaction, committing and rolling back are left to the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Myparam As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using MyCmd As New MySqlCommand
            ' Opens the connection only when it is not already open, and does not close it
            ' afterwards, so the caller owns its lifetime.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            MyCmd.Transaction = Transaccion
            MyCmd.Connection = _Conexion
            Try
                With MyCmd
                    .CommandText = "INSERT INTO nota_pedido (nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id)" &
                                                " VALUES (?nro_pedido,?tipo,?fecha_hora,?fecha_compromiso,?descripcion,?observaciones,?anulado,?precio,?proveedor_id,?sucursal_origen_id,?sucursal_destino_id,?comunicacion_linea_id)"
                    Myparam = .Parameters.Add("?nro_pedido", MySqlDbType.VarChar, 20)
                    Myparam.Value = nro_pedido
                    Myparam = .Parameters.Add("?tipo", MySqlDbType.VarChar, 10)
                    ' Each optional column turns its in-memory default into NULL: "" for text,
                    ' 1900-01-01 for fecha_compromiso, and 0 for price, provider and destination
                    ' ids. nro_pedido, fecha_hora, anulado, sucursal_origen_id and
                    ' comunicacion_linea_id are always sent as they are.
                    If tipo = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = tipo
                    End If
                    Myparam = .Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                    Myparam.Value = fecha_hora
                    Myparam = .Parameters.Add("?fecha_compromiso", MySqlDbType.DateTime, 0)
                    If fecha_compromiso = "1900-01-01 00:00:00" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = fecha_compromiso
                    End If
                    Myparam = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                    If descripcion = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = descripcion
                    End If
                    Myparam = .Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                    If observaciones = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = observaciones
                    End If
                    Myparam = .Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                    Myparam.Value = anulado
                    Myparam = .Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                    If precio = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = precio
                    End If
                    Myparam = .Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = proveedor_id
                    End If
                    Myparam = .Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5)
                    ' Sent unchanged even when 0, unlike proveedor_id and sucursal_destino_id.
                    Myparam.Value = sucursal_origen_id
                    Myparam = .Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5)
                    If sucursal_destino_id = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = sucursal_destino_id
                    End If
                    Myparam = .Parameters.Add("?comunicacion_linea_id", MySqlDbType.UInt32, 10)
                    Myparam.Value = comunicacion_linea_id
                    .ExecuteNonQuery()
                    ' Commits only a transaction that this method began itself.
                    If _tran Is Nothing Then
                        Transaccion.Commit()
                    End If

                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If

                ' Rethrown as a plain Exception that carries only the message, so callers cannot
                ' catch MySqlException here. The original type and stack trace are not kept.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute. LastInsertedId is the key generated for the
            ' row just inserted, and it is both stored and returned.
            id = MyCmd.LastInsertedId
            Return MyCmd.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Writes every column of this note over the row whose key is id, using the same NULL mapping
    ''' and transaction rules as Insert. Returns True whenever no exception occurs, including when
    ''' id matches no row and nothing changes.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Myparam As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using MyCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            MyCmd.Transaction = Transaccion
            MyCmd.Connection = _Conexion
            Try
                With MyCmd
                    .CommandText = "UPDATE nota_pedido SET nro_pedido=?nro_pedido,tipo=?tipo,fecha_hora=?fecha_hora,fecha_compromiso=?fecha_compromiso,descripcion=?descripcion,observaciones=?observaciones,anulado=?anulado,precio=?precio,proveedor_id=?proveedor_id,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id,comunicacion_linea_id=?comunicacion_linea_id WHERE id=?id"
                    ' Parameters are bound by name, so adding ?id first does not depend on where
                    ' it appears in the SQL.
                    Myparam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Myparam.Value = id
                    Myparam = .Parameters.Add("?nro_pedido", MySqlDbType.VarChar, 20)
                    Myparam.Value = nro_pedido
                    Myparam = .Parameters.Add("?tipo", MySqlDbType.VarChar, 10)
                    If tipo = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = tipo
                    End If
                    Myparam = .Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                    Myparam.Value = fecha_hora
                    Myparam = .Parameters.Add("?fecha_compromiso", MySqlDbType.DateTime, 0)
                    If fecha_compromiso = "1900-01-01 00:00:00" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = fecha_compromiso
                    End If
                    Myparam = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                    If descripcion = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = descripcion
                    End If
                    Myparam = .Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                    If observaciones = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = observaciones
                    End If
                    Myparam = .Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                    Myparam.Value = anulado
                    Myparam = .Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                    If precio = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = precio
                    End If
                    Myparam = .Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = proveedor_id
                    End If
                    Myparam = .Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5)
                    Myparam.Value = sucursal_origen_id
                    Myparam = .Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5)
                    If sucursal_destino_id = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = sucursal_destino_id
                    End If
                    Myparam = .Parameters.Add("?comunicacion_linea_id", MySqlDbType.UInt32, 10)
                    Myparam.Value = comunicacion_linea_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Transaccion.Commit()
                    End If

                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using

    End Function

    ''' <summary>
    ''' Works as an upsert. With id 0 the key is sent as NULL and the row is inserted with a
    ''' generated key. With a nonzero id, an existing row with that key is overwritten through ON
    ''' DUPLICATE KEY UPDATE, and a missing one is inserted under that id. It uses the same NULL
    ''' mapping and transaction rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Myparam As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using MyCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            MyCmd.Transaction = Transaccion
            MyCmd.Connection = _Conexion
            Try
                With MyCmd
                    .CommandText = "INSERT INTO nota_pedido (id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id)" &
                                                " VALUES (?id,?nro_pedido,?tipo,?fecha_hora,?fecha_compromiso,?descripcion,?observaciones,?anulado,?precio,?proveedor_id,?sucursal_origen_id,?sucursal_destino_id,?comunicacion_linea_id)
 ON DUPLICATE KEY UPDATE nro_pedido=?nro_pedido,tipo=?tipo,fecha_hora=?fecha_hora,fecha_compromiso=?fecha_compromiso,descripcion=?descripcion,observaciones=?observaciones,anulado=?anulado,precio=?precio,proveedor_id=?proveedor_id,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id,comunicacion_linea_id=?comunicacion_linea_id"
                    Myparam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If id = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = id
                    End If
                    Myparam = .Parameters.Add("?nro_pedido", MySqlDbType.VarChar, 20)
                    Myparam.Value = nro_pedido
                    Myparam = .Parameters.Add("?tipo", MySqlDbType.VarChar, 10)
                    If tipo = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = tipo
                    End If
                    Myparam = .Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                    Myparam.Value = fecha_hora
                    Myparam = .Parameters.Add("?fecha_compromiso", MySqlDbType.DateTime, 0)
                    If fecha_compromiso = "1900-01-01 00:00:00" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = fecha_compromiso
                    End If
                    Myparam = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                    If descripcion = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = descripcion
                    End If
                    Myparam = .Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                    If observaciones = "" Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = observaciones
                    End If
                    Myparam = .Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                    Myparam.Value = anulado
                    Myparam = .Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                    If precio = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = precio
                    End If
                    Myparam = .Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = proveedor_id
                    End If
                    Myparam = .Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5)
                    Myparam.Value = sucursal_origen_id
                    Myparam = .Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5)
                    If sucursal_destino_id = 0 Then
                        Myparam.Value = DBNull.Value
                    Else
                        Myparam.Value = sucursal_destino_id
                    End If
                    Myparam = .Parameters.Add("?comunicacion_linea_id", MySqlDbType.UInt32, 10)
                    Myparam.Value = comunicacion_linea_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Transaccion.Commit()
                    End If

                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try
            ' When the driver reports a positive generated id, it replaces id; otherwise the
            ' current id is kept and returned. For example, id 0 leads to an insert and id takes
            ' the new key, while id 15 for an existing row returns 15.
            If MyCmd.LastInsertedId > 0 Then
                id = MyCmd.LastInsertedId
            End If
            Return id
        End Using

    End Function

    ''' <summary>
    ''' Deletes the row whose key is id under the same transaction rules as Insert. Returns True
    ''' whenever no exception occurs, even if no row matched. The in-memory object and its cached
    ''' related data are left untouched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Myparam As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using MyCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            MyCmd.Transaction = Transaccion
            MyCmd.Connection = _Conexion
            Try
                With MyCmd
                    .CommandText = "DELETE FROM nota_pedido WHERE id=?id"
                    Myparam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Myparam.Value = id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Transaccion.Commit()
                    End If

                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                ' As in Insert, only the message of the original error reaches the caller.
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using

    End Function
End Class
