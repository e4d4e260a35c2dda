' Maps rows of the estilo_propiedad table, each a nombre and valor pair tied to an estilo_control
' through estilo_control_id, to objects and writes them back. Reads come from FillList,
' FillListByEstilo_control or FillByestilo_propiedad, and each of them passes DataRows through
' CargarFila. Writes follow the same transaction rule as estilo_control: join the caller's
' transaction when one is given, otherwise start one, commit it, and roll it back on failure.
' Unlike estilo_control, every write sends id explicitly. The parent object is resolved from
' ClsEnumerados.Instancia.lst_estilo_control, not from the database.
Imports MySql.Data.MySqlClient
Public Class estilo_propiedad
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
    ''' Every write binds it as a VarChar parameter of size 150, while nombre uses 80.
    ''' </summary>
    Private _valor As String
    Public Property valor() As String
        Get
            Return Me._valor
        End Get
        Set(ByVal value As String)
            Me._valor = value
        End Set
    End Property

    ''' <summary>
    ''' 0 stands for no parent: the constructor and CargarFila set it for new objects and NULL
    ''' columns, and the Estilo_control getter skips the lookup unless it is above 0.
    ''' </summary>
    Private _estilo_control_id As Integer
    Public Property estilo_control_id() As Integer
        Get
            Return Me._estilo_control_id
        End Get
        Set(ByVal value As Integer)
            Me._estilo_control_id = value
        End Set
    End Property

    ''' <summary>
    ''' Not set by the constructor, the loaders or any write method, so it keeps the Char default
    ''' until a caller assigns it; Clone copies it.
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
    ''' <summary>
    ''' Holds the resolved parent once read. Changing estilo_control_id later does not clear it, so
    ''' the cached parent stays until the setter replaces it.
    ''' </summary>
    Private _Estilo_control As estilo_control
    Public Property Estilo_control() As estilo_control

        Get
            ' Example: with estilo_control_id 3 and a control of id 3 in the shared list, that
            ' same instance is returned, so edits to it are seen by every reader of the list. With
            ' id 0, an empty estilo_control is cached, and setting estilo_control_id to 3
            ' afterwards still returns the empty one until Nothing is assigned.
            If _Estilo_control Is Nothing Then
                _Estilo_control = New estilo_control
                If Me._estilo_control_id > 0 Then
                    If estilo_control_id > 0 Then
                        ' Looks only in the list held by ClsEnumerados.Instancia. An id with no entry
                        ' there leaves the empty estilo_control.
                        _Estilo_control = If(ClsEnumerados.Instancia.lst_estilo_control.FirstOrDefault(Function(ec) ec.id = estilo_control_id), _Estilo_control)
                    End If
                End If
            End If
            Return _Estilo_control
        End Get
        Set(ByVal value As estilo_control)
            _Estilo_control = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias e, so each SELECT built from it, including
    ''' FillListByEstilo_control, must alias the table as e.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.nombre,e.valor,e.estilo_control_id"
        End Get
    End Property


    ''' <summary>
    ''' Uses the same defaults that CargarFila applies to NULL columns.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        valor = ""
        estilo_control_id = 0
    End Sub

