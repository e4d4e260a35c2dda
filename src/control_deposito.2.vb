' Maps rows of the control_deposito table to objects and back. It builds MySQL SELECT queries
' whose rows pass through CargarLista and CargarFila into new instances. It hands insert, update,
' delete and cloning to dbTABLAS, keyed by the table name. Related user, group-deposit and
' difference records are resolved lazily, either from lists on ClsEnumerados.Instancia or by a
' query on the session connection. Derived read-only properties add display text, durations and
' permission checks against the session user. Callers pass an already open connection, and the id
' fields should be set before any related-object property is first read, because the first result
' is kept.
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports dbConn

''' <summary>
''' Instances come from the constructor, from the FillList family (one per returned row) or from
''' Clone; in every case dbTABLAS.Nuevo runs with the table name before any field is loaded.
''' </summary>
Public Class control_deposito

    ' Clase que se usara para todas las operaciones
    ' que tengan que ver con la tabla control_deposito

#Region "     PROPIEDADES"

#Region "PROPIEDADES CAMPOS TABLA"


#Region "         PROPIEDADES DE CAMPOS"
    ''' <summary>
    ''' Primary key; 0 means the record has not been stored yet, which is why
    ''' lst_ControlDepositoDiferencia skips its query while id is 0 and why Insert writes the new
    ''' key back here.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Only the date part is used in vHoraIniciado and vHoraConfirmado, while FillListByFechaGrupo
    ''' matches it by exact equality and vMinutos uses it as the start of a span.
    ''' </summary>
    Private _fecha As Date
    Public Property fecha() As Date
        Get
            Return _fecha
        End Get
        Set(ByVal value As Date)
            _fecha = value
        End Set
    End Property

    ''' <summary>
    ''' Compared with sistema in FillListByDiferencias, where rows with fisico&lt;&gt;sistema are
    ''' the ones with a pending difference.
    ''' </summary>
    Private _fisico As Integer
    Public Property fisico() As Integer
        Get
            Return _fisico
        End Get
        Set(ByVal value As Integer)
            _fisico = value
        End Set
    End Property
    Private _registrado As Integer
    Public Property registrado() As Integer
        Get
            Return _registrado
        End Get
        Set(ByVal value As Integer)
            _registrado = value
        End Set
    End Property
    ''' <summary>
    ''' Counterpart of fisico in the fisico&lt;&gt;sistema filter of FillListByDiferencias.
    ''' </summary>
    Private _sistema As Integer
    Public Property sistema() As Integer
        Get
            Return _sistema
        End Get
        Set(ByVal value As Integer)
            _sistema = value
        End Set
    End Property
    ''' <summary>
    ''' Left at the Date default until the count starts; vIniciado tests exactly that.
    ''' </summary>
    Private _iniciado As Date
    Public Property iniciado() As Date
        Get
            Return _iniciado
        End Get
        Set(ByVal value As Date)
            _iniciado = value
        End Set
    End Property
    ''' <summary>
    ''' Left at the Date default until confirmation; vConfirmado, vDuracion and vMinutos all depend
    ''' on telling that default apart from a real time.
    ''' </summary>
    Private _confirmado As Date
    Public Property confirmado() As Date
        Get
            Return _confirmado
        End Get
        Set(ByVal value As Date)
            _confirmado = value
        End Set
    End Property

    ''' <summary>
    ''' 0 means no counting user is assigned; the permission properties treat that case separately
    ''' from a match with the session user.
    ''' </summary>
    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property
    ''' <summary>
    ''' Used together with deposito_id to find the group-deposit link only when grupo_linea_id is 0.
    ''' </summary>
    Private _grupo_dep_id As Integer
    Public Property grupo_dep_id() As Integer
        Get
            Return _grupo_dep_id
        End Get
        Set(ByVal value As Integer)
            _grupo_dep_id = value
        End Set
    End Property
    Private _deposito_id As Integer
    Public Property deposito_id() As Integer
        Get
            Return _deposito_id
        End Get
        Set(ByVal value As Integer)
            _deposito_id = value
        End Set
    End Property

    ''' <summary>
    ''' When positive, it is matched against the id of a grupo_dep_deposito and takes priority over
    ''' the grupo_dep_id plus deposito_id pair.
    ''' </summary>
    Private _grupo_linea_id As Integer
    Public Property grupo_linea_id() As Integer
        Get
            Return _grupo_linea_id
        End Get
        Set(ByVal value As Integer)
            _grupo_linea_id = value
        End Set
    End Property
    Private _responsable_id As Integer
    Public Property responsable_id() As Integer
        Get
            Return _responsable_id
        End Get
        Set(ByVal value As Integer)
            _responsable_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property


#End Region

    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            ' The first read stores either the matching user or an empty placeholder, and later
            ' reads return that stored object even if usuario_id changes afterwards; assign
            ' Nothing through the setter to force a new lookup.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then
                    Dim d As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                    If d IsNot Nothing Then
                        _Usuario = d
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Grupo_dep_deposito As grupo_dep_deposito
    Public Property Grupo_dep_deposito() As grupo_dep_deposito
        Get
            If _Grupo_dep_deposito Is Nothing Then
                _Grupo_dep_deposito = New grupo_dep_deposito
                ' Lookup order: first by grupo_linea_id; only if that is 0, by the pair
                ' grupo_dep_id and deposito_id, which both must be positive. If nothing matches,
                ' an empty grupo_dep_deposito is kept, so the display properties below read from
                ' that placeholder instead of failing on Nothing.
                If grupo_linea_id > 0 Then
                    Dim d As grupo_dep_deposito = ClsEnumerados.Instancia.lst_DepositosGrupoSucursal.Find(Function(gd) gd.id = grupo_linea_id)
                    If d IsNot Nothing Then
                        _Grupo_dep_deposito = d
                    End If
                Else
                    If grupo_dep_id > 0 And deposito_id > 0 Then
                        Dim g As grupo_dep_deposito = ClsEnumerados.Instancia.lst_DepositosGrupoSucursal.Find(Function(gd) gd.grupo_dep_id = grupo_dep_id And gd.deposito_id = deposito_id)
                        If g IsNot Nothing Then
                            _Grupo_dep_deposito = g
                        End If
                    End If
                End If
            End If
            Return _Grupo_dep_deposito
        End Get
        Set(ByVal value As grupo_dep_deposito)
            _Grupo_dep_deposito = value
        End Set
    End Property

    Private _Responsable As usuario
    Public Property Responsable() As usuario
        Get
            ' Same lazy pattern as Usuario but keyed by responsable_id; a placeholder stays stored
            ' once created.
            If _Responsable Is Nothing Then
                _Responsable = New usuario
                If responsable_id > 0 Then
                    Dim d As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = responsable_id)
                    If d IsNot Nothing Then
                        _Responsable = d
                    End If
                End If
            End If
            Return _Responsable
        End Get
        Set(ByVal value As usuario)
            _Responsable = value
        End Set
    End Property

    Private _lst_ControlDepositoDiferencia As List(Of control_deposito_diferencia)
    Public Property lst_ControlDepositoDiferencia() As List(Of control_deposito_diferencia)
        Get
            ' Queries the differences through the session connection only for stored records. An
            ' object read before Insert keeps its empty list after being saved, until the setter
            ' replaces it.
            If _lst_ControlDepositoDiferencia Is Nothing Then
                _lst_ControlDepositoDiferencia = New List(Of control_deposito_diferencia)

                If id > 0 Then
                    _lst_ControlDepositoDiferencia = control_deposito_diferencia.FillListByControl_deposito(id, ClsVariablesSesion.Instancia.getConn)
                End If

            End If
            Return _lst_ControlDepositoDiferencia
        End Get
        Set(ByVal value As List(Of control_deposito_diferencia))
            _lst_ControlDepositoDiferencia = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' The table name is the key passed to every dbTABLAS helper and appears in the FROM clause of
    ''' the generic queries.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            tabla = "control_deposito"
        End Get
    End Property
    ''' <summary>
    ''' Placed right after the table name in the FROM clauses of FillList, FillListByUsuario,
    ''' FillListByGrupo_dep_deposito and FillBycontrol_deposito.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    ''' <summary>
    ''' Column list used in every SELECT of this class, so the rows handed to CargarFila carry the
    ''' columns dbTABLAS expects for this table.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region


