' Maps rows of the cliente_nutricional MySQL table to objects and back, and computes a body mass
' index with a text label from it. Reads build one SELECT from CAMPOS, fill a DataTable, then pass
' it through CargarLista and CargarFila, which turn NULL columns into 0 or empty strings. Writes
' go the other way, sending 0 and empty strings as NULL, so a round trip keeps the same in-memory
' values. The four write methods share one connection-and-transaction pattern on the caller's
' connection, which they open if closed and leave open. The Cliente property lazily loads a
' related cliente keyed by the same id through the session connection.
Imports MySql.Data.MySqlClient

Public Class cliente_nutricional

    ''' <summary>
    ''' 0 means the record has no stored id yet. The Cliente getter loads only for positive values,
    ''' and Update and Delete use this value as the row key.
    ''' </summary>
    Dim _cliente_nutricional_id As Integer
    ''' <summary>
    ''' Height and weight use 0 to mean "no value". Writes send 0 as NULL and reads turn NULL back
    ''' into 0.
    ''' </summary>
    Dim _estatura As Decimal
    Dim _peso As Decimal
    Dim _diagnostico_nutricional As String
    Dim _diagnostico_medico As String
    Dim _medico_tratante As String
    Dim _tipo_dieta As String
    Dim _intolerancias_alimentarias As String
    Dim _alimentos_restringidos As String
    Dim _experiencia_dietas As String
    Dim _ingesta_alimentos_actual As String
    Dim _observaciones As String
    ''' <summary>
    ''' No query here reads or writes this field, and the constructor does not set it. Only Clone
    ''' copies it, so it holds whatever callers assign, or the Char default otherwise.
    ''' </summary>
    Dim _EstadoFila As Char
    ''' <summary>
    ''' Stays Nothing until the Cliente getter first runs or a caller assigns it. Clone does not
    ''' copy it.
    ''' </summary>
    Dim _Cliente As cliente


    Public Property cliente_nutricional_id() As Integer
        Get
            Return _cliente_nutricional_id
        End Get
        Set(value As Integer)
            _cliente_nutricional_id = value

        End Set
    End Property

    Public Property estatura() As Decimal
        Get
            Return _estatura
        End Get
        Set(value As Decimal)
            _estatura = value

        End Set
    End Property

    Public Property peso() As Decimal
        Get
            Return _peso
        End Get
        Set(value As Decimal)
            _peso = value

        End Set
    End Property

    Public Property diagnostico_nutricional() As String
        Get
            Return _diagnostico_nutricional
        End Get
        Set(value As String)
            _diagnostico_nutricional = value

        End Set
    End Property

    Public Property diagnostico_medico() As String
        Get
            Return _diagnostico_medico
        End Get
        Set(value As String)
            _diagnostico_medico = value

        End Set
    End Property

    Public Property medico_tratante() As String
        Get
            Return _medico_tratante
        End Get
        Set(value As String)
            _medico_tratante = value

        End Set
    End Property

    Public Property tipo_dieta() As String
        Get
            Return _tipo_dieta
        End Get
        Set(value As String)
            _tipo_dieta = value

        End Set
    End Property

    Public Property intolerancias_alimentarias() As String
        Get
            Return _intolerancias_alimentarias
        End Get
        Set(value As String)
            _intolerancias_alimentarias = value

        End Set
    End Property

    Public Property alimentos_restringidos() As String
        Get
            Return _alimentos_restringidos
        End Get
        Set(value As String)
            _alimentos_restringidos = value

        End Set
    End Property

    Public Property experiencia_dietas() As String
        Get
            Return _experiencia_dietas
        End Get
        Set(value As String)
            _experiencia_dietas = value

        End Set
    End Property

    Public Property ingesta_alimentos_actual() As String
        Get
            Return _ingesta_alimentos_actual
        End Get
        Set(value As String)
            _ingesta_alimentos_actual = value

        End Set
    End Property

    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(value As String)
            _observaciones = value

        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' On first read the getter creates an empty cliente. Only when this record already has a
    ''' positive id does it fill that cliente with FillBycliente, using the same id value and the
    ''' session's shared connection. With id 0 the empty cliente is cached and returned, and it is
    ''' not refilled later even after Insert sets an id, unless the property is first set back to
    ''' Nothing.
    ''' </summary>
    Public Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente()
                If _cliente_nutricional_id > 0 Then
                    _Cliente.FillBycliente(_cliente_nutricional_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property



#Region "Consultas"

    ''' <summary>
    ''' Column list shared by every SELECT here. Each column carries the alias c, so any query using
    ''' it must alias the table as c. CargarFila reads these same names, so a column renamed here
    ''' must be renamed there too.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.cliente_nutricional_id,c.estatura,c.peso,c.diagnostico_nutricional,c.diagnostico_medico,c.medico_tratante,c.tipo_dieta,c.intolerancias_alimentarias,c.alimentos_restringidos,c.experiencia_dietas,c.ingesta_alimentos_actual,c.observaciones"
        End Get
    End Property

    ''' <summary>
    ''' Numbers start at 0 and texts at an empty string, the same values CargarFila uses for NULL,
    ''' so a new object and a row of all-NULL columns look alike. Id 0 also keeps the Cliente getter
    ''' from loading anything.
    ''' </summary>
    Public Sub New()
        Me.cliente_nutricional_id = 0
        Me.estatura = 0
        Me.peso = 0
        Me.diagnostico_nutricional = ""
        Me.diagnostico_medico = ""
        Me.medico_tratante = ""
        Me.tipo_dieta = ""
        Me.intolerancias_alimentarias = ""
        Me.alimentos_restringidos = ""
        Me.experiencia_dietas = ""
        Me.ingesta_alimentos_actual = ""
        Me.observaciones = ""
    End Sub

    ''' <summary>
    ''' Copies every value, including EstadoFila, into a fresh object. The related cliente is not
    ''' copied, so the clone's Cliente getter builds its own on first use.
    ''' </summary>
    Public Function Clone() As cliente_nutricional
        Dim Obj As New cliente_nutricional
        With Obj
            .cliente_nutricional_id = Me.cliente_nutricional_id
            .estatura = Me.estatura
            .peso = Me.peso
            .diagnostico_nutricional = Me.diagnostico_nutricional
            .diagnostico_medico = Me.diagnostico_medico
            .medico_tratante = Me.medico_tratante
            .tipo_dieta = Me.tipo_dieta
            .intolerancias_alimentarias = Me.intolerancias_alimentarias
            .alimentos_restringidos = Me.alimentos_restringidos
            .experiencia_dietas = Me.experiencia_dietas
            .ingesta_alimentos_actual = Me.ingesta_alimentos_actual
            .observaciones = Me.observaciones
            .EstadoFila = Me.EstadoFila
        End With
        Return Obj
    End Function

    ''' <summary>
    ''' Loads every row of the table, unfiltered, into a new list, which is empty when the table has
    ''' no rows. DataAdapter.Fill opens a closed connection for the query and closes it again, so
    ''' the caller's connection state is kept.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_nutricional)

        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of cliente_nutricional)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM cliente_nutricional c"
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Dt As New DataTable
                ' All rows are materialized into the DataTable before any object is built.
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using

    End Function

    ''' <summary>
    ''' Works like FillList but filters on a bound parameter, so the id never enters the SQL text.
    ''' An id with no row gives an empty list.
    ''' </summary>
    Public Shared Function FillListByCliente(cliente_nutricional_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_nutricional)

        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of cliente_nutricional)
            With _Cmd
                ' The trailing line break keeps the table alias and the WHERE keyword apart when
                ' the two strings are joined.
                .CommandText = "SELECT " & CAMPOS & " FROM cliente_nutricional c" & vbNewLine
                .CommandText &= "WHERE cliente_nutricional_id = ?cliente_nutricional_id"

                .Parameters.AddWithValue("?cliente_nutricional_id", cliente_nutricional_id)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using

    End Function

