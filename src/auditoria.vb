' Maps rows of the MySQL auditoria table to auditoria objects and writes them back. Reads run a
' SELECT through a MySqlDataAdapter into a DataTable, and CargarLista and CargarFila then copy
' each row into a new object. Writes (Insert, Update, InsertUpdate, Delete) share one pattern:
' open the connection if it is closed, use the caller's transaction or start one, bind typed
' parameters and run the command. The Comunicacion, Entidad and Usuario properties load their
' related object on first read through the session connection from ClsVariablesSesion.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Public Class auditoria

#Region "Variables Internas"
    Private _id As Integer
    Private _fecha_hora As Date
    Private _detalle As String
    Private _valoracion As String
    Private _entidad_id As Integer
    Private _usuario_id As Integer
    Private _comunicacion_id As Integer
    ''' <summary>
    ''' No method in this class reads or sets this field, and Clone does not copy it.
    ''' </summary>
    Private _EstadoFila As Char
    ' Relaciones simples
    Private _Comunicacion As comunicacion
    Private _Entidad As entidad
    Private _Usuario As usuario
#End Region

#Region "Propiedades"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property fecha_hora() As Date
        Get
            Return _fecha_hora
        End Get
        Set(ByVal Value As Date)
            _fecha_hora = Value
        End Set
    End Property
    Public Property detalle() As String
        Get
            Return _detalle
        End Get
        Set(ByVal Value As String)
            _detalle = Value
        End Set
    End Property
    Public Property valoracion() As String
        Get
            Return _valoracion
        End Get
        Set(ByVal Value As String)
            _valoracion = Value
        End Set
    End Property
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal Value As Integer)
            _entidad_id = Value
        End Set
    End Property
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_id = Value
        End Set
    End Property
    Public Property comunicacion_id() As Integer
        Get
            Return _comunicacion_id
        End Get
        Set(ByVal Value As Integer)
            _comunicacion_id = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ' Relaciones simples
    Public Property Comunicacion() As comunicacion
        Get
            ' The foreign key is read only on this first access. Changing comunicacion_id later
            ' does not reload the cached object unless the property is first set to Nothing.
            If _Comunicacion Is Nothing Then
                _Comunicacion = New comunicacion()
                _Comunicacion.FillBycomunicacion(Me._comunicacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Comunicacion
        End Get
        Set(ByVal Value As comunicacion)
            _Comunicacion = Value
        End Set
    End Property
    Public Property Entidad() As entidad
        Get
            ' Lazy load keyed by _entidad_id at first access, the same pattern as Comunicacion.
            If _Entidad Is Nothing Then
                _Entidad = New entidad()
                _Entidad.FillByEntidad(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal Value As entidad)
            _Entidad = Value
        End Set
    End Property
    Public Property Usuario() As usuario
        Get
            ' Lazy load keyed by _usuario_id at first access. UsuarioAyN reads through this
            ' getter, so it can run a query.
            If _Usuario Is Nothing Then
                _Usuario = New usuario()
                _Usuario.FillByUsuario(Me._usuario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Usuario
        End Get
        Set(ByVal Value As usuario)
            _Usuario = Value
        End Set
    End Property
#End Region

#Region "Constructores"
    Public Sub New()
        Me.id = 0
        ' The string is implicitly converted to a Date. Insert and Update write this placeholder
        ' date unchanged if the caller never sets fecha_hora.
        Me.fecha_hora = "1900-01-01 00:00:00"
        Me.detalle = ""
        Me.valoracion = ""
        Me.entidad_id = 0
        Me.usuario_id = 0
        Me.comunicacion_id = 0
    End Sub
#End Region

#Region "Funciones Generadas"
    ''' <summary>
    ''' Returns every row of the table, unfiltered. DataAdapter.Fill opens a closed connection and
    ''' closes it again, so the caller's connection state is kept.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of auditoria)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of auditoria)
            cmd.CommandText = ("SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria")
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Call CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The id is bound as a parameter, not concatenated. A comunicacion_id with no rows yields an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByComunicacion(ByVal comunicacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of auditoria)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of auditoria)
            cmd.CommandText = ("SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria" + vbCrLf +
                    "WHERE comunicacion_id = ?comunicacion_id")
            cmd.Parameters.AddWithValue("?comunicacion_id", comunicacion_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Call CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of auditoria)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of auditoria)
            cmd.CommandText = ("SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria" + vbCrLf +
                    "WHERE entidad_id = ?entidad_id")
            cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Call CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of auditoria)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of auditoria)
            cmd.CommandText = ("SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria" + vbCrLf +
                    "WHERE usuario_id = ?usuario_id")
            cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Call CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the given list without clearing it, so passing a list that already holds items
    ''' merges results. An empty table leaves the list untouched.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of auditoria))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New auditoria()
                Call CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column leaves the constructor default in place. A NULL entidad_id stays 0, which
    ''' Insert and Update later write back as NULL. Every named column must be in the row, or
    ''' DataRow.Item throws.
    ''' </summary>
    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As auditoria)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        End If
        If Fila.Item("fecha_hora") IsNot DBNull.Value Then
            ' The value passes through its text form and Date.Parse instead of a direct cast.
            O.fecha_hora = Date.Parse(Fila.Item("fecha_hora").ToString)
        End If
        If Fila.Item("detalle") IsNot DBNull.Value Then
            O.detalle = Fila.Item("detalle")
        End If
        If Fila.Item("valoracion") IsNot DBNull.Value Then
            O.valoracion = Fila.Item("valoracion")
        End If
        If Fila.Item("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila.Item("entidad_id")
        End If
        If Fila.Item("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = Fila.Item("usuario_id")
        End If
        If Fila.Item("comunicacion_id") IsNot DBNull.Value Then
            O.comunicacion_id = Fila.Item("comunicacion_id")
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance in place. If no row matches Id, every property keeps its current value
    ''' and no error is raised.
    ''' </summary>
    Public Sub FillByauditoria(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand()
            cmd.CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                Call CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the seven column values. Cached related objects and EstadoFila are not copied,
    ''' so the clone loads its own relations on first access.
    ''' </summary>
    Public Function Clone() As auditoria
        Dim mObj As New auditoria
        mObj.id = Me.id
        mObj.fecha_hora = Me.fecha_hora
        mObj.detalle = Me.detalle
        mObj.valoracion = Me.valoracion
        mObj.entidad_id = Me.entidad_id
        mObj.usuario_id = Me.usuario_id
        mObj.comunicacion_id = Me.comunicacion_id
        Return mObj
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim cmdMx As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            'abro la conexion
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            'inicio la transaccion
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO auditoria (fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id) VALUES (?fecha_hora,?detalle,?valoracion,?entidad_id,?usuario_id,?comunicacion_id)"
                cmdMx = cmd.Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                cmdMx.Value = Me.fecha_hora
                cmdMx = cmd.Parameters.Add("?detalle", MySqlDbType.VarChar, 250)
                cmdMx.Value = Me.detalle
                cmdMx = cmd.Parameters.Add("?valoracion", MySqlDbType.VarChar, 10)
                ' In VB a Nothing string also equals "", so both an empty and an unset valoracion
                ' are stored as NULL.
                If Me.valoracion = "" Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.valoracion
                End If
                cmdMx = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                ' Comparing an Integer with Nothing tests for 0. entidad_id 0 is stored as NULL,
                ' and 7 is stored as 7.
                If Me.entidad_id = Nothing Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.entidad_id
                End If
                cmdMx = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                ' Unlike entidad_id and comunicacion_id, usuario_id is always sent as is, so 0 is
                ' written as 0, not NULL.
                cmdMx.Value = Me.usuario_id
                cmdMx = cmd.Parameters.Add("?comunicacion_id", MySqlDbType.UInt32, 10)
                If Me.comunicacion_id = Nothing Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.comunicacion_id
                End If


                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If

            Catch ex As Exception
                ' Only a self-started transaction is rolled back here. The error is rethrown as a
                ' plain Exception that keeps only the message, so callers cannot catch
                ' MySqlException by type.
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)

            End Try
            ' Reached only after a successful execute. LastInsertedId belongs to this command's
            ' insert.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever the statement runs without error, even if no row has this id. Failures
    ''' surface as exceptions, never as False.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim cmdMx As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            'abro la conexion
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            'inicio la transaccion
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE auditoria SET fecha_hora=?fecha_hora,detalle=?detalle,valoracion=?valoracion,entidad_id=?entidad_id,usuario_id=?usuario_id,comunicacion_id=?comunicacion_id WHERE id=?id"

                ' The WHERE clause matches on id, so the object must have been loaded or inserted
                ' first. With id 0 the update normally touches nothing.
                cmdMx = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                cmdMx.Value = Me.id
                cmdMx = cmd.Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                cmdMx.Value = Me.fecha_hora
                cmdMx = cmd.Parameters.Add("?detalle", MySqlDbType.VarChar, 250)
                cmdMx.Value = Me.detalle
                cmdMx = cmd.Parameters.Add("?valoracion", MySqlDbType.VarChar, 10)
                If Me.valoracion = "" Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.valoracion
                End If
                cmdMx = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                If Me.entidad_id = Nothing Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.entidad_id
                End If
                cmdMx = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                cmdMx.Value = Me.usuario_id
                cmdMx = cmd.Parameters.Add("?comunicacion_id", MySqlDbType.UInt32, 10)
                If Me.comunicacion_id = Nothing Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.comunicacion_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception

                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using


    End Function
    ''' <summary>
    ''' Upsert keyed on the table's keys. A fresh object (id 0) is inserted, while an object whose
    ''' id already exists overwrites that row's other columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim cmdMx As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            'abro la conexion
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            'inicio la transaccion
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO auditoria (id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id) VALUES (?id,?fecha_hora,?detalle,?valoracion,?entidad_id,?usuario_id,?comunicacion_id)" & vbCrLf &
                                    " ON DUPLICATE KEY UPDATE fecha_hora=?fecha_hora,detalle=?detalle,valoracion=?valoracion,entidad_id=?entidad_id,usuario_id=?usuario_id,comunicacion_id=?comunicacion_id"

                cmdMx = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' id 0 is sent as NULL, so the server assigns the id, which is read back below. A
                ' nonzero id either inserts with that id or hits the duplicate-key branch.
                If Me.id = Nothing Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.id
                End If
                cmdMx = cmd.Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                cmdMx.Value = Me.fecha_hora
                cmdMx = cmd.Parameters.Add("?detalle", MySqlDbType.VarChar, 250)
                cmdMx.Value = Me.detalle
                cmdMx = cmd.Parameters.Add("?valoracion", MySqlDbType.VarChar, 10)
                If Me.valoracion = "" Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.valoracion
                End If
                cmdMx = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                If Me.entidad_id = Nothing Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.entidad_id
                End If
                cmdMx = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                cmdMx.Value = Me.usuario_id
                cmdMx = cmd.Parameters.Add("?comunicacion_id", MySqlDbType.UInt32, 10)
                If Me.comunicacion_id = Nothing Then
                    cmdMx.Value = DBNull.Value
                Else
                    cmdMx.Value = Me.comunicacion_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)

            End Try
            ' Only an id that was 0 is replaced. An explicit id is returned unchanged, whether the
            ' row was inserted or updated.
            If Me.id = Nothing Then
                Me.id = cmd.LastInsertedId
            End If
            Return Me.id
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id only and returns True even when no row matched. The connection and transaction
    ''' rules are the same as in Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim cmdMx As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            'abro la conexion
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            'inicio la transaccion
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM auditoria WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region

#Region "Funciones Hechas"
    ''' <summary>
    ''' The first call may query the database through the lazy Usuario property.
    ''' </summary>
    Public ReadOnly Property UsuarioAyN() As String
        Get
            Return Usuario.vAyN
        End Get
    End Property
    Public ReadOnly Property EntidadAyN() As String
        Get
            Return Entidad.vAyN
        End Get
    End Property
    ''' <summary>
    ''' Optional defaults make an omitted desde or hasta Date.MinValue and an omitted usuario_id 0,
    ''' and the checks below treat those as not given. Only desde is tested, so a date filter needs
    ''' hasta too.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional usuario_id As Integer = Nothing) As List(Of auditoria)

        Using cmd As New MySqlCommand
            Dim oResLst = New List(Of auditoria)
            With cmd
                .CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id " + vbCrLf +
                                            " FROM auditoria a "
                ' Four cases: user only, dates only, both, or neither. Neither adds no WHERE, so
                ' the query returns the first rows of the whole table up to the limit.
                If desde = Nothing And usuario_id <> Nothing Then
                    .CommandText &= "WHERE usuario_id = ?usuario_id"
                    .Parameters.AddWithValue("usuario_id", usuario_id)
                ElseIf desde <> Nothing And usuario_id = Nothing Then
                    ' Only month and day are compared, so the year is ignored: a range from 10
                    ' March to 20 March matches those days in every year. Each row's day is moved
                    ' into desde's year and into hasta's year, so a range that wraps past the new
                    ' year, such as 12-20 to 01-05, keeps both of its ends.
                    .CommandText &= " WHERE (CONCAT(YEAR(?desde),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta) OR CONCAT(YEAR(?hasta),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                    ' .Date drops the time part. For desde 2024-12-20 and hasta 2025-01-05, a row
                    ' from 2019-01-03 becomes 2024-01-03, which fails, and 2025-01-03, which
                    ' matches.
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                ElseIf desde <> Nothing And usuario_id <> Nothing Then
                    ' Same month-and-day test as the dates-only case, with the user condition
                    ' added by AND.
                    .CommandText &= " WHERE usuario_id = ?usuario_id AND (CONCAT(YEAR(?desde),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta) OR CONCAT(YEAR(?hasta),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                    .Parameters.AddWithValue("usuario_id", usuario_id)
                End If

                ' Applied in every case. With no ORDER BY, which 1000 rows come back is left to
                ' the server.
                .CommandText &= " LIMIT 1000"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                Call CargarLista(Dt, oResLst)
            End With
            Return oResLst
        End Using
    End Function
#End Region

End Class
