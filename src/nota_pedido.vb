' Maps rows of the nota_pedido table to objects and back through MySQL commands. The shared
' FillList methods and the instance FillBy methods run a SELECT into a DataTable. CargarLista and
' CargarFila then copy each row's non-null columns onto new or existing objects. Related supplier,
' branch, communication-line and line records load lazily on first read through the session
' connection from ClsVariablesSesion, and the v_ properties turn them into display text. Insert,
' Update, InsertUpdate and Delete write the fields back, joining a caller's transaction when one
' is passed and otherwise opening and finishing their own.
Imports MySql.Data.MySqlClient
Public Class nota_pedido
    ''' <summary>
    ''' Shared column list with the alias np. It ends in a space so callers can append a JOIN or
    ''' WHERE straight after it; FillListByFilter and FillBycomunicacion_linea build on it, while
    ''' the other queries spell out their own column list without the alias.
    ''' </summary>
    Private Const consulta As String = "SELECT np.id,np.nro_pedido,np.tipo,np.fecha_hora,np.fecha_compromiso,np.descripcion,np.observaciones,np.anulado,np.precio,np.proveedor_id,np.sucursal_origen_id,np.sucursal_destino_id,np.comunicacion_linea_id FROM nota_pedido np "

''' <summary>
''' Builds the WHERE clause piece by piece from whichever filters are set. Empty strings, zero ids
''' and default dates skip their condition, so a call with only a connection returns every
''' non-annulled note that has a matching comunicacion_linea row. Results come newest first by
''' fecha_hora.
''' </summary>
Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional nro As String = "", Optional tipo As String = "", Optional desde As DateTime = Nothing, Optional hasta As DateTime = Nothing, Optional sucOrigenId As Integer = 0, Optional sucDestinoId As Integer = 0, Optional usuarioId As Integer = 0, Optional anulados As Boolean = False) As List(Of nota_pedido)
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Result As New List(Of nota_pedido)
            With MiComando
                .CommandText = consulta

                ' Inner join: notes whose comunicacion_linea_id has no matching row drop out of
                ' every result of this method, even when usuarioId is not used as a filter.
                .CommandText &= " JOIN comunicacion_linea cl ON cl.id = np.comunicacion_linea_id"
                ' The always-true condition lets each later filter be appended with AND, whichever
                ' filters came before it.
                .CommandText &= " WHERE 1=1"
                If nro.Length > 0 Then
                    ' Substring match: nro "125" is sent as %125% and matches both 0003-00000125
                    ' and 0125-00000001.
                    .CommandText &= " AND np.nro_pedido LIKE ?nro"
                    .Parameters.AddWithValue("nro", "%" & nro & "%")
                End If

                If tipo.Length > 0 Then
                    ' Also a substring match, so a short tipo value matches every longer tipo that
                    ' contains it.
                    .CommandText &= " AND np.tipo LIKE ?tipo"
                    .Parameters.AddWithValue("tipo", "%" & tipo & "%")
                End If
                ' Both bounds must be set; a DateTime left at Nothing equals DateTime.MinValue,
                ' and if either bound is missing no date condition is added at all.
                If desde <> Nothing And hasta <> Nothing Then
                    ' DATE() drops the time of fecha_hora so rows compare by day; desde is
                    ' truncated to midnight with .Date, while hasta is sent with whatever time it
                    ' carries.
                    .CommandText &= " AND DATE(np.fecha_hora) BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("desde", desde.Date)
                    .Parameters.AddWithValue("hasta", hasta)
                End If
                If sucOrigenId > 0 Then
                    .CommandText &= " AND np.sucursal_origen_id=?sucursal_origen_id"
                    .Parameters.AddWithValue("sucursal_origen_id", sucOrigenId)
                End If
                If sucDestinoId > 0 Then
                    .CommandText &= " AND np.sucursal_destino_id=?sucursal_destino_id"
                    .Parameters.AddWithValue("sucursal_destino_id", sucDestinoId)
                End If
                If usuarioId > 0 Then
                    ' Filters on the user stored on the joined comunicacion_linea row, not on a
                    ' column of nota_pedido.
                    .CommandText &= " AND cl.usuario_id=?usuarioId"
                    .Parameters.AddWithValue("?usuarioId", usuarioId)
                End If

                ' Always applied, so the flag selects rather than adds: False keeps only active
                ' notes and True keeps only annulled ones.
                .CommandText &= " AND np.anulado = ?anulados"
                .Parameters.AddWithValue("?anulados", anulados)

                .CommandText &= " ORDER BY np.fecha_hora desc "

                .Connection = _Conexion
                ' The adapter opens the connection itself when it is closed and closes it again
                ' after filling, so callers may pass a closed connection here.
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                ' CargarLista appends to Result, which stays empty when no row matched.
                CargarLista(Dt, Result)

            End With
            Return Result
        End Using
    End Function

    ''' <summary>
    ''' Returns empty text for a note without a supplier; otherwise the first read of Proveedor here
    ''' may hit the database.
    ''' </summary>
    ReadOnly Property v_ProvRazonSocial As String
        Get
            If proveedor_id > 0 Then
                Return Proveedor.razon_social
            Else : Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Text for the destination branch taken from that branch's own v_EmpresaSucursal, or empty
    ''' when sucursal_destino_id is 0, which avoids a lazy load for id 0.
    ''' </summary>
    ReadOnly Property v_EmpresaSucursal As String
        Get
            If sucursal_destino_id > 0 Then
                Return Sucursal_destino.v_EmpresaSucursal
            Else : Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as v_EmpresaSucursal but for the origin branch.
    ''' </summary>
    ReadOnly Property v_OrigenDescripcion As String
        Get
            If sucursal_origen_id > 0 Then
                Return Sucursal_origen.v_EmpresaSucursal
            Else : Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Supplier takes priority: a note with both proveedor_id and sucursal_destino_id set shows the
    ''' supplier name, and the branch is used only when proveedor_id is 0.
    ''' </summary>
    ReadOnly Property v_DestinoDescripcion As String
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

    ReadOnly Property v_FechaCompromiso() As String
        Get
            ' Treats both DateTime.MinValue (Nothing) and the 1900-01-01 sentinel set by New as no
            ' date; the string literal is implicitly converted to DateTime for the comparison.
            If fecha_compromiso <> Nothing AndAlso fecha_compromiso <> "1900-01-01 00:00:00" Then
                ' .Date is a midnight value, and VB's conversion of a midnight Date to String
                ' shows only the date part in the current culture's format.
                Return fecha_compromiso.Date
            Else : Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Computes the next order sequence number for the branch held in the session, counting only
    ''' notes whose origin branch has that branch's nro.
    ''' </summary>
    Function ReturnLastNro() As Integer
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            With MiComando
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' Takes the text after the first '-' of nro_pedido, converts it to an unsigned
                ' integer and adds 1 to the maximum. Example: 0003-00000125 has LENGTH 13 and
                ' LOCATE 5, so RIGHT keeps 8 characters, 00000125, giving 125 and a result of 126.
                ' With no matching notes MAX is NULL and IFNULL yields 1. A value without '-' has
                ' LOCATE 0, so the whole string is converted.
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_pedido, LENGTH(nro_pedido) - LOCATE('-', nro_pedido)),UNSIGNED INTEGER))+1,1) AS nuevo
 FROM nota_pedido n JOIN sucursal s on n.sucursal_origen_id = s.id
 WHERE s.nro =?NroSuc"
                .Parameters.AddWithValue("?NroSuc", ClsVariablesSesion.Instancia.Sucursal.nro)
                ' ExecuteScalar does not open the connection the way the data adapter does, so the
                ' session connection must already be open when this is called.
                Return CInt(.ExecuteScalar())
            End With
        End Using
    End Function


    ''' <summary>
    ''' Loads into this instance the first note linked to the given communication line. With no
    ''' match the object keeps its current values; unlike FillListByFilter, no join to
    ''' comunicacion_linea is made.
    ''' </summary>
    Sub FillBycomunicacion_linea(ComunicacionLineaId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            With MiComando
                .CommandText = consulta
                With MiComando
                    ' No leading space is needed because consulta already ends with one.
                    .CommandText &= "WHERE np.comunicacion_linea_id = ?comunicacion_linea_id"
                    .Parameters.AddWithValue("?comunicacion_linea_id", ComunicacionLineaId)
                End With
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                ' When several notes share the line, only the first returned row is used, and no
                ' ORDER BY fixes which row that is.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With

        End Using


    End Sub


#Region "Variables"
    ''' <summary>
    ''' Backing fields for the columns of nota_pedido; New gives them the defaults that the write
    ''' methods read as absent values.
    ''' </summary>
    Private _id As Integer
    Private _nro_pedido As String
    Private _tipo As String
    Private _fecha_hora As DateTime
    Private _fecha_compromiso As DateTime
    Private _descripcion As String
    Private _observaciones As String
    Private _anulado As Boolean
    Private _precio As Decimal
    Private _proveedor_id As Integer
    Private _sucursal_origen_id As Integer
    Private _sucursal_destino_id As Integer
    Private _comunicacion_linea_id As Integer
    ''' <summary>
    ''' Held only in memory: New, CargarFila, Clone and the write methods never touch it, so it
    ''' keeps the default Char until a caller sets it.
    ''' </summary>
    Private _EstadoFila As Char
#End Region

#Region "Propiedades"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property nro_pedido() As String
        Get
            Return _nro_pedido
        End Get
        Set(ByVal value As String)
            _nro_pedido = value
        End Set
    End Property
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Public Property fecha_hora() As DateTime
        Get
            Return _fecha_hora
        End Get
        Set(ByVal value As DateTime)
            _fecha_hora = value
        End Set
    End Property
    ''' <summary>
    ''' The 1900-01-01 00:00:00 value set by New means no commitment date; the write methods send it
    ''' as NULL and v_FechaCompromiso shows it as empty text.
    ''' </summary>
    Public Property fecha_compromiso() As DateTime
        Get
            Return _fecha_compromiso
        End Get
        Set(ByVal value As DateTime)
            _fecha_compromiso = value
        End Set
    End Property
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal value As String)
            _observaciones = value
        End Set
    End Property
    Public Property anulado() As Boolean
        Get
            Return _anulado
        End Get
        Set(ByVal value As Boolean)
            _anulado = value
        End Set
    End Property
    Public Property precio() As Decimal
        Get
            Return _precio
        End Get
        Set(ByVal value As Decimal)
            _precio = value
        End Set
    End Property
    Public Property proveedor_id() As Integer
        Get
            Return _proveedor_id
        End Get
        Set(ByVal value As Integer)
            _proveedor_id = value
        End Set
    End Property
    Public Property sucursal_origen_id() As Integer
        Get
            Return _sucursal_origen_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_origen_id = value
        End Set
    End Property
    Public Property sucursal_destino_id() As Integer
        Get
            Return _sucursal_destino_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_destino_id = value
        End Set
    End Property
    Public Property comunicacion_linea_id() As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(ByVal value As Integer)
            _comunicacion_linea_id = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
#End Region

#Region "Propiedades Extendidas"

    Private _Proveedor As proveedor
    ''' <summary>
    ''' Cached supplier, created and filled from proveedor_id through the session connection on
    ''' first read. Changing proveedor_id afterwards does not reload it; assigning Nothing makes the
    ''' next read load it again.
    ''' </summary>
    Public Property Proveedor As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor()
                ' v_ProvRazonSocial and v_DestinoDescripcion check proveedor_id first, so they
                ' never reach this load for id 0, but a direct read of Proveedor does.
                _Proveedor.FillByproveedor(Me._proveedor_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proveedor
        End Get
        Set(value As proveedor)
            _Proveedor = value
        End Set
    End Property

    Private _Sucursal_origen As sucursal
    ''' <summary>
    ''' Same lazy pattern for the origin branch, keyed by sucursal_origen_id at the moment of first
    ''' read.
    ''' </summary>
    Public Property Sucursal_origen As sucursal
        Get
            If _Sucursal_origen Is Nothing Then
                _Sucursal_origen = New sucursal()
                _Sucursal_origen.FillBysucursal(Me._sucursal_origen_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal_origen
        End Get
        Set(value As sucursal)
            _Sucursal_origen = value
        End Set
    End Property

    Private _Sucursal_destino As sucursal
    ''' <summary>
    ''' Same lazy pattern for the destination branch; v_EmpresaSucursal and v_DestinoDescripcion
    ''' read it only when sucursal_destino_id is above 0.
    ''' </summary>
    Public Property Sucursal_destino As sucursal
        Get
            If _Sucursal_destino Is Nothing Then
                _Sucursal_destino = New sucursal()
                _Sucursal_destino.FillBysucursal(Me._sucursal_destino_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal_destino
        End Get
        Set(value As sucursal)
            _Sucursal_destino = value
        End Set
    End Property

    Private _Comunicacion_linea As comunicacion_linea
    ''' <summary>
    ''' Same lazy pattern for the communication line; the object is cached after the first read even
    ''' if no row matched.
    ''' </summary>
    Public Property Comunicacion_linea As comunicacion_linea
        Get
            If _Comunicacion_linea Is Nothing Then
                _Comunicacion_linea = New comunicacion_linea()
                _Comunicacion_linea.FillBycomunicacion_linea(Me._comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Comunicacion_linea
        End Get
        Set(value As comunicacion_linea)
            _Comunicacion_linea = value
        End Set
    End Property

    Private _lst_NotaPedidoLinea As List(Of nota_pedido_linea)
    ''' <summary>
    ''' Lines are fetched by this note's id on first read, so a read before Insert sets id queries
    ''' with id 0. Whatever list comes back, empty included, is cached and not fetched again.
    ''' </summary>
    Public Property lst_NotaPedidoLinea As List(Of nota_pedido_linea)
        Get
            If _lst_NotaPedidoLinea Is Nothing Then
                _lst_NotaPedidoLinea = nota_pedido_linea.FillListByNota_pedido(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_NotaPedidoLinea
        End Get
        Set(value As List(Of nota_pedido_linea))
            _lst_NotaPedidoLinea = value
        End Set
    End Property

    Private _lst_Presupuesto As List(Of presupuesto)
    ''' <summary>
    ''' Never read from the database here: the first read creates an empty list that callers fill or
    ''' replace through the setter.
    ''' </summary>
    Public Property lst_Presupuesto As List(Of presupuesto)
        Get
            If _lst_Presupuesto Is Nothing Then
                _lst_Presupuesto = New List(Of presupuesto)
            End If
            Return _lst_Presupuesto
        End Get
        Set(value As List(Of presupuesto))
            _lst_Presupuesto = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Defaults double as absence markers: empty strings, zeros and the 1900-01-01 date are what
    ''' Insert, Update and InsertUpdate turn into NULL for the optional columns. The date literals
    ''' are converted from String to DateTime on assignment.
    ''' </summary>
    Sub New()
        Me.id = 0
        Me.nro_pedido = ""
        Me.tipo = ""
        Me.fecha_hora = "1900-01-01 00:00:00"
        Me.fecha_compromiso = "1900-01-01 00:00:00"
        Me.descripcion = ""
        Me.observaciones = ""
        Me.anulado = False
        Me.precio = 0
        Me.proveedor_id = 0
        Me.sucursal_origen_id = 0
        Me.sucursal_destino_id = 0
        Me.comunicacion_linea_id = 0
    End Sub


#Region "Funciones Generadas"
    ''' <summary>
    ''' Every row of the table, with no filter and no ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of nota_pedido)
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Result As New List(Of nota_pedido)
            With MiComando
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido"

                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, Result)

            End With
            Return Result
        End Using
    End Function
    ''' <summary>
    ''' The other FillListBy methods follow the same shape: the string literal ends in a line break,
    ''' which separates nota_pedido from the appended WHERE.
    ''' </summary>
    Public Shared Function FillListByProveedor(proveedor_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of nota_pedido)
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Result As New List(Of nota_pedido)
            With MiComando
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                With MiComando
                    ' Plain equality on the id, so passing 0 matches only rows whose column holds
                    ' 0, not those holding NULL.
                    .CommandText &= "WHERE proveedor_id = ?proveedor_id"
                    .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                End With
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, Result)

            End With
            Return Result
        End Using
    End Function
    Public Shared Function FillListBySucursal_origen(sucursal_origen_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of nota_pedido)
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Result As New List(Of nota_pedido)
            With MiComando
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                With MiComando
                    .CommandText &= "WHERE sucursal_origen_id = ?sucursal_origen_id"
                    .Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)
                End With
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, Result)

            End With
            Return Result
        End Using
    End Function
    Public Shared Function FillListBySucursal_destino(sucursal_destino_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of nota_pedido)
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Result As New List(Of nota_pedido)
            With MiComando
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                With MiComando
                    .CommandText &= "WHERE sucursal_destino_id = ?sucursal_destino_id"
                    .Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)
                End With
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, Result)

            End With
            Return Result
        End Using
    End Function
    Public Shared Function FillListByComunicacion_linea(comunicacion_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of nota_pedido)
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Result As New List(Of nota_pedido)
            With MiComando
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido
"
                With MiComando
                    .CommandText &= "WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                    .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)
                End With
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, Result)

            End With
            Return Result
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per row to the caller's list; items already in the list are kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of nota_pedido))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim RegTmp As New nota_pedido
                CargarFila(Fila, RegTmp)
                Lista.Add(RegTmp)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each non-null column onto O. A NULL column leaves whatever O already held, which for
    ''' a new object is the default from New, so a NULL tipo reads back as empty and a NULL
    ''' fecha_compromiso as the 1900 sentinel. Values are assigned through late-bound conversion
    ''' from the column's Object value.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As nota_pedido)

        If Fila("id") IsNot System.DBNull.Value Then
            O.id = Fila("id")
        End If
        If Fila("nro_pedido") IsNot System.DBNull.Value Then
            O.nro_pedido = Fila("nro_pedido")
        End If
        If Fila("tipo") IsNot System.DBNull.Value Then
            O.tipo = Fila("tipo")
        End If
        If Fila("fecha_hora") IsNot System.DBNull.Value Then
            ' Dates go through their text form and are parsed again using the current culture's
            ' date format.
            O.fecha_hora = DateTime.Parse(Fila("fecha_hora").ToString())
        End If
        If Fila("fecha_compromiso") IsNot System.DBNull.Value Then
            O.fecha_compromiso = DateTime.Parse(Fila("fecha_compromiso").ToString())
        End If
        If Fila("descripcion") IsNot System.DBNull.Value Then
            O.descripcion = Fila("descripcion")
        End If
        If Fila("observaciones") IsNot System.DBNull.Value Then
            O.observaciones = Fila("observaciones")
        End If
        If Fila("anulado") IsNot System.DBNull.Value Then
            O.anulado = Fila("anulado")
        End If
        If Fila("precio") IsNot System.DBNull.Value Then
            O.precio = Fila("precio")
        End If
        If Fila("proveedor_id") IsNot System.DBNull.Value Then
            O.proveedor_id = Fila("proveedor_id")
        End If
        If Fila("sucursal_origen_id") IsNot System.DBNull.Value Then
            O.sucursal_origen_id = Fila("sucursal_origen_id")
        End If
        If Fila("sucursal_destino_id") IsNot System.DBNull.Value Then
            O.sucursal_destino_id = Fila("sucursal_destino_id")
        End If
        If Fila("comunicacion_linea_id") IsNot System.DBNull.Value Then
            O.comunicacion_linea_id = Fila("comunicacion_linea_id")
        End If

    End Sub


    ''' <summary>
    ''' Fills this instance from the row with the given id; if none exists the instance is left
    ''' unchanged, so a new object whose id is still 0 afterwards found no row.
    ''' </summary>
    Sub FillBynota_pedido(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            With MiComando
                .CommandText = "SELECT id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id FROM nota_pedido WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(MiComando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With

        End Using

    End Sub


    ''' <summary>
    ''' Copies the thirteen column values only; cached related objects, the line and presupuesto
    ''' lists and EstadoFila are not copied, so the clone loads its own related records on first
    ''' read.
    ''' </summary>
    Public Function Clone() As nota_pedido
        Dim _nota_pedido As New nota_pedido
        _nota_pedido.id = Me.id
        _nota_pedido.nro_pedido = Me.nro_pedido
        _nota_pedido.tipo = Me.tipo
        _nota_pedido.fecha_hora = Me.fecha_hora
        _nota_pedido.fecha_compromiso = Me.fecha_compromiso
        _nota_pedido.descripcion = Me.descripcion
        _nota_pedido.observaciones = Me.observaciones
        _nota_pedido.anulado = Me.anulado
        _nota_pedido.precio = Me.precio
        _nota_pedido.proveedor_id = Me.proveedor_id
        _nota_pedido.sucursal_origen_id = Me.sucursal_origen_id
        _nota_pedido.sucursal_destino_id = Me.sucursal_destino_id
        _nota_pedido.comunicacion_linea_id = Me.comunicacion_linea_id

        Return _nota_pedido
    End Function

    ''' <summary>
    ''' Inserts the current values and stores the generated key in id. The connection is opened when
    ''' closed. Without a caller transaction the method begins, commits or rolls back its own; with
    ''' one it only enlists the command and leaves commit or rollback to the caller. Failures reach
    ''' the caller as a plain Exception carrying only the original message.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim MiPara As New MySql.Data.MySqlClient.MySqlParameter

        Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran_local = _Conexion.BeginTransaction
            Else
                _tran_local = _tran
            End If
            MiComando.Transaction = _tran_local
            MiComando.Connection = _Conexion
            Try
                MiComando.CommandText = "INSERT INTO nota_pedido (nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id) VALUES (?nro_pedido,?tipo,?fecha_hora,?fecha_compromiso,?descripcion,?observaciones,?anulado,?precio,?proveedor_id,?sucursal_origen_id,?sucursal_destino_id,?comunicacion_linea_id)"

                ' nro_pedido is written as it is, empty string included, unlike the optional text
                ' columns below.
                MiPara = MiComando.Parameters.Add("?nro_pedido", MySqlDbType.VarChar, 20)
                MiPara.Value = Me.nro_pedido
                MiPara = MiComando.Parameters.Add("?tipo", MySqlDbType.VarChar, 10)
                ' Empty tipo, descripcion and observaciones, a zero precio and a zero proveedor_id
                ' or sucursal_destino_id are stored as NULL; CargarFila maps those NULLs back to
                ' the same defaults.
                If Me.tipo = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.tipo
                End If
                MiPara = MiComando.Parameters.Add("?fecha_hora", MySqlDbType.DateTime)
                MiPara.Value = Me.fecha_hora
                MiPara = MiComando.Parameters.Add("?fecha_compromiso", MySqlDbType.DateTime)
                ' The 1900 sentinel from New becomes NULL; fecha_hora has no such mapping and is
                ' written even while it still holds the sentinel.
                If Me.fecha_compromiso = "1900-01-01 00:00:00" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.fecha_compromiso
                End If
                MiPara = MiComando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                If Me.descripcion = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.descripcion
                End If
                MiPara = MiComando.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If Me.observaciones = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.observaciones
                End If
                MiPara = MiComando.Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                MiPara.Value = Me.anulado
                MiPara = MiComando.Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                ' A precio of exactly 0 cannot be told apart from an absent one and is written as
                ' NULL.
                If Me.precio = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.precio
                End If
                MiPara = MiComando.Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                If Me.proveedor_id = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.proveedor_id
                End If
                MiPara = MiComando.Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5)
                ' sucursal_origen_id is always written, so a zero goes to the table as 0 rather
                ' than NULL; the same holds for comunicacion_linea_id below.
                MiPara.Value = Me.sucursal_origen_id
                MiPara = MiComando.Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5)
                If Me.sucursal_destino_id = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.sucursal_destino_id
                End If
                MiPara = MiComando.Parameters.Add("?comunicacion_linea_id", MySqlDbType.UInt32, 10)
                MiPara.Value = Me.comunicacion_linea_id

                MiComando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _tran_local.Commit()
                End If
            Catch ex As Exception
                ' Rolls back only a transaction this method began; a caller's transaction is left
                ' for the caller to end.
                If _tran Is Nothing Then
                    _tran_local.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when no exception was thrown, after the local commit, so id changes
            ' only on success.
            Me.id = MiComando.LastInsertedId
            Return MiComando.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id matches, using the same NULL mapping and
    ''' transaction rules as Insert. Returns True whenever no exception occurs, including when no
    ''' row had that id.
    ''' </summary>
    Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim MiPara As New MySql.Data.MySqlClient.MySqlParameter

        Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran_local = _Conexion.BeginTransaction
            Else
                _tran_local = _tran
            End If
            MiComando.Transaction = _tran_local
            MiComando.Connection = _Conexion
            Try
                MiComando.CommandText = ("UPDATE nota_pedido SET nro_pedido=?nro_pedido,tipo=?tipo,fecha_hora=?fecha_hora,fecha_compromiso=?fecha_compromiso,descripcion=?descripcion,observaciones=?observaciones,anulado=?anulado,precio=?precio,proveedor_id=?proveedor_id,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id,comunicacion_linea_id=?comunicacion_linea_id WHERE id=?id")
                ' Parameters are matched by name, so adding ?id before the others does not affect
                ' where it lands in the SQL.
                MiPara = MiComando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                MiPara.Value = Me.id
                MiPara = MiComando.Parameters.Add("?nro_pedido", MySqlDbType.VarChar, 20)
                MiPara.Value = Me.nro_pedido
                MiPara = MiComando.Parameters.Add("?tipo", MySqlDbType.VarChar, 10)
                If Me.tipo = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.tipo
                End If
                MiPara = MiComando.Parameters.Add("?fecha_hora", MySqlDbType.DateTime)
                MiPara.Value = Me.fecha_hora
                MiPara = MiComando.Parameters.Add("?fecha_compromiso", MySqlDbType.DateTime)
                If Me.fecha_compromiso = "1900-01-01 00:00:00" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.fecha_compromiso
                End If
                MiPara = MiComando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                If Me.descripcion = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.descripcion
                End If
                MiPara = MiComando.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If Me.observaciones = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.observaciones
                End If
                MiPara = MiComando.Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                MiPara.Value = Me.anulado
                MiPara = MiComando.Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                If Me.precio = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.precio
                End If
                MiPara = MiComando.Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                If Me.proveedor_id = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.proveedor_id
                End If
                MiPara = MiComando.Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5)
                MiPara.Value = Me.sucursal_origen_id
                MiPara = MiComando.Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5)
                If Me.sucursal_destino_id = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.sucursal_destino_id
                End If
                MiPara = MiComando.Parameters.Add("?comunicacion_linea_id", MySqlDbType.UInt32, 10)
                MiPara.Value = Me.comunicacion_linea_id


                MiComando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _tran_local.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _tran_local.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert with the same NULL mapping and transaction rules as Insert. An id of 0 is sent as
    ''' NULL, leaving the key to the table; a nonzero id updates the existing row with that key in
    ''' place, or inserts a row with that exact id when none exists.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim MiPara As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction
        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran_local = _Conexion.BeginTransaction
            Else
                _tran_local = _tran
            End If
            MiComando.Transaction = _tran_local
            MiComando.Connection = _Conexion
            Try
                MiComando.CommandText = "INSERT INTO nota_pedido (id,nro_pedido,tipo,fecha_hora,fecha_compromiso,descripcion,observaciones,anulado,precio,proveedor_id,sucursal_origen_id,sucursal_destino_id,comunicacion_linea_id) VALUES (?id,?nro_pedido,?tipo,?fecha_hora,?fecha_compromiso,?descripcion,?observaciones,?anulado,?precio,?proveedor_id,?sucursal_origen_id,?sucursal_destino_id,?comunicacion_linea_id)
 ON DUPLICATE KEY UPDATE nro_pedido=?nro_pedido,tipo=?tipo,fecha_hora=?fecha_hora,fecha_compromiso=?fecha_compromiso,descripcion=?descripcion,observaciones=?observaciones,anulado=?anulado,precio=?precio,proveedor_id=?proveedor_id,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id,comunicacion_linea_id=?comunicacion_linea_id"
                MiPara = MiComando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' Unlike Update, this id goes through the zero-to-NULL mapping, which is what lets
                ' one method serve both new and existing notes.
                If Me.id = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.id
                End If
                MiPara = MiComando.Parameters.Add("?nro_pedido", MySqlDbType.VarChar, 20)
                MiPara.Value = Me.nro_pedido
                MiPara = MiComando.Parameters.Add("?tipo", MySqlDbType.VarChar, 10)
                If Me.tipo = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.tipo
                End If
                MiPara = MiComando.Parameters.Add("?fecha_hora", MySqlDbType.DateTime)
                MiPara.Value = Me.fecha_hora
                MiPara = MiComando.Parameters.Add("?fecha_compromiso", MySqlDbType.DateTime)
                If Me.fecha_compromiso = "1900-01-01 00:00:00" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.fecha_compromiso
                End If
                MiPara = MiComando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                If Me.descripcion = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.descripcion
                End If
                MiPara = MiComando.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If Me.observaciones = "" Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.observaciones
                End If
                MiPara = MiComando.Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                MiPara.Value = Me.anulado
                MiPara = MiComando.Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                If Me.precio = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.precio
                End If
                MiPara = MiComando.Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                If Me.proveedor_id = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.proveedor_id
                End If
                MiPara = MiComando.Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5)
                MiPara.Value = Me.sucursal_origen_id
                MiPara = MiComando.Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5)
                If Me.sucursal_destino_id = 0 Then
                    MiPara.Value = DBNull.Value
                Else
                    MiPara.Value = Me.sucursal_destino_id
                End If
                MiPara = MiComando.Parameters.Add("?comunicacion_linea_id", MySqlDbType.UInt32, 10)
                MiPara.Value = Me.comunicacion_linea_id

                MiComando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _tran_local.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _tran_local.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Replaces id only when the driver reports a positive inserted key; otherwise the id
            ' already held is returned.
            If MiComando.LastInsertedId > 0 Then Me.id = MiComando.LastInsertedId
            Return Me.id
        End Using

    End Function

    ''' <summary>
    ''' Removes the row with this id under the same transaction rules as Insert. Returns True even
    ''' when no row matched, and leaves the object's fields and cached related objects as they were.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim MiPara As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tran_local As MySql.Data.MySqlClient.MySqlTransaction

        Using MiComando As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tran_local = _Conexion.BeginTransaction
            Else
                _tran_local = _tran
            End If
            MiComando.Transaction = _tran_local
            MiComando.Connection = _Conexion
            Try
                MiComando.CommandText = "DELETE FROM nota_pedido WHERE id=?id"
                MiComando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id

                MiComando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _tran_local.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _tran_local.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region
End Class
