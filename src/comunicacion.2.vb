' Maps rows of the MySQL comunicacion table to objects and builds the queries that read them.
' Every list query fills a DataTable, and CargarLista then turns each row into an object through
' CargarFila. Insert, update and delete pass the object and the table name to dbTABLAS. Related
' objects load lazily on first access and stay cached: category and state come from the in-memory
' lists in ClsEnumerados, while the entity, dialogue lines and audit rows are queried on the
' session connection. The filter queries also read session state: the company's branch id string
' and the current user id.
Imports System.Drawing.Bitmap
Imports modEntities.ClsVariablesSesion
Imports modEntities.ClsEnumerados
Imports MySql.Data.MySqlClient
Imports System.Linq
Imports Newtonsoft
Imports Newtonsoft.Json
Imports modFunciones
Imports modFunciones.FuncUtiles
Imports System.Text.RegularExpressions

''' <summary>
''' Both the lazy getters and the queries rely on an id of 0 meaning "none": the constructor sets
''' it, and the getters skip lookups for it.
''' </summary>
Public Class comunicacion
    Public Property id As Integer
    Public Property fecha_hora As DateTime
    Public Property calificacion As Decimal
    Public Property entidad_id As Integer
    Public Property comunicacion_estado_id As Integer
    Public Property comunicacion_cat_id As Integer
    Public Property fecha_vencimiento As DateTime

    ''' <summary>
    ''' Neither CargarFila nor Clone sets or copies this flag, so any value it holds comes from
    ''' outside these methods.
    ''' </summary>
    Public Property EstadoFila As Char


    Public Property Comunicacion_cat As comunicacion_cat
        Get
            ' The value is cached after the first read, so a later change to comunicacion_cat_id
            ' has no effect until the setter is given Nothing, which forces a new lookup.
            If _Comunicacion_cat Is Nothing Then
                _Comunicacion_cat = New comunicacion_cat
                ' An id of 0 or less, or an id missing from lst_ComunicacionCat, leaves an empty
                ' comunicacion_cat rather than Nothing, so callers such as DescripcionCat never
                ' see a null here.
                If Me.comunicacion_cat_id > 0 Then
                    Dim ent As comunicacion_cat = ClsEnumerados.Instancia.lst_ComunicacionCat.Find(Function(x) x.id = comunicacion_cat_id)
                    If ent IsNot Nothing Then
                        _Comunicacion_cat = ent
                    End If
                End If
            End If
            Return _Comunicacion_cat
        End Get
        Set(value As comunicacion_cat)
            _Comunicacion_cat = value
        End Set
    End Property
    Private _Comunicacion_cat As comunicacion_cat

    Public Property Comunicacion_estado As comunicacion_estado
        Get
            ' Works like Comunicacion_cat: the first read builds an empty object, replaces it with
            ' the cached state whose id matches, and keeps the result until the setter is given
            ' Nothing.
            If _Comunicacion_estado Is Nothing Then
                _Comunicacion_estado = New comunicacion_estado
                If Me.comunicacion_estado_id > 0 Then
                    Dim ent As comunicacion_estado = ClsEnumerados.Instancia.lst_ComunicacionEstado.Find(Function(x) x.id = comunicacion_estado_id)
                    If ent IsNot Nothing Then
                        _Comunicacion_estado = ent
                    End If
                End If
            End If
            Return _Comunicacion_estado
        End Get
        Set(value As comunicacion_estado)
            _Comunicacion_estado = value
        End Set
    End Property
    Private _Comunicacion_estado As comunicacion_estado

    Public Property Entidad As entidad
        Get
            ' Unlike the category and state getters, this one queries the database even when the
            ' id is 0. _entidad_id is the backing field of the entidad_id auto-property, so both
            ' hold the same value.
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get

        Set(value As entidad)
            _Entidad = value
        End Set
    End Property
    Private _Entidad As entidad

    Public Property lst_ComunicacionLinea As List(Of comunicacion_linea)
        Get
            ' The lines are loaded once. A new object with id 0 gets an empty list and runs no
            ' query.
            If _lst_ComunicacionLinea Is Nothing Then
                _lst_ComunicacionLinea = New List(Of comunicacion_linea)
                If id > 0 Then
                    _lst_ComunicacionLinea = comunicacion_linea.FillListByComunicacion(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ComunicacionLinea
        End Get

        Set(value As List(Of comunicacion_linea))
            _lst_ComunicacionLinea = value
        End Set
    End Property
    Private _lst_ComunicacionLinea As List(Of comunicacion_linea)

    Public Property lst_Auditoria As List(Of auditoria)
        Get
            If _lst_Auditoria Is Nothing Then
                _lst_Auditoria = New List(Of auditoria)
                ' The list is fetched even when id is 0, and it stays cached until the setter is
                ' given Nothing.
                _lst_Auditoria = auditoria.FillListByComunicacion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Auditoria
        End Get

        Set(value As List(Of auditoria))
            _lst_Auditoria = value
        End Set
    End Property
    Private _lst_Auditoria As List(Of auditoria)

    'NO CAMBIAR NADA DE ACA PARA ABAJO!!
    Private Shared ReadOnly Property tabla As String
        Get
            ' Table name passed to dbTABLAS for column lookups and for every insert, update and
            ' delete.
            Return "comunicacion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' First letter of the table name, "c". It is used as the table alias, and the filter
            ' queries below hard-code "c." in their conditions, so the two must stay in step.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            ' Returns column names for this table. The Nullable flags narrow the list to
            ' primary-key or auto-increment columns, and Nothing leaves that criterion unapplied.
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Column list taken from dbTABLAS and placed after SELECT in most queries, so every
            ' reader returns the columns CargarFila expects.
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property


    ''' <summary>
    ''' Constructor nuevo objeto vacio con valores por defecto.
    ''' Si NO quiero que tenga valores por defecto dejarlo vacio para que ponga lo que dice el DEFAULT de MySQL
    ''' Si SI quiero que tenga valores por defecto cargarlo en este constructor
    ''' </summary>
    Public Sub New()
        ' Zero ids make the lazy getters skip their lookups. The 1900 date stands for an unset
        ' timestamp.
        Me.id = 0
        Me.fecha_hora = "1900-01-01 00:00:00"
        Me.comunicacion_estado_id = 0
        Me.calificacion = 0.00
        Me.entidad_id = 0
        Me.comunicacion_cat_id = 0
        Me.fecha_vencimiento = "1900-01-01 00:00:00"
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                ' This method names its columns explicitly instead of using CAMPOS, so a new
                ' column would have to be added here as well as in CargarFila.
                .CommandText = "SELECT id,fecha_hora,calificacion,entidad_id,comunicacion_cat_id,comunicacion_estado_id,fecha_vencimiento FROM comunicacion"
                .Connection = _Conexion
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByComunicacion_cat(comunicacion_cat_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                ' The alias c is appended after the table name, and the category id is bound as a
                ' parameter.
                .CommandText = "SELECT " & CAMPOS & " FROM comunicacion " & prefijo & vbCrLf
                .CommandText += "WHERE comunicacion_cat_id = ?comunicacion_cat_id"
                _Comando.Parameters.AddWithValue("?comunicacion_cat_id", comunicacion_cat_id)
                .Connection = _Conexion
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function


    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                ' Same shape as FillListByComunicacion_cat, filtered on the issuing entity.
                .CommandText = "SELECT " & CAMPOS & " FROM comunicacion " & prefijo & vbCrLf
                .CommandText += "WHERE entidad_id = ?entidad_id"
                _Comando.Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given without clearing it. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comunicacion))
        If Not Dt.Rows.Count > 0 Then
            Exit Sub
        End If
        For Each dr As DataRow In Dt.Rows
            Dim k As New comunicacion
            CargarFila(dr, k)
            Lista.Add(k)
        Next
    End Sub

    ''' <summary>
    ''' Columns holding DBNull keep the value set by the constructor, so a null date stays at the
    ''' 1900 default and a null id stays 0.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comunicacion)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id")
        ' The date is rebuilt by parsing the text form of the column value instead of casting it.
        If Fila("fecha_hora") IsNot DBNull.Value Then O.fecha_hora = DateTime.Parse(Fila("fecha_hora").ToString())
        If Fila("calificacion") IsNot DBNull.Value Then O.calificacion = Fila("calificacion")
        If Fila("entidad_id") IsNot DBNull.Value Then O.entidad_id = Fila("entidad_id")
        If Fila("comunicacion_cat_id") IsNot DBNull.Value Then O.comunicacion_cat_id = Fila("comunicacion_cat_id")
        If Fila("comunicacion_estado_id") IsNot DBNull.Value Then O.comunicacion_estado_id = Fila("comunicacion_estado_id")
        If Fila("fecha_vencimiento") IsNot DBNull.Value Then O.fecha_vencimiento = DateTime.Parse(Fila("fecha_vencimiento").ToString())
    End Sub
    ''' <summary>
    ''' Refills this instance in place. When no row matches, every field keeps its previous value.
    ''' Cached related objects are not reset, so they can still refer to the row loaded before.
    ''' </summary>
    Public Sub FillBycomunicacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM comunicacion " & prefijo & " WHERE id=?id"
                .Connection = _Conexion
                ' The parameter is named "id" without the "?" used in the SQL; the connector
                ' matches it to ?id either way.
                .Parameters.AddWithValue("id", Id)
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Row As DataRow = Dt.Rows(0)
                    CargarFila(Row, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the seven column fields. The clone's related objects start empty and load lazily
    ''' from its own ids.
    ''' </summary>
    Public Function Clone() As comunicacion
        Dim n As New comunicacion
        With n
            .id = Me.id
            .fecha_hora = Me.fecha_hora
            .calificacion = Me.calificacion
            .entidad_id = Me.entidad_id
            .comunicacion_cat_id = Me.comunicacion_cat_id
            .comunicacion_estado_id = Me.comunicacion_estado_id
            .fecha_vencimiento = Me.fecha_vencimiento
        End With
        Return n
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Whatever dbTABLAS.Insert returns is stored as this object's id and returned to the
        ' caller.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A result of 0 or less keeps the current id, so a plain update of an existing row still
        ' returns that row's id.
        Dim k As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If k > 0 Then
            id = k
        End If
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Deletion is left to dbTABLAS, using this object and the table name.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function


    'FUNCIONES SOBRE ESTA TABLA------
    Public ReadOnly Property DescripcionCat() As String
        Get
            ' Reading this triggers the lazy category lookup. An unknown category yields the empty
            ' comunicacion_cat built by the getter.
            Return Comunicacion_cat.descripcion.Trim()
        End Get
    End Property

    Public ReadOnly Property PerteneceCat() As String
        Get
            Return Comunicacion_cat.pertenece.Trim()
        End Get
    End Property

    Public ReadOnly Property CantDialogos() As String
        Get
            ' Reading the count loads all lines from the database on first use. The result is the
            ' count as text, for example "3".
            Return lst_ComunicacionLinea.Count.ToString()
        End Get
    End Property

    Public ReadOnly Property EntidadAyN() As String
        Get
            ' Triggers the lazy entity query on first access.
            Return Entidad.vAyN
        End Get
    End Property

    Public ReadOnly Property vNombreEstado() As String
        Get
            Return Comunicacion_estado.nombre
        End Get
    End Property

    Public ReadOnly Property vMotivoUltimoMovimiento() As String
        Get
            ' Sorts the lines by fechahora, newest first, and takes the reason of the first one.
            ' With no lines, First throws InvalidOperationException.
            Return lst_ComunicacionLinea.OrderByDescending(Function(um) um.fechahora).Select(Function(um) um.Motivo.descripcion).First
        End Get
    End Property

    ''' <summary>
    ''' Utilizada para los filtros de la comunicacion interna para inspectores
    ''' </summary>
    ''' <param name="_Conexion">Conexión MySQL</param>
    ''' <param name="desde">Fecha desde</param>
    ''' <param name="hasta">Fecha hasta</param>
    ''' <param name="estado">Estado</param>
    ''' <param name="lstCategoria">Lista de categorías</param>
    ''' <param name="lstMotivo">Lista de motivos</param>
    ''' <param name="pertenece"></param>
    ''' <param name="entidad_id">Entidad emite</param>
    ''' <param name="vencDesde">Fecha venc desde</param>
    ''' <param name="vencHasta">Fecha venc hasta</param>
    ''' <param name="filtraVencimiento">Filtro vencimiento</param>
    ''' <returns></returns>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, estado As Integer, lstCategoria As List(Of Integer), lstMotivo As List(Of Integer), pertenece As String, entidad_id As Integer, vencDesde As DateTime, vencHasta As DateTime, filtraVencimiento As Boolean, Optional ByVal sucursal_id As Integer = 0, Optional ByVal lstPertenece As List(Of String) = Nothing) As List(Of comunicacion)
        ' Builds its SQL step by step. Each optional filter appends a condition and binds its
        ' parameter only when its argument is set; GROUP BY then folds the matching rows into one
        ' per comunicacion, and the 100 with the most recent last line are returned.
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & vbCrLf & " FROM comunicacion " & prefijo & " " & vbCrLf
                .CommandText += " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbCrLf
                .CommandText += " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbCrLf
                ' cl joins every line and serves the filters, so one comunicacion can match
                ' several times before GROUP BY.
                .CommandText += " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbCrLf
                ' clUlt is only the newest line within the company's branches and is used for
                ' ordering. A comunicacion with no line in those branches gets no clUlt row and
                ' drops out.
                .CommandText += " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbCrLf
                .CommandText += " AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id AND sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                ' The entity matches either as the creator of the comunicacion or as the author of
                ' any of its lines.
                .CommandText += " WHERE (c." & "entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id) " & vbCrLf
                .CommandText += " AND cl.fechahora BETWEEN ?desde AND ?hasta "
                ' The bounds come from modFunciones helpers applied to the date parts, and they
                ' filter on line timestamps, not on the creation date.
                .Parameters.AddWithValue("desde", modFunciones.FechaHoraDesdeInicio(desde.Date))
                .Parameters.AddWithValue("hasta", modFunciones.FechaHoraHastaFin(hasta.Date))
                If filtraVencimiento Then
                    ' The bounds are dates at midnight and the column is compared with DATE(), so
                    ' the whole vencHasta day is included.
                    .CommandText += " AND DATE(c.fecha_vencimiento) BETWEEN ?vencDesde AND ?vencHasta "
                    .Parameters.AddWithValue("vencDesde", vencDesde.Date)
                    .Parameters.AddWithValue("vencHasta", vencHasta.Date)
                End If
                ' An estado of 0 or less means no state filter.
                If estado > 0 Then
                    .CommandText += " AND c.comunicacion_estado_id = ?estado "
                    .Parameters.AddWithValue("estado", estado)
                End If

                ' Empty category or reason lists add no condition. The integer ids are written
                ' straight into the IN list, so {2,5} becomes IN (2,5).
                If lstCategoria.Count > 0 Then
                    .CommandText += " AND c.comunicacion_cat_id IN (" & String.Join(",", lstCategoria.Select(Function(x) x)) & ")"
                End If

                If lstMotivo.Count > 0 Then
                    .CommandText += " AND cl.motivo_id IN (" & String.Join(",", lstMotivo.Select(Function(x) x)) & ")"
                End If
                ' A sucursal_id of 0 limits lines to all branches of the session company; any
                ' other value limits them to that branch.
                If sucursal_id <> 0 Then
                    .CommandText += " AND cl.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText += " AND cl.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If
                ' lstPertenece only has an effect when pertenece is not blank, because a blank
                ' pertenece skips both forms of the condition.
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    If lstPertenece Is Nothing Then
                        ' The value is passed as given, so LIKE only matches partially if the
                        ' caller includes % wildcards.
                        .CommandText += " AND cat.pertenece LIKE (?pertenece) " & vbCrLf
                        .Parameters.AddWithValue("pertenece", pertenece)
                    Else
                        ' Each entry gets its own numbered parameter. Three entries produce IN
                        ' (?pertenece0,?pertenece1,?pertenece2).
                        .CommandText += " AND cat.pertenece IN (" & String.Join(",", lstPertenece.Select(Function(x, i) "?pertenece" & i)) & ") " & vbCrLf
                        For i As Integer = 0 To lstPertenece.Count - 1
                            ' Surrounding single quotes are stripped, so 'X' and X match the same value.
                            .Parameters.AddWithValue("pertenece" & i, lstPertenece(i).Trim("'"c))
                        Next
                    End If

                End If

                ' Collapses the rows multiplied by the cl join into one per comunicacion.
                .CommandText += " GROUP BY c.id"

                ' Newest activity first, with at most 100 rows returned.
                .CommandText += " ORDER BY clUlt.fechahora DESC LIMIT 100 "
                ' Parameters are bound by name, so adding them after the text is built still
                ' works. ?entidad_id is used twice in the WHERE clause.
                .Parameters.AddWithValue("entidad_id", entidad_id)
                .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)

                .Connection = _Conexion

                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns the communications that are still open and have a line whose reason is marked to pop
    ''' up a dialogue. entidadId is passed by reference but never modified here.
    ''' </summary>
    Public Shared Function FillListByEmergentes(ByRef _Conexion As MySqlConnection, ByRef entidadId As Integer, Optional esUsuario As Boolean = False) As List(Of comunicacion)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & vbCrLf
                .CommandText += " FROM comunicacion " & prefijo & " " & vbCrLf
                .CommandText += " JOIN comunicacion_linea cl on c.id=cl.comunicacion_id" & vbCrLf
                .CommandText += " JOIN comunicacion_estado ce on ce.id=c.comunicacion_estado_id" & vbCrLf
                .CommandText += " JOIN motivo m on m.id=cl.motivo_id"
                ' With esUsuario set, only lines written by the entity count. Otherwise the entity
                ' also matches as the creator of the comunicacion.
                If esUsuario Then
                    .CommandText += " WHERE (cl.entidad_id=?entidad_id)"
                Else
                    .CommandText += " WHERE (c." & "entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id)"
                End If

                ' ce.cerrar=0 keeps states that do not close the comunicacion. sfGetAdicional
                ' reads the emerge_dialogo flag from the reason's adicionales column.
                .CommandText += " And ce.cerrar=0 And sfGetAdicional(m.adicionales,'emerge_dialogo')=1"
                ' The motivo join can repeat a comunicacion once per line, and grouping returns it
                ' once.
                .CommandText += " GROUP BY c.id"
                .Parameters.AddWithValue("entidad_id", entidadId)

                .Connection = _Conexion

                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)

            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Same joins and ordering as the list-based overload, but this one takes a single category,
    ''' matches estado as text, and compares whole days.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, estado As String, categoria_id As Integer, pertenece As String, entidad_id As Integer, Optional ByVal sucursal_id As Integer = 0) As List(Of comunicacion)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & vbCrLf
                .CommandText += " FROM comunicacion " & prefijo & " " & vbCrLf
                .CommandText += " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbCrLf
                .CommandText += " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbCrLf
                .CommandText += " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbCrLf
                .CommandText += " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbCrLf
                .CommandText += " AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id AND sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                .CommandText += " WHERE (c." & "entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id) " & vbCrLf
                ' DATE() removes the time, so with plain date bounds every line on the hasta day
                ' is included.
                .CommandText += " AND DATE(cl.fechahora) BETWEEN ?desde AND ?hasta "
                .Parameters.AddWithValue("desde", desde.Date)
                .Parameters.AddWithValue("hasta", hasta.Date)
                ' A non-empty estado matches as a substring: "abi" becomes the pattern %abi%.
                If estado.Length > 0 Then
                    .CommandText += " AND c.estado like ?estado "
                    .Parameters.AddWithValue("estado", "%" & estado & "%")
                End If

                ' A categoria_id of 0 or less means any category.
                If categoria_id > 0 Then
                    .CommandText += " AND c.comunicacion_cat_id = ?categoria_id"
                    .Parameters.AddWithValue("categoria_id", categoria_id)
                End If
                ' Same branch rule as the other overload: 0 means every branch of the session
                ' company.
                If sucursal_id <> 0 Then
                    .CommandText += " AND cl.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText += " AND cl.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    ' The pattern is passed unchanged, so wildcards are the caller's
                    ' responsibility.
                    .CommandText += " AND cat.pertenece LIKE ?pertenece " & vbCrLf
                    .Parameters.AddWithValue("pertenece", pertenece)
                End If

                .CommandText += " GROUP BY c.id"

                .CommandText += " ORDER BY clUlt.fechahora DESC LIMIT 100 "
                .Parameters.AddWithValue("entidad_id", entidad_id)
                .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)
                .Connection = _Conexion
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    'Del CRM x usuario
    Public Shared Function FillListByFilterUsuario(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, estado As Integer, lstCategoria As List(Of Integer), lstMotivo As List(Of Integer), usuarioId As Integer, vencDesde As DateTime, vencHasta As DateTime, filtraVencimiento As Boolean) As List(Of comunicacion)
        ' Filters by the date the comunicacion was created instead of by line dates, and applies
        ' no branch restriction. It returns at most 100 rows, ordered by the newest line of any
        ' branch.
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & vbCrLf
                .CommandText += " FROM comunicacion " & prefijo & " " & vbCrLf
                .CommandText += " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbCrLf
                .CommandText += " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbCrLf
                .CommandText += " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbCrLf
                .CommandText += " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbCrLf
                ' With no branch restriction, clUlt is simply the newest line of the comunicacion.
                .CommandText += " AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                ' Comparing DATE() on both sides includes the whole hasta day whatever time of day
                ' the arguments carry.
                .CommandText += " WHERE DATE(c.fecha_hora) >= DATE(?desde) AND DATE(c.fecha_hora) <= DATE(?hasta) " & vbCrLf
                If filtraVencimiento Then
                    .CommandText += " AND DATE(c.fecha_vencimiento) BETWEEN ?vencDesde AND ?vencHasta "
                    .Parameters.AddWithValue("vencDesde", vencDesde.Date)
                    .Parameters.AddWithValue("vencHasta", vencHasta.Date)
                End If
                ' A usuarioId of 0 returns lines from every user. Otherwise a comunicacion
                ' qualifies if any of its lines belongs to that user.
                If usuarioId > 0 Then
                    .CommandText += " AND (cl.usuario_id=?usuario_id) " & vbCrLf
                    .Parameters.AddWithValue("usuario_id", usuarioId)
                End If

                If estado > 0 Then
                    .CommandText += "AND ce.id = ?comunicacion_estado_id "
                    .Parameters.AddWithValue("comunicacion_estado_id", estado)
                End If

                ' As in FillListByFilter, empty lists skip the condition and the ids are joined
                ' into the IN list.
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
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Para la bandeja de entrada de notificaciones internas
    ''' </summary>
    ''' <param name="_Conexion">Conexion</param>
    ''' <param name="desde">Fecha desde</param>
    ''' <param name="hasta">Fecha hasta</param>
    ''' <param name="estado">Estado</param>
    ''' <param name="lstCategoria">Categorias</param>
    ''' <param name="lstMotivo">Motivos</param>
    ''' <param name="pertenece">Pertenece</param>
    ''' <param name="entidad_id">Entidad emisor</param>
    ''' <param name="vencDesde"></param>
    ''' <param name="vencHasta"></param>
    ''' <param name="filtraVencimiento"></param>
    ''' <returns></returns>
    Public Shared Function FillListByFilterInterna(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, estado As Integer, lstCategoria As List(Of Integer), lstMotivo As List(Of Integer), pertenece As String, entidad_id As Integer, vencDesde As DateTime, vencHasta As DateTime, filtraVencimiento As Boolean) As List(Of comunicacion)
        ' Inbox query: a comunicacion matches when the entity created it or wrote a line, or when
        ' the current session user wrote a line. Dates filter on the creation day.
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & vbCrLf
                .CommandText += " FROM comunicacion " & prefijo & " " & vbCrLf
                .CommandText += " JOIN comunicacion_cat cat ON c.comunicacion_cat_id = cat.id" & vbCrLf
                .CommandText += " JOIN comunicacion_estado ce ON c.comunicacion_estado_id = ce.id" & vbCrLf
                .CommandText += " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbCrLf
                .CommandText += " JOIN comunicacion_linea clUlt ON clUlt.comunicacion_id=c.id" & vbCrLf
                .CommandText += " AND clUlt.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                .CommandText += " WHERE (c." & "entidad_id = ?entidad_id OR cl.entidad_id=?entidad_id OR cl.usuario_id=?usuario_id) " & vbCrLf
                .CommandText += " AND DATE(c.fecha_hora) >= DATE(?desde) AND DATE(c.fecha_hora) <= DATE(?hasta) "
                ' Only the condition is conditional. The ?pertenece parameter is always bound
                ' further down, where it is wrapped as %value%, so LIKE matches any category whose
                ' pertenece contains the text.
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    .CommandText += " AND cat.pertenece LIKE ?pertenece " & vbCrLf
                End If
                If filtraVencimiento Then
                    .CommandText += " AND DATE(c.fecha_vencimiento) BETWEEN ?vencDesde AND ?vencHasta "
                    .Parameters.AddWithValue("vencDesde", vencDesde.Date)
                    .Parameters.AddWithValue("vencHasta", vencHasta.Date)
                End If

                If estado > 0 Then
                    .CommandText += "AND ce.id = ?comunicacion_estado_id "
                    .Parameters.AddWithValue("comunicacion_estado_id", estado)
                End If

                ' Category and reason filters behave as in the other overloads: an empty list
                ' means no restriction.
                If lstCategoria.Count > 0 Then
                    .CommandText += " AND c.comunicacion_cat_id IN (" & String.Join(",", lstCategoria.Select(Function(x) x)) & ")"
                End If

                If lstMotivo.Count > 0 Then
                    .CommandText += " AND cl.motivo_id IN (" & String.Join(",", lstMotivo.Select(Function(x) x)) & ")"
                End If

                .CommandText += " GROUP BY c.id"

                .CommandText += " ORDER BY clUlt.fechahora  desc LIMIT 100 "
                .Parameters.AddWithValue("entidad_id", entidad_id)
                ' The session user's id fills ?usuario_id, which is one of the three ways a
                ' comunicacion can match.
                .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)
                ' Wrapping in % gives substring matching: "int" becomes %int%.
                .Parameters.AddWithValue("pertenece", "%" & pertenece & "%")
                .Parameters.AddWithValue("desde", desde)
                .Parameters.AddWithValue("hasta", hasta)

                .Connection = _Conexion
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' cl is joined only to the newest line, so each comunicacion appears once without GROUP BY,
    ''' and the user filter applies to that last line only.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional desde As DateTime = Nothing, Optional hasta As DateTime = Nothing, Optional ByVal usuario_id As Integer = 0) As List(Of comunicacion)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & vbCrLf
                .CommandText += " FROM comunicacion " & prefijo & vbCrLf
                .CommandText += " JOIN comunicacion_linea cl ON cl.comunicacion_id=c.id" & vbCrLf
                .CommandText += " AND cl.id=(SELECT id FROM comunicacion_linea WHERE comunicacion_id=c.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                ' 1=1 lets every optional condition begin with AND.
                .CommandText += " WHERE 1=1" & vbCrLf
                If usuario_id <> 0 Then
                    .CommandText += "AND cl.usuario_id = ?usuario_id"
                    .Parameters.AddWithValue("usuario_id", usuario_id)
                End If
                ' A DateTime left at Nothing holds its default value, and that default turns the
                ' date filter off. hasta is only used when desde is set.
                If Not desde = Nothing Then
                    ' Only month and day are compared, as text in the form "MM dd", so the year is
                    ' ignored: a range "03 05" to "03 10" matches lines from those days of any
                    ' year. When hasta is left at its default, its text is "01 01".
                    .CommandText += " AND DATE_FORMAT(cl.fechahora, '%m %d') BETWEEN DATE_FORMAT(?desde, '%m %d') AND DATE_FORMAT(?hasta, '%m %d')"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                .Connection = _Conexion
                Dim _Dp As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Dp.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByIds(ComunicacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comunicacion)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of comunicacion)
            ' An empty id list runs no query and returns an empty list.
            If ComunicacionIds.Count > 0 Then
                Dim ids = ""
                For Each id As Integer In ComunicacionIds
                    ids = ids & id & ","
                Next
                ' Drops the trailing comma: {4,7} builds "4,7," and ends up as "4,7".
                ids = ids.Remove(ids.Length - 1)
                With _Comando
                    .CommandText = "SELECT " & CAMPOS & " FROM comunicacion " & prefijo & vbCrLf
                    ' IN returns each matching row once, so a repeated id yields a single object,
                    ' and ids with no row are simply absent.
                    .CommandText += " WHERE " & prefijo & ".id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim _Dp As New MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable
                    _Dp.Fill(Dt)
                    CargarLista(Dt, lst)
                End With

            End If
            Return lst
        End Using
    End Function

End Class
