' Maps rows of the prestamo table to objects and back, and derives totals, instalments and
' interest from the loan's lines. Every read query selects the CAMPOS column list and passes the
' resulting DataTable through CargarLista, which calls CargarFila once per row. Insert, Update,
' InsertUpdate and Delete share one transaction pattern: they open the connection if it is closed,
' and then either join a transaction supplied by the caller or start and finish their own. Related
' rows (entidad, proceso, sucursal, prestamo_linea) are loaded lazily on first read through the
' session-wide connection and then cached. The v_ properties build on lst_PrestamoLinea and on
' each other, so reading them can trigger database queries.
Imports MySql.Data.MySqlClient
Imports modFunciones
''' <summary>
''' The persisted columns are id through entidad_id. EstadoFila, v_conciliado and the cached related
''' objects exist only in memory and are never written by the SQL in this class.
''' </summary>
Public Class prestamo

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _nro_prestamo As String
    Public Property nro_prestamo() As String
        Get
            Return _nro_prestamo
        End Get
        Set(ByVal Value As String)
            _nro_prestamo = Value
        End Set
    End Property

    Private _fecha As Date
    Public Property fecha() As Date
        Get
            Return _fecha
        End Get
        Set(ByVal Value As Date)
            _fecha = Value
        End Set
    End Property

    Private _vencimiento As Date
    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal Value As Date)
            _vencimiento = Value
        End Set
    End Property

    Private _cuotas As Integer
    Public Property cuotas() As Integer
        Get
            Return _cuotas
        End Get
        Set(ByVal Value As Integer)
            _cuotas = Value
        End Set
    End Property

    Private _interes As Decimal
    Public Property interes() As Decimal
        Get
            Return _interes
        End Get
        Set(ByVal Value As Decimal)
            _interes = Value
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

    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal Value As Integer)
            _sucursal_id = Value
        End Set
    End Property

    Private _proceso_id As Integer
    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal Value As Integer)
            _proceso_id = Value
        End Set
    End Property

    Private _proceso_recibido_id As Integer
    Public Property proceso_recibido_id() As Integer
        Get
            Return _proceso_recibido_id
        End Get
        Set(ByVal Value As Integer)
            _proceso_recibido_id = Value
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

    ''' <summary>
    ''' EstadoFila is not part of CAMPOS or of any INSERT or UPDATE. Neither the constructor nor
    ''' CargarFila sets it, so it stays at the Char default unless a caller assigns it. Clone is the
    ''' only shown member that copies it.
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
    ''' The constructor sets the same defaults that CargarFila uses for NULL columns. As a result, a
    ''' fresh object and a row full of NULLs look identical: zero ids, empty strings and the
    ''' 1900-01-01 sentinel date.
    ''' </summary>
    Public Sub New()

        Me.id = 0
        Me.nro_prestamo = ""
        ' The string literal is converted implicitly to a Date. Every date field that was never
        ' set therefore holds 1900-01-01 midnight rather than Date.MinValue.
        Me.fecha = "1900-01-01 00:00:00"
        Me.vencimiento = "1900-01-01 00:00:00"
        Me.cuotas = 0
        Me.interes = 0.0
        Me.tipo = ""
        Me.sucursal_id = 0
        Me.proceso_id = 0
        Me.proceso_recibido_id = 0
        Me.entidad_id = 0

    End Sub

    ''' <summary>
    ''' Returns every loan with no filter. An empty table produces an empty list, never Nothing. The
    ''' FillListBy… variants below differ only in a single parameterised WHERE condition on one id
    ''' column.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modEntities.prestamo)
        Using Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.prestamo)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            FillList = lista
        End Using
    End Function

    ''' <summary>
    ''' The id is passed as a parameter, so an entidad_id of 0 matches only rows whose column is
    ''' literally 0. It does not match NULL rows.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.prestamo)
        Using Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.prestamo)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
                .CommandText = .CommandText & "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            FillListByEntidad = lista
        End Using
    End Function

    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.prestamo)
        Using Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.prestamo)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
                .CommandText = .CommandText & "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            FillListByProceso = lista
        End Using
    End Function

    Public Shared Function FillListByProcesoRecibido(ByVal proceso_recibido_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.prestamo)
        Using Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.prestamo)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
                .CommandText = .CommandText & "WHERE proceso_recibido_id = ?proceso_recibido_id"
                .Parameters.AddWithValue("?proceso_recibido_id", proceso_recibido_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            FillListByProcesoRecibido = lista
        End Using
    End Function

    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.prestamo)
        Using Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.prestamo)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
                .CommandText = .CommandText & "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            FillListBySucursal = lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per row to whatever Lista already contains. Rows are added in the
    ''' order the DataTable returns them, and an empty table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.prestamo))

        If Dt.Rows.Count > 0 Then

            For Each Dr As DataRow In Dt.Rows
                Dim nuevo As New modEntities.prestamo()
                CargarFila(Dr, nuevo)
                Lista.Add(nuevo)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The column names here must match the aliases produced by CAMPOS. Each column falls back to
    ''' the constructor's default when it is DBNull, so a partly NULL row still yields a fully
    ''' populated object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.prestamo)

        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Fila("nro_prestamo") IsNot DBNull.Value Then
            O.nro_prestamo = Fila("nro_prestamo")
        Else
            O.nro_prestamo = ""
        End If

        If Fila("fecha") IsNot DBNull.Value Then
            ' The date goes through ToString and then DateTime.Parse, so the conversion relies on
            ' both steps using the same current culture.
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
            O.cuotas = Fila("cuotas")
        Else
            O.cuotas = 0
        End If

        If Fila("interes") IsNot DBNull.Value Then
            O.interes = Fila("interes")
        Else
            O.interes = 0.0
        End If

        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If

        If Fila("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = Fila("sucursal_id")
        Else
            O.sucursal_id = 0
        End If

        If Fila("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = Fila("proceso_id")
        Else
            O.proceso_id = 0
        End If

        If Fila("proceso_recibido_id") IsNot DBNull.Value Then
            O.proceso_recibido_id = Fila("proceso_recibido_id")
        Else
            O.proceso_recibido_id = 0
        End If

        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads a single loan into this instance rather than returning a new one. When no row matches
    ''' Id, every field keeps its previous value. A caller cannot tell "not found" apart from a
    ''' successful load except by checking whether id changed.
    ''' </summary>
    Public Sub FillByprestamo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)

                ' Only the first row is used. Because id is the lookup key, at most one row is
                ' expected.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds a new object field by field, including EstadoFila. The lazily loaded related objects
    ''' and the line list are not copied, so the clone reloads them on first access.
    ''' </summary>
    Public Function Clone() As modEntities.prestamo

        Dim copia As New modEntities.prestamo()
        With copia
            .id = Me.id
            .nro_prestamo = Me.nro_prestamo
            .fecha = Me.fecha
            .vencimiento = Me.vencimiento
            .cuotas = Me.cuotas
            .interes = Me.interes
            .tipo = Me.tipo
            .sucursal_id = Me.sucursal_id
            .proceso_id = Me.proceso_id
            .proceso_recibido_id = Me.proceso_recibido_id
            .entidad_id = Me.entidad_id
            .EstadoFila = Me.EstadoFila
        End With

        Clone = copia
    End Function

    ''' <summary>
    ''' Inserts a new row without the id column, so the database assigns the key, and returns that
    ''' new id. When _tran is supplied, the caller owns it: this method neither commits nor rolls it
    ''' back, and the insert becomes permanent only when the caller commits.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim Prm As New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand

            ' The connection is opened only if it is Closed, and it is left open afterwards.
            ' Callers that pass a closed connection get it back open.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Tran is either the caller's transaction or a new local one. Every later Commit and
            ' Rollback is guarded by _tran Is Nothing, so only the local transaction is ever
            ' finished here.
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO prestamo (nro_prestamo,fecha,vencimiento,cuotas,interes,tipo,sucursal_id,proceso_id,proceso_recibido_id,entidad_id) VALUES (?nro_prestamo,?fecha,?vencimiento,?cuotas,?interes,?tipo,?sucursal_id,?proceso_id,?proceso_recibido_id,?entidad_id)"
                Prm = cmd.Parameters.Add("?nro_prestamo", MySqlDbType.VarChar, 20)
                Prm.Value = Me.nro_prestamo

                Prm = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                Prm.Value = Me.fecha

                Prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                Prm.Value = Me.vencimiento

                Prm = cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                Prm.Value = Me.cuotas

                Prm = cmd.Parameters.Add("?interes", MySqlDbType.Decimal, 7)
                Prm.Value = Me.interes

                Prm = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                Prm.Value = Me.tipo

                Prm = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                Prm.Value = Me.sucursal_id

                Prm = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.proceso_id

                Prm = cmd.Parameters.Add("?proceso_recibido_id", MySqlDbType.UInt32, 10)
                ' Comparing an Integer with Nothing is the same as comparing it with 0. A
                ' proceso_recibido_id of 0 is therefore stored as NULL, while any other value is
                ' stored as is. Update and InsertUpdate use the same rule.
                If Me.proceso_recibido_id = Nothing Then
                    Prm.Value = DBNull.Value
                Else
                    Prm.Value = Me.proceso_recibido_id
                End If

                Prm = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.entidad_id

                cmd.ExecuteNonQuery()
                ' With a local transaction the row is committed before LastInsertedId is read.
                ' With a caller's transaction the id is still available, because it comes from
                ' this command's own execution.
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                ' The rollback runs only for the local transaction. The exception is then rethrown
                ' as a plain Exception carrying just the original message, so callers cannot catch
                ' MySqlException specifically.
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Me.id takes the generated key so this object can be used straight away with Update,
            ' Delete or the lazy line list. The function's return value is the same id.
            Me.id = cmd.LastInsertedId()
            Insert = cmd.LastInsertedId()

        End Using

    End Function

    ''' <summary>
    ''' Writes every persisted column for the row whose id equals Me.id, using the same transaction
    ''' ownership as Insert. It returns True whenever no exception is raised, including when no row
    ''' had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim Prm As New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE prestamo SET nro_prestamo=?nro_prestamo,fecha=?fecha,vencimiento=?vencimiento,cuotas=?cuotas,interes=?interes,tipo=?tipo,sucursal_id=?sucursal_id,proceso_id=?proceso_id,proceso_recibido_id=?proceso_recibido_id,entidad_id=?entidad_id WHERE id=?id"
                Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.id
                Prm = cmd.Parameters.Add("?nro_prestamo", MySqlDbType.VarChar, 20)
                Prm.Value = Me.nro_prestamo

                Prm = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                Prm.Value = Me.fecha

                Prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                Prm.Value = Me.vencimiento

                Prm = cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                Prm.Value = Me.cuotas

                Prm = cmd.Parameters.Add("?interes", MySqlDbType.Decimal, 7)
                Prm.Value = Me.interes

                Prm = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                Prm.Value = Me.tipo

                Prm = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                Prm.Value = Me.sucursal_id

                Prm = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.proceso_id

                Prm = cmd.Parameters.Add("?proceso_recibido_id", MySqlDbType.UInt32, 10)
                If Me.proceso_recibido_id = Nothing Then
                    Prm.Value = DBNull.Value
                Else
                    Prm.Value = Me.proceso_recibido_id
                End If

                Prm = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.entidad_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try


        End Using

        ' The result is fixed at True. Failures surface only as exceptions thrown from the Catch
        ' block.
        Update = True
    End Function

    ''' <summary>
    ''' Combines Insert and Update in a single INSERT … ON DUPLICATE KEY UPDATE statement. A zero id
    ''' is sent as NULL, so the database generates a key and a new row is inserted. A nonzero id
    ''' inserts a row with that exact key, or overwrites the existing row when the key is already
    ''' present.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Prm As New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' The ON DUPLICATE KEY UPDATE clause reuses the same named parameters as the
                ' VALUES list, so each value is bound only once. The id itself is never changed by
                ' the update branch.
                cmd.CommandText = "INSERT INTO prestamo (id,nro_prestamo,fecha,vencimiento,cuotas,interes,tipo,sucursal_id,proceso_id,proceso_recibido_id,entidad_id) VALUES (?id,?nro_prestamo,?fecha,?vencimiento,?cuotas,?interes,?tipo,?sucursal_id,?proceso_id,?proceso_recibido_id,?entidad_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE nro_prestamo=?nro_prestamo,fecha=?fecha,vencimiento=?vencimiento,cuotas=?cuotas,interes=?interes,tipo=?tipo,sucursal_id=?sucursal_id,proceso_id=?proceso_id,proceso_recibido_id=?proceso_recibido_id,entidad_id=?entidad_id"
                Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' Example: with id = 0 the parameter becomes NULL and an auto key is assigned.
                ' With id = 15 the statement either creates row 15 or overwrites it.
                If Me.id = Nothing Then
                    Prm.Value = DBNull.Value
                Else
                    Prm.Value = Me.id
                End If
                Prm = cmd.Parameters.Add("?nro_prestamo", MySqlDbType.VarChar, 20)
                Prm.Value = Me.nro_prestamo

                Prm = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                Prm.Value = Me.fecha

                Prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                Prm.Value = Me.vencimiento

                Prm = cmd.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                Prm.Value = Me.cuotas

                Prm = cmd.Parameters.Add("?interes", MySqlDbType.Decimal, 7)
                Prm.Value = Me.interes

                Prm = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                Prm.Value = Me.tipo

                Prm = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                Prm.Value = Me.sucursal_id

                Prm = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.proceso_id

                Prm = cmd.Parameters.Add("?proceso_recibido_id", MySqlDbType.UInt32, 10)
                If Me.proceso_recibido_id = Nothing Then
                    Prm.Value = DBNull.Value
                Else
                    Prm.Value = Me.proceso_recibido_id
                End If

                Prm = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.entidad_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Me.id is replaced only when the driver reports a positive inserted id. Otherwise the
            ' existing id is kept, and the value returned by the function is whatever
            ' LastInsertedId reports.
            If cmd.LastInsertedId > 0 Then Me.id = cmd.LastInsertedId()
            InsertUpdate = cmd.LastInsertedId()
        End Using

    End Function

    ''' <summary>
    ''' Deletes the row matching Me.id, using the same transaction ownership as Insert. It returns
    ''' True whenever no exception is raised, even if no row matched. The in-memory object keeps its
    ''' fields after the delete.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim Prm As New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM prestamo WHERE id=?id"
                Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Prm.Value = Me.id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try


        End Using

        Delete = True
    End Function


    ''' <summary>
    ''' Lazy cache of the related entidad, loaded on first read through the session connection.
    ''' </summary>
    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            If (Me._Entidad Is Nothing) Then
                Me._Entidad = New entidad
                ' When entidad_id is 0 the getter returns an empty entidad rather than Nothing.
                ' Callers such as v_Entidad and v_Interno can therefore read its members without a
                ' null check. Once it is cached, a later change to entidad_id does not reload it,
                ' unless the property is first set to Nothing.
                If (Me._entidad_id > 0) Then
                    Me._Entidad.FillByEntidad(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Entidad = Me._Entidad
        End Get
        Set(ByVal value As entidad)
            Me._Entidad = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as Entidad, keyed by proceso_id. A zero id yields an empty, unloaded
    ''' proceso.
    ''' </summary>
    Private _Proceso As proceso
    Public Property Proceso() As proceso
        Get
            If (Me._Proceso Is Nothing) Then
                Me._Proceso = New proceso
                If (Me._proceso_id > 0) Then
                    Me._Proceso.FillByproceso(Me._proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Proceso = Me._Proceso
        End Get
        Set(ByVal value As proceso)
            Me._Proceso = value
        End Set
    End Property


    ''' <summary>
    ''' Uses the same proceso type and loader as Proceso, but is keyed by proceso_recibido_id and
    ''' cached separately.
    ''' </summary>
    Private _ProcesoRecibido As proceso
    Public Property ProcesoRecibido() As proceso
        Get
            If (Me._ProcesoRecibido Is Nothing) Then
                Me._ProcesoRecibido = New proceso
                If (Me._proceso_recibido_id > 0) Then
                    Me._ProcesoRecibido.FillByproceso(Me._proceso_recibido_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            ProcesoRecibido = Me._ProcesoRecibido
        End Get
        Set(ByVal value As proceso)
            Me._ProcesoRecibido = value
        End Set
    End Property


    ''' <summary>
    ''' Same lazy pattern, keyed by sucursal_id. v_Entidad reads it when the loan belongs to a
    ''' branch other than the session's.
    ''' </summary>
    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            If (Me._Sucursal Is Nothing) Then
                Me._Sucursal = New sucursal
                If (Me._sucursal_id > 0) Then
                    Me._Sucursal.FillBysucursal(Me._sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Sucursal = Me._Sucursal
        End Get
        Set(ByVal value As sucursal)
            Me._Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Lazy cache of the loan's lines, which every v_Total, interest and instalment property sums
    ''' over. Assign Nothing to force a reload after the lines change in the database.
    ''' </summary>
    Private _lst_PrestamoLinea As List(Of prestamo_linea)
    Public Property lst_PrestamoLinea() As List(Of prestamo_linea)
        Get
            If (Me._lst_PrestamoLinea Is Nothing) Then
                Me._lst_PrestamoLinea = New List(Of prestamo_linea)
                ' The lines are fetched by Me.id with no check for zero, so an unsaved loan
                ' queries with id 0. The freshly created empty list is replaced by the list that
                ' FillListByPrestamo returns.
                Me._lst_PrestamoLinea = prestamo_linea.FillListByPrestamo(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If

            lst_PrestamoLinea = Me._lst_PrestamoLinea
        End Get
        Set(ByVal value As List(Of prestamo_linea))
            Me._lst_PrestamoLinea = value
        End Set
    End Property

    ''' <summary>
    ''' Every column is qualified with alias p. Any query that uses CAMPOS must therefore alias the
    ''' prestamo table as p, as all the queries in this class do.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            CAMPOS = "p.id,p.nro_prestamo,p.fecha,p.vencimiento,p.cuotas,p.interes,p.tipo,p.sucursal_id,p.proceso_id,p.proceso_recibido_id,p.entidad_id"
        End Get
    End Property

    ''' <summary>
    ''' Loads several loans in one query. An empty PrestamoIds list returns an empty list without
    ''' touching the database.
    ''' </summary>
    Shared Function FillListByIds(ByVal PrestamoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of modEntities.prestamo)
        Using Cmd As New MySqlCommand

            Dim lista As New List(Of modEntities.prestamo)
            With Cmd

                If PrestamoIds.Count > 0 Then
                    ' The ids are joined into a comma-separated literal. For example, {3, 7, 12}
                    ' becomes "3,7,12", which produces WHERE id IN (3,7,12). Because the values
                    ' are Integers, the literal holds only digits, commas and minus signs.
                    Dim tostring = String.Join(Of Integer)(",", PrestamoIds)
                    .CommandText = "SELECT " & CAMPOS & " FROM prestamo p " & vbCrLf
                    .CommandText = .CommandText & "WHERE id IN (" & tostring & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable

                    Da.Fill(Dt)
                    CargarLista(Dt, lista)
                End If
            End With

            FillListByIds = lista
        End Using
    End Function

    ''' <summary>
    ''' Plain in-memory flag. It is never read from or written to the database by this class.
    ''' </summary>
    Private _v_conciliado As Boolean
    Public Property v_conciliado() As Boolean
        Get
            Return _v_conciliado
        End Get
        Set(ByVal value As Boolean)
            _v_conciliado = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the counterparty's display name. If the loan belongs to the session's current branch,
    ''' it describes the entidad: the matching branch name when the entidad is itself a branch, or
    ''' else the entidad's own name. If the loan belongs to another branch, it shows that branch
    ''' instead.
    ''' </summary>
    Public ReadOnly Property v_Entidad As String
        Get
            Dim res As String = ""
            If Me.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id Then
                If Me.Entidad.isSucursal Then
                    ' Searches the cached branch list for the branch whose entidad_id equals this
                    ' loan's entidad_id. When none matches, the result stays an empty string.
                    Dim sucu = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.entidad_id = Me.entidad_id)
                    If sucu IsNot Nothing Then
                        res = sucu.v_EmpresaSucursal()
                    End If
                Else
                    res = Me.Entidad.vAyN
                End If

            Else
                ' This branch triggers the lazy Sucursal load. With sucursal_id 0 it formats an
                ' empty sucursal object.
                res = Me.Sucursal.v_EmpresaSucursal()
            End If

            Return res

        End Get
    End Property

    ''' <summary>
    ''' Returns False for any loan whose tipo is "SOLICITADO". For any other tipo, it returns True
    ''' only when the related entidad is a branch, which may trigger the lazy Entidad load.
    ''' </summary>
    Public ReadOnly Property v_Interno As Boolean
        Get
            Dim res As Boolean
            If Me.tipo = "SOLICITADO" Then
                res = False
            Else
                If Entidad.isSucursal Then
                    res = True
                Else
                    res = False
                End If
            End If

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Sums the peso amount of every line, with no rounding. The instalment and interest properties
    ''' below all derive from this value or from its per-currency overloads.
    ''' </summary>
    Public ReadOnly Property v_Total As Decimal
        Get
            Return Me.lst_PrestamoLinea.Sum(Function(x) x.v_ImportePeso)
        End Get
    End Property

    ''' <summary>
    ''' Considers only the lines whose payment method's currency shares a base with M, and sums
    ''' their original importe rather than the peso amount. v_TotalPeso applies the same filter but
    ''' sums the peso amounts.
    ''' </summary>
    Public ReadOnly Property v_Total(ByVal M As moneda) As Decimal
        Get
            Return Me.lst_PrestamoLinea.FindAll(Function(x) x.Forma_pago.Moneda.TienenMismaBase(M)).Sum(Function(y) y.importe)
        End Get
    End Property

    Public ReadOnly Property v_TotalPeso(ByVal M As moneda) As Decimal
        Get
            Return Me.lst_PrestamoLinea.FindAll(Function(x) x.Forma_pago.Moneda.TienenMismaBase(M)).Sum(Function(y) y.v_ImportePeso)
        End Get
    End Property

    ''' <summary>
    ''' interes is a percentage. For example, a total of 250 at interes 4 gives 250 × 4 / 100 = 10.
    ''' This overload is not rounded, unlike the per-currency versions below.
    ''' </summary>
    Public ReadOnly Property v_Interes As Decimal
        Get
            Return (Me.v_Total * Me.interes) / 100
        End Get
    End Property

    ''' <summary>
    ''' Same percentage calculation restricted to currency M, rounded to two decimals. For example,
    ''' 333.33 × 3 / 100 = 9.9999, which rounds to 10.00.
    ''' </summary>
    Public ReadOnly Property v_Interes(ByVal M As moneda) As Decimal
        Get
            Dim total As Decimal = (Me.v_Total(M) * Me.interes) / 100

            Return Math.Round(total, 2)
        End Get
    End Property

    Public ReadOnly Property v_InteresPeso(ByVal M As moneda) As Decimal
        Get
            Dim total As Decimal = (Me.v_TotalPeso(M) * Me.interes) / 100

            Return Math.Round(total, 2)
        End Get
    End Property

    ''' <summary>
    ''' Splits the total evenly across the instalments and rounds to cents. For example, 100 over 3
    ''' instalments gives 33.33. With cuotas 0, the whole unrounded total is a single payment.
    ''' </summary>
    Public ReadOnly Property v_ImporteCuota As Decimal
        Get
            Dim res As Decimal
            If Me.cuotas > 0 Then
                res = Me.v_Total / Me.cuotas
                Return Math.Round(res, 2)
            Else
                ' This is the only instalment variant whose zero-instalment branch skips rounding.
                ' The moneda overloads round both branches.
                Return Me.v_Total
            End If

        End Get
    End Property

    Public ReadOnly Property v_ImporteCuota(ByVal M As moneda) As Decimal
        Get
            Dim res As Decimal
            If Me.cuotas > 0 Then
                res = Me.v_Total(M) / Me.cuotas
                Return Math.Round(res, 2)
            Else
                Return Math.Round(Me.v_Total(M), 2)
            End If

        End Get
    End Property

    Public ReadOnly Property v_ImporteCuotaPeso(ByVal M As moneda) As Decimal
        Get
            Dim res As Decimal
            If Me.cuotas > 0 Then
                res = Me.v_TotalPeso(M) / Me.cuotas
                Return Math.Round(res, 2)
            Else
                Return Math.Round(Me.v_TotalPeso(M), 2)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Interest per instalment. When interes is 0, the result is 0 without touching the lines.
    ''' Otherwise the total interest is divided by cuotas and rounded. For example, a total of 100
    ''' at 10% over 3 instalments gives 10 / 3 = 3.33.
    ''' </summary>
    Public ReadOnly Property v_InteresCuota As Decimal
        Get
            Dim res As Decimal

            If Me.interes = 0 Then
                res = 0
            Else
                If Me.cuotas > 0 Then
                    res = ((Me.v_Total * Me.interes) / 100) / Me.cuotas
                    Return Math.Round(res, 2)
                Else
                    res = (Me.v_Total * Me.interes) / 100
                    Return Math.Round(res, 2)
                End If
            End If

            Return res

        End Get
    End Property

    ''' <summary>
    ''' Same as v_InteresCuota, but using only the lines in currency M, measured by their original
    ''' importe.
    ''' </summary>
    Public ReadOnly Property v_InteresCuota(ByVal M As moneda) As Decimal
        Get
            Dim res As Decimal

            If Me.interes = 0 Then
                res = 0
            Else
                If Me.cuotas > 0 Then
                    res = ((Me.v_Total(M) * Me.interes) / 100) / Me.cuotas
                    Return Math.Round(res, 2)
                Else
                    res = (Me.v_Total(M) * Me.interes) / 100
                    Return Math.Round(res, 2)
                End If
            End If

            Return res

        End Get
    End Property

    ''' <summary>
    ''' Same as v_InteresCuota, but using only the lines in currency M, measured by their peso
    ''' amounts.
    ''' </summary>
    Public ReadOnly Property v_InteresCuotaPeso(ByVal M As moneda) As Decimal
        Get
            Dim res As Decimal

            If Me.interes = 0 Then
                res = 0
            Else
                If Me.cuotas > 0 Then
                    res = ((Me.v_TotalPeso(M) * Me.interes) / 100) / Me.cuotas
                    Return Math.Round(res, 2)
                Else
                    res = (Me.v_TotalPeso(M) * Me.interes) / 100
                    Return Math.Round(res, 2)
                End If
            End If

            Return res

        End Get
    End Property

    ''' <summary>
    ''' The first instalment absorbs the cents lost when rounding the per-instalment amount, so that
    ''' all instalments add up exactly to the total. For example, with a total of 100 over 3
    ''' instalments: 33.33 + 100 − 33.33 × 3 = 33.34.
    ''' </summary>
    Public ReadOnly Property v_PrimerCuota As Decimal
        Get
            If Me.cuotas > 0 Then
                Return Me.v_ImporteCuota + Me.v_Total - (Me.v_ImporteCuota * Me.cuotas)
            Else
                Return Me.v_Total
            End If

        End Get
    End Property

    ''' <summary>
    ''' The same remainder adjustment applied to currency M. The surplus or shortfall from rounding
    ''' v_ImporteCuota(M) is added to the first instalment.
    ''' </summary>
    Public ReadOnly Property v_PrimerCuota(ByVal M As moneda) As Decimal
        Get
            If Me.cuotas > 0 Then
                Return Me.v_ImporteCuota(M) + (Me.v_Total(M) - (Me.v_ImporteCuota(M) * Me.cuotas))
            Else
                Return Me.v_Total(M)
            End If

        End Get
    End Property

    ''' <summary>
    ''' The same remainder adjustment applied to the peso amounts of the lines in currency M.
    ''' </summary>
    Public ReadOnly Property v_PrimerCuotaPeso(ByVal M As moneda) As Decimal
        Get
            If Me.cuotas > 0 Then
                Return Me.v_ImporteCuotaPeso(M) + (Me.v_TotalPeso(M) - (Me.v_ImporteCuotaPeso(M) * Me.cuotas))
            Else
                Return Me.v_TotalPeso(M)
            End If

        End Get
    End Property

    ''' <summary>
    ''' The first instalment's interest absorbs the rounding remainder of v_InteresCuota. For
    ''' example, with 10% on 100 over 3 instalments: 3.33 + 10 − 3.33 × 3 = 3.34. When interes is
    ''' nonzero, the value is returned from inside the branch. The final rounding line is reached
    ''' only in the zero-interest case.
    ''' </summary>
    Public ReadOnly Property v_PrimerInteres As Decimal
        Get
            Dim res As Decimal
            If Me.interes = 0 Then
                res = 0
            Else
                If Me.cuotas > 0 Then
                    res = Me.v_InteresCuota + Me.v_Interes - (Me.v_InteresCuota * Me.cuotas)
                    Return res
                Else
                    res = Me.v_Interes
                    Return res
                End If
            End If

            Return Math.Round(res, 2)

        End Get
    End Property

    ''' <summary>
    ''' The same first-instalment adjustment applied to the interest on the lines in currency M,
    ''' using the rounded per-currency interest values.
    ''' </summary>
    Public ReadOnly Property v_PrimerInteres(ByVal M As moneda) As Decimal
        Get
            Dim res As Decimal
            If Me.interes = 0 Then
                res = 0
            Else
                If Me.cuotas > 0 Then
                    res = Me.v_InteresCuota(M) + (Me.v_Interes(M) - (Me.v_InteresCuota(M) * Me.cuotas))
                    Return res
                Else
                    res = Me.v_Interes(M)
                    Return res
                End If
            End If

            Return Math.Round(res, 2)

        End Get
    End Property

    ''' <summary>
    ''' The same first-instalment adjustment applied to the peso interest on the lines in currency
    ''' M.
    ''' </summary>
    Public ReadOnly Property v_PrimerInteresPeso(ByVal M As moneda) As Decimal
        Get
            Dim res As Decimal
            If Me.interes = 0 Then
                res = 0
            Else
                If Me.cuotas > 0 Then
                    res = Me.v_InteresCuotaPeso(M) + (Me.v_InteresPeso(M) - (Me.v_InteresCuotaPeso(M) * Me.cuotas))
                    Return res
                Else
                    res = Me.v_InteresPeso(M)
                    Return res
                End If
            End If

            Return Math.Round(res, 2)

        End Get
    End Property


    ''' <summary>
    ''' Lists the loans dated within an inclusive range of days, optionally narrowed by tipo
    ''' relative to the session's current branch. Any tipo other than "OTORGADO" or "SOLICITADO",
    ''' including the empty default, applies only the date range.
    ''' </summary>
    Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date, Optional tipo As String = "") As List(Of modEntities.prestamo)
        Using Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.prestamo)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prestamo p" & vbCrLf
                ' DATE(fecha) drops the time of day, and the parameters are passed as .Date. The
                ' whole hasta day is therefore included: for example, desde 1 Mar and hasta 31 Mar
                ' returns a loan dated 31 Mar at 18:00.
                .CommandText = .CommandText & " WHERE DATE(fecha) BETWEEN ?desde AND ?hasta" & vbCrLf
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                ' "OTORGADO" returns only the loans of that tipo recorded by the session's branch.
                If tipo = "OTORGADO" Then
                    .CommandText = .CommandText & " AND tipo='OTORGADO' AND sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                ElseIf tipo = "SOLICITADO" Then
                    ' "SOLICITADO" returns the loans this branch recorded as requested, plus any
                    ' loan of any tipo or branch whose entidad is this branch's own entidad. The
                    ' parentheses keep the OR inside the date filter.
                    .CommandText = .CommandText & " AND ((tipo='SOLICITADO' AND sucursal_id=?sucursal_id) OR entidad_id=?sucursal_entidad_id)"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    .Parameters.AddWithValue("?sucursal_entidad_id", ClsVariablesSesion.Instancia.Sucursal.entidad_id)
                End If

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable

                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With

            FillListByFilter = lista
        End Using
    End Function

End Class
