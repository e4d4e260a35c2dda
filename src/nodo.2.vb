' Maps rows of the nodo table to nodo objects and writes them back through MySQL. Read methods
' build a SELECT from CAMPOS, fill a DataTable and pass it to CargarLista, which turns each row
' into an object through CargarFila. FillBynodo uses CargarFila to fill the current instance
' instead. Write methods share one pattern: open the connection if needed, use the caller's
' transaction or start their own, bind the properties as parameters, and commit or roll back only
' a transaction they started. Related estado_enlace and punto objects are built on first read and
' cached.
Imports MySql.Data.MySqlClient

Public Class nodo

    Private _id As Integer
    Private _descripcion As String
    Private _estado_enlace_id As Integer
    Private _punto_id As Integer
    ''' <summary>
    ''' Clone copies this field, but the constructor does not set it and the database is never read
    ''' into it here, so it holds the default Char value until a caller assigns it.
    ''' </summary>
    Private _EstadoFila As Char


    Property id() As Integer
        Get
            Return _id
        End Get
        Set(Value As Integer)
            _id = Value
        End Set
    End Property
    Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(Value As String)
            _descripcion = Value
        End Set
    End Property
    Property estado_enlace_id() As Integer
        Get
            Return _estado_enlace_id
        End Get
        Set(Value As Integer)
            _estado_enlace_id = Value
        End Set
    End Property
    Property punto_id() As Integer
        Get
            Return _punto_id
        End Get
        Set(Value As Integer)
            _punto_id = Value
        End Set
    End Property
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached related object. Once built it is kept, so later changes to estado_enlace_id do not
    ''' reload it unless a new value is assigned through the setter.
    ''' </summary>
    Private _Estado_enlace As estado_enlace
    Property Estado_enlace() As estado_enlace
        Get
            ' The first read creates an empty estado_enlace and loads it through the session
            ' connection only when the id is positive. With id 0 the caller gets a blank object
            ' rather than Nothing.
            If _Estado_enlace Is Nothing Then
                _Estado_enlace = New estado_enlace
                If (_estado_enlace_id > 0) Then
                    _Estado_enlace.FillByestado_enlace(_estado_enlace_id, ClsVariablesSesion.Instancia.getConn)

                End If
            End If
            Return _Estado_enlace
        End Get
        Set(Value As estado_enlace)
            _Estado_enlace = Value
        End Set
    End Property
    Private _Punto As punto

    Private _lstAcceso As List(Of acceso)

    ''' <summary>
    ''' Never returns Nothing: the first read creates an empty list that later reads share, so
    ''' callers can add to it directly.
    ''' </summary>
    Property lstAcceso() As List(Of acceso)
        Get
            If _lstAcceso Is Nothing Then
                _lstAcceso = New List(Of acceso)
            End If
            Return _lstAcceso
        End Get
        Set(Value As List(Of acceso))
            _lstAcceso = Value
        End Set
    End Property
    ''' <summary>
    ''' Like Estado_enlace, it creates the punto on first read and caches it. Assigning a value
    ''' replaces the cached object.
    ''' </summary>
    Property Punto() As punto
        Get
            If _Punto Is Nothing Then
                _Punto = New punto
                If (punto_id > 0) Then

                End If
            End If
            Return _Punto
        End Get
        Set(Value As punto)
            _Punto = Value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the n alias, so callers must pair it with "FROM nodo n". CargarFila
    ''' reads the same four names, so a column added here must also be mapped there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "n.id,n.descripcion,n.estado_enlace_id,n.punto_id"
        End Get
    End Property


    Public Sub New()
        id = 0
        descripcion = ""
        estado_enlace_id = 0
        punto_id = 0

    End Sub


    ''' <summary>
    ''' Loads every row with no filter or ordering, so the list order is whatever the server
    ''' returns. An empty table gives an empty list. The adapter opens a closed connection for the
    ''' fill and closes it again; an open one is left open.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of nodo)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of nodo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM nodo n"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Follows the same flow as FillList, with a parameterised filter on punto_id. A value with no
    ''' matching rows yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByPunto(punto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nodo)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of nodo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM nodo n" & vbCrLf
                .CommandText += " WHERE punto_id = ?punto_id"
                .Parameters.AddWithValue("?punto_id", punto_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Filters on estado_enlace_id the same way; for example, 3 returns only the rows whose
    ''' estado_enlace_id is 3.
    ''' </summary>
    Public Shared Function FillListByEstado_enlace(estado_enlace_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nodo)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of nodo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM nodo n" & vbCrLf
                .CommandText += " WHERE estado_enlace_id = ?estado_enlace_id"
                .Parameters.AddWithValue("?estado_enlace_id", estado_enlace_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it, so callers pass a fresh list. A
    ''' table with no rows leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of nodo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New nodo
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each DBNull becomes 0 or an empty string, so a loaded object never holds Nothing in these
    ''' fields. The assignments convert the row's Object values implicitly. A missing column name
    ''' makes the indexer throw, so the SELECT must return all four columns under these names.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As nodo)

        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If

        If Fila("estado_enlace_id") IsNot DBNull.Value Then
            O.estado_enlace_id = Fila("estado_enlace_id")
        Else
            O.estado_enlace_id = 0
        End If

        If Fila("punto_id") IsNot DBNull.Value Then
            O.punto_id = Fila("punto_id")
        Else
            O.punto_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Fills the current instance in place from the first matching row. If no row has that id, the
    ''' object keeps the values it had and no error is raised. Cached Estado_enlace and Punto
    ''' objects are not cleared.
    ''' </summary>
    Public Sub FillBynodo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM nodo n WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Copies only the four column values and EstadoFila. The copy builds its own related objects
    ''' on first read and starts with its own empty lstAcceso.
    ''' </summary>
    Public Function Clone() As nodo
        Dim obj As nodo = New nodo()

        With obj
            .id = Me.id
            .descripcion = Me.descripcion
            .estado_enlace_id = Me.estado_enlace_id
            .punto_id = Me.punto_id
            .EstadoFila = Me.EstadoFila
        End With

        Return obj
    End Function

    ''' <summary>
    ''' Leaves id out of the INSERT so the database supplies it, then writes the generated key into
    ''' id and returns it. For example, if the key auto-increments and the last key was 41, both id
    ''' and the result become 42.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim objCmdParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using objCmd As New MySqlCommand
            ' The connection is opened here and left open on return, so closing it stays with the
            ' caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Without a caller transaction, the method starts and finishes its own. With one, it
            ' never commits or rolls back, leaving both to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            objCmd.Transaction = tran
            objCmd.Connection = _Conexion
            Try

                objCmd.CommandText = "INSERT INTO nodo (descripcion,estado_enlace_id,punto_id) VALUES (?descripcion,?estado_enlace_id,?punto_id)"
                objCmdParameter = objCmd.Parameters.Add("?descripcion", MySqlDbType.String, 150)
                objCmdParameter.Value = descripcion
                objCmdParameter = objCmd.Parameters.Add("?estado_enlace_id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = estado_enlace_id
                objCmdParameter = objCmd.Parameters.Add("?punto_id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = punto_id

                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If

                ' Callers receive a plain Exception carrying only the original message; the
                ' original exception type is not passed on.
                Throw New Exception(ex.Message)

            End Try
            id = objCmd.LastInsertedId

            Return objCmd.LastInsertedId
        End Using


    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row has this id, because the
    ''' affected-row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim objCmdParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using objCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            objCmd.Transaction = tran
            objCmd.Connection = _Conexion
            Try

                objCmd.CommandText = "UPDATE nodo SET descripcion=?descripcion,estado_enlace_id=?estado_enlace_id,punto_id=?punto_id WHERE id=?id"
                objCmdParameter = objCmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = id
                objCmdParameter = objCmd.Parameters.Add("?descripcion", MySqlDbType.String, 150)
                objCmdParameter.Value = descripcion
                objCmdParameter = objCmd.Parameters.Add("?estado_enlace_id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = estado_enlace_id
                objCmdParameter = objCmd.Parameters.Add("?punto_id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = punto_id

                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If

                Throw New Exception(ex.Message)

            End Try

            Return True
        End Using


    End Function
    ''' <summary>
    ''' Sends id as NULL when it is 0, so the database generates a key. A non-zero id inserts a row
    ''' with that key or, when the key already exists, updates the other three columns of that row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim objCmdParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using objCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            objCmd.Transaction = tran
            objCmd.Connection = _Conexion
            Try

                objCmd.CommandText = "INSERT INTO nodo (id,descripcion,estado_enlace_id,punto_id) VALUES (?id,?descripcion,?estado_enlace_id,?punto_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE descripcion=?descripcion,estado_enlace_id=?estado_enlace_id,punto_id=?punto_id"
                objCmdParameter = objCmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                If id = 0 Then
                    objCmdParameter.Value = DBNull.Value
                Else
                    objCmdParameter.Value = id
                End If
                objCmdParameter = objCmd.Parameters.Add("?descripcion", MySqlDbType.String, 150)
                objCmdParameter.Value = descripcion
                objCmdParameter = objCmd.Parameters.Add("?estado_enlace_id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = estado_enlace_id
                objCmdParameter = objCmd.Parameters.Add("?punto_id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = punto_id

                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If

                Throw New Exception(ex.Message)

            End Try
            ' Overwrites id only when the command reports a generated key, so updating an existing
            ' row keeps the id the object already held.
            If objCmd.LastInsertedId > 0 Then id = objCmd.LastInsertedId

            Return id
        End Using


    End Function

    ''' <summary>
    ''' Deletes by the current id. An id that matches nothing still returns True, and the object
    ''' keeps its values afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim objCmdParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using objCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            objCmd.Transaction = tran
            objCmd.Connection = _Conexion
            Try

                objCmd.CommandText = "DELETE FROM nodo WHERE id=?id"
                objCmdParameter = objCmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = id

                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If

                Throw New Exception(ex.Message)

            End Try

            Return True
        End Using

    End Function


    'Campos Adicionales
    Public ReadOnly Property PuntoLat As Decimal
        Get
            ' Reading this goes through Punto, so it creates the cached punto on first use. The
            ' value is converted with the Decimal constructor.
            Return New Decimal(Punto.latitud)
        End Get
    End Property
    Public ReadOnly Property PuntoLong As Decimal
        Get
            Return New Decimal(Punto.longitud)
        End Get
    End Property

    ''' <summary>
    ''' The first read may query the database through the session connection, because Estado_enlace
    ''' loads on first access.
    ''' </summary>
    Public ReadOnly Property EstadoEnlace As String
        Get
            Return Estado_enlace.descripcion
        End Get
    End Property


#Region "Herencia"


    ''' <summary>
    ''' Reads no instance state. An empty descripcion returns every row; otherwise rows match when
    ''' descripcion contains the text anywhere, so "norte" becomes "%norte%". A Nothing argument
    ''' throws on Length. The columns are listed without the n alias because this query names no
    ''' alias.
    ''' </summary>
    Public Function FillListByFilter(ByRef _Conexion As MySqlConnection, descripcion As String) As List(Of nodo)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of nodo)
            With cmd
                .CommandText = "SELECT id,descripcion,estado_enlace_id,punto_id FROM nodo"
                If descripcion.Length > 0 Then
                    .CommandText += " WHERE descripcion LIKE ?descripcion "
                    .Parameters.AddWithValue("descripcion", "%" + descripcion + "%")
                End If

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using
    End Function

#End Region

End Class
