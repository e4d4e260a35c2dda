' Loads rows of the moneda_historico table, each a quotation for a currency at a date and time,
' and writes them back. The shared loaders build a query from CAMPOS, fill a DataTable and pass it
' to CargarLista, which makes one object per row through CargarFila; FillBymoneda_historico reuses
' CargarFila to fill an existing instance. Insert, Update, InsertUpdate and Delete open the
' connection when needed, then either join the caller's transaction or start, commit and roll back
' their own. The linked currency and user are loaded on first access and cached, and v_cotizacion
' converts a dependent currency's quotation through its parent currency.
Imports MySql.Data.MySqlClient

Public Class moneda_historico

#Region "Propiedades"
    Property id As Int32 = 0
    ''' <summary>
    ''' The string literal is converted to DateTime implicitly; 1900-01-01 acts as the "no date"
    ''' value, and CargarFila uses the same value when the column is NULL.
    ''' </summary>
    Property fechahora As DateTime = "1900-01-01 00:00:00"
    Property cotizacion As Decimal = 0.0
    Property moneda_id As Int32 = 0
    Property usuario_id As Int32 = 0
#End Region

#Region "Custom: propiedades"
    ''' <summary>
    ''' Clone copies this value; no other code in this class sets or reads it.
    ''' </summary>
    Property EstadoFila As Char
    Property Moneda As moneda
        Get
            ' The lookup happens once and is cached. Changing moneda_id afterwards does not
            ' refresh it. With moneda_id 0, or an id missing from the enumerated list, this returns
            ' an empty moneda.
            If (_Moneda Is Nothing) Then
                _Moneda = New moneda
                If _moneda_id > 0 Then
                    ' The If fallback keeps the empty moneda when no id matches, so this getter
                    ' does not return Nothing unless Nothing is stored through the setter; the
                    ' next Get then rebuilds it.
                    _Moneda = If((From m As moneda In ClsEnumerados.Instancia.lst_Moneda
                               Where m.id = moneda_id).FirstOrDefault, _Moneda)
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    Private _Moneda As moneda

    Property Usuario As usuario
        Get
            ' This is cached the same way as Moneda. With usuario_id 0 it returns an empty usuario
            ' without querying; otherwise it loads through the session connection, not a
            ' connection passed by the caller.
            If (_Usuario Is Nothing) Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    Private _Usuario As usuario
#End Region

#Region "Metodos Custom"

    ''' <summary>
    ''' Evaluates the quotation at this record's own fechahora.
    ''' </summary>
    ReadOnly Property v_cotizacion() As Decimal
        Get
            Return Me.v_cotizacion(fechahora)
        End Get
    End Property

    ReadOnly Property v_cotizacion(aFecha As DateTime) As Decimal
        Get
            ' A positive moneda_depende_id makes cotizacion a percentage of the parent currency's
            ' value on the same date, and the lookup repeats up the chain of dependencies.
            If Moneda.moneda_depende_id > 0 Then
                ' Example: cotizacion 50 and a parent value of 20.37 give 0.5 * 20.37 = 10.185,
                ' and Math.Round to 2 places with default banker's rounding gives 10.18.
                Return Math.Round((cotizacion / 100) * Moneda.Moneda_Depende.v_cotizacion(aFecha), 2)
            Else
                Return cotizacion
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the newest fechahora in the whole table for any currency. The connection is not
    ''' opened here, so the caller must pass an open one.
    ''' </summary>
    Public Shared Function UltimaFechaActualizacion(ByRef _Conexion As MySqlConnection) As DateTime
        Using _Cmd As New MySqlCommand
            Dim _Com = _Cmd
            _Com.Connection = _Conexion

            _Com.CommandText = "SELECT MAX(fechahora) as fecha_hora FROM moneda_historico "
            ' On an empty table MAX yields NULL, whose ToString is empty, so the method returns
            ' Nothing, which is DateTime.MinValue. The scalar query runs a second time to get the
            ' value it parses.
            If _Com.ExecuteScalar.ToString.Length > 0 Then
                Return (DateTime.Parse(_Com.ExecuteScalar.ToString))
            Else
                Return (Nothing)
            End If
        End Using
    End Function

#End Region

#Region "Constructores"
    Public Sub New()
    End Sub
#End Region

