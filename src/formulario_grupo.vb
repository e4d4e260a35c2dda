' Maps one row of the MySQL table formulario_grupo to an object and back, and lets groups nest
' through formulario_grupo_id. The shared FillList and FillListByFormulario_grupo methods run a
' SELECT over the CAMPOS column list, then pass the DataTable to CargarLista, which calls
' CargarFila once per row. Insert, Update, InsertUpdate and Delete write the current field values
' through parameters, inside either the caller's transaction or one they open themselves. The lazy
' properties load the parent group from the database, and take child groups and forms from lists
' already held by ClsEnumerados.Instancia, keeping the first result they get.
Imports MySql.Data.MySqlClient

Public Class formulario_grupo
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(value As Integer)
            Me._id = value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return Me._nombre
        End Get
        Set(value As String)
            Me._nombre = value
        End Set
    End Property

    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return Me._descripcion
        End Get
        Set(value As String)
            Me._descripcion = value
        End Set
    End Property

    Private _observacion As String
    Public Property observacion() As String
        Get
            Return Me._observacion
        End Get
        Set(value As String)
            Me._observacion = value
        End Set
    End Property

    Private _tooltip As String
    Public Property tooltip() As String
        Get
            Return Me._tooltip
        End Get
        Set(value As String)
            Me._tooltip = value
        End Set
    End Property

    Private _orden As Integer
    Public Property orden() As Integer
        Get
            Return Me._orden
        End Get
        Set(value As Integer)
            Me._orden = value
        End Set
    End Property

    Private _icono As Byte()
    Public Property icono() As Byte()
        Get
            Return Me._icono
        End Get
        Set(value As Byte())
            Me._icono = value
        End Set
    End Property

    Private _formulario_grupo_id As Integer
    Public Property formulario_grupo_id() As Integer
        Get
            Return Me._formulario_grupo_id
        End Get
        Set(value As Integer)
            Me._formulario_grupo_id = value
        End Set
    End Property
    ''' <summary>
    ''' Row-state marker. It is never read from or written to the database, and the constructor
    ''' leaves it at Chr(0); only Clone carries it over.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Parent group, loaded lazily. On first read it builds an empty object and, if
    ''' formulario_grupo_id is positive, fills it by id over the session connection. If no row
    ''' matches, it stays an empty group with id 0. The result is cached, so changing
    ''' formulario_grupo_id later does not reload it unless this property is set to Nothing.
    ''' </summary>
    Private _Formulario_grupo As formulario_grupo
    Public Property Formulario_grupo() As formulario_grupo
        Get
            If Me._Formulario_grupo Is Nothing Then
                Me._Formulario_grupo = New formulario_grupo
                If Me._formulario_grupo_id > 0 Then Me._Formulario_grupo.FillByformulario_grupo(Me._formulario_grupo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Formulario_grupo
        End Get
        Set(value As formulario_grupo)
            Me._Formulario_grupo = value
        End Set
    End Property
    ''' <summary>
    ''' Child groups, meaning entries of ClsEnumerados.Instancia.lstFormularioGrupo whose
    ''' formulario_grupo_id equals this id. List.FindAll returns an empty list rather than Nothing
    ''' when nothing matches. The list is taken the first time this is read and kept after that. A
    ''' group with id 0 gets a fresh empty list that is also kept.
    ''' </summary>
    Private _lst_FormularioGrupo As List(Of formulario_grupo)
    Public Property lst_FormularioGrupo() As List(Of formulario_grupo)
        Get
            If Me._lst_FormularioGrupo Is Nothing Then
                Me._lst_FormularioGrupo = New List(Of formulario_grupo)
                If id > 0 Then
                    Dim _list As List(Of formulario_grupo) = ClsEnumerados.Instancia.lstFormularioGrupo.FindAll(Function(x) x.formulario_grupo_id = id)
                    If _list IsNot Nothing Then Me._lst_FormularioGrupo = _list

                End If
            End If
            Return Me._lst_FormularioGrupo
        End Get
        Set(value As List(Of formulario_grupo))
            Me._lst_FormularioGrupo = value
        End Set
    End Property


    ''' <summary>
    ''' Forms that belong to this group, filtered from ClsEnumerados.Instancia.Formularios by
    ''' formulario_grupo_id. It uses the same lazy, cache-on-first-read rule as lst_FormularioGrupo.
    ''' </summary>
    Private _lstFormulario As List(Of formulario)
    Public Property lstFormulario() As List(Of formulario)
        Get
            If Me._lstFormulario Is Nothing Then
                Me._lstFormulario = New List(Of formulario)
                If id > 0 Then
                    Dim _list As List(Of formulario) = ClsEnumerados.Instancia.Formularios.FindAll(Function(x) x.formulario_grupo_id = id)
                    If _list IsNot Nothing Then Me._lstFormulario = _list

                End If

            End If

            Return Me._lstFormulario
        End Get
        Set(value As List(Of formulario))
            Me._lstFormulario = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT in this class. The columns are qualified with the alias
    ''' f, so each query must alias the table as f. CargarFila reads these same column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.id,f.nombre,f.descripcion,f.observacion,f.tooltip,f.orden,f.icono,f.formulario_grupo_id"
        End Get
    End Property

    ''' <summary>
    ''' Sets the same defaults that CargarFila uses for NULL columns, so a new object and a row full
    ''' of NULLs look the same.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.nombre = ""
        Me.descripcion = ""
        Me.observacion = ""
        Me.tooltip = ""
        Me.orden = 0
        Me.icono = Nothing
        Me.formulario_grupo_id = 0
    End Sub


    ''' <summary>
    ''' Returns every row of the table as objects, in the order the server gives them. An empty
    ''' table gives an empty list. The connection is used as it is passed in; MySqlDataAdapter.Fill
    ''' opens a closed connection and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of formulario_grupo)
        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of formulario_grupo)
            Dim _DS As New DataTable
            Dim _DA As MySqlDataAdapter

            _Comando.CommandText = "SELECT " & CAMPOS & " FROM formulario_grupo f"
            _Comando.Connection = _Conexion
            _DA = New MySqlDataAdapter(_Comando)
            _DA.Fill(_DS)
            CargarLista(_DS, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the groups whose parent is the given id. Passing 0 matches no rows, because
    ''' top-level groups are stored with NULL there (see Insert).
    ''' </summary>
    Public Shared Function FillListByFormulario_grupo(ByVal formulario_grupo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of formulario_grupo)
        Using _Comando As New MySqlCommand
            Dim _Lista As New List(Of formulario_grupo)
            Dim _DS As DataTable
            Dim _DA As MySqlDataAdapter

            _Comando.CommandText = "SELECT " & CAMPOS & " FROM formulario_grupo f" & vbCrLf
            _Comando.CommandText &= "WHERE formulario_grupo_id = ?formulario_grupo_id"
            _Comando.Parameters.AddWithValue("?formulario_grupo_id", formulario_grupo_id)
            _Comando.Connection = _Conexion
            _DA = New MySqlDataAdapter(_Comando)
            _DS = New DataTable
            _DA.Fill(_DS)
            CargarLista(_DS, _Lista)
            Return _Lista

        End Using
    End Function

    ''' <summary>
    ''' Builds one object per row and appends it to the list passed in. The list is not cleared
    ''' first, so anything already in it is kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of formulario_grupo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New formulario_grupo
                CargarFila(Fila, O)
                Lista.Add(O)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column into O, replacing DBNull with the constructor default: 0, "" or Nothing.
    ''' This is the reverse of the writers, which turn "", 0 and Nothing back into NULL. CInt throws
    ''' if a numeric column holds something that cannot be converted.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As formulario_grupo)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = CStr(Fila("nombre"))
        Else
            O.nombre = ""
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = CStr(Fila("descripcion"))
        Else
            O.descripcion = ""
        End If
        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = CStr(Fila("observacion"))
        Else
            O.observacion = ""
        End If
        If Fila("tooltip") IsNot DBNull.Value Then
            O.tooltip = CStr(Fila("tooltip"))
        Else
            O.tooltip = ""
        End If
        If Fila("orden") IsNot DBNull.Value Then
            O.orden = CInt(Fila("orden"))
        Else
            O.orden = 0
        End If
        ' The icon column must come back as a byte array, as it does for BLOB columns; DirectCast
        ' fails on any other type.
        If Fila("icono") IsNot DBNull.Value Then
            O.icono = DirectCast(Fila("icono"), Byte())
        Else
            O.icono = Nothing
        End If
        If Fila("formulario_grupo_id") IsNot DBNull.Value Then
            O.formulario_grupo_id = CInt(Fila("formulario_grupo_id"))
        Else
            O.formulario_grupo_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Reloads this object from the row with the given id. If there is no such row, the object is
    ''' left exactly as it was. Only the first row is used, which is enough because the query
    ''' filters on id.
    ''' </summary>
    Public Sub FillByformulario_grupo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Dim Dt As New DataTable
            Dim Da As MySqlDataAdapter
            Comm.CommandText = "SELECT " & CAMPOS & " FROM formulario_grupo f WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)

            Da = New MySqlDataAdapter(Comm)
            Da.Fill(Dt)
            '*** Si hubo resultado
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the persisted fields plus EstadoFila into a new object. The icono array is shared by
    ''' reference, not copied. The cached parent and the child lists are not copied, so the clone
    ''' loads its own on first access.
    ''' </summary>
    Public Function Clone() As formulario_grupo
        Dim O As New formulario_grupo
        O.id = Me.id
        O.nombre = Me.nombre
        O.descripcion = Me.descripcion
        O.observacion = Me.observacion
        O.tooltip = Me.tooltip
        O.orden = Me.orden
        O.icono = Me.icono
        O.formulario_grupo_id = Me.formulario_grupo_id
        O.EstadoFila = Me.EstadoFila
        Return O

    End Function

    ''' <summary>
    ''' Inserts a new row and lets the server assign id, which is then stored back into Me.id and
    ''' returned. It opens the connection if needed and leaves it open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Col As MySqlParameter = New MySqlParameter
        Dim _Trans As MySqlTransaction

        Using _Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Transaction ownership. When the caller passes _tran, this method neither commits nor
            ' rolls back, so several writes can succeed or fail together. Without it, the method
            ' opens a transaction of its own and finishes it here.
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If

            _Comm.Transaction = _Trans
            _Comm.Connection = _Conexion

            Try
                _Comm.CommandText = "INSERT INTO formulario_grupo (nombre,descripcion,observacion,tooltip,orden,icono,formulario_grupo_id) VALUES (?nombre,?descripcion,?observacion,?tooltip,?orden,?icono,?formulario_grupo_id)"

                _Col = _Comm.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                _Col.Value = Me.nombre


                _Col = _Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
                _Col.Value = Me.descripcion


                _Col = _Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                ' An empty observacion is stored as NULL, and CargarFila reads NULL back as "", so
                ' the value survives a round trip.
                If Me.observacion = "" Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.observacion
                End If

                _Col = _Comm.Parameters.Add("?tooltip", MySqlDbType.VarChar, 60)
                If Me.tooltip = "" Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.tooltip
                End If

                _Col = _Comm.Parameters.Add("?orden", MySqlDbType.UInt16, 3)
                _Col.Value = Me.orden

                _Col = _Comm.Parameters.Add("?icono", MySqlDbType.Blob, 0)
                If Me.icono Is Nothing Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.icono
                End If

                _Col = _Comm.Parameters.Add("?formulario_grupo_id", MySqlDbType.UInt24, 5)
                ' Top-level groups store NULL instead of 0 in formulario_grupo_id.
                ' FillListByFormulario_grupo(0) therefore returns nothing, and the getter for
                ' Formulario_grupo skips loading.
                If Me.formulario_grupo_id = 0 Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.formulario_grupo_id
                End If

                _Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()
                End If

            Catch ex As Exception
                ' Errors are re-thrown with their message after a rollback, but the rollback only
                ' happens when the transaction belongs to this method.
                If _tran Is Nothing Then
                    _Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' LastInsertedId is the auto-increment value the server reports for this INSERT. It is
            ' converted to Integer and kept as the object's id.
            Me.id = CInt(_Comm.LastInsertedId)
            Return CInt(_Comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id is Me.id. It returns True whenever no exception
    ''' is thrown, even if no row matched. The parameter rules are the same as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Col As MySqlParameter = New MySqlParameter
        Dim _Trans As MySqlTransaction

        Using _Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If

            _Comm.Transaction = _Trans
            _Comm.Connection = _Conexion

            Try
                _Comm.CommandText = "UPDATE formulario_grupo SET nombre=?nombre,descripcion=?descripcion,observacion=?observacion,tooltip=?tooltip,orden=?orden,icono=?icono,formulario_grupo_id=?formulario_grupo_id WHERE id=?id"

                _Col = _Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                _Col.Value = Me.id


                _Col = _Comm.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                _Col.Value = Me.nombre


                _Col = _Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
                _Col.Value = Me.descripcion


                _Col = _Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                If Me.observacion = "" Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.observacion
                End If

                _Col = _Comm.Parameters.Add("?tooltip", MySqlDbType.VarChar, 60)
                If Me.tooltip = "" Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.tooltip
                End If

                _Col = _Comm.Parameters.Add("?orden", MySqlDbType.UInt16, 3)
                _Col.Value = Me.orden

                _Col = _Comm.Parameters.Add("?icono", MySqlDbType.Blob, 0)
                If Me.icono Is Nothing Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.icono
                End If

                _Col = _Comm.Parameters.Add("?formulario_grupo_id", MySqlDbType.UInt24, 5)
                If Me.formulario_grupo_id = 0 Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.formulario_grupo_id
                End If

                _Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert by id. With id 0, a NULL id lets the server assign a new auto-increment key. With a
    ''' nonzero id that already exists, ON DUPLICATE KEY UPDATE rewrites that row's other columns
    ''' instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Col As MySqlParameter = New MySqlParameter
        Dim _Trans As MySqlTransaction

        Using _Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If

            _Comm.Transaction = _Trans
            _Comm.Connection = _Conexion

            Try
                _Comm.CommandText = "INSERT INTO formulario_grupo (id,nombre,descripcion,observacion,tooltip,orden,icono,formulario_grupo_id) VALUES (?id,?nombre,?descripcion,?observacion,?tooltip,?orden,?icono,?formulario_grupo_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,descripcion=?descripcion,observacion=?observacion,tooltip=?tooltip,orden=?orden,icono=?icono,formulario_grupo_id=?formulario_grupo_id"

                _Col = _Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' For example, id 0 sends NULL and inserts a new row. id 7 sends 7, which updates
                ' row 7 if it exists and otherwise inserts it with that key.
                If Me.id = 0 Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.id
                End If

                _Col = _Comm.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                _Col.Value = Me.nombre


                _Col = _Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
                _Col.Value = Me.descripcion


                _Col = _Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                If Me.observacion = "" Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.observacion
                End If

                _Col = _Comm.Parameters.Add("?tooltip", MySqlDbType.VarChar, 60)
                If Me.tooltip = "" Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.tooltip
                End If

                _Col = _Comm.Parameters.Add("?orden", MySqlDbType.UInt24, 5)
                _Col.Value = Me.orden

                _Col = _Comm.Parameters.Add("?icono", MySqlDbType.Blob, 0)
                If Me.icono Is Nothing Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.icono
                End If

                _Col = _Comm.Parameters.Add("?formulario_grupo_id", MySqlDbType.UInt16, 3)
                If Me.formulario_grupo_id = 0 Then
                    _Col.Value = System.DBNull.Value
                Else
                    _Col.Value = Me.formulario_grupo_id
                End If

                _Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' id is overwritten only when the server reports a positive value, so a zero report
            ' leaves the id already set on the object. The raw reported value is returned either
            ' way.
            If _Comm.LastInsertedId > 0 Then
                Me.id = CInt(_Comm.LastInsertedId)
            End If
            Return CInt(_Comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row matching Me.id, with the same transaction rules as Insert. It returns True
    ''' without checking whether any row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Col As MySqlParameter = New MySqlParameter
        Dim _Trans As MySqlTransaction

        Using _Comm As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _Trans = _Conexion.BeginTransaction
            Else
                _Trans = _tran
            End If

            _Comm.Transaction = _Trans
            _Comm.Connection = _Conexion

            Try
                _Comm.CommandText = "DELETE FROM formulario_grupo WHERE id=?id"
                _Col = _Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                _Col.Value = Me.id
                _Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Trans.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Builds a breadcrumb from the root group down to this one by calling the same property on the
    ''' parent, which may trigger database loads. For example, a root "Ventas" with a child
    ''' "Facturas" gives "Ventas --&gt; Facturas". A group without a parent shows its descripcion,
    ''' or its nombre when descripcion is blank.
    ''' </summary>
    Public ReadOnly Property v_DescripcionCompleta() As Object
        Get
            Dim Str As Object
            ' Once a group has a parent, its own descripcion is appended even when it is blank;
            ' the fallback to nombre applies only at the root.
            If Me.formulario_grupo_id > 0 Then
                Str = Formulario_grupo.v_DescripcionCompleta & " --> " & descripcion
            Else
                If descripcion.Trim <> "" Then
                    Str = descripcion
                Else
                    Str = nombre
                End If
            End If
            Return Str
        End Get
    End Property
End Class
