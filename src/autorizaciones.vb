' Maps rows of the autorizaciones table to objects and writes them back through MySQL commands.
' Each row holds a date and time, a usuario_id and an autorizado_id. FillList,
' FillListByAutorizado_id and FillByautorizaciones run SELECTs built from CAMPOS and pass each
' DataRow to CargarFila, which replaces NULLs with defaults. Insert, Update, InsertUpdate and
' Delete bind the object's current fields as parameters and open a closed connection. They then
' either join the caller's transaction or start, commit and roll back their own. Column names live
' in the nested Constantes class and must match the CAMPOS aliases and the parameter names.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Public Class autorizaciones

#Region "PROPIEDADES"
    Public Property id As Integer
    Public Property fechahora As DateTime
    Public Property usuario_id As Integer
    Public Property autorizado_id As Integer
    ''' <summary>
    ''' Row state marker that no CRUD method reads or sets; only Clone copies it, and New leaves it
    ''' at the default Char.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Column list using the table alias a, so queries built from it must name the table as a. The
    ''' result columns come back without the prefix, and CargarFila reads them by the bare names in
    ''' Constantes.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.id,a.fechahora,a.usuario_id,a.autorizado_id"
        End Get
    End Property

#End Region

    Public Sub New()
        id = 0
        ' 1900-01-01 00:00:00 serves as the empty date. CargarFila uses the same value for a NULL
        ' fechahora, and Insert writes it as an ordinary datetime rather than NULL.
        fechahora = "1900-01-01 00:00:00"
        usuario_id = 0
        autorizado_id = 0
    End Sub

#Region "CRUD"

    ''' <summary>
    ''' Constantes y Metodos para acceder a las tablas
    ''' </summary>
#Region "CONSTANTES"
    Public Class Constantes
        Public Const Tabla As String = "autorizaciones"

        Public Const id As String = "id"
        Public Const fechahora As String = "fechahora"
        Public Const usuario_id As String = "usuario_id"
        Public Const autorizado_id As String = "autorizado_id"

    End Class
#End Region

