' Maps rows of the garantia table to objects and writes them back through MySqlCommand, with each
' persisted column kept in a private field behind a property. Reads go through FillList,
' FillListByFactura_linea or FillBygarantia. Each of these fills a DataTable and passes every row
' to CargarFila, so null handling lives in one place. The write methods share one pattern: open
' the connection if needed, run on the caller's transaction or on one they begin and finish
' themselves, then dispose the command. For the dates, observaciones and linea_factura_id, a
' 1900-01-01 date, an empty string or zero stands for SQL NULL in both directions.
Imports MySql.Data.MySqlClient

Public Class garantia
    Private _id As Integer
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Private _nro_garantia As Integer
    Public Property nro_garantia As Integer
        Get
            Return _nro_garantia
        End Get
        Set(value As Integer)
            _nro_garantia = value
        End Set
    End Property
    Private _fechahora As DateTime
    Public Property fechahora As Date
        Get
            Return _fechahora
        End Get
        Set(value As Date)
            _fechahora = value
        End Set
    End Property
    Private _fechafin As DateTime
    Public Property fechafin As Date
        Get
            Return _fechafin
        End Get
        Set(value As Date)
            _fechafin = value
        End Set
    End Property
    Private _observaciones As String
    Public Property observaciones As String
        Get
            Return _observaciones
        End Get
        Set(value As String)
            _observaciones = value
        End Set
    End Property
    Private _linea_factura_id As Integer
    Public Property linea_factura_id As Integer
        Get
            Return _linea_factura_id
        End Get
        Set(value As Integer)
            _linea_factura_id = value
        End Set
    End Property
    ''' <summary>
    ''' No query in this class reads or writes this field; only Clone copies it along with the
    ''' column values.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _Factura_linea As factura_linea
    Public Property Factura_linea As factura_linea
        Get
            ' Loaded on first read: a new factura_linea is created and filled from the session
            ' connection only when linea_factura_id is positive, so with id 0 the getter returns
            ' an empty instance. The cached object is kept afterwards, so changing
            ' linea_factura_id later does not reload it.
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If linea_factura_id > 0 Then
                        _Factura_linea.FillByfactura_linea(linea_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Columns are qualified by the alias g, so every SELECT that uses this list must alias the
    ''' table as g; CargarFila reads the same six names unqualified.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "g.id,g.nro_garantia,g.fechahora,g.fechafin,g.observaciones,g.linea_factura_id"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match what CargarFila stores for NULL columns, so a new object and a row of
    ''' NULLs look alike, and the write methods send NULL for its dates, observaciones and
    ''' linea_factura_id.
    ''' </summary>
    Public Sub New()
        id = 0
        nro_garantia = 0
        ' The string is converted to a Date, and this same value is the sentinel compared against
        ' in Insert, Update and InsertUpdate.
        fechahora = "1900-01-01 00:00:00"
        fechafin = "1900-01-01 00:00:00"
        observaciones = ""
        linea_factura_id = 0
    End Sub

    ''' <summary>
    ''' Loads every row of the table with no filter or ordering. The connection is not opened here;
    ''' MySqlDataAdapter.Fill opens a closed connection itself and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of garantia)
        Using command As New MySqlCommand
            Dim List As New List(Of garantia)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM garantia g"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, List)
            End With
            Return List
        End Using
    End Function

    ''' <summary>
    ''' Works like FillList but keeps only rows for one invoice line; an id with no rows yields an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByFactura_linea(ByVal linea_factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of garantia)
        Using command As New MySqlCommand
            Dim List As New List(Of garantia)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM garantia g" & vbCrLf
                .CommandText += "WHERE linea_factura_id = ?linea_factura_id"
                .Parameters.AddWithValue("?linea_factura_id", linea_factura_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, List)
            End With
            Return List
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list that is passed in, so rows add to whatever it already holds; an empty
    ''' table leaves it unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of garantia))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim elem As New garantia
                CargarFila(Fila, elem)
                Lista.Add(elem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Central NULL mapping for reads. Assigning Nothing to an Integer stores 0, so a NULL id or
    ''' linea_factura_id becomes 0; the write methods then send a linea_factura_id of 0 back as
    ''' NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As garantia)
        If Fila.Item("id") IsNot System.DBNull.Value Then O.id = CType(Fila.Item("id"), Integer) Else O.id = Nothing
        If Fila.Item("nro_garantia") IsNot System.DBNull.Value Then O.nro_garantia = CType(Fila.Item("nro_garantia"), Integer) Else O.nro_garantia = Nothing
        ' Dates pass through ToString and DateTime.Parse, so the round trip relies on the current
        ' culture's date format; a NULL becomes the 1900 sentinel.
        If Fila.Item("fechahora") IsNot System.DBNull.Value Then O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString) Else O.fechahora = "1900-01-01 00:00:00"
        If Fila.Item("fechafin") IsNot System.DBNull.Value Then O.fechafin = DateTime.Parse(Fila.Item("fechafin").ToString) Else O.fechafin = "1900-01-01 00:00:00"
        If Fila.Item("observaciones") IsNot System.DBNull.Value Then O.observaciones = CType(Fila.Item("observaciones"), String) Else O.observaciones = ""
        If Fila.Item("linea_factura_id") IsNot System.DBNull.Value Then O.linea_factura_id = CType(Fila.Item("linea_factura_id"), Integer) Else O.linea_factura_id = Nothing
    End Sub

    ''' <summary>
    ''' Overwrites this instance's columns from the row with the given id; when no row matches, the
    ''' object keeps its current values and no error is raised.
    ''' </summary>
    Public Sub FillBygarantia(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using command As New MySqlCommand
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM garantia g WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the column fields and EstadoFila but not the cached Factura_linea, so the copy loads
    ''' its own on first access through the getter.
    ''' </summary>
    Public Function Clone() As garantia
        Dim Ot As New garantia
        With Ot
            .id = Me.id
            .nro_garantia = Me.nro_garantia
            .fechahora = Me.fechahora
            .fechafin = Me.fechafin
            .observaciones = Me.observaciones
            .linea_factura_id = Me.linea_factura_id
            .EstadoFila = Me.EstadoFila
        End With
        Return Ot
    End Function

    ''' <summary>
    ''' id is left out of the column list so the table assigns it; the generated value is then
    ''' stored in id and returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim oTrans As MySqlTransaction
        Dim command As New MySqlCommand
        Try
            ' Any state other than Open triggers Open, and nothing in this method closes the
            ' connection again, so it stays open for the caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' The choice made here decides who finishes the transaction: only one begun in this
            ' method is committed or rolled back below.
            If _tran Is Nothing Then oTrans = _Conexion.BeginTransaction Else oTrans = _tran
            command.Transaction = oTrans
            command.Connection = _Conexion
            Try
                With command
                    .CommandText = "INSERT INTO garantia (nro_garantia,fechahora,fechafin,observaciones,linea_factura_id) VALUES (?nro_garantia,?fechahora,?fechafin,?observaciones,?linea_factura_id)"

                    oParam = .Parameters.Add("?nro_garantia", MySqlDbType.Int32, 11)
                    oParam.Value = Me.nro_garantia

                    oParam = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    ' A fechahora still at its 1900-01-01 default is sent as NULL; any other date
                    ' is sent unchanged.
                    If Me.fechahora = "1900-01-01 00:00:00" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.fechahora

                    oParam = .Parameters.Add("?fechafin", MySqlDbType.DateTime, 0)
                    If Me.fechafin = "1900-01-01 00:00:00" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.fechafin

                    oParam = .Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                    If Me.observaciones = "" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.observaciones

                    oParam = .Parameters.Add("?linea_factura_id", MySqlDbType.UInt32, 10)
                    ' For an Integer, Nothing compares equal to 0, so a linea_factura_id of 0 is
                    ' written as NULL while 7 is written as 7.
                    If Me.linea_factura_id = Nothing Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.linea_factura_id

                    .ExecuteNonQuery()
                    ' The commit sits inside the inner Try, so a failed commit also reaches the
                    ' rollback.
                    If _tran Is Nothing Then oTrans.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then oTrans.Rollback()
                ' Callers receive a new plain Exception that carries only the message, without the
                ' original exception type or stack trace.
                Throw New Exception(ex.Message)
            End Try
            ' This runs only after a successful execute; LastInsertedId is a Long and is narrowed
            ' to Integer before it is stored and returned.
            Me.id = CType(command.LastInsertedId, Integer)
            Return CType(command.LastInsertedId, Integer)
        Finally
            ' Runs on every path, including the rethrow, so the command is disposed even when the
            ' insert fails.
            If command IsNot Nothing Then CType(command, IDisposable).Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes all five columns back for this instance's id and returns True whenever no exception
    ''' occurs, even if no row had that id, because the affected-row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim oTrans As MySqlTransaction
        Dim command As New MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then oTrans = _Conexion.BeginTransaction Else oTrans = _tran
            command.Transaction = oTrans
            command.Connection = _Conexion
            Try
                With command
                    .CommandText = "UPDATE garantia SET nro_garantia=?nro_garantia,fechahora=?fechahora,fechafin=?fechafin,observaciones=?observaciones,linea_factura_id=?linea_factura_id WHERE id=?id"

                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.id

                    oParam = .Parameters.Add("?nro_garantia", MySqlDbType.Int32, 11)
                    oParam.Value = Me.nro_garantia

                    oParam = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    If Me.fechahora = "1900-01-01 00:00:00" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.fechahora

                    oParam = .Parameters.Add("?fechafin", MySqlDbType.DateTime, 0)
                    If Me.fechafin = "1900-01-01 00:00:00" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.fechafin

                    oParam = .Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                    If Me.observaciones = "" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.observaciones

                    oParam = .Parameters.Add("?linea_factura_id", MySqlDbType.UInt32, 10)
                    If Me.linea_factura_id = Nothing Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.linea_factura_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then oTrans.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then oTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If command IsNot Nothing Then CType(command, IDisposable).Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works as an upsert. With id 0 the ?id parameter is NULL, so the auto-increment column
    ''' assigns a new key and a new row is inserted. With a nonzero id that already exists, the ON
    ''' DUPLICATE KEY UPDATE branch overwrites the other five columns instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim oTrans As MySqlTransaction
        Dim command As New MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then oTrans = _Conexion.BeginTransaction Else oTrans = _tran
            command.Transaction = oTrans
            command.Connection = _Conexion
            Try
                With command
                    .CommandText = "INSERT INTO garantia (id,nro_garantia,fechahora,fechafin,observaciones,linea_factura_id) VALUES (?id,?nro_garantia,?fechahora,?fechafin,?observaciones,?linea_factura_id)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE nro_garantia=?nro_garantia,fechahora=?fechahora,fechafin=?fechafin,observaciones=?observaciones,linea_factura_id=?linea_factura_id"

                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If Me.id = Nothing Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.id

                    oParam = .Parameters.Add("?nro_garantia", MySqlDbType.Int32, 11)
                    oParam.Value = Me.nro_garantia

                    oParam = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    If Me.fechahora = "1900-01-01 00:00:00" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.fechahora

                    oParam = .Parameters.Add("?fechafin", MySqlDbType.DateTime, 0)
                    If Me.fechafin = "1900-01-01 00:00:00" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.fechafin

                    oParam = .Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
                    If Me.observaciones = "" Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.observaciones

                    oParam = .Parameters.Add("?linea_factura_id", MySqlDbType.UInt32, 10)
                    If Me.linea_factura_id = Nothing Then oParam.Value = System.DBNull.Value Else oParam.Value = Me.linea_factura_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then oTrans.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then oTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id, so when it comes back as 0 the current
            ' id is kept; the raw value is still what gets returned.
            If command.LastInsertedId > 0 Then Me.id = CType(command.LastInsertedId, Integer)
            Return CType(command.LastInsertedId, Integer)
        Finally
            If command IsNot Nothing Then CType(command, IDisposable).Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row that matches this instance's id and returns True without checking that a row
    ''' was affected; the object's fields stay as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim oTrans As MySqlTransaction
        Dim command As New MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then oTrans = _Conexion.BeginTransaction Else oTrans = _tran
            command.Transaction = oTrans
            command.Connection = _Conexion
            Try
                With command
                    .CommandText = "DELETE FROM garantia WHERE id=?id"

                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then oTrans.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then oTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If command IsNot Nothing Then CType(command, IDisposable).Dispose()
        End Try
    End Function

End Class
