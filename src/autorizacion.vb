' Maps rows of the autorizacion table to objects and writes them back through MySQL commands.
' FillList and FillByautorizacion run a SELECT built from CAMPOS and pass each DataRow to
' CargarFila, which replaces NULLs with defaults. Insert, Update, InsertUpdate and Delete bind the
' object's current fields as parameters and share one pattern. They open the connection if it is
' closed, then use the caller's transaction when one is given, or else start, commit or roll back
' their own. Column names come from the nested Constantes class, so the CAMPOS aliases, the
' parameter names and CargarFila's lookups must stay in step with it.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Public Class autorizacion

#Region "PROPIEDADES"
    Public Property id As Integer
    Public Property nombre As String
    Public Property descripcion As String
    Public Property activo As Boolean
    ''' <summary>
    ''' Row state marker that no CRUD method reads or sets; only Clone copies it, and New leaves it
    ''' at the default Char.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _lst_UsuarioAutorizado As List(Of usuario_autorizado)
    Public Property lst_UsuarioAutorizado As List(Of usuario_autorizado)
        Get
            ' Filled lazily on first read from the shared list in ClsEnumerados, keeping entries
            ' whose autorizado_id equals this object's id at that moment. Later changes to id do
            ' not refresh the cache; assigning Nothing through the setter makes the next read
            ' filter again.
            If _lst_UsuarioAutorizado Is Nothing Then
                _lst_UsuarioAutorizado = ClsEnumerados.Instancia.lst_usuarioAutorizado.Where(Function(ua) ua.autorizado_id = id).ToList
            End If
            Return _lst_UsuarioAutorizado
        End Get
        Set(value As List(Of usuario_autorizado))
            _lst_UsuarioAutorizado = value
        End Set
    End Property

    ''' <summary>
    ''' Column list using the table alias a, so every query built from it must name the table as a.
    ''' The result columns come back without the prefix, which is why CargarFila can look them up by
    ''' the bare names in Constantes.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.id,a.nombre,a.descripcion,a.activo"
        End Get
    End Property
#End Region

    Public Sub New()
        id = 0
        nombre = ""
        descripcion = ""
        ' Nothing on a Boolean is False, so a new object starts inactive.
        activo = Nothing
    End Sub

#Region "CRUD"

    ''' <summary>
    ''' Constantes y Metodos para acceder a las tablas
    ''' </summary>
#Region "CONSTANTES"
    Public Class Constantes
        Public Const Tabla As String = "autorizacion"

        Public Const id As String = "id"
        Public Const nombre As String = "nombre"
        Public Const descripcion As String = "descripcion"
        Public Const activo As String = "activo"

    End Class
#End Region

