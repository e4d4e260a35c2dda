' Maps rows of the banco_conciliacion table to objects and writes them back through MySQL
' commands. Every read builds a SELECT from CAMPOS, fills a DataTable, and hands it to
' CargarLista, which calls CargarFila once per row. CargarFila turns DBNull into 0, an empty
' string or the 1900-01-01 date. The write methods reverse that mapping, sending NULL for that
' date, an empty observaciones and a zero usuario_id. Writes share one pattern: open the
' connection if it is closed, then either join the caller's transaction or begin, commit and roll
' back their own. libro_diario_id is the key for lookups, updates and deletes, and the linked
' usuario and libro_diario objects load lazily through the session connection.
Imports MySql.Data.MySqlClient

Public Class banco_conciliacion
    Private _libro_diario_id As Integer
    Private _banco_conciliado As Date
    Private _observaciones As String
    Private _usuario_id As Integer
    ''' <summary>
    ''' EstadoFila is not set by the constructor, so it starts as the default Char. In this class
    ''' only Clone reads it.
    ''' </summary>
    Private _EstadoFila As Char


    Property libro_diario_id() As Integer
        Get
            Return _libro_diario_id
        End Get
        Set(ByVal Value As Integer)
            _libro_diario_id = Value
        End Set
    End Property

    Public Property banco_conciliado As Date
        Get
            Return _banco_conciliado
        End Get
        Set(value As Date)
            _banco_conciliado = value
        End Set
    End Property

    Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal Value As String)
            _observaciones = Value
        End Set
    End Property

    Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_id = Value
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
    Private _Usuario As usuario
    ''' <summary>
    ''' Lazily built on first access and then cached. If usuario_id is 0 or negative, an empty
    ''' usuario is cached without a query. Changing usuario_id afterwards does not reload it unless
    ''' the property is set to Nothing first.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    Private _Libro_diario As libro_diario
    ''' <summary>
    ''' Same lazy pattern as Usuario, keyed on libro_diario_id. v_ajuste relies on this getter to
    ''' reach the linked entry and its Proceso.
    ''' </summary>
    Public Property Libro_diario As libro_diario
        Get
            If _Libro_diario Is Nothing Then
                _Libro_diario = New libro_diario
                If _libro_diario_id > 0 Then _Libro_diario.FillBylibro_diario(_libro_diario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Libro_diario
        End Get
        Set(value As libro_diario)
            _Libro_diario = value
        End Set
    End Property

    ''' <summary>
    ''' Every column is qualified with the alias b, so each query using this list must alias
    ''' banco_conciliacion as b.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "b.libro_diario_id,b.banco_conciliado,b.observaciones,b.usuario_id"
        End Get
    End Property

    ''' <summary>
    ''' The date literal is converted implicitly to a Date. This 1900-01-01 midnight value is the
    ''' "no date" marker that the write methods compare against and send as NULL.
    ''' </summary>
    Sub New()
        libro_diario_id = 0
        banco_conciliado = "1900-01-01 00:00:00"
        observaciones = ""
        usuario_id = 0

    End Sub

    ''' <summary>
    ''' Returns every row of the table, with no filter, as a new list. An empty table yields an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of banco_conciliacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS() & " FROM banco_conciliacion b"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of banco_conciliacion)
            With cmd
                ' The line break inside the string literal is what separates the alias b from the
                ' appended WHERE clause. Without it, the text would run together as "bWHERE".
                .CommandText = "SELECT " & CAMPOS() & " FROM banco_conciliacion b
"
                .CommandText += "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByLibro_diario(libro_diario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of banco_conciliacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS() & " FROM banco_conciliacion b
"
                .CommandText += "WHERE libro_diario_id = ?libro_diario_id"
                .Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list passed in rather than replacing it. Rows are added in the order the
    ''' DataTable returned them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_conciliacion))
        If Dt.Rows.Count > 0 Then
            For Each Row As DataRow In Dt.Rows
                Dim O As New banco_conciliacion
                CargarFila(Row, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull separately. Setting an Integer to Nothing stores 0, so a
    ''' NULL id and an id of 0 look the same afterwards. The date is converted through ToString and
    ''' Date.Parse, so the result depends on the current culture's date format.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_conciliacion)
        If Fila("libro_diario_id") IsNot DBNull.Value Then
            O.libro_diario_id = CInt(Fila("libro_diario_id"))
        Else
            O.libro_diario_id = Nothing
        End If
        If Fila("banco_conciliado") IsNot DBNull.Value Then
            O.banco_conciliado = Date.Parse(Fila("banco_conciliado").ToString)
        Else
            O.banco_conciliado = "1900-01-01 00:00:00"
        End If
        If Fila("observaciones") IsNot DBNull.Value Then
            ' observaciones is assigned from the raw column value through implicit conversion to
            ' String.
            O.observaciones = Fila("observaciones")
        Else
            O.observaciones = ""
        End If
        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = CInt(Fila("usuario_id"))
        Else
            O.usuario_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Looks the row up by libro_diario_id and copies only the first returned row into this
    ''' instance. If nothing matches, every field keeps its current value. The lazily cached Usuario
    ''' and Libro_diario objects are not reset.
    ''' </summary>
    Public Sub FillBybanco_conciliacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS() & " FROM banco_conciliacion b WHERE libro_diario_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the scalar fields and EstadoFila only. The clone's Usuario and Libro_diario start
    ''' empty and load on first access from the copied ids.
    ''' </summary>
    Public Function Clone() As banco_conciliacion
        Dim add As New banco_conciliacion
        With add
            .libro_diario_id = Me.libro_diario_id
            .banco_conciliado = Me.banco_conciliado
            .observaciones = Me.observaciones
            .usuario_id = Me.usuario_id
            .EstadoFila = Me.EstadoFila
        End With
        Return add
    End Function


    ''' <summary>
    ''' If the connection is closed it is opened here and left open afterwards. With no transaction
    ''' passed in, the method begins one and commits or rolls it back itself. With a caller's
    ''' transaction, committing and rolling back are left to the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            cmd.Transaction = mTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO banco_conciliacion (libro_diario_id,banco_conciliado,observaciones,usuario_id) VALUES (?libro_diario_id,?banco_conciliado,?observaciones,?usuario_id)"

                ' libro_diario_id is always sent, even when it is 0. The other three values go
                ' through the sentinel-to-NULL checks below.
                param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                param.Value = libro_diario_id
                param = cmd.Parameters.Add("?banco_conciliado", MySqlDbType.DateTime, 0)
                ' This compares the Date against the constructor's sentinel string. For example, a
                ' new object never given a date stores NULL, while 2024-03-05 is sent as is.
                If banco_conciliado = "1900-01-01 00:00:00" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = banco_conciliado
                End If
                param = cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If observaciones = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = observaciones
                End If
                param = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If usuario_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = usuario_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then mTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then mTran.Rollback()
                ' The rethrown exception is a plain Exception carrying only the message, so
                ' callers cannot catch the original MySqlException type.
                Throw New Exception(ex.Message)
            End Try
            ' The key is overwritten only when the server reports a generated id for this insert.
            If cmd.LastInsertedId > 0 Then Me.libro_diario_id = cmd.LastInsertedId
            ' Returns the server-generated id when one was reported; otherwise it returns the key
            ' already set on the object.
            Return Me.libro_diario_id
        End Using
    End Function


    ''' <summary>
    ''' Updates the row whose libro_diario_id matches this object, with the same NULL mapping as
    ''' Insert. It returns True whenever no exception occurs, including when no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            cmd.Transaction = mTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE banco_conciliacion SET banco_conciliado=?banco_conciliado,observaciones=?observaciones,usuario_id=?usuario_id WHERE libro_diario_id=?libro_diario_id"

                param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                param.Value = libro_diario_id
                param = cmd.Parameters.Add("?banco_conciliado", MySqlDbType.DateTime, 0)
                If banco_conciliado = "1900-01-01 00:00:00" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = banco_conciliado
                End If
                param = cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If observaciones = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = observaciones
                End If
                param = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If usuario_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = usuario_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then mTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then mTran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' MySQL's ON DUPLICATE KEY UPDATE inserts a new row, or overwrites the date, text and user of
    ''' the row that already has this key. The parameter values are shared by both branches of the
    ''' statement.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            cmd.Transaction = mTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO banco_conciliacion (libro_diario_id,banco_conciliado,observaciones,usuario_id) VALUES (?libro_diario_id,?banco_conciliado,?observaciones,?usuario_id)
 ON DUPLICATE KEY UPDATE banco_conciliado=?banco_conciliado,observaciones=?observaciones,usuario_id=?usuario_id"

                param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                param.Value = libro_diario_id
                param = cmd.Parameters.Add("?banco_conciliado", MySqlDbType.DateTime, 0)
                If banco_conciliado = "1900-01-01 00:00:00" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = banco_conciliado
                End If
                param = cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                If observaciones = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = observaciones
                End If
                param = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If usuario_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = usuario_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then mTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then mTran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            If cmd.LastInsertedId > 0 Then Me.libro_diario_id = cmd.LastInsertedId
            ' Unlike Insert, this returns the server-reported id rather than the object's key.
            ' When no id is reported the result is 0, while libro_diario_id keeps its earlier
            ' value.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes by libro_diario_id only and returns True after any run that does not throw, whether
    ''' or not a row existed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            cmd.Transaction = mTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM banco_conciliacion WHERE libro_diario_id=?libro_diario_id"

                param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                param.Value = libro_diario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then mTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then mTran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Each access walks the linked Libro_diario, which triggers its lazy load, then every proceso
    ''' in its Proceso.lstProceso. For each proceso, it sums debe minus haber over the entries with
    ''' the same cuenta_id as the linked entry. For example, matching entries of debe 100 and haber
    ''' 30 give 70. Entries with other cuentas add nothing.
    ''' </summary>
    Public ReadOnly Property v_ajuste As Decimal
        Get
            Dim ajuste = 0D
            For Each proceso In Libro_diario.Proceso.lstProceso
                ajuste += proceso.lst_libro_diario.FindAll(Function(x) x.cuenta_id = Libro_diario.cuenta_id).Sum(Function(x) x.debe - x.haber)
            Next

            Return ajuste
        End Get
    End Property

    ''' <summary>
    ''' Filters on the linked libro_diario rather than on this table. With the default cuenta_id of
    ''' 0, only entries whose cuenta_id equals 0 match.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As DateTime, hasta As DateTime, Optional cuenta_id As Integer = 0) As List(Of banco_conciliacion)

        Using cmd As New MySqlCommand()
            Dim lst As New List(Of banco_conciliacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS() & " FROM banco_conciliacion b
"
                .CommandText += " JOIN libro_diario l ON l.id=b.libro_diario_id
"
                .CommandText += " JOIN cuenta c on l.cuenta_id=c.id
"
                .CommandText += " WHERE l.cuenta_id = ?cuenta_id"
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                ' The .Date calls drop the time of day, and BETWEEN includes both ends. So desde
                ' 2024-01-01 15:00 and hasta 2024-01-31 09:00 cover entries falling due on any day
                ' from the 1st through the 31st.
                .CommandText += " AND DATE(l.vencimiento) BETWEEN ?desde AND ?hasta "
                ' The sucursal list comes from the session's Empresa as ready-made text and is
                ' inserted directly into the IN clause. An empty string there would leave "IN ()"
                ' in the query.
                .CommandText += " AND l.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ")"
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using

    End Function

    ''' <summary>
    ''' An empty id list returns an empty list without touching the database.
    ''' </summary>
    Public Shared Function FillListByLibroDiarioIds(LibroDiarioIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_conciliacion)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of banco_conciliacion)
            If LibroDiarioIds.Count > 0 Then
                With cmd
                    Dim inValue As String = ""
                    For Each libro_diario_id As Integer In LibroDiarioIds
                        ' Builds a comma-separated list such as "5,9," for the ids 5 and 9.
                        ' Duplicate ids are repeated, which does not change what IN matches.
                        inValue += libro_diario_id & ","
                    Next

                    ' Strips the trailing comma, so "5,9," becomes "5,9". The earlier Count check
                    ' guarantees the string is not empty here.
                    inValue = inValue.Remove(inValue.Length - 1)

                    .CommandText = "SELECT " & CAMPOS() & " FROM banco_conciliacion b 
 WHERE libro_diario_id IN (" & inValue & ")"
                    .Connection = _Conexion
                    Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, lst)
                End With
            End If

            Return lst
        End Using
    End Function

End Class
