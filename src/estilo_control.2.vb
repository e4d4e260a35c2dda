' Maps rows of the estilo_control table to objects and writes them back through MySqlCommand.
' Reads go through FillList or FillByestilo_control, and both hand each DataRow to CargarFila,
' which is where columns become properties. The write methods (Insert, Update, InsertUpdate,
' Delete) share one pattern: open the connection if it is closed, use the caller's transaction or
' start their own, and commit or roll back only a transaction they started themselves. The related
' estilo_propiedad rows are not queried here; lst_EstiloPropiedad filters the list held by
' ClsEnumerados.Instancia instead.
Imports MySql.Data.MySqlClient
Public Class estilo_control
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return Me._nombre
        End Get
        Set(ByVal value As String)
            Me._nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Not set by the constructor, the loaders or any write method, so it holds the Char default
    ''' until a caller assigns it; Clone carries it over.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property
    Private _lst_EstiloPropiedad As List(Of estilo_propiedad)

    ''' <summary>
    ''' Built on the first read and then kept, so the filter runs only once. Example: read while id
    ''' is 0 and an empty list is cached; set id to 5 afterwards and the property still returns that
    ''' empty list until the setter replaces it, and assigning Nothing makes the next read filter
    ''' again.
    ''' </summary>
    Public Property lst_EstiloPropiedad() As List(Of estilo_propiedad)
        Get
            If _lst_EstiloPropiedad Is Nothing Then
                _lst_EstiloPropiedad = New List(Of estilo_propiedad)
                ' Filters the in-memory list of ClsEnumerados.Instancia, not the database, so the
                ' result reflects whatever that list held at the moment of the first read.
                If id > 0 Then _lst_EstiloPropiedad = ClsEnumerados.Instancia.lst_estilo_propiedad.Where(Function(ep) ep.estilo_control_id = Me.id).ToList
            End If
            Return _lst_EstiloPropiedad
        End Get
        Set(value As List(Of estilo_propiedad))
            _lst_EstiloPropiedad = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias e, so each SELECT built from this string must alias the table
    ''' as e; the resulting DataTable columns are named id and nombre, which CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.nombre"
        End Get
    End Property


    ''' <summary>
    ''' Uses the same defaults that CargarFila applies to NULL columns, so a fresh object and one
    ''' loaded from a row of NULLs look the same.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
    End Sub

#Region " Metodos de Consulta "
    ''' <summary>
    ''' Returns every row of the table with no filter or ordering. The connection is not opened
    ''' here; DataAdapter.Fill opens a closed connection and closes it again, and leaves an already
    ''' open one open. An empty table gives an empty list, never Nothing.
    ''' </summary>
    Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estilo_control)
        Using _Tabla As New MySqlCommand
            Dim _Lista As New List(Of estilo_control)
            With _Tabla
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_control e"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Tabla)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Each row becomes a new object appended in the order the DataTable holds them; an empty table
    ''' leaves Lista as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of estilo_control))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New estilo_control
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' DBNull becomes the constructor's defaults (0 and ""). Non-null values are assigned from
    ''' Object by implicit conversion, which the language allows only with Option Strict Off, so a
    ''' column of an unexpected type fails here at run time.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As estilo_control)
        If Not Fila.Item("id") Is DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
        If Not Fila.Item("nombre") Is DBNull.Value Then
            O.nombre = Fila.Item("nombre")
        Else
            O.nombre = ""
        End If

    End Sub
    ''' <summary>
    ''' Loads into Me instead of returning a new object. If no row matches Id, Me keeps its current
    ''' values, so checking id afterwards tells whether a row was found only when id was 0
    ''' beforehand.
    ''' </summary>
    Overloads Sub FillByestilo_control(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Tabla As New MySqlCommand
            With _Tabla
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_control e WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySqlDataAdapter(_Tabla)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Copies the three scalar fields only; the clone's property list is rebuilt from
    ''' ClsEnumerados.Instancia on its first read, so changes made to the original's list do not
    ''' carry over.
    ''' </summary>
    Function Clone() As estilo_control
        Dim _estilo_control As New estilo_control
        With _estilo_control
            .id = Me.id
            .nombre = Me.nombre
            .EstadoFila = Me.EstadoFila
        End With
        Return _estilo_control
    End Function


#Region "Metodos de Actualizacion"
    ''' <summary>
    ''' Sends only nombre; the database supplies the key, which is read back into id and returned.
    ''' With a caller transaction nothing is committed or rolled back here, so the caller must
    ''' finish it. The connection is left open afterwards.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySqlParameter
        Dim mySqlTrans As MySqlTransaction
        Using _Comando As New MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    mySqlTrans = _Conexion.BeginTransaction
                Else
                    mySqlTrans = _tran
                End If
                With _Comando
                    .Transaction = mySqlTrans
                    .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO estilo_control (nombre) VALUES (?nombre)"
                    _Parameter = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                    _Parameter.Value = nombre
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then mySqlTrans.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then mySqlTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                    ' Read from the same command after the commit; LastInsertedId is a Long and is
                    ' narrowed to Integer both here and on return.
                    id = .LastInsertedId
                    Return .LastInsertedId
                End With
            Finally
                If _Comando IsNot Nothing Then _Comando.Dispose()

            End Try

        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever no exception is thrown, including when no row has the current id and
    ''' nothing changes.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySqlParameter
        Dim mySqlTrans As MySqlTransaction
        Using _Comando As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    mySqlTrans = _Conexion.BeginTransaction
                Else
                    mySqlTrans = _tran
                End If
                With _Comando
                    .Transaction = mySqlTrans
                    .Connection = _Conexion
                    Try
                        .CommandText = "UPDATE estilo_control SET nombre=?nombre WHERE id=?id"
                        _Parameter = .Parameters.Add("?id", MySqlDbType.Int24, 6)
                        _Parameter.Value = id
                        _Parameter = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                        _Parameter.Value = nombre
                        .ExecuteNonQuery()
                        If _tran Is Nothing Then mySqlTrans.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then mySqlTrans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try


                    Return True
                End With
            Finally
                If _Comando IsNot Nothing Then _Comando.Dispose()
            End Try

        End Using
    End Function

    ''' <summary>
    ''' An id of 0 is sent as NULL so the database generates the key; a nonzero id either inserts
    ''' with that key or, through ON DUPLICATE KEY UPDATE, overwrites the nombre of the existing
    ''' row.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySqlParameter
        Dim mySqlTrans As MySqlTransaction
        Using _Comando As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    mySqlTrans = _Conexion.BeginTransaction
                Else
                    mySqlTrans = _tran
                End If
                With _Comando
                    .Transaction = mySqlTrans
                    .Connection = _Conexion
                    Try
                        .CommandText = "INSERT INTO estilo_control (id,nombre) VALUES (?id,?nombre)" & vbCrLf & " ON DUPLICATE KEY UPDATE nombre=?nombre"
                        _Parameter = .Parameters.Add("?id", MySqlDbType.Int24, 6)
                        If Me.id = 0 Then
                            _Parameter.Value = DBNull.Value
                        Else
                            _Parameter.Value = id
                        End If
                        _Parameter = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                        _Parameter.Value = nombre
                        .ExecuteNonQuery()
                        If _tran Is Nothing Then mySqlTrans.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then mySqlTrans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                    ' Example: id 0 and the command reports 12, so id becomes 12 and 12 is
                    ' returned; id 7 updating an existing row with 0 reported leaves id at 7 and
                    ' returns 7.
                    If .LastInsertedId > 0 Then id = .LastInsertedId
                    Return id
                End With
            Finally
                If _Comando IsNot Nothing Then _Comando.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Removes only the row with the current id and returns True even when none matched; the
    ''' object's fields and the ClsEnumerados.Instancia lists are left unchanged.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySqlParameter
        Dim mySqlTrans As MySqlTransaction
        Using _Comando As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    mySqlTrans = _Conexion.BeginTransaction
                Else
                    mySqlTrans = _tran
                End If
                With _Comando
                    .Transaction = mySqlTrans
                    .Connection = _Conexion
                    Try
                        .CommandText = "DELETE FROM estilo_control WHERE id=?id"
                        _Parameter = .Parameters.Add("?id", MySqlDbType.Int24, 6)
                        _Parameter.Value = id
                        .ExecuteNonQuery()
                        If _tran Is Nothing Then mySqlTrans.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then mySqlTrans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    Return True
                End With
            Finally
                If _Comando IsNot Nothing Then _Comando.Dispose()
            End Try
        End Using
    End Function
#End Region

End Class