#Region "TABLA ORIGINAL"
    ''' <summary>
    ''' Loads every row with no filter or order. The data adapter opens a closed connection for the
    ''' fill and closes it again, so the caller need not open it first.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of autorizacion)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista As New List(Of autorizacion)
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
    ''' Appends to Lista without clearing it; an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of autorizacion))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New autorizacion
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL id or activo becomes 0 or False, because Nothing on a value type is its default, and
    ''' a NULL nombre or descripcion becomes an empty string. The empty descripcion matches Insert
    ''' and Update, which write an empty descripcion as NULL, so the value round-trips.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As autorizacion)
        If Fila(Constantes.id) IsNot DBNull.Value Then
            O.id = Fila(Constantes.id)
        Else
            O.id = Nothing
        End If
        If Fila(Constantes.nombre) IsNot DBNull.Value Then
            O.nombre = Fila(Constantes.nombre)
        Else
            O.nombre = ""
        End If
        If Fila(Constantes.descripcion) IsNot DBNull.Value Then
            O.descripcion = Fila(Constantes.descripcion)
        Else
            O.descripcion = ""
        End If
        If Fila(Constantes.activo) IsNot DBNull.Value Then
            O.activo = Fila(Constantes.activo)
        Else
            O.activo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Overwrites this instance with the row whose id matches; when no row matches, every field
    ''' keeps its previous value.
    ''' </summary>
    Public Sub FillByautorizacion(Id As Integer, ByRef _Conexion As MySqlConnection)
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
    ''' Copies the stored fields and EstadoFila but not the cached user list, so the copy filters
    ''' its own list on first read.
    ''' </summary>
    Public Function Clone() As autorizacion
        Dim Copia As New autorizacion
        Copia.id = Me.id
        Copia.nombre = Me.nombre
        Copia.descripcion = Me.descripcion
        Copia.activo = Me.activo
        Copia.EstadoFila = Me.EstadoFila
        Return Copia
    End Function

#End Region

#Region "INSERT"
    ''' <summary>
    ''' Inserts nombre, descripcion and activo and lets the table assign the id, which is stored in
    ''' Me.id and returned. When _tran is given, the caller owns it and must commit or roll back.
    ''' Otherwise the method starts its own, commits it, or rolls it back on failure. A connection
    ''' found closed is opened and left open.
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

                cmd.CommandText = "INSERT INTO " & Constantes.Tabla & " (" &
                Constantes.nombre & "," & Constantes.descripcion & "," & Constantes.activo & ")" &
                " VALUES (" & "?" & Constantes.nombre & ",?" & Constantes.descripcion & ",?" & Constantes.activo & ")"

                p = cmd.Parameters.Add("?" & Constantes.nombre, MySqlDbType.VarChar, 60)
                p.Value = Me.nombre

                p = cmd.Parameters.Add("?" & Constantes.descripcion, MySqlDbType.VarChar, 200)
                ' An empty descripcion is stored as NULL rather than as an empty string.
                If Me.descripcion = "" Then p.Value = DBNull.Value Else p.Value = Me.descripcion

                p = cmd.Parameters.Add("?" & Constantes.activo, MySqlDbType.Bit, 1)
                p.Value = Me.activo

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

                cmd.CommandText = "UPDATE autorizacion SET nombre=?nombre,descripcion=?descripcion,activo=?activo WHERE id=?id"

                p = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                p.Value = Me.id

                p = cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                p.Value = Me.nombre

                p = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 200)
                If Me.descripcion = "" Then p.Value = DBNull.Value Else p.Value = Me.descripcion

                p = cmd.Parameters.Add("?activo", MySqlDbType.Bit, 1)
                p.Value = Me.activo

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
    ''' Also sends Me.id. An id of 0 goes as NULL, so the table assigns a new id and a row is
    ''' inserted. A nonzero id inserts that id or, if it already exists, overwrites nombre,
    ''' descripcion and activo through ON DUPLICATE KEY UPDATE. For example, id 0 with the next auto
    ''' value 7 inserts row 7 and leaves Me.id at 7.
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
                Constantes.nombre & "," & _
                Constantes.descripcion & "," & _
                Constantes.activo & ")" & _
                " VALUES (" & _
                "?" & Constantes.id & "," & _
                "?" & Constantes.nombre & "," & _
                "?" & Constantes.descripcion & "," & _
                "?" & Constantes.activo & ")" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE " & _
                Constantes.nombre & "=?" & Constantes.nombre & "," & _
                Constantes.descripcion & "=?" & Constantes.descripcion & "," & _
                Constantes.activo & "=?" & Constantes.activo


                p = cmd.Parameters.Add("?" & Constantes.id, MySqlDbType.UInt32, 10)
                If Me.id = 0 Then p.Value = DBNull.Value Else p.Value = Me.id

                p = cmd.Parameters.Add("?" & Constantes.nombre, MySqlDbType.VarChar, 60)
                p.Value = Me.nombre

                p = cmd.Parameters.Add("?" & Constantes.descripcion, MySqlDbType.VarChar, 200)
                If Me.descripcion = "" Then p.Value = DBNull.Value Else p.Value = Me.descripcion

                p = cmd.Parameters.Add("?" & Constantes.activo, MySqlDbType.Bit, 1)
                p.Value = Me.activo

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