#Region "Fill"
    ''' <summary>
    ''' Appends one object per row to the list passed in, without clearing it first. An empty table
    ''' leaves the list untouched. Each object gets the constructor's defaults before CargarFila
    ''' overwrites them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_nutricional))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New cliente_nutricional
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column by name into O, replacing DBNull with 0 or an empty string. Values are
    ''' converted implicitly from the row's Object, so a value that cannot convert to the property's
    ''' type throws, and so does a column missing from the table. EstadoFila and the cached Cliente
    ''' are left as they were.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_nutricional)

        If Fila("cliente_nutricional_id") IsNot DBNull.Value Then
            O.cliente_nutricional_id = Fila("cliente_nutricional_id")
        Else
            O.cliente_nutricional_id = 0
        End If
        If Fila("estatura") IsNot DBNull.Value Then
            O.estatura = Fila("estatura")
        Else
            O.estatura = 0
        End If
        If Fila("peso") IsNot DBNull.Value Then
            O.peso = Fila("peso")
        Else
            O.peso = 0
        End If
        If Fila("diagnostico_nutricional") IsNot DBNull.Value Then
            O.diagnostico_nutricional = Fila("diagnostico_nutricional")
        Else
            O.diagnostico_nutricional = ""
        End If
        If Fila("diagnostico_medico") IsNot DBNull.Value Then
            O.diagnostico_medico = Fila("diagnostico_medico")
        Else
            O.diagnostico_medico = ""
        End If
        If Fila("medico_tratante") IsNot DBNull.Value Then
            O.medico_tratante = Fila("medico_tratante")
        Else
            O.medico_tratante = ""
        End If
        If Fila("tipo_dieta") IsNot DBNull.Value Then
            O.tipo_dieta = Fila("tipo_dieta")
        Else
            O.tipo_dieta = ""
        End If
        If Fila("intolerancias_alimentarias") IsNot DBNull.Value Then
            O.intolerancias_alimentarias = Fila("intolerancias_alimentarias")
        Else
            O.intolerancias_alimentarias = ""
        End If
        If Fila("alimentos_restringidos") IsNot DBNull.Value Then
            O.alimentos_restringidos = Fila("alimentos_restringidos")
        Else
            O.alimentos_restringidos = ""
        End If
        If Fila("experiencia_dietas") IsNot DBNull.Value Then
            O.experiencia_dietas = Fila("experiencia_dietas")
        Else
            O.experiencia_dietas = ""
        End If
        If Fila("ingesta_alimentos_actual") IsNot DBNull.Value Then
            O.ingesta_alimentos_actual = Fila("ingesta_alimentos_actual")
        Else
            O.ingesta_alimentos_actual = ""
        End If
        If Fila("observaciones") IsNot DBNull.Value Then
            O.observaciones = Fila("observaciones")
        Else
            O.observaciones = ""
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance in place rather than returning a new one. When no row matches, every
    ''' field keeps its current value and nothing signals the miss.
    ''' </summary>
    Public Sub FillBycliente_nutricional(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using _Cmd As New MySqlCommand
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM cliente_nutricional c WHERE cliente_nutricional_id=?cliente_nutricional_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("cliente_nutricional_id", Id)
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                ' Only the first matching row is used; any further rows are ignored.
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#End Region
#End Region

#Region "Commandos DML"

    ''' <summary>
    ''' Transaction rule shared by Insert, Update, InsertUpdate and Delete. With no _tran, the
    ''' method begins its own transaction on _Conexion and commits it or rolls it back. With a
    ''' _tran, only the command runs in it, and commit or rollback stays with the caller. Either
    ''' way a closed connection is opened first.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Cmd As MySqlCommand = New MySqlCommand(), _Param As MySqlParameter = New MySqlParameter()

        Try
            ' Opening here leaves the connection open after the method returns, so closing it
            ' stays with the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim Transaccion As MySqlTransaction

            If _tran Is Nothing Then
                ' An owned transaction is begun only after the connection is known to be open,
                ' because BeginTransaction requires an open connection.
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            ' Whether owned or borrowed, the transaction is attached to the command so the insert
            ' runs inside it.
            _Cmd.Transaction = Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "INSERT INTO cliente_nutricional (cliente_nutricional_id,estatura,peso,diagnostico_nutricional,diagnostico_medico,medico_tratante,tipo_dieta,intolerancias_alimentarias,alimentos_restringidos,experiencia_dietas,ingesta_alimentos_actual,observaciones) VALUES (?cliente_nutricional_id,?estatura,?peso,?diagnostico_nutricional,?diagnostico_medico,?medico_tratante,?tipo_dieta,?intolerancias_alimentarias,?alimentos_restringidos,?experiencia_dietas,?ingesta_alimentos_actual,?observaciones)"
                ' The id is always bound, even when it is 0. Only the other columns get the
                ' zero-or-empty-to-NULL rule below.
                _Param = _Cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10)
                _Param.Value = Me.cliente_nutricional_id
                _Param = _Cmd.Parameters.Add("?estatura", MySqlDbType.Decimal, 3)
                ' Zero numbers and empty strings are sent as NULL, mirroring CargarFila. A real
                ' height or weight of 0 therefore cannot be stored, and reading it back gives 0
                ' again anyway.
                If Me.estatura = 0 Then _Param.Value = DBNull.Value Else _Param.Value = Me.estatura
                _Param = _Cmd.Parameters.Add("?peso", MySqlDbType.Decimal, 5)
                If Me.peso = 0 Then _Param.Value = DBNull.Value Else _Param.Value = Me.peso
                _Param = _Cmd.Parameters.Add("?diagnostico_nutricional", MySqlDbType.VarChar, 150)
                If Me.diagnostico_nutricional = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.diagnostico_nutricional
                _Param = _Cmd.Parameters.Add("?diagnostico_medico", MySqlDbType.VarChar, 250)
                If Me.diagnostico_medico = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.diagnostico_medico
                _Param = _Cmd.Parameters.Add("?medico_tratante", MySqlDbType.VarChar, 200)
                If Me.medico_tratante = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.medico_tratante
                _Param = _Cmd.Parameters.Add("?tipo_dieta", MySqlDbType.VarChar, 250)
                If Me.tipo_dieta = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.tipo_dieta
                _Param = _Cmd.Parameters.Add("?intolerancias_alimentarias", MySqlDbType.VarChar, 250)
                If Me.intolerancias_alimentarias = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.intolerancias_alimentarias
                _Param = _Cmd.Parameters.Add("?alimentos_restringidos", MySqlDbType.VarChar, 250)
                If Me.alimentos_restringidos = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.alimentos_restringidos
                _Param = _Cmd.Parameters.Add("?experiencia_dietas", MySqlDbType.VarChar, 200)
                If Me.experiencia_dietas = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.experiencia_dietas
                ' Bound with the Enum type and size 0, carrying the plain string. The server
                ' decides how that text matches the column's allowed values.
                _Param = _Cmd.Parameters.Add("?ingesta_alimentos_actual", MySqlDbType.Enum, 0)
                If Me.ingesta_alimentos_actual = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.ingesta_alimentos_actual
                _Param = _Cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If Me.observaciones = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.observaciones

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                ' Callers receive a plain Exception carrying only the message, so they cannot
                ' catch a MySqlException or see the original stack trace. By this point an owned
                ' transaction has already been rolled back.
                Throw New Exception(ex.Message)
            End Try

            ' Reached only when the statement succeeded. The object's id is overwritten with
            ' whatever LastInsertedId reports, and the same value is returned. With a borrowed
            ' transaction the caller may still roll the row back, and this id would then refer to
            ' no row.
            Me.cliente_nutricional_id = CInt(_Cmd.LastInsertedId)
            Return CInt(_Cmd.LastInsertedId)
        Finally
            If _Cmd IsNot Nothing Then
                _Cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the row whose id equals this object's id. Any property left
    ''' at 0 or empty therefore becomes NULL in the table.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Cmd As MySqlCommand = New MySqlCommand(), _Param As MySqlParameter = New MySqlParameter()
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim Transaccion As MySqlTransaction

            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Cmd.Transaction = Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "UPDATE cliente_nutricional SET estatura=?estatura,peso=?peso,diagnostico_nutricional=?diagnostico_nutricional,diagnostico_medico=?diagnostico_medico,medico_tratante=?medico_tratante,tipo_dieta=?tipo_dieta,intolerancias_alimentarias=?intolerancias_alimentarias,alimentos_restringidos=?alimentos_restringidos,experiencia_dietas=?experiencia_dietas,ingesta_alimentos_actual=?ingesta_alimentos_actual,observaciones=?observaciones WHERE cliente_nutricional_id=?cliente_nutricional_id"
                ' The id is bound only for the WHERE clause; this statement never changes it.
                _Param = _Cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10)
                _Param.Value = Me.cliente_nutricional_id
                _Param = _Cmd.Parameters.Add("?estatura", MySqlDbType.Decimal, 3)
                If Me.estatura = 0 Then _Param.Value = DBNull.Value Else _Param.Value = Me.estatura
                _Param = _Cmd.Parameters.Add("?peso", MySqlDbType.Decimal, 5)
                If Me.peso = 0 Then _Param.Value = DBNull.Value Else _Param.Value = Me.peso
                _Param = _Cmd.Parameters.Add("?diagnostico_nutricional", MySqlDbType.VarChar, 150)
                If Me.diagnostico_nutricional = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.diagnostico_nutricional
                _Param = _Cmd.Parameters.Add("?diagnostico_medico", MySqlDbType.VarChar, 250)
                If Me.diagnostico_medico = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.diagnostico_medico
                _Param = _Cmd.Parameters.Add("?medico_tratante", MySqlDbType.VarChar, 200)
                If Me.medico_tratante = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.medico_tratante
                _Param = _Cmd.Parameters.Add("?tipo_dieta", MySqlDbType.VarChar, 250)
                If Me.tipo_dieta = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.tipo_dieta
                _Param = _Cmd.Parameters.Add("?intolerancias_alimentarias", MySqlDbType.VarChar, 250)
                If Me.intolerancias_alimentarias = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.intolerancias_alimentarias
                _Param = _Cmd.Parameters.Add("?alimentos_restringidos", MySqlDbType.VarChar, 250)
                If Me.alimentos_restringidos = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.alimentos_restringidos
                _Param = _Cmd.Parameters.Add("?experiencia_dietas", MySqlDbType.VarChar, 200)
                If Me.experiencia_dietas = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.experiencia_dietas
                _Param = _Cmd.Parameters.Add("?ingesta_alimentos_actual", MySqlDbType.Enum, 0)
                If Me.ingesta_alimentos_actual = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.ingesta_alimentos_actual
                _Param = _Cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If Me.observaciones = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.observaciones

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' True only means no exception was raised. An id with no matching row still returns
            ' True, because the affected-row count from ExecuteNonQuery is discarded.
            Return True
        Finally
            If _Cmd IsNot Nothing Then
                _Cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts the row, or, when the insert collides with an existing key, updates the other
    ''' columns with the same bound values. Each named parameter appears twice in the SQL but is
    ''' bound once.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Cmd As MySqlCommand = New MySqlCommand(), _Param As MySqlParameter = New MySqlParameter()

        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim Transaccion As MySqlTransaction

            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Cmd.Transaction = Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "INSERT INTO cliente_nutricional (cliente_nutricional_id,estatura,peso,diagnostico_nutricional,diagnostico_medico,medico_tratante,tipo_dieta,intolerancias_alimentarias,alimentos_restringidos,experiencia_dietas,ingesta_alimentos_actual,observaciones) VALUES (?cliente_nutricional_id,?estatura,?peso,?diagnostico_nutricional,?diagnostico_medico,?medico_tratante,?tipo_dieta,?intolerancias_alimentarias,?alimentos_restringidos,?experiencia_dietas,?ingesta_alimentos_actual,?observaciones)" & vbCrLf & " ON DUPLICATE KEY UPDATE estatura=?estatura,peso=?peso,diagnostico_nutricional=?diagnostico_nutricional,diagnostico_medico=?diagnostico_medico,medico_tratante=?medico_tratante,tipo_dieta=?tipo_dieta,intolerancias_alimentarias=?intolerancias_alimentarias,alimentos_restringidos=?alimentos_restringidos,experiencia_dietas=?experiencia_dietas,ingesta_alimentos_actual=?ingesta_alimentos_actual,observaciones=?observaciones"
                _Param = _Cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10)
                _Param.Value = Me.cliente_nutricional_id
                _Param = _Cmd.Parameters.Add("?estatura", MySqlDbType.Decimal, 3)
                If Me.estatura = 0 Then _Param.Value = DBNull.Value Else _Param.Value = Me.estatura
                _Param = _Cmd.Parameters.Add("?peso", MySqlDbType.Decimal, 5)
                If Me.peso = 0 Then _Param.Value = DBNull.Value Else _Param.Value = Me.peso
                _Param = _Cmd.Parameters.Add("?diagnostico_nutricional", MySqlDbType.VarChar, 150)
                If Me.diagnostico_nutricional = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.diagnostico_nutricional
                _Param = _Cmd.Parameters.Add("?diagnostico_medico", MySqlDbType.VarChar, 250)
                If Me.diagnostico_medico = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.diagnostico_medico
                _Param = _Cmd.Parameters.Add("?medico_tratante", MySqlDbType.VarChar, 200)
                If Me.medico_tratante = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.medico_tratante
                _Param = _Cmd.Parameters.Add("?tipo_dieta", MySqlDbType.VarChar, 250)
                If Me.tipo_dieta = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.tipo_dieta
                _Param = _Cmd.Parameters.Add("?intolerancias_alimentarias", MySqlDbType.VarChar, 250)
                If Me.intolerancias_alimentarias = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.intolerancias_alimentarias
                _Param = _Cmd.Parameters.Add("?alimentos_restringidos", MySqlDbType.VarChar, 250)
                If Me.alimentos_restringidos = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.alimentos_restringidos
                _Param = _Cmd.Parameters.Add("?experiencia_dietas", MySqlDbType.VarChar, 200)
                If Me.experiencia_dietas = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.experiencia_dietas
                _Param = _Cmd.Parameters.Add("?ingesta_alimentos_actual", MySqlDbType.Enum, 0)
                If Me.ingesta_alimentos_actual = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.ingesta_alimentos_actual
                _Param = _Cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If Me.observaciones = "" Then _Param.Value = DBNull.Value Else _Param.Value = Me.observaciones

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' Unlike Insert, the id is replaced only when LastInsertedId is positive. When the
            ' statement reports no generated id, the existing id is kept and returned.
            If _Cmd.LastInsertedId > 0 Then Me.cliente_nutricional_id = CInt(_Cmd.LastInsertedId)
            Return Me.cliente_nutricional_id
        Finally
            If _Cmd IsNot Nothing Then
                _Cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes by id only. The in-memory fields, including the id, are left unchanged after the row
    ''' is gone.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Cmd As MySqlCommand = New MySqlCommand(), _Param As MySqlParameter = New MySqlParameter()
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim Transaccion As MySqlTransaction

            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Cmd.Transaction = Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "DELETE FROM cliente_nutricional WHERE cliente_nutricional_id=?cliente_nutricional_id"
                _Param = _Cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10)
                _Param.Value = Me.cliente_nutricional_id

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' Returns True even when no row had this id, since the affected-row count is not
            ' checked.
            Return True
        Finally
            If _Cmd IsNot Nothing Then
                _Cmd.Dispose()
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Computes weight in kilograms divided by the square of height in metres, rounded to two
    ''' decimals. For 70 kg and 1.75 m: 1.75 × 1.75 = 3.0625, and 70 / 3.0625 = 22.857…, which
    ''' rounds to 22.86. A height of 0 returns 0 instead of raising a division by zero, and
    ''' getDiagnosticoNutricional maps that 0 to an empty label.
    ''' </summary>
    Public Shared Function getIMC(pesoKg As Decimal, estaturaMetros As Decimal) As Decimal
        Dim IMC As Decimal = 0
        If estaturaMetros <> 0 Then
            ' Math.Round on a Decimal with no mode rounds midpoints to the even digit, so 22.855
            ' becomes 22.86 and 22.845 becomes 22.84.
            IMC = Math.Round(pesoKg / (estaturaMetros * estaturaMetros), 2)
        End If
        Return IMC
    End Function

    ''' <summary>
    ''' Maps an index to a label by testing the Cases top to bottom; each upper bound is exclusive
    ''' and the first match wins. For example, 19.99 gives BAJO PESO, exactly 20 gives PESO NORMAL,
    ''' 22.86 gives PESO NORMAL, exactly 30 gives OBESIDAD NIVEL I, and 40 or more gives OBESIDAD
    ''' MÓRBIDA.
    ''' </summary>
    Public Shared Function getDiagnosticoNutricional(IMC As Decimal) As String
        Dim diagnosticoNutricional As String = ""

        Select Case IMC
            ' Catches the 0 that getIMC returns for a zero height, plus any negative input. The
            ' result is an empty string, the same value the constructor gives
            ' diagnostico_nutricional.
            Case Is <= 0
                diagnosticoNutricional = ""
            Case Is < 20
                diagnosticoNutricional = "BAJO PESO"
            Case Is < 25
                diagnosticoNutricional = "PESO NORMAL"
            Case Is < 30
                diagnosticoNutricional = "SOBRE PESO"
            Case Is < 35
                diagnosticoNutricional = "OBESIDAD NIVEL I"
            Case Is < 40
                diagnosticoNutricional = "OBESIDAD NIVEL II"
            Case Is >= 40
                diagnosticoNutricional = "OBESIDAD MÓRBIDA"
            Case Else
                diagnosticoNutricional = ""
        End Select

        Return diagnosticoNutricional

    End Function


End Class