#Region "TABLA ORIGINAL"
    ''' <summary>
    ''' Loads every row with no filter or order. The data adapter opens a closed connection for the
    ''' fill and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of autorizaciones)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista As New List(Of autorizaciones)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & Constantes.Tabla & " a"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows whose usuario_id equals the argument, in no set order; autorizado_id plays
    ''' no part in the filter. An unknown usuario_id gives an empty list.
    ''' </summary>
    Public Shared Function FillListByAutorizado_id(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of autorizaciones)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista As New List(Of autorizaciones)
            ' The trailing line break keeps the alias a apart from the WHERE clause appended next.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & Constantes.Tabla & " a" & vbCrLf
            cmd.CommandText &= "WHERE usuario_id = ?usuario_id"
            cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to Lista without clearing it; an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of autorizaciones))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New autorizaciones
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL id, usuario_id or autorizado_id becomes 0, because Nothing on an Integer is its
    ''' default.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As autorizaciones)
        If Fila(Constantes.id) IsNot DBNull.Value Then
            O.id = Fila(Constantes.id)
        Else
            O.id = Nothing
        End If
        If Fila(Constantes.fechahora) IsNot DBNull.Value Then
            ' The value is turned into text and parsed back, so its text form must parse under the
            ' current culture or this throws.
            O.fechahora = DateTime.Parse(Fila(Constantes.fechahora).ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Fila(Constantes.usuario_id) IsNot DBNull.Value Then
            O.usuario_id = Fila(Constantes.usuario_id)
        Else
            O.usuario_id = Nothing
        End If
        If Fila(Constantes.autorizado_id) IsNot DBNull.Value Then
            O.autorizado_id = Fila(Constantes.autorizado_id)
        Else
            O.autorizado_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Overwrites this instance with the row whose id matches; when no row matches, every field
    ''' keeps its previous value.
    ''' </summary>
    Public Sub FillByautorizaciones(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand()
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & Constantes.Tabla & " a WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue(Constantes.id, Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

#End Region

#Region "CLON"

    ''' <summary>
    ''' Copies all four stored fields and EstadoFila into a new, independent object.
    ''' </summary>
    Public Function Clone() As autorizaciones
        Dim Copia As New autorizaciones
        Copia.id = Me.id
        Copia.fechahora = Me.fechahora
        Copia.usuario_id = Me.usuario_id
        Copia.autorizado_id = Me.autorizado_id
        Copia.EstadoFila = Me.EstadoFila
        Return Copia
    End Function

#End Region

#Region "INSERT"
    ''' <summary>
    ''' Inserts fechahora, usuario_id and autorizado_id and lets the table assign the id, which is
    ''' stored in Me.id and returned. A caller-supplied _tran is left for the caller to commit or
    ''' roll back. Without one, the method runs its own transaction. A closed connection is opened
    ''' and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter()
        Dim resp As Integer
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "INSERT INTO " & Constantes.Tabla & " (" & _
                Constantes.fechahora & "," & _
                Constantes.usuario_id & "," & _
                Constantes.autorizado_id & ")" & _
                " VALUES (" & _
                "?" & Constantes.fechahora & "," & _
                "?" & Constantes.usuario_id & "," & _
                "?" & Constantes.autorizado_id & ")"

                p = cmd.Parameters.Add("?" & Constantes.fechahora, MySqlDbType.Datetime, 0)
                p.Value = Me.fechahora

                p = cmd.Parameters.Add("?" & Constantes.usuario_id, MySqlDbType.UInt32, 10)
                p.Value = Me.usuario_id

                p = cmd.Parameters.Add("?" & Constantes.autorizado_id, MySqlDbType.UInt32, 10)
                p.Value = Me.autorizado_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Failures reach the caller as a plain Exception carrying only the original
                ' message, after any transaction the method started itself has been rolled back.
                Throw New Exception(ex.Message)
            End Try

            ' LastInsertedId is a Long read after the commit; assigning it to the Integer id
            ' throws once it exceeds the Integer range.
            Me.id = cmd.LastInsertedId
            resp = cmd.LastInsertedId
        End Using

        Return resp

    End Function

#End Region

#Region "UPDATE"
    ''' <summary>
    ''' Writes all three columns for the row matching Me.id. The affected row count is not checked,
    ''' so the result is True even when no row has that id, and failures throw instead of returning
    ''' False.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter()
        Dim res As Boolean
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "UPDATE autorizaciones SET fechahora=?fechahora,usuario_id=?usuario_id,autorizado_id=?autorizado_id WHERE id=?id"

                p = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                p.Value = Me.id

                p = cmd.Parameters.Add("?fechahora", MySqlDbType.Datetime, 0)
                p.Value = Me.fechahora

                p = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                p.Value = Me.usuario_id

                p = cmd.Parameters.Add("?autorizado_id", MySqlDbType.UInt32, 10)
                p.Value = Me.autorizado_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            res = True
        End Using
        Return res

    End Function
#End Region

#Region "INSERTUPDATE"
    ''' <summary>
    ''' Also sends Me.id. An id of 0 goes as NULL, so the table assigns a new id and inserts a row.
    ''' A nonzero id inserts that id or, when it already exists, overwrites fechahora, usuario_id
    ''' and autorizado_id through ON DUPLICATE KEY UPDATE. For example, id 0 with the next auto
    ''' value 12 inserts row 12 and sets Me.id to 12.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter()
        Dim resp As Integer
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "INSERT INTO " & Constantes.Tabla & " (" & _
                Constantes.id & "," & _
                Constantes.fechahora & "," & _
                Constantes.usuario_id & "," & _
                Constantes.autorizado_id & ")" & _
                " VALUES (" & _
                "?" & Constantes.id & "," & _
                "?" & Constantes.fechahora & "," & _
                "?" & Constantes.usuario_id & "," & _
                "?" & Constantes.autorizado_id & ")" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE " & _
                Constantes.fechahora & "=?" & Constantes.fechahora & "," & _
                Constantes.usuario_id & "=?" & Constantes.usuario_id & "," & _
                Constantes.autorizado_id & "=?" & Constantes.autorizado_id


                p = cmd.Parameters.Add("?" & Constantes.id, MySqlDbType.UInt32, 10)
                If Me.id = 0 Then p.Value = DBNull.Value Else p.Value = Me.id

                p = cmd.Parameters.Add("?" & Constantes.fechahora, MySqlDbType.Datetime, 0)
                p.Value = Me.fechahora

                p = cmd.Parameters.Add("?" & Constantes.usuario_id, MySqlDbType.UInt32, 10)
                p.Value = Me.usuario_id

                p = cmd.Parameters.Add("?" & Constantes.autorizado_id, MySqlDbType.UInt32, 10)
                p.Value = Me.autorizado_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Me.id changes only when the driver reports a positive inserted id, so a reported 0
            ' keeps the existing id while the return value is still 0.
            If cmd.LastInsertedId > 0 Then Me.id = cmd.LastInsertedId
            resp = cmd.LastInsertedId
        End Using

        Return resp

    End Function
#End Region

#Region "DELETE"

    ''' <summary>
    ''' Deletes the row matching the current id and returns True whether or not a row matched; the
    ''' object keeps its field values afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim p As New MySqlParameter()
        Dim res As Boolean
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "DELETE FROM " & Constantes.Tabla & " WHERE id=?id"
                p = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                p.Value = id
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            res = True
        End Using

        Return res
    End Function
#End Region

#End Region

End Class
