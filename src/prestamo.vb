' Maps rows of the MySQL prestamo table to objects and back. The static FillList* functions run a
' SELECT built on the CAMPOS column list, fill a DataTable, and turn each row into an instance
' through CargarLista and CargarFila. The instance methods Insert, Update, InsertUpdate and Delete
' each write one object, using either a caller's transaction or one they open and finish
' themselves. Related entidad, proceso, sucursal and prestamo_linea objects load lazily on first
' access through the session connection from ClsVariablesSesion, and are then cached. The v_
' properties compute totals, interest and per-instalment amounts from the cached lines, cuotas and
' interes, and the first instalment absorbs any rounding remainder.
Imports MySql.Data
Imports MySql.Data.MySqlClient
''' <summary>
''' Holds one prestamo row. The integer id fields mirror foreign-key columns, and the matching
''' object properties are derived from them on demand.
''' </summary>
Public Class prestamo

#Region "Declaraciones"
    ''' <summary>
    ''' _id stays 0 until the row is read or inserted. InsertUpdate sends 0 as NULL, and both Insert
    ''' and InsertUpdate overwrite it from LastInsertedId.
    ''' </summary>
    Private _id As Integer
    Private _nro_prestamo As String
    Private _fecha As Date
    Private _vencimiento As Date
    Private _cuotas As Integer
    Private _interes As Decimal
    Private _tipo As String
    ''' <summary>
    ''' _sucursal_id also drives v_Entidad and the OTORGADO and SOLICITADO filters, which compare
    ''' the row's value with the session's Sucursal.id.
    ''' </summary>
    Private _sucursal_id As Integer
    Private _proceso_id As Integer
    ''' <summary>
    ''' _proceso_recibido_id uses 0 for no value: all three writers send 0 as NULL, and CargarFila
    ''' turns NULL back into 0.
    ''' </summary>
    Private _proceso_recibido_id As Integer
    Private _entidad_id As Integer
    ''' <summary>
    ''' _EstadoFila is not a column. No query reads or writes it, the constructor leaves it at
    ''' Chr(0), and only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Caches for the related objects and the line list. Each stays Nothing until its property
    ''' getter first runs, and none is reset when the matching id field changes later.
    ''' </summary>
    Private _Entidad As entidad
    Private _Proceso As proceso
    Private _ProcesoRecibido As proceso
    Private _Sucursal As sucursal
    Private _lst_PrestamoLinea As List(Of prestamo_linea)


#End Region

#Region "Getters Setters"

    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property

    Public Property nro_prestamo() As String
        Get
            Return Me._nro_prestamo
        End Get
        Set(ByVal value As String)
            Me._nro_prestamo = value
        End Set
    End Property

    Public Property fecha() As Date
        Get
            Return Me._fecha
        End Get
        Set(ByVal value As Date)
            Me._fecha = value
        End Set
    End Property

    Public Property vencimiento() As Date
        Get
            Return Me._vencimiento
        End Get
        Set(ByVal value As Date)
            Me._vencimiento = value
        End Set
    End Property

    Public Property cuotas() As Integer
        Get
            Return Me._cuotas
        End Get
        Set(ByVal value As Integer)
            Me._cuotas = value
        End Set
    End Property

    Public Property interes() As Decimal
        Get
            Return Me._interes
        End Get
        Set(ByVal value As Decimal)
            Me._interes = value
        End Set
    End Property

    Public Property tipo() As String
        Get
            Return Me._tipo
        End Get
        Set(ByVal value As String)
            Me._tipo = value
        End Set
    End Property

    Public Property sucursal_id() As Integer
        Get
            Return Me._sucursal_id
        End Get
        Set(ByVal value As Integer)
            Me._sucursal_id = value
        End Set
    End Property

    Public Property proceso_id() As Integer
        Get
            Return Me._proceso_id
        End Get
        Set(ByVal value As Integer)
            Me._proceso_id = value
        End Set
    End Property

    Public Property proceso_recibido_id() As Integer
        Get
            Return Me._proceso_recibido_id
        End Get
        Set(ByVal value As Integer)
            Me._proceso_recibido_id = value
        End Set
    End Property

    Public Property entidad_id() As Integer
        Get
            Return Me._entidad_id
        End Get
        Set(ByVal value As Integer)
            Me._entidad_id = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property


    Public Property Entidad() As entidad
        Get
            ' Lazy load. An entidad_id of 0 still yields a new, unfilled entidad, and that object
            ' is cached, so later reads do not query again even after entidad_id is set.
            If Me._Entidad Is Nothing Then
                Me._Entidad = New entidad
                If _entidad_id > 0 Then
                    Me._Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Entidad
        End Get
        Set(ByVal value As entidad)
            Me._Entidad = value
        End Set
    End Property

    Public Property Proceso() As proceso
        Get
            ' Same lazy pattern as Entidad, keyed on proceso_id.
            If Me._Proceso Is Nothing Then
                Me._Proceso = New proceso
                If _proceso_id > 0 Then
                    Me._Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Proceso
        End Get
        Set(ByVal value As proceso)
            Me._Proceso = value
        End Set
    End Property

    Public Property ProcesoRecibido() As proceso
        Get
            ' Uses the same proceso type as Proceso but keeps its own cache and reads
            ' proceso_recibido_id, so the two properties never share an instance.
            If Me._ProcesoRecibido Is Nothing Then
                Me._ProcesoRecibido = New proceso
                If _proceso_recibido_id > 0 Then
                    Me._ProcesoRecibido.FillByproceso(_proceso_recibido_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._ProcesoRecibido
        End Get
        Set(ByVal value As proceso)
            Me._ProcesoRecibido = value
        End Set
    End Property

    Public Property Sucursal() As sucursal
        Get
            ' Keyed on sucursal_id; with 0 the cached sucursal stays unfilled.
            If Me._Sucursal Is Nothing Then
                Me._Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Me._Sucursal.FillBysucursal(_sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Sucursal
        End Get
        Set(ByVal value As sucursal)
            Me._Sucursal = value
        End Set
    End Property

    Public Property lst_PrestamoLinea() As List(Of prestamo_linea)
        Get
            ' Loads by the current id even when it is 0, and caches whatever list comes back.
            ' Assign Nothing through the setter to force a reload on the next read.
            If Me._lst_PrestamoLinea Is Nothing Then
                Me._lst_PrestamoLinea = prestamo_linea.FillListByPrestamo(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._lst_PrestamoLinea
        End Get
        Set(ByVal value As List(Of prestamo_linea))
            Me._lst_PrestamoLinea = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Column list shared by every SELECT here. CargarFila reads these names without the p. prefix,
    ''' so a column added here must also be read there before it reaches the object.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.nro_prestamo,p.fecha,p.vencimiento,p.cuotas,p.interes,p.tipo,p.sucursal_id,p.proceso_id,p.proceso_recibido_id,p.entidad_id"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match what CargarFila writes for NULL columns, including the 1900-01-01 date
    ''' sentinel. A new object and one read from a row of NULLs therefore hold the same values.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        id = 0
        nro_prestamo = ""
        fecha = "1900-01-01 00:00:00"
        vencimiento = "1900-01-01 00:00:00"
        cuotas = 0
        interes = 0.00
        tipo = ""
        sucursal_id = 0
        proceso_id = 0
        proceso_recibido_id = 0
        entidad_id = 0

    End Sub


#Region "FillList"

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prestamo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prestamo)
            ' Unfiltered: every row of the table becomes an object.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM prestamo p"
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            ' DataAdapter.Fill opens a closed connection itself and closes it again afterwards, so
            ' these readers work whether the connection is open or closed.
            da.Fill(Dt)
            CargarLista(Dt, lst)
            FillList = lst
        End Using
    End Function
    ''' <summary>
    ''' The four FillListBy* functions differ only in the filtered column and its parameter. Each
    ''' returns an empty list when nothing matches.
    ''' </summary>
    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prestamo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prestamo)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
            cmd.CommandText += "WHERE entidad_id = ?entidad_id"
            cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lst)
            FillListByEntidad = lst
        End Using
    End Function
    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prestamo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prestamo)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
            cmd.CommandText += "WHERE proceso_id = ?proceso_id"
            cmd.Parameters.AddWithValue("?proceso_id", proceso_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lst)
            FillListByProceso = lst
        End Using
    End Function
    Public Shared Function FillListByProcesoRecibido(proceso_recibido_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prestamo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prestamo)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
            cmd.CommandText += "WHERE proceso_recibido_id = ?proceso_recibido_id"
            cmd.Parameters.AddWithValue("?proceso_recibido_id", proceso_recibido_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lst)
            FillListByProcesoRecibido = lst
        End Using
    End Function
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prestamo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prestamo)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
            cmd.CommandText += "WHERE sucursal_id = ?sucursal_id"
            cmd.Parameters.AddWithValue("?sucursal_id", sucursal_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lst)
            FillListBySucursal = lst
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list passed in rather than replacing it; an empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prestamo))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim oT As New prestamo
                CargarFila(Fila, oT)
                Lista.Add(oT)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads by column name, so the row must come from a SELECT built on CAMPOS. Each NULL becomes
    ''' the same default the constructor sets; for example, a NULL cuotas gives 0 and a NULL fecha
    ''' gives 1900-01-01.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prestamo)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("nro_prestamo") IsNot DBNull.Value Then
            O.nro_prestamo = CStr(Fila("nro_prestamo"))
        Else
            O.nro_prestamo = ""
        End If
        If Fila("fecha") IsNot DBNull.Value Then
            ' Converts through the value's string form, so DateTime.Parse must accept what
            ' ToString produced under the current culture.
            O.fecha = DateTime.Parse(Fila("fecha").ToString)
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If
        If Fila("vencimiento") IsNot DBNull.Value Then
            O.vencimiento = DateTime.Parse(Fila("vencimiento").ToString)
        Else
            O.vencimiento = "1900-01-01 00:00:00"
        End If
        If Fila("cuotas") IsNot DBNull.Value Then
            O.cuotas = CInt(Fila("cuotas"))
        Else
            O.cuotas = 0
        End If
        If Fila("interes") IsNot DBNull.Value Then
            O.interes = CDec(Fila("interes"))
        Else
            O.interes = 0.00
        End If
        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = CStr(Fila("tipo"))
        Else
            O.tipo = ""
        End If
        If Fila("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = CInt(Fila("sucursal_id"))
        Else
            O.sucursal_id = 0
        End If
        If Fila("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = CInt(Fila("proceso_id"))
        Else
            O.proceso_id = 0
        End If
        If Fila("proceso_recibido_id") IsNot DBNull.Value Then
            O.proceso_recibido_id = CInt(Fila("proceso_recibido_id"))
        Else
            O.proceso_recibido_id = 0
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila("entidad_id"))
        Else
            O.entidad_id = 0
        End If
    End Sub

#End Region

#Region "FillByObjetos"

    ''' <summary>
    ''' Fills this instance in place from the first matching row. With no matching row, every field
    ''' keeps its previous value.
    ''' </summary>
    Public Sub FillByprestamo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM prestamo p WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

#End Region


#Region "Clone"
    ''' <summary>
    ''' Copies the column fields and EstadoFila into a new instance. The cached related objects and
    ''' line list are not copied and load again on first access in the copy, and v_conciliado starts
    ''' False.
    ''' </summary>
    Public Function Clone() As prestamo
        Dim oT As New prestamo
        oT.id = id
        oT.nro_prestamo = nro_prestamo
        oT.fecha = fecha
        oT.vencimiento = vencimiento
        oT.cuotas = cuotas
        oT.interes = interes
        oT.tipo = tipo
        oT.sucursal_id = sucursal_id
        oT.proceso_id = proceso_id
        oT.proceso_recibido_id = proceso_recibido_id
        oT.entidad_id = entidad_id
        oT.EstadoFila = EstadoFila

        Return oT

    End Function