#Region "Campos"
    ''' <summary>
    ''' Every query that uses this list must alias the table as m. CargarFila reads the columns by
    ''' their unqualified names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "m.id,m.fechahora,m.cotizacion,m.moneda_id,m.usuario_id"
        End Get
    End Property
#End Region

#Region "Shared"
#Region "FillList"
    ''' <summary>
    ''' Returns every row, unfiltered and in no set order. The data adapter opens a closed
    ''' connection for the fill and closes it again.
    ''' </summary>
    Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of moneda_historico)
        Using _Cmd As New MySqlCommand
            Dim Lista = New List(Of moneda_historico)

            _Cmd.CommandText = "SELECT " & CAMPOS & " " &
                               "FROM moneda_historico m"

            Dim _Com = _Cmd
            _Com.Connection = _Conexion

            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable

            _Da.Fill(_Dt)
            CargarLista(_Dt, Lista)
            Return Lista
        End Using
    End Function

    Overloads Shared Function FillListByMoneda(moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of moneda_historico)
        Using _Cmd As New MySqlCommand
            Dim Lista = New List(Of moneda_historico)

            ' The vbCrLf keeps the appended WHERE apart from the alias m; without it the SQL would
            ' read "mWHERE".
            _Cmd.CommandText = "SELECT " & CAMPOS & " " &
                               "FROM moneda_historico m" & vbCrLf

            _Cmd.CommandText &= "WHERE moneda_id = ?moneda_id"
            _Cmd.Parameters.AddWithValue("?moneda_id", moneda_id)
            Dim _Com = _Cmd
            _Com.Connection = _Conexion

            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable

            _Da.Fill(_Dt)
            CargarLista(_Dt, Lista)
            Return Lista
        End Using
    End Function

    Overloads Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of moneda_historico)
        Using _Cmd As New MySqlCommand
            Dim Lista = New List(Of moneda_historico)

            _Cmd.CommandText = "SELECT " & CAMPOS & " " &
                               "FROM moneda_historico m" & vbCrLf

            _Cmd.CommandText &= "WHERE usuario_id = ?usuario_id"
            _Cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            Dim _Com = _Cmd
            _Com.Connection = _Conexion

            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable

            _Da.Fill(_Dt)
            CargarLista(_Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the caller's list without clearing it, in DataTable row order; an empty table
    ''' leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of moneda_historico))
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim Obj As New moneda_historico
                CargarFila(_Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL id, cotizacion, moneda_id or usuario_id becomes Nothing, which for these value types
    ''' is 0, matching the property defaults, while fechahora falls back to the 1900 value.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As moneda_historico)
        If Not Fila("id") Is DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = Nothing
        End If
        If Not Fila("fechahora") Is DBNull.Value Then
            ' The value is turned into text and parsed back, both under the current culture.
            O.fechahora = DateTime.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Not Fila("cotizacion") Is DBNull.Value Then
            O.cotizacion = CType(Fila("cotizacion"), Decimal)
        Else
            O.cotizacion = Nothing
        End If

        If Not Fila("moneda_id") Is DBNull.Value Then
            O.moneda_id = CType(Fila("moneda_id"), Integer)
        Else
            O.moneda_id = Nothing
        End If
        If Not Fila("usuario_id") Is DBNull.Value Then
            O.usuario_id = CType(Fila("usuario_id"), Integer)
        Else
            O.usuario_id = Nothing
        End If
    End Sub
#End Region
#End Region

#Region "Fill"
    ''' <summary>
    ''' When no row has this id, the instance keeps all its current values.
    ''' </summary>
    Public Sub FillBymoneda_historico(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM moneda_historico m WHERE id=?id"
            Dim _Com = _Cmd
            _Com.Connection = _Conexion
            _Com.Parameters.AddWithValue("id", Id)

            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            If _Dt.Rows.Count > 0 Then
                CargarFila(_Dt.Rows(0), Me)
            End If
        End Using
    End Sub
#End Region

#Region "Clone"
    ''' <summary>
    ''' The cached _Moneda and _Usuario are not copied, so the clone looks them up again on first
    ''' access.
    ''' </summary>
    Public Function Clone() As moneda_historico
        Dim _Nova = New moneda_historico

        _Nova.id = Me.id
        _Nova.fechahora = Me.fechahora
        _Nova.cotizacion = Me.cotizacion
        _Nova.moneda_id = Me.moneda_id
        _Nova.usuario_id = Me.usuario_id

        _Nova.EstadoFila = Me.EstadoFila

        Return _Nova
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Returns the new id, after reloading the row into this instance.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim _Mysqlex As New MySql.Data.MySqlClient.MySqlParameter
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' An opened connection is left open when the method returns.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _MyTrans As MySqlTransaction
            ' Without a caller transaction the method owns one and commits or rolls it back
            ' itself. With _tran, commit and rollback are left to the caller.
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            _Cmd.Transaction = _MyTrans
            _Cmd.Connection = _Conexion

            Try
                ' fechahora is set by the server's NOW(), not from this object's value, which is
                ' why the row is reloaded after the insert.
                _Cmd.CommandText = "INSERT INTO moneda_historico " &
                   "(fechahora,cotizacion,moneda_id,usuario_id)" &
                   " VALUES " &
                   "(NOW(),?cotizacion,?moneda_id,?usuario_id)"

                _Cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7).Value = Me.cotizacion
                _Cmd.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                _Cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = Me.usuario_id

                _Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message. The
                ' original exception type and stack trace are not passed on.
                Throw New Exception(ex.Message)
            End Try
            Me.id = _Cmd.LastInsertedId

            ' The reload picks up the server-assigned fechahora. It runs on the same connection,
            ' so it can see the row even while a caller transaction is still open.
            FillBymoneda_historico(Me.id, _Conexion)
            Return Me.id

        End Using
    End Function

#End Region

#Region "Update"
    ''' <summary>
    ''' Writes every column, including fechahora, from this object. It returns True whenever no
    ''' error is raised, even if no row has this id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Mysqlex As New MySql.Data.MySqlClient.MySqlParameter
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _MyTrans As MySqlTransaction
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            _Cmd.Transaction = _MyTrans
            _Cmd.Connection = _Conexion

            Try
                _Cmd.CommandText = "UPDATE moneda_historico SET " &
                   "fechahora=?fechahora," &
                   "cotizacion=?cotizacion," &
                   "moneda_id=?moneda_id," &
                   "usuario_id=?usuario_id " &
                   "WHERE id=?id"
                _Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                _Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0).Value = Me.fechahora
                _Cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7).Value = Me.cotizacion
                _Cmd.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                _Cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = Me.usuario_id
                _Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True

        End Using
    End Function
#End Region

#Region "InsertUpdate"
    ''' <summary>
    ''' Inserts the row, or updates it when the insert collides with an existing key. Unlike Insert,
    ''' it keeps this object's fechahora and does not reload the row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Mysqlex As New MySql.Data.MySqlClient.MySqlParameter
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _MyTrans As MySqlTransaction
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            _Cmd.Transaction = _MyTrans
            _Cmd.Connection = _Conexion

            Try
                _Cmd.CommandText = "INSERT INTO moneda_historico " &
                   "(id,fechahora,cotizacion,moneda_id,usuario_id)" &
                   " VALUES " &
                   "(?id,?fechahora,?cotizacion,?moneda_id,?usuario_id)" & vbCrLf &
                   " ON DUPLICATE KEY UPDATE " &
                   "fechahora=?fechahora," &
                   "cotizacion=?cotizacion," &
                   "moneda_id=?moneda_id," &
                   "usuario_id=?usuario_id"

                _Mysqlex = _Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the database assigns a new key and the statement
                ' always inserts. A non-zero id either inserts with that id or updates the row
                ' that has it.
                If Me.id = 0 Then
                    _Mysqlex.Value = System.DBNull.Value
                Else
                    _Mysqlex.Value = Me.id
                End If
                _Mysqlex = _Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Mysqlex.Value = Me.fechahora

                _Mysqlex = _Cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7)
                _Mysqlex.Value = Me.cotizacion

                _Mysqlex = _Cmd.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                _Mysqlex.Value = Me.moneda_id

                _Mysqlex = _Cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                _Mysqlex.Value = Me.usuario_id
                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' When LastInsertedId is not positive, as can happen when an existing row is updated,
            ' the current id is kept.
            If _Cmd.LastInsertedId > 0 Then
                Me.id = _Cmd.LastInsertedId
            End If

            Return Me.id
        End Using
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes by id only. It returns True on success even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Mysqlex As New MySql.Data.MySqlClient.MySqlParameter
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _MyTrans As MySqlTransaction
            If _tran Is Nothing Then
                _MyTrans = _Conexion.BeginTransaction
            Else
                _MyTrans = _tran
            End If
            _Cmd.Transaction = _MyTrans
            _Cmd.Connection = _Conexion

            Try
                _Cmd.CommandText = "DELETE FROM moneda_historico WHERE id=?id"
                _Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                _Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True

        End Using
    End Function
#End Region

End Class
