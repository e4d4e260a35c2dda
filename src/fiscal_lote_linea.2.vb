''' <summary>
''' Maps rows of the fiscal_lote_linea MySQL table, each linking a fiscal_lote to a factura, to
''' objects and back. The shared Fill methods run a SELECT over CAMPOS into a DataTable, and
''' CargarLista and CargarFila then copy each row into a new instance, turning NULL columns into 0.
''' The instance Fill methods load the first matching row into the current object. Insert, Update,
''' InsertUpdate and Delete write the object's fields, either in their own transaction or in one the
''' caller passes. Factura and FiscalLote load the related records on first read through the session
''' connection, and the v_ properties read display values from the loaded factura.
''' </summary>
Public Class fiscal_lote_linea
    Public Property id As Integer
    Public Property fiscal_lote_id As Integer
    Public Property factura_id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Backing field for Factura; it stays Nothing until the first read or an explicit set.
    ''' </summary>
    Private _Factura As factura
    Public Property Factura As factura
        Get
            ' On first read a new factura is created and is filled from the database only when
            ' factura_id is positive; with factura_id 0 an empty factura is cached and returned on
            ' later reads. Because the result is cached, changing factura_id afterwards does not
            ' reload it unless the property is first set to Nothing.
            If _Factura Is Nothing Then
                _Factura = New factura
                If _factura_id > 0 Then
                    _Factura.FillByfactura(Me.factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(ByVal value As factura)
            _Factura = value
        End Set
    End Property
    Private _FiscalLote As fiscal_lote
    Public Property FiscalLote As fiscal_lote
        Get
            ' Same cached first-read load as Factura, keyed by fiscal_lote_id; a lot id of 0
            ' leaves an empty fiscal_lote in the cache.
            If _FiscalLote Is Nothing Then
                _FiscalLote = New fiscal_lote
                If fiscal_lote_id > 0 Then
                    _FiscalLote.FillByfiscal_lote(fiscal_lote_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _FiscalLote
        End Get
        Set(ByVal value As fiscal_lote)
            _FiscalLote = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT here; the alias f matches "FROM fiscal_lote_linea f" in
    ''' each query, and CargarFila reads exactly these three column names, so a column added here
    ''' must also be mapped there. EstadoFila is not part of it.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.id,f.fiscal_lote_id,f.factura_id"
        End Get
    End Property

    ''' <summary>
    ''' A new instance has id 0, which InsertUpdate treats as having no key yet, and which keeps the
    ''' lazy properties from querying.
    ''' </summary>
    Public Sub New()
        id = 0
        fiscal_lote_id = 0
        factura_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the four scalar fields; the cached Factura and FiscalLote are not carried over,
    ''' so the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As fiscal_lote_linea
        Dim d As New fiscal_lote_linea
        With d
            .id = id
            .fiscal_lote_id = fiscal_lote_id
            .factura_id = factura_id
            .EstadoFila = EstadoFila
        End With
        Return d
    End Function

    ''' <summary>
    ''' Reads every row of the table with no filter or ordering; an empty table gives an empty list
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of fiscal_lote_linea)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Temp_Lista As New List(Of fiscal_lote_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Temp_Lista)
            End With
            Return _Temp_Lista
        End Using
    End Function
    ''' <summary>
    ''' Filters by lot through a bound parameter; a lot id with no lines yields an empty list.
    ''' </summary>
    Public Shared Function FillListByFiscalLote(fiscal_lote_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of fiscal_lote_linea)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Temp_Lista As New List(Of fiscal_lote_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f" & vbCrLf
                .CommandText &= "WHERE fiscal_lote_id = ?fiscal_lote_id"
                .Parameters.AddWithValue("?fiscal_lote_id", fiscal_lote_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, _Temp_Lista)
            End With
            Return _Temp_Lista
        End Using
    End Function
    ''' <summary>
    ''' Loads into this instance the first row whose factura_id matches. With no match the object
    ''' keeps its current values, so a miss can only be told apart when id was 0 beforehand.
    ''' </summary>
    Public Sub FillByFactura(factura_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f" & vbCrLf
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Appends to the list passed in rather than replacing it, adding one new object per row in
    ''' table order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fiscal_lote_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New fiscal_lote_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull and set to 0 in that case; other values go through VB's
    ''' implicit conversion to Integer. EstadoFila is left untouched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fiscal_lote_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("fiscal_lote_id") IsNot DBNull.Value Then
            O.fiscal_lote_id = Fila("fiscal_lote_id")
        Else
            O.fiscal_lote_id = 0
        End If
        If Fila("factura_id") IsNot DBNull.Value Then
            O.factura_id = Fila("factura_id")
        Else
            O.factura_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Fills this instance from the row with the given primary key; with no match the fields stay
    ''' as they were.
    ''' </summary>
    Public Sub FillByfiscal_lote_linea(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts both foreign keys and lets the database assign id, then stores the new id on the
    ''' object and returns it. With no transaction passed, it opens a closed connection and begins
    ''' and commits its own transaction. With a caller transaction it neither commits nor rolls
    ''' back, leaving both to the caller. Any error is rethrown as a plain Exception that carries
    ''' only the message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim SQL As String
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Trans = _Conexion.BeginTransaction() Else Trans = _tran
            cmd.Transaction = Trans
            cmd.Connection = _Conexion
            Try
                SQL = "INSERT INTO fiscal_lote_linea (fiscal_lote_id,factura_id) VALUES (?fiscal_lote_id,?factura_id)"
                cmd.CommandText = SQL
                ' fiscal_lote_id is bound as an unsigned 24-bit value and factura_id as unsigned
                ' 32-bit.
                Parametro = cmd.Parameters.Add("?fiscal_lote_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Parametro.Value = Me.fiscal_lote_id
                Parametro = cmd.Parameters.Add("?factura_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parametro.Value = Me.factura_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read from this command after the insert has run; it becomes the
            ' object's id.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites both foreign keys of the row whose primary key is id, using the same transaction
    ''' handling as Insert. It returns True whenever no exception is thrown, even if no row had that
    ''' id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim SQL As String
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Trans = _Conexion.BeginTransaction() Else Trans = _tran
            cmd.Transaction = Trans
            cmd.Connection = _Conexion
            Try
                SQL = "UPDATE fiscal_lote_linea SET fiscal_lote_id=?fiscal_lote_id,factura_id=?factura_id WHERE id=?id"
                cmd.CommandText = SQL
                Parametro = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parametro.Value = Me.id
                Parametro = cmd.Parameters.Add("?fiscal_lote_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Parametro.Value = Me.fiscal_lote_id
                Parametro = cmd.Parameters.Add("?factura_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parametro.Value = Me.factura_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upsert: with id 0 the id parameter is sent as NULL so the database assigns a new key, as
    ''' Insert does. Otherwise that id is inserted, and if it already exists, ON DUPLICATE KEY
    ''' UPDATE overwrites its two foreign keys instead of failing.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim SQL As String
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Trans = _Conexion.BeginTransaction() Else Trans = _tran
            cmd.Transaction = Trans
            cmd.Connection = _Conexion
            Try
                SQL = "INSERT INTO fiscal_lote_linea (id,fiscal_lote_id,factura_id) VALUES (?id,?fiscal_lote_id,?factura_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fiscal_lote_id=?fiscal_lote_id,factura_id=?factura_id"
                cmd.CommandText = SQL
                Parametro = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = Me.id
                End If
                Parametro = cmd.Parameters.Add("?fiscal_lote_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Parametro.Value = Me.fiscal_lote_id
                Parametro = cmd.Parameters.Add("?factura_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parametro.Value = Me.factura_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id, so when it comes back 0 the object keeps
            ' the id it already had. The return value is the raw LastInsertedId, so callers that
            ' need the key should read id instead.
            If cmd.LastInsertedId > 0 Then Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by id alone and returns True even when no row matched, for example with id 0.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim SQL As String
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Trans = _Conexion.BeginTransaction() Else Trans = _tran
            cmd.Transaction = Trans
            cmd.Connection = _Conexion
            Try
                SQL = "DELETE FROM fiscal_lote_linea WHERE id=?id"
                cmd.CommandText = SQL
                Parametro = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parametro.Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The v_ properties return display values taken from the cached Factura. With factura_id 0
    ''' they return an empty string or 0 without any database read.
    ''' </summary>
    Public ReadOnly Property v_fecha As String
        Get
            If factura_id > 0 Then
                ' ToShortDateString formats with the current culture's short date pattern.
                Return Factura.fecha.ToShortDateString
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_Comprobante As String
        Get
            If factura_id > 0 Then
                ' Returns the factura's v_PrefijoTipoNro value as is, with no formatting of its
                ' own.
                Return Factura.v_PrefijoTipoNro
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_Importe As Decimal
        Get
            If factura_id > 0 Then
                ' Returns the factura's v_TotalFactura as the line's amount.
                Return Factura.v_TotalFactura
            End If
            Return 0D
        End Get
    End Property

    ''' <summary>
    ''' Builds an IN list from the ids; for example {3, 7, 12} gives "3,7,12". It then selects every
    ''' line for those facturas. An empty input list returns an empty result without running any
    ''' query.
    ''' </summary>
    Public Shared Function FillListByFacturaIDs(FacturaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of fiscal_lote_linea)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Temp_Lista As New List(Of fiscal_lote_linea)
            If FacturaIDs.Count > 0 Then
                Dim ids As String
                For Each Y As Integer In FacturaIDs
                    ' ids starts as Nothing, which VB string concatenation treats as an empty
                    ' string; each pass appends one id followed by a comma.
                    ids &= Y & ","
                Next
                ' Drops the trailing comma; the Count check above ensures at least one comma is
                ' there to remove.
                ids = ids.Remove(ids.Length - 1)
                With Cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f" & vbCrLf
                    .CommandText &= "WHERE factura_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, _Temp_Lista)
                End With
            End If
            Return _Temp_Lista
        End Using
    End Function

End Class