#Region " Metodos de Consulta "
    ''' <summary>
    ''' Returns every row with no filter or ordering; DataAdapter.Fill opens a closed connection and
    ''' closes it again afterwards.
    ''' </summary>
    Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estilo_propiedad)
        Using _Tabla As New MySqlCommand
            Dim _Lista As New List(Of estilo_propiedad)
            With _Tabla
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_propiedad e"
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
    ''' Returns only the properties whose estilo_control_id equals the argument, or an empty list
    ''' when none match, which includes an argument of 0 when no row stores 0. The vbCrLf keeps the
    ''' WHERE clause apart from the table alias when the two strings are joined.
    ''' </summary>
    Shared Function FillListByEstilo_control(estilo_control_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of estilo_propiedad)
        Using _Tabla As New MySqlCommand
            Dim _Lista As New List(Of estilo_propiedad)
            With _Tabla
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_propiedad e" & vbCrLf
                .CommandText &= "WHERE estilo_control_id = ?estilo_control_id"
                .Parameters.AddWithValue("?estilo_control_id", estilo_control_id)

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
    ''' Each row becomes a new object appended in table order; an empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of estilo_propiedad))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New estilo_propiedad
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each of the four columns maps DBNull to the constructor's default; other values are assigned
    ''' from Object by implicit conversion, so a column of an unexpected type fails here at run
    ''' time.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As estilo_propiedad)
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
        If Not Fila.Item("valor") Is DBNull.Value Then
            O.valor = Fila.Item("valor")
        Else
            O.valor = ""
        End If
        If Not Fila.Item("estilo_control_id") Is DBNull.Value Then
            O.estilo_control_id = Fila.Item("estilo_control_id")
        Else
            O.estilo_control_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Loads into Me and leaves it untouched when no row matches. The cached Estilo_control is not
    ''' reset, so after loading a row with a different estilo_control_id the parent resolved earlier
    ''' is still returned.
    ''' </summary>
    Overloads Sub FillByestilo_propiedad(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Tabla As New MySqlCommand
            With _Tabla
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_propiedad e WHERE id=?id"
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
    ''' Copies the five scalar fields but not the cached parent, which the clone resolves on its
    ''' first read of Estilo_control.
    ''' </summary>
    Function Clone() As estilo_propiedad
        Dim _estilo_propiedad As New estilo_propiedad
        With _estilo_propiedad
            .id = Me.id
            .nombre = Me.nombre
            .valor = Me.valor
            .estilo_control_id = Me.estilo_control_id
            .EstadoFila = Me.EstadoFila
        End With
        Return _estilo_propiedad
    End Function


#Region "Metodos de Actualizacion"
    ''' <summary>
    ''' The current id is sent with the other three fields, so the key comes from the object as the
    ''' caller set it. Afterwards id is overwritten with whatever LastInsertedId reports, and that
    ''' value is returned. With a caller transaction, commit and rollback are left to the caller.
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
                    .CommandText = "INSERT INTO estilo_propiedad (id,nombre,valor,estilo_control_id) VALUES (?id,?nombre,?valor,?estilo_control_id)"
                    _Parameter = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                    _Parameter.Value = id
                    _Parameter = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                    _Parameter.Value = nombre
                    _Parameter = .Parameters.Add("?valor", MySqlDbType.VarChar, 150)
                    _Parameter.Value = valor
                    _Parameter = .Parameters.Add("?estilo_control_id", MySqlDbType.Int24, 6)
                    _Parameter.Value = estilo_control_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then mySqlTrans.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then mySqlTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                    ' LastInsertedId is a Long and is narrowed to Integer here and on return.
                    id = .LastInsertedId
                    Return .LastInsertedId
                End With
            Finally
                If _Comando IsNot Nothing Then _Comando.Dispose()

            End Try

        End Using
    End Function
    ''' <summary>
    ''' Overwrites all three non-key columns of the row with the current id, so changing
    ''' estilo_control_id before calling this moves the property to another control. Returns True
    ''' whenever no exception is thrown, even if no row matched.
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
                        .CommandText = "UPDATE estilo_propiedad SET nombre=?nombre,valor=?valor,estilo_control_id=?estilo_control_id WHERE id=?id"
                        _Parameter = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                        _Parameter.Value = id
                        _Parameter = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                        _Parameter.Value = nombre
                        _Parameter = .Parameters.Add("?valor", MySqlDbType.VarChar, 150)
                        _Parameter.Value = valor
                        _Parameter = .Parameters.Add("?estilo_control_id", MySqlDbType.Int24, 6)
                        _Parameter.Value = estilo_control_id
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
    ''' Unlike the estilo_control version, id is sent as it is, even when 0. When the key already
    ''' exists, ON DUPLICATE KEY UPDATE rewrites nombre, valor and estilo_control_id of that row.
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
                        .CommandText = "INSERT INTO estilo_propiedad (id,nombre,valor,estilo_control_id) VALUES (?id,?nombre,?valor,?estilo_control_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE nombre=?nombre,valor=?valor,estilo_control_id=?estilo_control_id"
                        _Parameter = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                        _Parameter.Value = id
                        _Parameter = .Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                        _Parameter.Value = nombre
                        _Parameter = .Parameters.Add("?valor", MySqlDbType.VarChar, 150)
                        _Parameter.Value = valor
                        _Parameter = .Parameters.Add("?estilo_control_id", MySqlDbType.Int24, 6)
                        _Parameter.Value = estilo_control_id
                        .ExecuteNonQuery()
                        If _tran Is Nothing Then mySqlTrans.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then mySqlTrans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                    ' id changes only when a positive id is reported, but the return value is
                    ' LastInsertedId itself. Example: id 9 updating an existing row with 0
                    ' reported leaves id at 9 and returns 0, so the key is found in id in both
                    ' cases.
                    If .LastInsertedId > 0 Then id = .LastInsertedId
                    Return .LastInsertedId
                End With
            Finally
                If _Comando IsNot Nothing Then _Comando.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Removes only the row with the current id and returns True even when none matched; the object
    ''' and the ClsEnumerados.Instancia lists keep their values.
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
                        .CommandText = "DELETE FROM estilo_propiedad WHERE id=?id"
                        _Parameter = .Parameters.Add("?id", MySqlDbType.Int32, 11)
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
