' Maps rows of the asiento_linea MySQL table to objects and writes them back. Shared FillList*
' functions run a SELECT over CAMPOS, fill a DataTable and pass it through CargarLista and
' CargarFila, which turn each row into an instance. Instance methods load one row, insert, update,
' upsert or delete it, each reusing a caller's transaction or opening and settling their own. The
' Moneda, Asiento, Cuenta and Entidad properties lazily resolve their id fields into related
' objects, which the v_* display properties read.
Imports System.Data.SqlClient
Imports modFunciones
Imports modRecursos
Imports MySql.Data.MySqlClient
Public Class asiento_linea

    Public Property id As Integer
    Public Property asiento_id As Integer
    Public Property orden As Integer
    Public Property imputa As String
    Public Property cuenta_id As Integer
    Public Property entidad_id As Integer
    Public Property moneda_id As Integer
    ''' <summary>
    ''' Copied by Clone but never read from or written to the database; the constructor leaves it at
    ''' Char's default value.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache for the lazily built currency; once filled it is reused even if moneda_id changes
    ''' later, so assign Nothing through the setter to force a fresh lookup.
    ''' </summary>
    Private _Moneda As moneda
    Public Property Moneda As moneda
        Get
            ' Resolves from the in-memory currency list rather than the database; with moneda_id
            ' 0, or an id absent from the list, the property keeps and returns an empty moneda.
            If _Moneda Is Nothing Then
                _Moneda = New modEntities.moneda
                ' _moneda_id is the backing field of the moneda_id auto-property (VB names are
                ' case-insensitive).
                If _moneda_id > 0 Then

                    Dim item As modEntities.moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = _moneda_id)
                    If Not item Is Nothing Then
                        _Moneda = item
                    End If

                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property

    Private _Asiento As asiento
    Public Property Asiento As asiento
        Get
            ' Same lazy pattern as Moneda but loads from the database through the session
            ' connection on first access; with asiento_id 0 an empty asiento is cached and no
            ' query runs.
            If _Asiento Is Nothing Then
                _Asiento = New modEntities.asiento
                If _asiento_id > 0 Then
                    _Asiento.FillByasiento(_asiento_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Asiento
        End Get
        Set(value As asiento)
            _Asiento = value
        End Set
    End Property

    Private _Cuenta As cuenta
    Public Property Cuenta As cuenta
        Get
            ' First access with cuenta_id greater than 0 queries the database; later reads return
            ' the cached object even if cuenta_id has since changed.
            If _Cuenta Is Nothing Then
                _Cuenta = New modEntities.cuenta
                If _cuenta_id > 0 Then
                    _Cuenta.FillBycuenta(_cuenta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property

    Private _Entidad As entidad
    Public Property Entidad As entidad
        Get
            ' Loads the entity by entidad_id on first access; entidad_id 0, which Insert and
            ' Update store as NULL, yields an empty entidad.
            If _Entidad Is Nothing Then
                _Entidad = New modEntities.entidad
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT here; the alias a must match the FROM clauses, and each
    ''' column named here must exist because CargarFila reads them by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.id,a.asiento_id,a.orden,a.imputa,a.cuenta_id,a.entidad_id,a.moneda_id"
        End Get
    End Property

    ''' <summary>
    ''' Nothing assigned to an Integer is 0, so a fresh line has all ids, orden and moneda_id at 0
    ''' and imputa empty.
    ''' </summary>
    Public Sub New()
        id = Nothing
        asiento_id = Nothing
        orden = Nothing
        imputa = ""
        cuenta_id = Nothing
        entidad_id = Nothing
        moneda_id = Nothing
    End Sub


    ''' <summary>
    ''' Returns every row of the table unfiltered; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of asiento_linea)
        Using ctrl As New MySqlCommand
            Dim Lista As New List(Of asiento_linea)
            ctrl.CommandText = "SELECT " & CAMPOS & " FROM asiento_linea a"
            ctrl.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(ctrl)
            Dim Dt As DataTable = New DataTable
            ' Fill opens the connection itself if it is closed and closes it again afterwards.
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByMoneda(ByVal moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of asiento_linea)
        Using ctrl As New MySqlCommand
            Dim Lista As New List(Of asiento_linea)
            ' The vbCrLf keeps the WHERE clause appended next from running into the table alias.
            ctrl.CommandText = "SELECT " & CAMPOS & " FROM asiento_linea a" + vbCrLf

            ctrl.CommandText += "WHERE moneda_id = ?moneda_id"
            ' The value travels as a parameter, so the id is never spliced into the SQL text.
            ctrl.Parameters.AddWithValue("?moneda_id", moneda_id)
            ctrl.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(ctrl)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lists all lines of one journal entry; the rows come in whatever order the server returns,
    ''' since no ORDER BY on orden is applied.
    ''' </summary>
    Public Shared Function FillListByAsiento(ByVal asiento_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of asiento_linea)
        Using ctrl As New MySqlCommand
            Dim Lista As New List(Of asiento_linea)
            ctrl.CommandText = "SELECT " & CAMPOS & " FROM asiento_linea a" + vbCrLf

            ctrl.CommandText += "WHERE asiento_id = ?asiento_id"
            ctrl.Parameters.AddWithValue("?asiento_id", asiento_id)
            ctrl.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(ctrl)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same shape as FillListByAsiento, filtering on the account column instead.
    ''' </summary>
    Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of asiento_linea)
        Using ctrl As New MySqlCommand
            Dim Lista As New List(Of asiento_linea)
            ctrl.CommandText = "SELECT " & CAMPOS & " FROM asiento_linea a" + vbCrLf

            ctrl.CommandText += "WHERE cuenta_id = ?cuenta_id"
            ctrl.Parameters.AddWithValue("?cuenta_id", cuenta_id)
            ctrl.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(ctrl)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Passing 0 matches only rows storing 0, not the rows where Insert wrote NULL for an empty
    ''' entidad_id.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of asiento_linea)
        Using ctrl As New MySqlCommand
            Dim Lista As New List(Of asiento_linea)
            ctrl.CommandText = "SELECT " & CAMPOS & " FROM asiento_linea a" + vbCrLf

            ctrl.CommandText += "WHERE entidad_id = ?entidad_id"
            ctrl.Parameters.AddWithValue("?entidad_id", entidad_id)
            ctrl.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(ctrl)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it receives, so a list that already holds items keeps them; an empty
    ''' table leaves it untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of asiento_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New asiento_linea
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Null columns fall back to 0 for the numeric fields and to an empty string for imputa, so a
    ''' loaded line cannot tell a NULL from a stored 0. For example, a row with entidad_id NULL
    ''' yields entidad_id 0, which Insert and Update turn back into NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As asiento_linea)
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = Nothing
        If Fila("asiento_id") IsNot DBNull.Value Then O.asiento_id = CInt(Fila("asiento_id")) Else O.asiento_id = Nothing
        If Fila("orden") IsNot DBNull.Value Then O.orden = CInt(Fila("orden")) Else O.orden = Nothing
        If Fila("imputa") IsNot DBNull.Value Then O.imputa = CStr(Fila("imputa")) Else O.imputa = ""
        If Fila("cuenta_id") IsNot DBNull.Value Then O.cuenta_id = CInt(Fila("cuenta_id")) Else O.cuenta_id = Nothing
        If Fila("entidad_id") IsNot DBNull.Value Then O.entidad_id = CInt(Fila("entidad_id")) Else O.entidad_id = Nothing
        If Fila("moneda_id") IsNot DBNull.Value Then O.moneda_id = CInt(Fila("moneda_id")) Else O.moneda_id = Nothing
    End Sub

    ''' <summary>
    ''' Fills this instance in place from the row with the given id; if no row matches, every field
    ''' keeps its previous value and no error is raised.
    ''' </summary>
    Public Sub FillByasiento_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using ctrl As New MySqlCommand
            ctrl.CommandText = "SELECT " & CAMPOS & " FROM asiento_linea a WHERE id=?id"
            ctrl.Connection = _Conexion
            ctrl.Parameters.AddWithValue("id", Id)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(ctrl)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila; the cached Moneda, Asiento, Cuenta and Entidad
    ''' objects are not carried over, so the copy resolves them again on first access.
    ''' </summary>
    Public Function Clone() As asiento_linea
        Dim res As New asiento_linea
        res.id = Me.id
        res.asiento_id = Me.asiento_id
        res.orden = Me.orden
        res.imputa = Me.imputa
        res.cuenta_id = Me.cuenta_id
        res.entidad_id = Me.entidad_id
        res.moneda_id = Me.moneda_id
        res.EstadoFila = Me.EstadoFila
        Return res
    End Function

    ''' <summary>
    ''' Returns the key from LastInsertedId and also stores it in id, overwriting whatever id held
    ''' before, even when that key is 0.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim ctrl As New MySqlCommand

        Try

            ' Only a closed connection is opened here; the method never closes it, so the caller
            ' keeps ownership of the connection's lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            ' When no transaction is passed, one is started and committed or rolled back here;
            ' when the caller passes one, this method neither commits nor rolls back, so several
            ' lines can be saved atomically under the caller's transaction.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            ctrl.Transaction = tran
            ctrl.Connection = _Conexion

            Try
                ctrl.CommandText = "INSERT INTO asiento_linea (id,asiento_id,orden,imputa,cuenta_id,entidad_id,moneda_id) VALUES (?id,?asiento_id,?orden,?imputa,?cuenta_id,?entidad_id,?moneda_id)"
                param = ctrl.Parameters.Add("?id", MySqlDbType.UInt16, 3) : param.Value = Me.id
                param = ctrl.Parameters.Add("?asiento_id", MySqlDbType.UInt24, 5) : param.Value = Me.asiento_id
                param = ctrl.Parameters.Add("?orden", MySqlDbType.UInt16, 3) : param.Value = Me.orden
                param = ctrl.Parameters.Add("?imputa", MySqlDbType.Enum, 0) : param.Value = Me.imputa
                param = ctrl.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10) : param.Value = Me.cuenta_id
                ' entidad_id is the only column mapped to NULL when it is 0; the other ids are
                ' written as 0. For example, cuenta_id 0 and entidad_id 0 store 0 and NULL
                ' respectively.
                param = ctrl.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10) : If Me.entidad_id = Nothing Then param.Value = DBNull.Value Else param.Value = Me.entidad_id
                param = ctrl.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5) : param.Value = Me.moneda_id

                ctrl.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The new exception carries only the original message, so callers catching a
                ' specific MySqlException type will not see it here.
                Throw New Exception(ex.Message)
            End Try

            Me.id = ctrl.LastInsertedId
            Insert = ctrl.LastInsertedId
        Finally
            ctrl.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the statement runs without error; it does not check how many rows matched,
    ''' so an id with no row still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim ctrl As New MySqlCommand

        Try

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            ctrl.Transaction = tran
            ctrl.Connection = _Conexion

            Try
                ' asiento_id is absent from SET, so Update cannot move a line to another entry;
                ' the ?asiento_id parameter added below is not referenced by this statement.
                ctrl.CommandText = "UPDATE asiento_linea SET orden=?orden,imputa=?imputa,cuenta_id=?cuenta_id,entidad_id=?entidad_id,moneda_id=?moneda_id WHERE id=?id"
                param = ctrl.Parameters.Add("?id", MySqlDbType.UInt16, 3) : param.Value = Me.id
                param = ctrl.Parameters.Add("?asiento_id", MySqlDbType.UInt24, 5) : param.Value = Me.asiento_id
                param = ctrl.Parameters.Add("?orden", MySqlDbType.UInt16, 3) : param.Value = Me.orden
                param = ctrl.Parameters.Add("?imputa", MySqlDbType.Enum, 0) : param.Value = Me.imputa
                param = ctrl.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10) : param.Value = Me.cuenta_id
                param = ctrl.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10) : If Me.entidad_id = Nothing Then param.Value = DBNull.Value Else param.Value = Me.entidad_id
                param = ctrl.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5) : param.Value = Me.moneda_id

                ctrl.ExecuteNonQuery()

                ' As in Insert, commit happens only for a transaction this method started itself.
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try


            Update = True
        Finally
            ctrl.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the line or, when the key already exists, overwrites orden, imputa, cuenta_id,
    ''' entidad_id and moneda_id of the existing row while leaving asiento_id unchanged.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim ctrl As New MySqlCommand

        Try

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            ctrl.Transaction = tran
            ctrl.Connection = _Conexion

            Try
                ctrl.CommandText = "INSERT INTO asiento_linea (id,asiento_id,orden,imputa,cuenta_id,entidad_id,moneda_id) VALUES (?id,?asiento_id,?orden,?imputa,?cuenta_id,?entidad_id,?moneda_id)" + vbCrLf
                ' MySQL upsert: a clash on the primary key or any unique key turns the insert into
                ' this update.
                ctrl.CommandText += " ON DUPLICATE KEY UPDATE orden=?orden,imputa=?imputa,cuenta_id=?cuenta_id,entidad_id=?entidad_id,moneda_id=?moneda_id"
                param = ctrl.Parameters.Add("?id", MySqlDbType.UInt16, 3) : param.Value = Me.id
                param = ctrl.Parameters.Add("?asiento_id", MySqlDbType.UInt24, 5) : param.Value = Me.asiento_id
                param = ctrl.Parameters.Add("?orden", MySqlDbType.UInt16, 3) : param.Value = Me.orden
                param = ctrl.Parameters.Add("?imputa", MySqlDbType.Enum, 0) : param.Value = Me.imputa
                param = ctrl.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10) : param.Value = Me.cuenta_id
                param = ctrl.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10) : If Me.entidad_id = Nothing Then param.Value = DBNull.Value Else param.Value = Me.entidad_id
                param = ctrl.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5) : param.Value = Me.moneda_id

                ctrl.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' The guard keeps the current id when the driver reports no generated key, so the
            ' return value can be 0 while id still holds the line's key.
            If ctrl.LastInsertedId > 0 Then Me.id = ctrl.LastInsertedId

            InsertUpdate = ctrl.LastInsertedId
        Finally
            ctrl.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by id alone; the asiento_id parameter is bound but not used by the statement, and
    ''' True is returned even when no row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim ctrl As New MySqlCommand

        Try

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            ctrl.Transaction = tran
            ctrl.Connection = _Conexion

            Try
                ctrl.CommandText = "DELETE FROM asiento_linea WHERE id=?id"
                ' With blocks set Value on each parameter returned by Add, equivalent to the param
                ' assignments in the other methods.
                With ctrl.Parameters.Add("?id", MySqlDbType.UInt16, 3) : .Value = Me.id : End With
                With ctrl.Parameters.Add("?asiento_id", MySqlDbType.UInt24, 5) : .Value = Me.asiento_id : End With

                ctrl.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Delete = True
        Finally
            ctrl.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reading this triggers the lazy Cuenta load, which may query the database; an account with id
    ''' 57 and descripcion Caja gives "57 Caja".
    ''' </summary>
    Public ReadOnly Property v_Cuenta() As String
        Get
            Return Cuenta.id.ToString + " " + Cuenta.descripcion
        End Get

    End Property

    ''' <summary>
    ''' Goes through the lazily loaded Entidad, so the first read may query the database; with
    ''' entidad_id 0 it reads vAyN from an empty entidad.
    ''' </summary>
    Public ReadOnly Property v_Entidad() As String
        Get
            Return Entidad.vAyN
        End Get
    End Property

    ''' <summary>
    ''' Resolves through the in-memory currency list via Moneda, without a database query; an
    ''' unknown moneda_id yields the nombre of an empty moneda.
    ''' </summary>
    Public ReadOnly Property v_Moneda() As String
        Get
            Return Moneda.nombre
        End Get
    End Property

End Class
