' Maps rows of the tarea table to tarea objects and back. Each read builds a MySqlCommand, fills a
' DataTable through MySqlDataAdapter and passes the rows through CargarLista and CargarFila, which
' leave the column copying to dbTABLAS. Insert, update and delete are handed to dbTABLAS in the
' same way, keyed by the table name from tabla. Related objects (communication line, entity,
' category, users, prefactura, finalization rows) are loaded on first property read and cached in
' private fields, using the session connection from ClsVariablesSesion or the lists held by
' ClsEnumerados. Because of that caching, changing an id property after the related object was
' read leaves the old object in place until its setter replaces it.
Imports MySql.Data.MySqlClient
Imports System.Data.Common

Imports modRecursos
Imports modFunciones

Public Class tarea

    ''' <summary>
    ''' Cache behind vPrefactura; Nothing means not read yet, so the next get runs the lookup.
    ''' </summary>
    Private _vPrefactura As prefactura

#Region "Instancia"
    ''' <summary>
    ''' Backing fields for the mapped properties below; dbTABLAS fills and reads them through those
    ''' properties when loading or saving a row.
    ''' </summary>
    Private _id As Integer
    Private _descripcion As String
    Private _prioridad As Integer
    Private _fecha_hora As Date
    Private _fecha_hora_tarea As DateTime
    Private _fecha_hora_fin As DateTime
    Private _telefono_contacto As String
    Private _observaciones As String
    Private _estado As String
    Private _comunicacion_linea_id As Integer
    Private _entidad_id As Integer
    Private _usuario_id_registro As Integer
    Private _usuario_id_responsable As Integer
    Private _tarea_categoria_id As Integer
    Private _EstadoFila As Char


#End Region

#Region " hijos  ordenados por nombre"
    ''' <summary>
    ''' Cached related objects and child list; each stays Nothing until its property is first read,
    ''' and assigning Nothing through a setter makes the next read load it again.
    ''' </summary>
    Private _Comunicacion_linea As comunicacion_linea
    Private _Entidad As entidad
    Private _Tarea_categoria As tarea_categoria
    Private _Usuario_responsable As usuario
    Private _Usuario_registro As usuario
    Private _lst_TareaTareaFinalizacion As List(Of tarea_tarea_finalizacion)
#End Region

    Public ReadOnly Property usrResponsable As String
        Get
            ' Reading this triggers the lazy lookup in Usuario_responsable, so an id missing from
            ' the cached user list yields the name of an empty usuario.
            Return Me.Usuario_responsable.ApeyNom
        End Get
    End Property

    Public ReadOnly Property usrRegistro As String
        Get
            Return Me.Usuario_registro.ApeyNom
        End Get
    End Property

    ''' <summary>
    ''' Goes through Entidad, which queries the database on the first read when entidad_id is
    ''' positive.
    ''' </summary>
    Public ReadOnly Property EntidadAyN As String
        Get
            Return Me.Entidad.vAyN
        End Get
    End Property

    Public ReadOnly Property TareaCat As String
        Get
            ' Uses the cached category list through Tarea_categoria, so no database query is made
            ' here.
            Return Me.Tarea_categoria.descripcion
        End Get
    End Property


    ''' <summary>
    ''' Esta informacion NO se graba. Configurar con una consulta que ya traiga esto.
    ''' </summary>
    ''' <value>Solo de lectura</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property vSucursal As sucursal
        Get
            ' The first read of Comunicacion_linea loads the line from the database, so this read
            ' can query even though nothing is stored.
            Return Me.Comunicacion_linea.Sucursal
        End Get
    End Property

    ''' <summary>
    ''' Esta informacion NO se graba. Configurar con una consulta que ya traiga esto.
    ''' </summary>
    ''' <value>Solo de lectura</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SucursalNombre As String
        Get
            ' Two lazy steps: the communication line is loaded first, then its Sucursal is read
            ' from it.
            Return vSucursal.nombre
        End Get
    End Property

    ''' <summary> Este atributo en su get debe retornar UNA linea, y ALLÍ llenarla
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property vPrefactura() As prefactura
        Get
            ' The empty prefactura is cached as well, so the query runs at most once per instance
            ' until the setter replaces it. Without a communication line there is no query.
            If _vPrefactura Is Nothing Then
                _vPrefactura = New prefactura
                If comunicacion_linea_id > 0 Then
                    Dim Lista = prefactura.FillListByComunicacion_linea(comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
                    If Lista IsNot Nothing AndAlso Lista.Count = 1 Then
                        _vPrefactura = Lista.First
                    End If
                End If
            End If
            Return _vPrefactura
        End Get
        Set(value As prefactura)
            _vPrefactura = value
        End Set
    End Property

    ''' <summary>
    ''' Reads through vPrefactura, so the first call may run the prefactura query; with no single
    ''' match it reads from the empty prefactura.
    ''' </summary>
    Public ReadOnly Property vUsuarioFechaRegistra As String
        Get
            Return vPrefactura.vUsuarioFechaRegistra
        End Get
    End Property

    Public ReadOnly Property vModificacionesUsuarioFecha As String
        Get
            Return vPrefactura.vModificacionesUsuarioFecha
        End Get
    End Property

    ''' <summary>
    ''' Builds repetition captions from fecha_hora_tarea on every call, so the texts change with the
    ''' task date while the order of the six entries stays fixed.
    ''' </summary>
    Public Function lst_Repeticiones() As List(Of String)

        Dim Lista As New List(Of String)

        With Lista
            .Add("No")
            ' For a task at 14:30 this gives "Diariamente (a las 14:30)".
            .Add("Diariamente (a las " & Me.fecha_hora_tarea.Hour & ":" & Me.fecha_hora_tarea.Minute & ")")
            .Add("De lunes a viernes")
            ' DayOfWeek counts Sunday as 0, so adding 6 and taking Mod 7 gives Monday 0 through
            ' Sunday 6. A Wednesday (3) becomes (3+6) Mod 7 = 2, and that index is looked up in
            ' lstDiasSemana.
            .Add("Mensualmente (el primer " & ClsEnumerados.Instancia.lstDiasSemana((Me.fecha_hora_tarea.DayOfWeek + 6) Mod 7) & ")")
            .Add("Mensualmente (el día " & Me.fecha_hora_tarea.Day & ")")
            .Add("Anualmente (el " & Me.fecha_hora_tarea.Date & ")")

        End With

        Return Lista

    End Function

    ''' <summary>
    ''' Convenience overload without a connection: it passes a Nothing variable, so the overload
    ''' below picks up the session connection.
    ''' </summary>
    Public Shared Function FillListByFilter(Optional ByVal usuario_id_responsable As Integer = 0, Optional ByVal desde As Date = Nothing,
                                      Optional ByVal hasta As Date = Nothing, Optional ByVal estado As String = "", Optional ByVal ordenarFechaTarea As Boolean = False,
                                            Optional Nofinalizadas As Boolean = False, Optional ByVal usuario_id_registro As Integer = 0, Optional ByVal tarea_categoria_id As Integer = 0) As List(Of tarea)
        Dim Conexion As MySqlConnection = Nothing
        Return FillListByFilter(Conexion, usuario_id_responsable, desde, hasta, estado, ordenarFechaTarea, Nofinalizadas, usuario_id_registro, tarea_categoria_id)
    End Function

    ''' <summary>
    ''' Solo se usa en la consulta filtro
    ''' </summary>
    ''' <param name="_Conexion">Tiene que mandar la conexión, porque depende del proceso que llama (del hilo que ejecuta)</param>
    ''' <param name="usuario_id_responsable"></param>
    ''' <param name="desde"></param>
    ''' <param name="hasta"></param>
    ''' <param name="estado"></param>
    ''' <param name="ordenarFechaTarea"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FillListByFilter(Optional ByRef _Conexion As MySqlConnection = Nothing, Optional ByVal usuario_id_responsable As Integer = 0, Optional ByVal desde As Date = Nothing,
                                      Optional ByVal hasta As Date = Nothing, Optional ByVal estado As String = "", Optional ByVal ordenarFechaTarea As Boolean = False,
                                            Optional Nofinalizadas As Boolean = False, Optional ByVal usuario_id_registro As Integer = 0, Optional ByVal tarea_categoria_id As Integer = 0) As List(Of tarea)
        ' Using disposes only the command. The connection belongs to the caller or the session,
        ' and Fill opens it if it is closed and returns it to that state.
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                ' WHERE 1=1 lets every later filter start with AND, whichever of them are present.
                .CommandText = "SELECT " & CAMPOS & " FROM tarea t WHERE 1=1 "

                If usuario_id_responsable <> 0 Then
                    .CommandText += "AND usuario_id_responsable = ?usuario_id_responsable"
                    .Parameters.AddWithValue("usuario_id_responsable", usuario_id_responsable)
                End If

                ' A default Date means no date filter; when one is given, both ends are compared
                ' by calendar day and BETWEEN includes them.
                If desde <> Nothing Then
                    ' DATE() drops the time, so with desde 1 March and hasta 31 March a task
                    ' ending 31 March at 18:00 still matches.
                    .CommandText += " AND DATE(fecha_hora_fin) BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If

                ' Nofinalizadas takes precedence, so estado is ignored when it is True. Rows with
                ' a NULL estado are excluded too, because NULL <> 'FINALIZADA' is not true in SQL.
                If Nofinalizadas Then
                    .CommandText += " AND estado <> 'FINALIZADA'"
                Else
                    If estado <> "" Then
                        .CommandText += " AND estado = ?estado"
                        .Parameters.AddWithValue("estado", estado)
                    End If
                End If

                If usuario_id_registro > 0 Then
                    .CommandText += " AND usuario_id_registro = ?usuario_id_registro"
                    .Parameters.AddWithValue("usuario_id_registro", usuario_id_registro)
                End If

                If tarea_categoria_id > 0 Then
                    .CommandText += " AND tarea_categoria_id = ?tarea_categoria_id"
                    .Parameters.AddWithValue("tarea_categoria_id", tarea_categoria_id)
                End If


                ' Without this flag no ORDER BY is added and the row order is whatever MySQL
                ' returns.
                If ordenarFechaTarea Then
                    .CommandText += " ORDER BY t.fecha_hora_fin"
                End If

                ' _Conexion is ByRef, so when it arrives as Nothing the caller's variable is left
                ' holding the session connection.
                If _Conexion Is Nothing Then
                    _Conexion = ClsVariablesSesion.Instancia.getConn
                End If
                .Connection = _Conexion


                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                ' Each row becomes a new tarea, and CargarLista adds them in DataTable order.
                CargarLista(Dt, Lista)

            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Instance method that uses no instance state. It returns tasks whose category has a parent
    ''' category with one of the given proceso values, excluding the given estado.
    ''' </summary>
    Public Function FillListByProcesos(ByVal tarea_categorias As List(Of tarea_categoria), ByVal ExcluirEstado As String, ByVal desde As Date, ByVal hasta As Date, ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                ' Inner joins drop tasks with no category or whose category has no parent, so
                ' those never appear in the result.
                .CommandText = "SELECT t.* FROM tarea t
 JOIN tarea_categoria tc ON t.tarea_categoria_id = tc.id
 JOIN tarea_categoria tcp ON	tc.tarea_categoria_padre_id=tcp.id
WHERE t.estado <> ?ExcluirEstado"

                ' Builds one OR group with one parameter per category. For ids 3 and 7 it appends
                ' " AND (tcp.proceso= ?Proceso_3 OR tcp.proceso= ?Proceso_7 ) ". With a single
                ' category the first and last checks both hold, so the group opens and closes
                ' around it. With an empty list no proceso filter is added.
                For Each tc As tarea_categoria In tarea_categorias
                    If tc.id = tarea_categorias.First.id Then
                        .CommandText += " AND ("
                    Else
                        .CommandText += " OR "
                    End If
                    .CommandText += "tcp.proceso= ?Proceso_" & tc.id.ToString
                    .Parameters.AddWithValue("?Proceso_" & tc.id.ToString, tc.proceso)
                    If tc.id = tarea_categorias.Last.id Then
                        .CommandText += " ) "
                    End If
                Next
                ' Compares month and day only, so the year is ignored and 15 March matches in
                ' every year. Each day is moved into desde's year and into hasta's year, so a
                ' range crossing the year end, for example 20 December to 10 January, keeps both.
                .CommandText += " AND (CONCAT(YEAR(?desde),DATE_FORMAT(t.fecha_hora_tarea,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta) OR CONCAT(YEAR(?hasta),DATE_FORMAT(t.fecha_hora_tarea,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta)) 
"
                ' The same ?desde and ?hasta parameters serve every place they appear in the date
                ' clause, so each is added once.
                .Parameters.AddWithValue("?ExcluirEstado", ExcluirEstado)
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)

                ' Unlike FillListByFilter, this method does not fall back to the session
                ' connection, so the caller must pass an open or openable connection.
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista
        End Using
    End Function

#Region " Generada con ModMaker"

    ''' <summary>
    ''' Returns the tasks for several communication lines in one query; an empty id list returns an
    ''' empty list without touching the database.
    ''' </summary>
    Public Shared Function FillListByComunicacionLineaIds(ByVal ComunicacionLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            If ComunicacionLineaIds.Count > 0 Then
                Dim certIds = ""
                ' Joins the ids into a comma list: {4, 9, 12} gives "4,9,12," and the Remove call
                ' below trims the trailing comma.
                For Each it As Integer In ComunicacionLineaIds
                    certIds += it & ","
                Next
                certIds = certIds.Remove(certIds.Length - 1)

                With Com
                    ' The ids are placed in the SQL text instead of being bound as parameters.
                    ' They come from an Integer list, so the text can only hold digits, minus
                    ' signs and commas.
                    .CommandText = "SELECT " & CAMPOS & " FROM tarea t
 WHERE t.comunicacion_linea_id IN (" & certIds & ")"

                    .Connection = _Conexion

                    Dim Da As New MySqlDataAdapter(Com)
                    Dim Dt As New DataTable

                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)

                End With

            End If

            Return Lista

        End Using
    End Function

#End Region

#Region "Manejo de Metadata"

    ''' <summary>
    ''' Table name used as the key for every dbTABLAS lookup and operation in this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "tarea"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo As String
        Get
            ' Alias used after the table name in the FROM clauses of the generated queries.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Column names filtered by primary-key and auto-increment flags; Nothing for a flag leaves
    ''' that filter off.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary:=esPrimary, esAutoIncrement:=esAutoIncrement, SoloCamposEntidad:=True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' Column list for every SELECT here except FillListByProcesos, which selects t.*.
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' CargarLista calls this for every row, so each loaded tarea goes through dbTABLAS.Nuevo
    ''' before CargarFila copies the row into it.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Call dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The copy starts as a fully constructed tarea, so Nuevo has run before dbTABLAS.Clone copies
    ''' the values into it.
    ''' </summary>
    Public Function Clone() As tarea
        Dim nuevo = New tarea
        Call dbTABLAS.Clone(Me, tabla, nuevo)
        Return nuevo
    End Function

#Region "Metodos de Selecci CAMBIAR EN CADA TABLA --->"
    ''' <summary>
    ''' Loads every row of the table with no filter and no ORDER BY.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista
        End Using
    End Function

    Public Shared Function FillListByComunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText += "WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)

                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista

        End Using
    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText += "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)

                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista

        End Using
    End Function

    Public Shared Function FillListByTarea_categoria(ByVal tarea_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText += "WHERE tarea_categoria_id = ?tarea_categoria_id"
                .Parameters.AddWithValue("?tarea_categoria_id", tarea_categoria_id)

                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista

        End Using
    End Function

    Public Shared Function FillListByUsuario_registro(ByVal usuario_id_registro As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText += "WHERE usuario_id_registro = ?usuario_id_registro"
                .Parameters.AddWithValue("?usuario_id_registro", usuario_id_registro)

                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista

        End Using
    End Function

    Public Shared Function FillListByUsuario_responsable(ByVal usuario_id_responsable As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText += "WHERE usuario_id_responsable = ?usuario_id_responsable"
                .Parameters.AddWithValue("?usuario_id_responsable", usuario_id_responsable)

                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista

        End Using
    End Function

    ''' <summary>
    ''' Same filter as FillListByUsuario_responsable, plus the exclusion of FINALIZADA rows; NULL
    ''' estado rows are dropped as well.
    ''' </summary>
    Public Shared Function FillListByEnCursoUsuario(ByVal usuario_id_responsable As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea)
        Using Com As New MySqlCommand

            Dim Lista As New List(Of tarea)

            With Com

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText += "WHERE usuario_id_responsable = ?usuario_id_responsable"
                .CommandText += " AND estado <> 'FINALIZADA'"
                .Parameters.AddWithValue("?usuario_id_responsable", usuario_id_responsable)

                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With

            Return Lista

        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it, so rows add to anything already
    ''' there. An empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' dbTABLAS copies the columns of the row into O by table name; no mapping is written out in
    ''' this class.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarea)
        Call dbTABLAS.CargarFila(O, tabla, Fila)

    End Sub

    ''' <summary>
    ''' Loads in place into this instance; when no row has that id, the object keeps its current
    ''' values and no error is raised.
    ''' </summary>
    Public Sub FillBytarea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Com As New MySqlCommand

            With Com

                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable

                Da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    ' Only the first row is used; id is expected to identify a single row.
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With

        End Using
    End Sub

    ''' <summary>
    ''' Stores the value returned by dbTABLAS.Insert in id, so the object carries its new key after
    ''' the insert.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id is overwritten only for a positive result. If dbTABLAS.InsertUpdate returns 0 for a task
    ''' with id 42, id stays 42 and 42 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim result As Integer
        result = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If result > 0 Then
            id = result
        End If
        Return id
    End Function

    ''' <summary>
    ''' The optional transaction is passed through, so a delete can join a larger unit of work with
    ''' other saves.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region


#Region "Properties de Instancia que se mapean"

    ''' <summary>
    ''' Primary key. InsertUpdate and Insert write it back, and lst_TareaTareaFinalizacion uses it
    ''' to find the child rows.
    ''' </summary>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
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

    Public Property prioridad() As Integer
        Get
            Return _prioridad
        End Get
        Set(ByVal value As Integer)
            _prioridad = value
        End Set
    End Property

    Public Property fecha_hora() As Date
        Get
            Return _fecha_hora
        End Get
        Set(ByVal value As Date)
            _fecha_hora = value
        End Set
    End Property

    Public Property fecha_hora_tarea() As DateTime
        Get
            Return _fecha_hora_tarea
        End Get
        Set(ByVal value As DateTime)
            _fecha_hora_tarea = value
        End Set
    End Property

    Public Property fecha_hora_fin() As DateTime
        Get
            Return _fecha_hora_fin
        End Get
        Set(ByVal value As DateTime)
            _fecha_hora_fin = value
        End Set
    End Property

    Public Property telefono_contacto() As String
        Get
            Return _telefono_contacto
        End Get
        Set(ByVal value As String)
            _telefono_contacto = value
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

    Public Property estado() As String
        Get
            Return _estado
        End Get
        Set(ByVal value As String)
            _estado = value
        End Set
    End Property

    ''' <summary>
    ''' Changing this after Comunicacion_linea or vPrefactura has been read does not reload those
    ''' cached objects.
    ''' </summary>
    Public Property comunicacion_linea_id() As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(ByVal value As Integer)
            _comunicacion_linea_id = value
        End Set
    End Property

    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property

    Public Property usuario_id_registro() As Integer
        Get
            Return _usuario_id_registro
        End Get
        Set(ByVal value As Integer)
            _usuario_id_registro = value
        End Set
    End Property

    Public Property usuario_id_responsable() As Integer
        Get
            Return _usuario_id_responsable
        End Get
        Set(ByVal value As Integer)
            _usuario_id_responsable = value
        End Set
    End Property

    Public Property tarea_categoria_id() As Integer
        Get
            Return _tarea_categoria_id
        End Get
        Set(ByVal value As Integer)
            _tarea_categoria_id = value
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

#Region "Properties de Instancia que son padres de la tabla actual"
    ''' <summary>
    ''' Lazy parent load: the first read creates an empty line and fills it from the database only
    ''' when the id is positive; the object is kept for later reads.
    ''' </summary>
    Public Property Comunicacion_linea() As comunicacion_linea
        Get
            If _Comunicacion_linea Is Nothing Then
                _Comunicacion_linea = New comunicacion_linea
                If _comunicacion_linea_id > 0 Then
                    Call _Comunicacion_linea.FillBycomunicacion_linea(_comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Comunicacion_linea
        End Get
        Set(ByVal value As comunicacion_linea)
            _Comunicacion_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as Comunicacion_linea; with entidad_id 0 the cached value is an empty
    ''' entidad, and no query runs.
    ''' </summary>
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then
                    Call _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Public Property Tarea_categoria() As tarea_categoria
        Get
            If _Tarea_categoria Is Nothing Then
                _Tarea_categoria = New tarea_categoria
                ' With id 0 this returns an empty category. So does a positive id missing from the
                ' cached category list. The result is cached from then on.
                If _tarea_categoria_id > 0 Then
                    _Tarea_categoria = If(ClsEnumerados.Instancia.lst_TareaCategoria.FirstOrDefault(Function(tc) tc.id = tarea_categoria_id), _Tarea_categoria)
                End If
            End If

            Return _Tarea_categoria
        End Get
        Set(ByVal value As tarea_categoria)
            _Tarea_categoria = value
        End Set
    End Property


    Public Property Usuario_registro() As usuario
        Get
            If _Usuario_registro Is Nothing Then
                _Usuario_registro = New usuario
                ' A registro id missing from the cached user list, 0 included, gives an empty
                ' usuario. The result is
                ' cached, so later changes to usuario_id_registro do not reload it.
                _Usuario_registro = If(ClsEnumerados.Instancia.lst_Usuario.FirstOrDefault(Function(u) u.id = usuario_id_registro), _Usuario_registro)
            End If

            Return _Usuario_registro
        End Get
        Set(ByVal value As usuario)
            _Usuario_registro = value
        End Set
    End Property

    Public Property Usuario_responsable() As usuario
        Get
            If _Usuario_responsable Is Nothing Then
                _Usuario_responsable = New usuario
                ' Same rule as the registro user: an id missing from the cached user list gives
                ' an empty usuario, and the value is kept after the first read.
                _Usuario_responsable = If(ClsEnumerados.Instancia.lst_Usuario.FirstOrDefault(Function(u) u.id = usuario_id_responsable), _Usuario_responsable)
            End If

            Return _Usuario_responsable
        End Get
        Set(ByVal value As usuario)
            _Usuario_responsable = value
        End Set
    End Property


#End Region

#Region "Properties de Instancia que son hijas de la tabla actual"
    ''' <summary>
    ''' The first read loads the rows whose task is Me.id through the session connection and caches
    ''' them. For an unsaved task the lookup runs with id 0, so after Insert, assign Nothing through
    ''' the setter to force a reload.
    ''' </summary>
    Public Property lst_TareaTareaFinalizacion() As List(Of tarea_tarea_finalizacion)
        Get
            If _lst_TareaTareaFinalizacion Is Nothing Then
                _lst_TareaTareaFinalizacion = tarea_tarea_finalizacion.FillListByTarea(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TareaTareaFinalizacion
        End Get
        Set(value As List(Of tarea_tarea_finalizacion))
            _lst_TareaTareaFinalizacion = value
        End Set
    End Property

#End Region
End Class