#Region "CONSTRUCTOR"

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

#End Region


#Region "FUNCIONES Y PROCEDIMIENTOS ESTANDARIZADAS"

#Region "  Filllist"

    '''<summary>Devuelve una Lista de Objetos :control_deposito </summary>
    '''<param name="_Conexion">Conexion abierta </param>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of control_deposito)
        ' Unfiltered: returns every row of the table, and an empty list when it has none.
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With Comm
                .CommandText = "SELECT " & CAMPOS & _
                                " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    '''<summary>Devuelve una Lista de Objetos:control_deposito  por: usuario_id </summary>
    '''<param name="_Conexion">Conexion abierta </param>
    Public Shared Function FillListByUsuario(ByRef _Conexion As MySqlConnection, ByVal usuario_id As Integer) As List(Of control_deposito)
        ' The id is sent as a parameter, not concatenated into the SQL text.
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    '''<summary>Devuelve una Lista de Objetos:control_deposito  por: grupo_dep_id , deposito_id </summary>
    '''<param name="_Conexion">Conexion abierta </param>
    Public Shared Function FillListByGrupo_dep_deposito(ByRef _Conexion As MySqlConnection, ByVal grupo_dep_id As Integer, ByVal deposito_id As Integer) As List(Of control_deposito)
        ' Both conditions must hold, so the result covers one deposit inside one group.
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE grupo_dep_id = ?grupo_dep_id AND deposito_id=?deposito_id"
                .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

#Region "     FUNCIONES PRIVADAS"

    ''' <summary>
    ''' Appends to the list the caller passes in instead of creating one. An empty table leaves that
    ''' list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of control_deposito))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows()
                Dim O As New control_deposito
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' All column-to-property mapping is done by dbTABLAS.CargarFila for this table name; this
    ''' wrapper only fixes the table argument.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As control_deposito)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
#End Region

#End Region

#Region "  FillByKey"


    ''' <summary>
    ''' Actualiza las propiedades de la clase con valores de la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexion abierta</param>
    ''' <param name="Id">Parametro</param>
    ''' <remarks></remarks>
    Public Sub FillBycontrol_deposito(ByRef _Conexion As MySqlConnection, ByVal Id As Integer)
        ' Loads into the current instance. When no row has that id, the object keeps its previous
        ' values and no error is raised, so callers cannot tell a miss from a hit except by
        ' checking the fields.
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

#End Region


#Region "  Clone - Insert - Update - InsertUpdate - Delete"

    ''' <summary>
    ''' Devuelve una copia de la Clase 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Clone() As control_deposito
        ' A fresh instance goes through the constructor, so Nuevo runs before dbTABLAS.Clone
        ' copies the values across.
        Dim NewObj As New control_deposito
        dbTABLAS.Clone(Me, tabla, NewObj)
        Return NewObj
    End Function

    '''<summary>Inserta un registro en la tabla actual y devuelve el Ultimo ID asignado 
    '''Los valores son tomados de las propiedades del Objeto</summary>
    '''<param name="_Conexion">Conexion abierta </param>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Whatever dbTABLAS.Insert returns overwrites id, so the object now points at the new row;
        ' this is what lets lst_ControlDepositoDiferencia start querying afterwards.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    '''<summary>Actualiza todos los campos (menos PRIMARY KEY)
    '''Los valores son tomados de las propiedades del Objeto</summary>
    '''<param name="_Conexion">Conexion abierta </param>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    '''<summary>Inserta o Actualiza todos los campos y devuelve el id del registro </summary>
    '''<param name="_Conexion">Conexion abierta </param>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' id is replaced only when the helper returns a positive value. Example: an existing
        ' record with id 15 and a result of 0 keeps id 15 and returns 15.
        Dim intResp As Integer
        intResp = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If intResp > 0 Then id = intResp
        Return id
    End Function

    '''<summary>Elimina un registro por: PRIMARY KEY devuelve true si pudo eliminarlo 
    '''Los valores son tomados de las propiedades del Objeto</summary>
    '''<param name="_Conexion">Conexion abierta </param>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Takes the key from the object's own properties, so id must be set before calling.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region
#End Region

#Region " Funciones Custom"

    ''' <summary>
    ''' No guard here: with no matching group-deposit link, this returns the orden of the empty
    ''' placeholder.
    ''' </summary>
    Public ReadOnly Property v_deposito_orden As Integer
        Get
            Return Grupo_dep_deposito.orden
        End Get
    End Property

    Public ReadOnly Property v_deposito_nombre As String
        Get
            ' The guard checks deposito_id, but the link itself may have been found through
            ' grupo_linea_id; with deposito_id at 0 the text is empty even if such a link exists.
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.nombre
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_deposito_descripcion As String
        Get
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.descripcion
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_deposito_NombreDesc As String
        Get
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.v_NombreDesc
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_sector_nombre As String
        Get
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.Sector.nombre
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_usuarioAyN As String
        Get
            ' Returns empty text for an unassigned record instead of reading the placeholder user.
            If usuario_id > 0 Then
                Return Usuario.vAyN
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike v_usuarioAyN, there is no id check, so an unassigned record yields the user name of
    ''' the empty placeholder.
    ''' </summary>
    Public ReadOnly Property vUsuario As String
        Get
            Return Usuario.usuario
        End Get
    End Property
    Public ReadOnly Property vResponsable As String
        Get
            Return Responsable.usuario
        End Get
    End Property

    Public ReadOnly Property vGrupo As String
        Get
            Return Grupo_dep_deposito.Grupo_dep.descripcion
        End Get
    End Property

    Public ReadOnly Property vDetalleUsuarioConto As String
        Get
            ' A confirmed count shows the start time, not the confirmation time, before the user
            ' name, as in "09:15 " followed by the name. An unconfirmed one shows the "(pendiente)
            ' " prefix instead.
            If vConfirmado Then
                Return vHoraIniciado & " " & vUsuario
            Else
                Return "(pendiente) " & vUsuario
            End If
        End Get
    End Property

    Public ReadOnly Property vHoraConfirmado As String
        Get
            If vConfirmado Then
                ' If confirmation happened on the same calendar day as fecha, only "HH:mm" is
                ' shown, such as "14:05". Otherwise the culture's short date-and-time pattern "g"
                ' is used, so the day is visible.
                If fecha.Date = confirmado.Date Then Return confirmado.ToString("HH:mm") Else Return confirmado.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vHoraIniciado As String
        Get
            If vIniciado Then
                ' Same rule as vHoraConfirmado, applied to the start time: same day as fecha gives
                ' "HH:mm", another day gives the short date-and-time pattern.
                If fecha.Date = iniciado.Date Then Return iniciado.ToString("HH:mm") Else Return iniciado.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sums vDuracion over the list. Unconfirmed items add zero, and an empty list gives a zero
    ''' TimeSpan.
    ''' </summary>
    Public Shared ReadOnly Property vDuracion(lstCD As List(Of control_deposito)) As TimeSpan
        Get
            Dim total As New TimeSpan
            For Each CD As control_deposito In lstCD
                total += CD.vDuracion
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property vDuracion() As TimeSpan
        Get
            Dim duracion As TimeSpan
            ' Only confirmed counts have a duration. For example, iniciado at 10:00 and confirmado
            ' at 10:45 give 45 minutes; the result relies on iniciado having been set as well.
            If vConfirmado Then
                duracion = confirmado - iniciado
            Else
                duracion = New TimeSpan
            End If

            Return duracion
        End Get
    End Property

    Public Shared ReadOnly Property vMinutos(lstCD As List(Of control_deposito)) As Decimal
        Get
            ' FindAll returns a new list, so the caller's list is not filtered. The start is the
            ' fecha of the first confirmed item in list order, not the earliest one. The end is
            ' the latest confirmado. Example: first fecha at 08:00 and latest confirmation at
            ' 09:30 give 90. With no confirmed items the result is 0.
            lstCD = lstCD.FindAll(Function(x) x.vConfirmado)
            If lstCD.Count > 0 Then
                Dim desde As Date = lstCD.First.fecha
                Dim hasta As Date = lstCD.Max(Function(x) x.confirmado)

                ' DateDiff with DateInterval.Minute counts minute boundaries crossed, and the Long
                ' result is widened to Decimal.
                Return DateDiff(DateInterval.Minute, desde, hasta)
            Else
                Return New Decimal

            End If
        End Get
    End Property


    Public ReadOnly Property vConfirmado As Boolean
        Get
            ' Any value other than what dbCOLUMNS reports as the default for the Date type counts
            ' as confirmed. This keeps the test in step with the value the data layer uses for an
            ' empty date.
            Return confirmado <> dbCOLUMNS.getDefaultValue(confirmado.GetType)
        End Get
    End Property

    Public ReadOnly Property vIniciado As Boolean
        Get
            Return iniciado <> dbCOLUMNS.getDefaultValue(iniciado.GetType)
        End Get
    End Property

    ''' <summary>
    ''' Transfer is offered only for an unconfirmed record with no counting user, and only to the
    ''' session user who is its responsible.
    ''' </summary>
    Public ReadOnly Property vSePuedeTransferir As Boolean
        Get
            Return usuario_id = 0 And Not Me.vConfirmado And responsable_id = ClsVariablesSesion.Instancia.Usuario.id
        End Get
    End Property

    Public ReadOnly Property vSePuedeDeshacerTransferencia As Boolean
        Get

            ' Undo is offered only after a transfer, meaning a counting user differs from the
            ' responsable. The record must still be unconfirmed, and only the responsable may undo
            ' it.
            Return usuario_id > 0 And responsable_id > 0 And usuario_id <> responsable_id And Not Me.vConfirmado And responsable_id = ClsVariablesSesion.Instancia.Usuario.id
        End Get
    End Property

    Public ReadOnly Property vSePuedeConfirmar As Boolean
        Get
            ' Because of the parentheses, a record assigned to the session user qualifies whether
            ' or not it is already confirmed. An unassigned record qualifies only while
            ' unconfirmed. Example: usuario_id 7 equal to the session user and already confirmed
            ' gives True.
            Return (Not Me.vConfirmado And usuario_id = 0) Or usuario_id = ClsVariablesSesion.Instancia.Usuario.id
        End Get
    End Property

    Public ReadOnly Property vSePuedeDeshacerConfirmacion As Boolean
        Get
            ' Mirror of vSePuedeConfirmar: an unassigned record qualifies only once confirmed, and
            ' one assigned to the session user always qualifies.
            Return (Me.vConfirmado And usuario_id = 0) Or usuario_id = ClsVariablesSesion.Instancia.Usuario.id
        End Get
    End Property

    Private _vUsuarioAgrupa As usuario
    ''' <summary>
    ''' Never filled by this class from the data; it holds whatever a caller assigns and otherwise
    ''' returns an empty usuario created on first read.
    ''' </summary>
    Public Property vUsuarioAgrupa() As usuario
        Get
            If _vUsuarioAgrupa Is Nothing Then
                _vUsuarioAgrupa = New usuario
            End If
            Return _vUsuarioAgrupa
        End Get
        Set(ByVal value As usuario)
            _vUsuarioAgrupa = value
        End Set
    End Property

    Public Function GetStockSistemaActual() As Integer
        ' clearStockActual is called on the same Deposito object before vStockActual is read from
        ' it. Both go through Grupo_dep_deposito, so the deposit is whichever one the link lookup
        ' resolved.
        Me.Grupo_dep_deposito.Deposito.clearStockActual()
        Return Me.Grupo_dep_deposito.Deposito.vStockActual
    End Function

    ''' <summary>
    ''' Esta función filtra el historial de diferencias
    ''' controladas
    ''' </summary>
    ''' <param name="_Conexion"></param>
    ''' <param name="desde"></param>
    ''' <param name="hasta"></param>
    ''' <param name="grupo_dep_id"></param>
    ''' <param name="usuario_id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillListByFecha(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date, Optional ByVal grupo_dep_id As Integer = 0, Optional ByVal usuario_id As Integer = 0) As List(Of control_deposito)

        Using Comm As New MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With Comm
                ' This query and the ones below name the table with the fixed alias c instead of
                ' using tabla and prefijo, because the joins and conditions refer to c.
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito c" & vbCrLf

                ' With a group, only that group filters the rows. Without one, deposits are joined
                ' to sectors so rows are limited to the branch of the session.
                If grupo_dep_id > 0 Then
                    .CommandText += " WHERE c.grupo_dep_id=?grupo_dep_id"
                    .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                Else
                    .CommandText += "JOIN deposito d ON d.id=c.deposito_id" & vbCrLf
                    .CommandText += "JOIN sector s ON s.id=d.sector_id" & vbCrLf
                    .CommandText += " WHERE s.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia().Sucursal.id)
                End If

                ' Both branches end with a WHERE clause, so this AND always follows a condition.
                ' DATE() drops the time, and BETWEEN includes both ends, so a range of one day
                ' returns every row on that day.
                .CommandText += " AND DATE(c.fecha) BETWEEN ?desde AND ?hasta"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)

                If usuario_id > 0 Then
                    ' The single parameter is matched against both columns, so a user sees records
                    ' they counted and records they are responsible for.
                    .CommandText += " AND (c.usuario_id=?usuario_id OR c.responsable_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByDiferencias(ByRef _Conexion As MySqlConnection, Optional ByVal grupo_dep_id As Integer = 0, Optional ByVal usuario_id As Integer = 0) As List(Of control_deposito)

        Using Comm As New MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito c" & vbCrLf

                ' With a group, every row of that group is returned. The fisico<>sistema test and
                ' the exclusion of records already in control_deposito_diferencia are applied only
                ' in the branch without a group.
                If grupo_dep_id > 0 Then
                    .CommandText += " WHERE c.grupo_dep_id=?grupo_dep_id"
                    .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                Else
                    .CommandText += "JOIN deposito d ON d.id=c.deposito_id" & vbCrLf
                    .CommandText += "JOIN sector s ON s.id=d.sector_id" & vbCrLf
                    .CommandText += " WHERE c.fisico<>c.sistema AND s.sucursal_id=?sucursal_id AND c.id NOT IN (SELECT control_deposito_id FROM control_deposito_diferencia)"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia().Sucursal.id)
                End If

                ' As in FillListByFecha, the user may appear as the counting user or as the
                ' responsable; the AND relies on both branches above having opened a WHERE clause.
                If usuario_id > 0 Then
                    .CommandText += " AND (c.usuario_id=?usuario_id OR c.responsable_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' esta función filtra los treegridRows 
    ''' del recepcionBandejaEntradaTreeGrid
    ''' </summary>
    ''' <param name="_Conexion"></param>
    ''' <param name="fecha"></param>
    ''' <param name="grupo_dep_id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillListByFechaGrupo(ByRef _Conexion As MySqlConnection, ByVal fecha As Date, ByVal grupo_dep_id As Integer) As List(Of control_deposito)

        Using Comm As New MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito c" & vbCrLf
                .CommandText += " WHERE c.grupo_dep_id=?grupo_dep_id"
                .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)

                ' Exact comparison on fecha, so a stored time component must match the parameter
                ' too, unlike the DATE() range used in FillListByFecha.
                .CommandText += " AND c.fecha=?fecha"

                .Parameters.AddWithValue("?fecha", fecha)

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Esta función solo se usa para acomodar el orden de la lista
    ''' inicial con el provinente de ls base de datos
    ''' </summary>
    ''' <param name="ControlDepositoIDs"></param>
    ''' <param name="_Conexion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillListByIds(ControlDepositoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of control_deposito)
        Using Comm As New MySqlCommand

            Dim Lista As New List(Of control_deposito)

            Dim filtro As String
            ' An empty id list returns an empty result without running any query.
            If ControlDepositoIDs.Count > 0 Then
                With Comm
                    ' The ids are integers joined into the text. Example: ids 4 and 9 build "4,9,"
                    ' and the trailing comma is removed to give "IN (4,9)".
                    For Each id As Integer In ControlDepositoIDs
                        filtro += id & ","
                    Next
                    filtro = filtro.Remove(filtro.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM control_deposito c " & vbCrLf
                    .CommandText += " WHERE id IN (" & filtro & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            ' Rows come back in the database's order, not the order of ControlDepositoIDs, and ids
            ' with no row are simply absent from the result.
            Return Lista
        End Using
    End Function

#Region "     FUNCIONES PRIVADAS"
#End Region

#End Region

End Class