#End Region

#Region "Inserts"
    ''' <summary>
    ''' Returns the new auto-increment id and also stores it in id. The id field itself is never
    ''' sent.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here when closed, because BeginTransaction and
            ' ExecuteNonQuery need it open, and it is left open afterwards.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Ownership rule: when no transaction is passed, this method begins, commits and rolls
            ' back its own. A caller-supplied transaction is only used, and committing or rolling
            ' it back is left to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            '--------------
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO prestamo (nro_prestamo,fecha,vencimiento,cuotas,interes,tipo,sucursal_id,proceso_id,proceso_recibido_id,entidad_id) VALUES (?nro_prestamo,?fecha,?vencimiento,?cuotas,?interes,?tipo,?sucursal_id,?proceso_id,?proceso_recibido_id,?entidad_id)"

                prm = cmd.Parameters.Add("?nro_prestamo", MySqlDbType.VarChar, 20)
                prm.Value = Me.nro_prestamo

                prm = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                prm.Value = Me.fecha

                prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                prm.Value = Me.vencimiento

                prm = cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                prm.Value = Me.cuotas

                prm = cmd.Parameters.Add("?interes", MySqlDbType.Decimal, 7)
                prm.Value = Me.interes

                prm = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                prm.Value = Me.tipo

                prm = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                prm.Value = Me.sucursal_id

                prm = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                prm.Value = Me.proceso_id

                prm = cmd.Parameters.Add("?proceso_recibido_id", MySqlDbType.UInt32, 10)
                ' 0 is stored as NULL here, while the other id columns are sent as given, so a 0
                ' sucursal_id or entidad_id reaches the table as 0.
                If Me.proceso_recibido_id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = Me.proceso_recibido_id
                End If

                prm = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                prm.Value = Me.entidad_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message; the
                ' original exception type is not passed on.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute, so id is untouched when the insert fails.
            id = CInt(cmd.LastInsertedId)
            Insert = CInt(cmd.LastInsertedId)
        End Using
    End Function
#End Region


#Region "Updates"

    ''' <summary>
    ''' Matches the row by the current id. Returns True whenever the statement runs without error,
    ''' because the affected-row count from ExecuteNonQuery is not checked, so an id with no row
    ''' also gives True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Same transaction ownership rule as Insert: only a transaction begun here is
            ' committed or rolled back here.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            '--------------
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE prestamo SET nro_prestamo=?nro_prestamo,fecha=?fecha,vencimiento=?vencimiento,cuotas=?cuotas,interes=?interes,tipo=?tipo,sucursal_id=?sucursal_id,proceso_id=?proceso_id,proceso_recibido_id=?proceso_recibido_id,entidad_id=?entidad_id WHERE id=?id"

                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                prm.Value = Me.id

                prm = cmd.Parameters.Add("?nro_prestamo", MySqlDbType.VarChar, 20)
                prm.Value = Me.nro_prestamo

                prm = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                prm.Value = Me.fecha

                prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                prm.Value = Me.vencimiento

                prm = cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                prm.Value = Me.cuotas

                prm = cmd.Parameters.Add("?interes", MySqlDbType.Decimal, 7)
                prm.Value = Me.interes

                prm = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                prm.Value = Me.tipo

                prm = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                prm.Value = Me.sucursal_id

                prm = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                prm.Value = Me.proceso_id

                prm = cmd.Parameters.Add("?proceso_recibido_id", MySqlDbType.UInt32, 10)
                ' As in Insert, 0 is written as NULL.
                If Me.proceso_recibido_id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = Me.proceso_recibido_id
                End If

                prm = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                prm.Value = Me.entidad_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Update = True
        End Using
    End Function

#End Region
#Region "InsertUpdate"
    ''' <summary>
    ''' Upsert: inserts a new row, or, when the key already exists, updates every other column of
    ''' that row from this object.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            '--------------
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO prestamo (id,nro_prestamo,fecha,vencimiento,cuotas,interes,tipo,sucursal_id,proceso_id,proceso_recibido_id,entidad_id) VALUES (?id,?nro_prestamo,?fecha,?vencimiento,?cuotas,?interes,?tipo,?sucursal_id,?proceso_id,?proceso_recibido_id,?entidad_id)
 ON DUPLICATE KEY UPDATE nro_prestamo=?nro_prestamo,fecha=?fecha,vencimiento=?vencimiento,cuotas=?cuotas,interes=?interes,tipo=?tipo,sucursal_id=?sucursal_id,proceso_id=?proceso_id,proceso_recibido_id=?proceso_recibido_id,entidad_id=?entidad_id"

                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the table assigns a new key. A nonzero id either
                ' updates the row holding that key or inserts a row with that id.
                If Me.id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = Me.id
                End If

                prm = cmd.Parameters.Add("?nro_prestamo", MySqlDbType.VarChar, 20)
                prm.Value = Me.nro_prestamo

                prm = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                prm.Value = Me.fecha

                prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                prm.Value = Me.vencimiento

                prm = cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                prm.Value = Me.cuotas

                prm = cmd.Parameters.Add("?interes", MySqlDbType.Decimal, 7)
                prm.Value = Me.interes

                prm = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                prm.Value = Me.tipo

                prm = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                prm.Value = Me.sucursal_id

                prm = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                prm.Value = Me.proceso_id

                prm = cmd.Parameters.Add("?proceso_recibido_id", MySqlDbType.UInt32, 10)
                If Me.proceso_recibido_id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = Me.proceso_recibido_id
                End If

                prm = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                prm.Value = Me.entidad_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the driver reports a positive LastInsertedId; otherwise the
            ' id already held is kept. The return value is that LastInsertedId either way.
            If cmd.LastInsertedId > 0 Then
                id = CInt(cmd.LastInsertedId)
            End If

            InsertUpdate = CInt(cmd.LastInsertedId)
        End Using
    End Function
