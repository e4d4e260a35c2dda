' Maps rows of the presupuesto_caracteristica table to entity objects and back, linking a
' presupuesto to a caracteristica with start and end dates, notes and the user ids at each end.
' Column lists, the primary-key filter and the insert, update, insert-or-update and delete work
' are all handed to dbTABLAS with the table name. The class itself mostly builds SELECT text and
' turns DataTable rows into objects through CargarLista and CargarFila. Related users and
' characteristics are resolved lazily from cached lists in ClsEnumerados, while the related
' presupuesto is read from the database on the session connection. Write methods take a
' caller-owned connection and optional transaction, and opening, committing and rolling back stay
' with the caller.
Imports MySql.Data.MySqlClient
''' <summary>
''' Clase de entidad presupuesto_caracteristica (presupuesto_caracteristica)
''' </summary>
Public Class presupuesto_caracteristica
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _inicio As Date
    Public Property inicio() As Date
        Get
            Return _inicio
        End Get
        Set(ByVal value As Date)
            _inicio = value
        End Set
    End Property
    Private _fin As Date
    Public Property fin() As Date
        Get
            Return _fin
        End Get
        Set(ByVal value As Date)
            _fin = value
        End Set
    End Property
    Private _observacion_inicio As String
    Public Property observacion_inicio() As String
        Get
            Return _observacion_inicio
        End Get
        Set(ByVal value As String)
            _observacion_inicio = value
        End Set
    End Property
    Private _observacion_fin As String
    Public Property observacion_fin() As String
        Get
            Return _observacion_fin
        End Get
        Set(ByVal value As String)
            _observacion_fin = value
        End Set
    End Property
    Private _baja As Boolean
    Public Property baja() As Boolean
        Get
            Return _baja
        End Get
        Set(ByVal value As Boolean)
            _baja = value
        End Set
    End Property
    Private _caracteristica_id As Integer
    Public Property caracteristica_id() As Integer
        Get
            Return _caracteristica_id
        End Get
        Set(ByVal value As Integer)
            _caracteristica_id = value
        End Set
    End Property
    Private _presupuesto_id As Integer
    Public Property presupuesto_id() As Integer
        Get
            Return _presupuesto_id
        End Get
        Set(ByVal value As Integer)
            _presupuesto_id = value
        End Set
    End Property
    Private _usuario_inicio_id As Integer
    Public Property usuario_inicio_id() As Integer
        Get
            Return _usuario_inicio_id
        End Get
        Set(ByVal value As Integer)
            _usuario_inicio_id = value
        End Set
    End Property
    Private _usuario_fin_id As Integer
    Public Property usuario_fin_id() As Integer
        Get
            Return _usuario_fin_id
        End Get
        Set(ByVal value As Integer)
            _usuario_fin_id = value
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
    ''' <summary>
    ''' On first read, builds a blank usuario and, if usuario_inicio_id is positive, swaps in the
    ''' matching entry from ClsEnumerados.Instancia.lst_Usuario. The result, blank or found, is kept
    ''' in the field, so the getter never returns Nothing. Later changes to usuario_inicio_id are
    ''' not reflected until the setter stores Nothing again. For example, an id of 0 and an id
    ''' missing from the list both yield the blank object.
    ''' </summary>
    Private _UsuarioInicio As usuario
    Public Property UsuarioInicio() As usuario
        Get
            If _UsuarioInicio Is Nothing Then
                _UsuarioInicio = New usuario
                If usuario_inicio_id > 0 Then
                    Dim Ref As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_inicio_id)
                    If Ref IsNot Nothing Then
                        _UsuarioInicio = Ref
                    End If
                End If
            End If
            Return _UsuarioInicio
        End Get
        Set(ByVal value As usuario)
            _UsuarioInicio = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy lookup as UsuarioInicio, keyed by usuario_fin_id against the same cached user
    ''' list, with the same caching of a blank object when nothing matches.
    ''' </summary>
    Private _UsuarioFin As usuario
    Public Property UsuarioFin() As usuario
        Get
            If _UsuarioFin Is Nothing Then
                _UsuarioFin = New usuario
                If usuario_fin_id > 0 Then
                    Dim Ref As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_fin_id)
                    If Ref IsNot Nothing Then
                        _UsuarioFin = Ref
                    End If
                End If
            End If
            Return _UsuarioFin
        End Get
        Set(ByVal value As usuario)
            _UsuarioFin = value
        End Set
    End Property
    ''' <summary>
    ''' Lazy lookup against ClsEnumerados.Instancia.lstCaracteristica by caracteristica_id. An unset
    ''' or unknown id leaves a blank caracteristica cached in the field.
    ''' </summary>
    Private _Caracteristica As caracteristica
    Public Property Caracteristica() As caracteristica
        Get
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If caracteristica_id > 0 Then
                    Dim Ref As caracteristica = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(x) x.id = caracteristica_id)
                    If Ref IsNot Nothing Then
                        _Caracteristica = Ref
                    End If
                End If
            End If
            Return _Caracteristica
        End Get
        Set(ByVal value As caracteristica)
            _Caracteristica = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other related objects, reads the presupuesto from the database through
    ''' FillBypresupuesto on the session connection, not from a cached list. The query runs only on
    ''' the first read with a positive presupuesto_id, and the loaded or blank object is then
    ''' cached.
    ''' </summary>
    Private _Presupuesto As presupuesto
    Public Property Presupuesto() As presupuesto
        Get
            If _Presupuesto Is Nothing Then
                _Presupuesto = New presupuesto
                If presupuesto_id > 0 Then
                    _Presupuesto.FillBypresupuesto(_presupuesto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Presupuesto
        End Get
        Set(ByVal value As presupuesto)
            _Presupuesto = value
        End Set
    End Property

    ''' <summary>
    ''' Table name that every dbTABLAS call and every SELECT in this class is keyed on.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "presupuesto_caracteristica"
        End Get
    End Property
    ''' <summary>
    ''' First letter of the table name, used as the table alias in each SELECT. Here
    ''' "presupuesto_caracteristica" gives "p", so the text reads "FROM presupuesto_caracteristica
    ''' p".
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
    ''' Column names of this table from dbTABLAS, filtered by the optional primary-key and
    ''' auto-increment flags. Passing Nothing for a flag leaves that filter off.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' Select list for this table as built by dbTABLAS. Every SELECT in this class uses it, so
    ''' fetched rows carry the columns that CargarFila receives.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Hands the fresh instance and table name to dbTABLAS.Nuevo, so each construction, including
    ''' those in CargarLista and Clone, goes through it.
    ''' </summary>
    Public Sub New()
        Call dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' The copy starts as a normal new instance, and dbTABLAS.Clone then fills it from this one
    ''' using the table name.
    ''' </summary>
    Public Function Clone() As presupuesto_caracteristica
        Dim NewO As New presupuesto_caracteristica
        Call dbTABLAS.Clone(Me, tabla, NewO)
        Return NewO
    End Function
    ''' <summary>
    ''' SELECT FILL LIST *
    ''' </summary>
    ''' <returns>lista de entidad presupuesto_caracteristica</returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of presupuesto_caracteristica)
        ' Reads every row of the table with no filter. The data adapter opens the connection for
        ' the fill if it is closed and leaves it as it found it, so callers may pass either an
        ' open or a closed connection.
        Using MySqlCommand As New MySqlCommand
            Dim lista As New List(Of presupuesto_caracteristica)
            With MySqlCommand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MySqlCommand)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' SELECT por usuario_fin FILL LIST *
    ''' </summary>
    ''' <returns>lista de entidad presupuesto_caracteristica</returns>
    Public Shared Function FillListByUsuarioFin(ByVal usuario_fin_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of presupuesto_caracteristica)
        Using MySqlCommand As New MySqlCommand
            Dim lista As New List(Of presupuesto_caracteristica)
            With MySqlCommand
                ' The newline separates the FROM clause from the WHERE appended next. The value is
                ' bound as the ?usuario_fin_id parameter rather than pasted into the text.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE usuario_fin_id = ?usuario_fin_id"
                .Parameters.AddWithValue("?usuario_fin_id", usuario_fin_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MySqlCommand)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' SELECT por caracteristica FILL LIST *
    ''' </summary>
    ''' <returns>lista de entidad presupuesto_caracteristica</returns>
    Public Shared Function FillListByCaracteristica(ByVal caracteristica_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of presupuesto_caracteristica)
        Using MySqlCommand As New MySqlCommand
            Dim lista As New List(Of presupuesto_caracteristica)
            With MySqlCommand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE caracteristica_id = ?caracteristica_id"
                .Parameters.AddWithValue("?caracteristica_id", caracteristica_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MySqlCommand)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' SELECT por presupuesto FILL LIST *
    ''' </summary>
    ''' <returns>lista de entidad presupuesto_caracteristica</returns>
    Public Shared Function FillListByPresupuesto(ByVal presupuesto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of presupuesto_caracteristica)
        Using MySqlCommand As New MySqlCommand
            Dim lista As New List(Of presupuesto_caracteristica)
            With MySqlCommand
                ' Gets every characteristic row attached to one presupuesto. An id with no rows
                ' returns an empty list, never Nothing.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE presupuesto_id = ?presupuesto_id"
                .Parameters.AddWithValue("?presupuesto_id", presupuesto_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MySqlCommand)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' SELECT por usuario_inicio FILL LIST *
    ''' </summary>
    ''' <returns>lista de entidad presupuesto_caracteristica</returns>
    Public Shared Function FillListByUsuarioInicio(ByVal usuario_inicio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of presupuesto_caracteristica)
        Using MySqlCommand As New MySqlCommand
            Dim lista As New List(Of presupuesto_caracteristica)
            With MySqlCommand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE usuario_inicio_id = ?usuario_inicio_id"
                .Parameters.AddWithValue("?usuario_inicio_id", usuario_inicio_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(MySqlCommand)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one entity per row to the caller's list, in DataTable order, and an empty table
    ''' leaves the list as it was. Each entity is built with New, so dbTABLAS.Nuevo runs before
    ''' CargarFila sets its values.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of presupuesto_caracteristica))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New presupuesto_caracteristica
                Call CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Single point where row values are copied into an entity, used by both the list readers and
    ''' the single-row reader.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As presupuesto_caracteristica)
        Call dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' SELECT ONE (por primary key)
    ''' </summary>
    Public Sub FillBypresupuesto_caracteristica(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using MySqlCommand As MySqlCommand = New MySqlCommand
            With MySqlCommand
                ' The WHERE clause is made from the primary-key columns as "col=?col" pairs joined
                ' by commas. When the only key column is id, it becomes "WHERE id=?id", which
                ' matches the one ?id parameter bound below.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim Da As New MySqlDataAdapter(MySqlCommand)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' Only the first row is loaded. When no row matches, this object keeps its current
                ' values and no error is raised.
                If Dt.Rows.Count > 0 Then
                    Call CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' INSERT
    ''' </summary>
    ''' <param name="_tran">Recuerde esta funcion no maneja transacciones, debe estar abierta y comiteada al salir por el invocador de la funcion.</param>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Whatever dbTABLAS.Insert returns is stored in id and returned, so the object carries
        ' that value after the call. The connection and transaction are only passed through.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    ''' <summary>
    ''' UPDATE
    ''' </summary>
    ''' <param name="_tran">Recuerde esta funcion no maneja transacciones, debe estar abierta y comiteada al salir por el invocador de la funcion.</param>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A positive result replaces id, while zero or less leaves id as it was. The return is
        ' therefore either the new value or the id the object already had.
        Dim intCantidadRowsAfectadas As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If intCantidadRowsAfectadas > 0 Then id = intCantidadRowsAfectadas
        Return id
    End Function
    ''' <summary>
    ''' DELETE
    ''' </summary>
    ''' <param name="_tran">Recuerde esta funcion no maneja transacciones, debe estar abierta y comiteada al salir por el invocador de la funcion.</param>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Pass-through: the Boolean result comes straight from dbTABLAS.Delete.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' SELECT FILL LIST (por Foraneas Ids)
    ''' </summary>
    Public Shared Function FillListByPresupuestoIds(presupuestoIDs As List(Of Integer)) As List(Of presupuesto_caracteristica)
        ' Unlike the other readers, takes no connection and uses the session connection. An empty
        ' id list skips the query and returns an empty list.
        Using Mysqlcommand As MySqlCommand = New MySqlCommand
            Dim _List_presupuesto_caracteristica = New List(Of presupuesto_caracteristica)
            If presupuestoIDs.Count > 0 Then
                With Mysqlcommand
                    Dim ids As String
                    ' Concatenates each id followed by a comma, starting from an unassigned string
                    ' that VB's & treats as empty. For ids 3 and 7 this gives "3,7,", and the next
                    ' line drops the trailing comma to leave "3,7", producing "WHERE
                    ' presupuesto_id IN (3,7)".
                    ids = presupuestoIDs.Aggregate(ids, Function(current, i) current & i & ",")
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine & " WHERE presupuesto_id IN (" & ids & ")"
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim Da As New MySqlDataAdapter(Mysqlcommand)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    Call CargarLista(Dt, _List_presupuesto_caracteristica)
                End With
            End If
            Return _List_presupuesto_caracteristica
        End Using
    End Function

End Class
