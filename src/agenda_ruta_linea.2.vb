' Maps rows of the agenda_ruta_linea table (a route-agenda id, a zone id and a time) to objects
' and writes them back with MySQL commands. The shared FillList methods run a SELECT over CAMPOS,
' fill a DataTable and pass it through CargarLista and CargarFila to build objects. Insert,
' Update, InsertUpdate and Delete use one transaction pattern: they use the caller's transaction
' when given, and otherwise open, commit or roll back their own. The Zona and Agenda_ruta
' properties load their related object on first read, from a cached enumeration list or from the
' session connection.
Imports MySql.Data.MySqlClient

Public Class agenda_ruta_linea
    Public Property id As Integer
    Public Property agenda_ruta_id As Integer
    Public Property zona_id As Integer
    Public Property horario As DateTime
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache behind Zona; it stays Nothing until first read or until assigned.
    ''' </summary>
    Private _Zona As zona
    Public Property Zona As zona
        Get
            If _Zona Is Nothing Then
                _Zona = New zona
                If _zona_id > 0 Then
                    _Zona = ClsEnumerados.Instancia.lstZona.Find(Function(x) x.id = zona_id)
                End If
            End If
            Return _Zona
        End Get
        Set(value As zona)
            _Zona = value
        End Set
    End Property
    Private _Agenda_ruta As agenda_ruta
    Public Property Agenda_ruta As agenda_ruta
        Get
            If _Agenda_ruta Is Nothing Then
                _Agenda_ruta = New agenda_ruta
                If _agenda_ruta_id > 0 Then
                    _Agenda_ruta.FillByagenda_ruta(_agenda_ruta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Agenda_ruta
        End Get
        Set(value As agenda_ruta)
            _Agenda_ruta = value
        End Set
    End Property


    ''' <summary>
    ''' Column list shared by every SELECT here; the columns are qualified with the alias "a", so
    ''' each query must name the table with that alias.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.id,a.agenda_ruta_id,a.zona_id,horario"
        End Get
    End Property

    Public Sub New()
        Me.id = 0
        Me.agenda_ruta_id = 0
        Me.zona_id = 0
        ' 1900-01-01 00:00 is the "no time set" value that InsertUpdate sends as NULL.
        Me.horario = "1900-01-01 00:00:00"

    End Sub
    ''' <summary>
    ''' Copies only the stored fields; the cached Zona and Agenda_ruta are not copied, so the copy
    ''' loads them again on first read.
    ''' </summary>
    Public Function Clone() As agenda_ruta_linea
        Dim I As New agenda_ruta_linea
        With I
            .id = Me.id
            .agenda_ruta_id = Me.agenda_ruta_id
            .zona_id = Me.zona_id
            .horario = Me.horario
            .EstadoFila = Me.EstadoFila
        End With
        Return I
    End Function

    ''' <summary>
    ''' Returns every row of the table; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta_linea)
            With cmd
                .CommandText = ("SELECT " & CAMPOS & " FROM agenda_ruta_linea a")
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Only exact zone matches are returned; a zona_id of 0 looks for the value 0, which does not
    ''' match rows whose zone column is NULL.
    ''' </summary>
    Public Shared Function FillListByZona(ByVal zona_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta_linea)
            With cmd
                .CommandText = ("SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbNewLine)
                .CommandText &= "WHERE zona_id = ?zona_id"
                .Parameters.AddWithValue("?zona_id", zona_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    Public Shared Function FillListByAgenda_ruta(ByVal agenda_ruta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta_linea)
            With cmd
                .CommandText = ("SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbNewLine)
                .CommandText &= "WHERE agenda_ruta_id = ?agenda_ruta_id"
                .Parameters.AddWithValue("?agenda_ruta_id", agenda_ruta_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' BETWEEN includes both ends, so with inicio 08:00 and fin 09:00 a row at exactly 09:00 is
    ''' returned.
    ''' </summary>
    Public Shared Function FillListByhorarioIntervalo(ByVal inico As DateTime, ByVal fin As DateTime, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta_linea)
            With cmd
                .CommandText = ("SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbNewLine)
                .CommandText &= "WHERE horario  BETWEEN ?inicio and ?fin"
                .Parameters.AddWithValue("?inicio", inico)
                .Parameters.AddWithValue("?fin", fin)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Matches only rows whose stored horario is exactly equal to hs.
    ''' </summary>
    Public Shared Function FillListByhorario(ByVal hs As DateTime, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta_linea)
            With cmd
                .CommandText = ("SELECT " & CAMPOS & " FROM agenda_ruta_linea a" & vbNewLine)
                .CommandText &= "WHERE horario  = ?hs"
                .Parameters.AddWithValue("?hs", hs)

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Adds one new object per row in row order to the list passed in, so rows are appended after
    ''' anything already there.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of agenda_ruta_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New agenda_ruta_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each NULL column becomes 0. A NULL horario is set from the string "00:00:00", giving
    ''' midnight. A non-NULL horario is read by formatting the column value as text and parsing it
    ''' back. EstadoFila is never read from the row.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As agenda_ruta_linea)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("agenda_ruta_id") IsNot DBNull.Value Then O.agenda_ruta_id = Fila("agenda_ruta_id") Else O.agenda_ruta_id = 0
        If Fila("zona_id") IsNot DBNull.Value Then O.zona_id = Fila("zona_id") Else O.zona_id = 0
        If Fila("horario") IsNot DBNull.Value Then O.horario = DateTime.Parse(Fila("horario").ToString) Else O.horario = "00:00:00"
    End Sub
    ''' <summary>
    ''' Loads the row with the given id into this instance. If no row matches, the fields stay as
    ''' they were.
    ''' </summary>
    Public Sub FillByagenda_ruta_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = ("SELECT " & CAMPOS & " FROM agenda_ruta_linea a WHERE id=?id")
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Adds a row and lets the database assign the id, then stores that id in the id field and
    ''' returns it.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection,
                    Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand
            ' The connection is opened here when closed and is not closed afterwards, so the
            ' caller keeps it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Without a caller transaction, this method owns its own, commits it on success and
            ' rolls it back on error. With one, commit and rollback are left to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO agenda_ruta_linea " &
                "(agenda_ruta_id,zona_id,horario)" &
                " VALUES " &
                "(?agenda_ruta_id,?zona_id,?horario)"

                prm = cmd.Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
                prm.Value = agenda_ruta_id
                prm = cmd.Parameters.Add("?zona_id", MySqlDbType.UInt32, 10)
                ' A zona_id of 0 is stored as NULL rather than as zone 0.
                If zona_id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = zona_id
                End If
                prm = cmd.Parameters.Add("?horario", MySqlDbType.Time, 0)
                ' Only the DateTime default value is sent as NULL. The constructor's 1900-01-01
                ' 00:00 is not that default, so it is sent as time 00:00:00. Otherwise only the
                ' time of day is stored.
                If Me.horario = Nothing Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = Me.horario.TimeOfDay
                End If
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers receive a plain Exception carrying only the original message.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit, from the same command that ran the INSERT.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes all columns of the row with this id. It returns True whenever no error is raised,
    ''' even if no row matched.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection,
                    Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE agenda_ruta_linea " &
                "SET agenda_ruta_id=?agenda_ruta_id,zona_id=?zona_id,horario=?horario" &
                " WHERE id=?id"
                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                prm.Value = id
                prm = cmd.Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
                prm.Value = agenda_ruta_id
                prm = cmd.Parameters.Add("?zona_id", MySqlDbType.UInt32, 10)
                If zona_id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = zona_id
                End If
                ' Here horario is sent as a full DateTime, date included, and not as a time of
                ' day.
                prm = cmd.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                prm.Value = Me.horario

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts the row, or updates it when the id already exists. An id of 0 is sent as NULL so the
    ''' database assigns a new one.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                    Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO agenda_ruta_linea " &
                "(id,agenda_ruta_id,zona_id,horario)" &
                " VALUES " &
                "(?id,?agenda_ruta_id,?zona_id,?horario)" & vbNewLine &
                " ON DUPLICATE KEY UPDATE " &
                "agenda_ruta_id=?agenda_ruta_id,zona_id=?zona_id, horario=?horario "

                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                If id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = id
                End If
                prm = cmd.Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
                prm.Value = agenda_ruta_id
                prm = cmd.Parameters.Add("?zona_id", MySqlDbType.UInt32, 10)
                If zona_id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = zona_id
                End If
                prm = cmd.Parameters.Add("?horario", MySqlDbType.Time, 0)
                ' Only the constructor's 1900-01-01 00:00 value is sent as NULL. Any other value
                ' is reduced to its time of day, so 2024-05-03 14:30 would be stored as 14:30:00.
                If Me.horario = "1900-01-01 00:00:00" Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = Me.horario.TimeOfDay
                End If

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' A new id is copied in only when the server reports one above 0; otherwise the
            ' current id is kept, while the raw value is still returned.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId

            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row with this id and returns True whenever no error is raised, whether or not a
    ''' row was deleted.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection,
                    Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim prm As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM agenda_ruta_linea WHERE id=?id"
                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                prm.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Reading Zona may trigger its lazy lookup. The text has the form nombre(descripcion). It is
    ''' empty only when no matching zone was found.
    ''' </summary>
    Public ReadOnly Property vZonaNombre As String
        Get
            If Zona Is Nothing Then Return ""
            Return Zona.nombre & "(" & Zona.descripcion & ")"

        End Get
    End Property


End Class