#End Region

#Region "DeletesByPK"

    ''' <summary>
    ''' Deletes by the current id only. The object keeps its field values, and True is returned
    ''' whenever no exception occurs.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            '--------------
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM prestamo WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Delete = True
        End Using
    End Function


#End Region

#Region "AdicionalesDeTablas"

    ''' <summary>
    ''' v_conciliado exists only in memory: no query here reads or writes it.
    ''' </summary>
    Private _v_conciliado As Boolean
    Public Property v_conciliado As Boolean
        Get
            Return Me._v_conciliado
        End Get
        Set(value As Boolean)
            Me._v_conciliado = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses a display name. For a prestamo of the session's own sucursal, an entidad that is
    ''' itself a sucursal is named through its entry in ClsEnumerados.Instancia.lst_Sucursal, and
    ''' any other entidad through vAyN. A prestamo of another sucursal is named through its own
    ''' Sucursal.
    ''' </summary>
    ReadOnly Property v_Entidad As String
        Get
            If Me.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id Then
                If Entidad.isSucursal Then
                    ' Matched on entidad_id. When no entry matches, control falls through to the
                    ' empty string at the end.
                    Dim suc = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.entidad_id = entidad_id)
                    If suc IsNot Nothing Then
                        Return suc.v_EmpresaSucursal
                    End If
                Else
                    Return Entidad.vAyN
                End If
            Else
                Return Sucursal.v_EmpresaSucursal
            End If

            ' Reached only when the lookup above finds nothing.
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' SOLICITADO is never internal. Any other tipo, including an empty one, is internal exactly
    ''' when the related Entidad reports isSucursal, and reading it may trigger Entidad's lazy load.
    ''' </summary>
    ReadOnly Property v_Interno As Boolean
        Get
            If Me.tipo = "SOLICITADO" Then
                v_Interno = False
            Else
                If Entidad.isSucursal Then
                    v_Interno = True
                Else
                    v_Interno = False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sums v_ImportePeso over all lines, so the first read loads the line list. The overloads that
    ''' take a moneda keep only lines whose Forma_pago.Moneda answers TienenMismaBase for it.
    ''' </summary>
    ReadOnly Property v_Total As Decimal
        Get
            Return lst_PrestamoLinea.Sum(Function(x) x.v_ImportePeso)
        End Get
    End Property

    ''' <summary>
    ''' Sums importe rather than v_ImportePeso. v_TotalPeso applies the same filter but sums
    ''' v_ImportePeso.
    ''' </summary>
    ReadOnly Property v_Total(M As moneda) As Decimal
        Get
            Return lst_PrestamoLinea.FindAll(Function(x) x.Forma_pago.Moneda.TienenMismaBase(M)).Sum(Function(y) y.importe)
        End Get
    End Property
    ReadOnly Property v_TotalPeso(M As moneda) As Decimal
        Get
            Return lst_PrestamoLinea.FindAll(Function(x) x.Forma_pago.Moneda.TienenMismaBase(M)).Sum(Function(y) y.v_ImportePeso)
        End Get
    End Property


    ''' <summary>
    ''' interes is a percentage, and the result is not rounded: a total of 200.00 at interes 5 gives
    ''' 10.00.
    ''' </summary>
    ReadOnly Property v_Interes As Decimal
        Get
            Return v_Total * interes / 100
        End Get
    End Property
    ReadOnly Property v_Interes(M As moneda) As Decimal
        Get
            Return v_Total(M) * interes / 100
        End Get
    End Property
    ReadOnly Property v_InteresPeso(M As moneda) As Decimal
        Get
            Return v_TotalPeso(M) * interes / 100
        End Get
    End Property

    ''' <summary>
    ''' Rounded to two decimals by Math.Round on Decimal, which uses banker's rounding by default.
    ''' With cuotas of 0 or less, the whole unrounded total is returned as a single instalment.
    ''' </summary>
    ReadOnly Property v_ImporteCuota As Decimal
        Get
            If cuotas > 0 Then
                Return Math.Round(v_Total / cuotas, 2)
            Else
                Return v_Total
            End If
        End Get
    End Property
    ReadOnly Property v_ImporteCuota(M As moneda) As Decimal
        Get
            If cuotas > 0 Then
                Return Math.Round(v_Total(M) / cuotas, 2)
            Else
                Return v_Total(M)
            End If
        End Get
    End Property
    ReadOnly Property v_ImporteCuotaPeso(M As moneda) As Decimal
        Get
            If cuotas > 0 Then
                Return Math.Round(v_TotalPeso(M) / cuotas, 2)
            Else
                Return v_TotalPeso(M)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Divides fully, then rounds once: total 100.00, interes 10 and cuotas 3 give 100*10/100/3 =
    ''' 3.3333, rounded to 3.33. A zero rate returns 0 before the lines are loaded.
    ''' </summary>
    ReadOnly Property v_InteresCuota As Decimal
        Get
            If interes = 0.00 Then Return 0.00
            If cuotas > 0 Then
                Return Math.Round(v_Total * interes / 100 / cuotas, 2)
            Else
                Return Math.Round(v_Total * interes / 100, 2)
            End If
        End Get
    End Property
    ReadOnly Property v_InteresCuota(M As moneda) As Decimal
        Get
            If interes = 0.00 Then Return 0.00
            If cuotas > 0 Then
                Return Math.Round(v_Total(M) * interes / 100 / cuotas, 2)
            Else
                Return Math.Round(v_Total(M) * interes / 100, 2)
            End If
        End Get
    End Property
    ReadOnly Property v_InteresCuotaPeso(M As moneda) As Decimal
        Get
            If interes = 0.00 Then Return 0.00
            If cuotas > 0 Then
                Return Math.Round(v_TotalPeso(M) * interes / 100 / cuotas, 2)
            Else
                Return Math.Round(v_TotalPeso(M) * interes / 100, 2)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The first instalment takes the rounding remainder, so the instalments add up to v_Total:
    ''' 100.00 over 3 gives 33.33 each, and the first is 33.33 + 100.00 - 99.99 = 33.34.
    ''' </summary>
    ReadOnly Property v_PrimerCuota As Decimal
        Get
            If cuotas > 0 Then
                Return v_ImporteCuota + v_Total - (v_ImporteCuota * cuotas)
            Else
                Return v_Total
            End If
        End Get
    End Property
    ReadOnly Property v_PrimerCuota(M As moneda) As Decimal
        Get
            If cuotas > 0 Then
                Return v_ImporteCuota(M) + v_Total(M) - (v_ImporteCuota(M) * cuotas)
            Else
                Return v_Total(M)
            End If
        End Get
    End Property
    ReadOnly Property v_PrimerCuotaPeso(M As moneda) As Decimal
        Get
            If cuotas > 0 Then
                Return v_ImporteCuotaPeso(M) + v_TotalPeso(M) - (v_ImporteCuotaPeso(M) * cuotas)
            Else
                Return v_TotalPeso(M)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same remainder rule for interest: a v_Interes of 10.00 over 3 gives 3.33 per instalment and
    ''' 3.33 + 10.00 - 9.99 = 3.34 for the first. v_Interes itself is unrounded, so the remainder
    ''' can carry more than two decimals.
    ''' </summary>
    ReadOnly Property v_PrimerInteres As Decimal
        Get
            If interes = 0.00 Then Return 0.00
            If cuotas > 0 Then
                Return v_InteresCuota + v_Interes - (v_InteresCuota * cuotas)
            Else
                Return v_Interes
            End If
        End Get
    End Property
    ReadOnly Property v_PrimerInteres(M As moneda) As Decimal
        Get
            If interes = 0.00 Then Return 0.00
            If cuotas > 0 Then
                Return v_InteresCuota(M) + v_Interes(M) - (v_InteresCuota(M) * cuotas)
            Else
                Return v_Interes(M)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Repeats the arithmetic on v_InteresCuotaPeso and v_InteresPeso, so both terms come from
    ''' v_TotalPeso over the same filtered lines.
    ''' </summary>
    ReadOnly Property v_PrimerInteresPeso(M As moneda) As Decimal
        Get
            If interes = 0.00 Then Return 0.00
            If cuotas > 0 Then
                Return v_InteresCuotaPeso(M) + v_InteresPeso(M) - (v_InteresCuotaPeso(M) * cuotas)
            Else
                Return v_InteresPeso(M)
            End If
        End Get
    End Property

    ''' <summary>
    ''' desde and hasta are cut to dates and compared with DATE(fecha) using BETWEEN, so both ends
    ''' are included; desde equal to hasta returns that single day.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional tipo As String = "") As List(Of prestamo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prestamo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
                .CommandText += " WHERE DATE(fecha) BETWEEN ?desde AND ?hasta" & vbCrLf
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)

                ' Only these two exact strings add a filter. An empty or any other tipo returns
                ' every prestamo in the date range.
                If tipo = "OTORGADO" Then
                    .CommandText += " AND tipo='OTORGADO' AND sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                ElseIf tipo = "SOLICITADO" Then
                    ' A row passes if it is SOLICITADO by the session's sucursal, or, whatever its
                    ' tipo, if its entidad_id equals the session sucursal's own entidad_id. The
                    ' parentheses keep this OR inside the date condition.
                    .CommandText += " AND ((tipo='SOLICITADO' AND sucursal_id=?sucursal_id) OR entidad_id=?sucursal_entidad_id)"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    .Parameters.AddWithValue("?sucursal_entidad_id", ClsVariablesSesion.Instancia.Sucursal.entidad_id)
                End If

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            FillListByFilter = lst
        End Using
    End Function
    ''' <summary>
    ''' An empty id list skips the query and returns an empty list. Otherwise the integers are
    ''' joined into the IN clause, so 3 and 7 give id IN (3,7). A repeated id returns its row once,
    ''' and with no ORDER BY the rows need not follow the list's order.
    ''' </summary>
    Public Shared Function FillListByIds(PrestamoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of prestamo)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prestamo)
            With cmd
                If PrestamoIds.Count > 0 Then
                    Dim PrestamoIdsClause = String.Join(",", PrestamoIds)
                    .CommandText = "SELECT " & CAMPOS & " FROM prestamo p " & vbCrLf
                    .CommandText += "WHERE id IN (" & PrestamoIdsClause & ")"

                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    CargarLista(Dt, lst)
                End If
            End With
            FillListByIds = lst
        End Using
    End Function

#End Region

End Class
