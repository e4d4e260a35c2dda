''' <summary>
''' Maps rows of the MySQL table prepago_retencion to objects and writes them back. Every loader
''' runs the CAMPOS column list through a DataAdapter and copies each row into an object with
''' CargarFila, using the constructor's defaults for NULL columns. Insert, Update, InsertUpdate and
''' Delete share one transaction pattern: they open the connection if needed, then either use the
''' caller's transaction or start their own, and commit or roll back only a transaction they
''' started. Retencion and Prefactura_pago are lazy lookups driven by retencion_id and
''' prefactura_pago_id, and they are cached after the first read.
''' </summary>
Public Class prepago_retencion
    Private _id As Integer
    Private _fecha As DateTime
    Private _nro_retencion As String
    Private _importe_retenido As Decimal
    Private _importe_neto As Decimal
    Private _prefactura_pago_id As Integer
    Private _retencion_id As Integer
    ''' <summary>
    ''' Row-state marker. No loader or constructor sets it, and none of the SQL writes it; only
    ''' Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache behind the Retencion property. Once filled, it stays fixed until it is assigned again
    ''' through the setter.
    ''' </summary>
    Private _Retencion As retencion
    ''' <summary>
    ''' Cache behind the Prefactura_pago property, filled the same way from prefactura_pago_id.
    ''' </summary>
    Private _Prefactura_pago As prefactura_pago
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property fecha As DateTime
        Get
            Return _fecha
        End Get
        Set(value As DateTime)
            _fecha = value
        End Set
    End Property
    Public Property nro_retencion As String
        Get
            Return _nro_retencion
        End Get
        Set(value As String)
            _nro_retencion = value
        End Set
    End Property
    Public Property importe_retenido As Decimal
        Get
            Return _importe_retenido
        End Get
        Set(value As Decimal)
            _importe_retenido = value
        End Set
    End Property
    Public Property importe_neto As Decimal
        Get
            Return _importe_neto
        End Get
        Set(value As Decimal)
            _importe_neto = value
        End Set
    End Property
    Public Property prefactura_pago_id As Integer
        Get
            Return _prefactura_pago_id
        End Get
        Set(value As Integer)
            _prefactura_pago_id = value
        End Set
    End Property
    Public Property retencion_id As Integer
        Get
            Return _retencion_id
        End Get
        Set(value As Integer)
            _retencion_id = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property Retencion As retencion
        Get
            ' The first read creates a blank retencion, so the getter never returns Nothing. It
            ' replaces that blank with the matching entry from the shared in-memory list only when
            ' retencion_id is positive. Later changes to retencion_id are not reflected until the
            ' cache is cleared by assigning Nothing.
            If _Retencion Is Nothing Then
                _Retencion = New retencion
                If _retencion_id > 0 Then
                    ' Find returns Nothing when no entry has this id. In that case the blank
                    ' instance from the line above is kept and cached.
                    Dim O As retencion = ClsEnumerados.Instancia.lstRetencion.Find(Function(x) x.id = _retencion_id)
                    If O IsNot Nothing Then
                        _Retencion = O
                    End If
                End If
            End If
            Return _Retencion
        End Get
        Set(value As retencion)
            _Retencion = value
        End Set
    End Property
    Public Property Prefactura_pago As prefactura_pago
        Get
            ' Same lazy pattern as Retencion, but the data comes from the database through the
            ' session connection. With prefactura_pago_id = 0 no query runs and a blank
            ' prefactura_pago is cached and returned.
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If _prefactura_pago_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Prefactura_pago.FillByprefactura_pago(_prefactura_pago_id, .getConn)
                    End With
                End If
            End If
            Return _Prefactura_pago
        End Get
        Set(value As prefactura_pago)
            _Prefactura_pago = value
        End Set
    End Property
    ''' <summary>
    ''' Column list aliased to p, shared by every SELECT here. Each name must match a column that
    ''' CargarFila reads, or the indexer will throw.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.fecha,p.nro_retencion,p.importe_retenido,p.importe_neto,p.prefactura_pago_id,p.retencion_id"
        End Get
    End Property
    ''' <summary>
    ''' These defaults match the values CargarFila uses for NULL columns, so a new object and a row
    ''' full of NULLs look the same. The date 1900-01-01 serves as the empty date.
    ''' </summary>
    Public Sub New()
        id = 0
        fecha = CDate("1900-01-01 00:00:00")
        nro_retencion = ""
        importe_retenido = 0
        importe_neto = 0
        prefactura_pago_id = 0
        retencion_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached Retencion and Prefactura_pago
    ''' objects are not carried over, so the copy resolves them again from its ids on first access.
    ''' </summary>
    Public Function Clone() As prepago_retencion
        Dim O As New prepago_retencion
        O.id = id
        O.fecha = fecha
        O.nro_retencion = nro_retencion
        O.importe_retenido = importe_retenido
        O.importe_neto = importe_neto
        O.prefactura_pago_id = prefactura_pago_id
        O.retencion_id = retencion_id
        O.EstadoFila = EstadoFila
        Return O
    End Function
    ''' <summary>
    ''' Loads every row of the table, with no filter. An empty table yields an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of prepago_retencion)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _List As New List(Of prepago_retencion)
            _Command.CommandText = "SELECT " & CAMPOS & " FROM prepago_retencion p"
            _Command.Connection = _Conexion
            ' A DataAdapter opens a closed connection for Fill and closes it again. An already
            ' open connection is left open.
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, _List)
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Same as FillList, but limited to rows whose retencion_id equals the argument.
    ''' </summary>
    Public Shared Function FillListByRetencion(retencion_id As Integer,ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of prepago_retencion)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _List As New List(Of prepago_retencion)
            _Command.CommandText = "SELECT " & CAMPOS & " FROM prepago_retencion p" & vbCrLf
            _Command.CommandText &= "WHERE retencion_id = ?retencion_id"
            _Command.Parameters.AddWithValue("?retencion_id", retencion_id)
            _Command.Connection = _Conexion
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, _List)
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Fills this instance from the first row whose prefactura_pago_id matches. When more rows
    ''' match, the rest are ignored. When none match, every field keeps its current value.
    ''' </summary>
    Public Sub FillByPrefactura_Pago(prefactura_pago_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            _Command.CommandText = "SELECT " & CAMPOS & " FROM prepago_retencion p WHERE prefactura_pago_id=?prefactura_pago_id"
            _Command.Connection = _Conexion
            ' The connector binds this name to the ?prefactura_pago_id placeholder in the SQL.
            _Command.Parameters.AddWithValue("prefactura_pago_id", prefactura_pago_id)
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Appends one new object per row to the list the caller passes in. Existing entries stay, and
    ''' a table with no rows adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prepago_retencion))
        If Dt.Rows.Count > 0 Then
            Dim Row As DataRow
            For Each Row In Dt.Rows
                Dim O As New prepago_retencion
                CargarFila(Row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one row into O column by column. Each NULL becomes the same default the constructor
    ''' uses. The other values are converted implicitly to the property types, so a column that is
    ''' missing from the row throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_retencion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("fecha") IsNot DBNull.Value Then
            ' The value goes through its string form and DateTime.Parse, so it must parse under
            ' the current culture.
            O.fecha = DateTime.Parse(Fila("fecha").ToString)
        Else
            O.fecha = CDate("1900-01-01 00:00:00")
        End If
        If Fila("nro_retencion") IsNot DBNull.Value Then
            O.nro_retencion = Fila("nro_retencion")
        Else
            O.nro_retencion = ""
        End If
        If Fila("importe_retenido") IsNot DBNull.Value Then
            O.importe_retenido = Fila("importe_retenido")
        Else
            O.importe_retenido = 0
        End If
        If Fila("importe_neto") IsNot DBNull.Value Then
            O.importe_neto = Fila("importe_neto")
        Else
            O.importe_neto = 0
        End If
        If Fila("prefactura_pago_id") IsNot DBNull.Value Then
            O.prefactura_pago_id = Fila("prefactura_pago_id")
        Else
            O.prefactura_pago_id = 0
        End If
        If Fila("retencion_id") IsNot DBNull.Value Then
            O.retencion_id = Fila("retencion_id")
        Else
            O.retencion_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads this instance by primary key. If no row exists, the object is left exactly as it was,
    ''' so callers can test id afterwards to see whether anything was found.
    ''' </summary>
    Public Sub FillByprepago_retencion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            _Command.CommandText = "SELECT " & CAMPOS & " FROM prepago_retencion p WHERE id=?id"
            _Command.Connection = _Conexion
            _Command.Parameters.AddWithValue("id", Id)
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts this object and returns the id the server reports. With no transaction passed, the
    ''' method begins, commits or rolls back its own. With one passed, commit and rollback are left
    ''' to the caller, who must also roll back when this method throws. Errors are rethrown as a
    ''' plain Exception that carries only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim tran As MySql.Data.MySqlClient.MySqlTransaction
            ' The connection is opened here, not closed at the end, so it remains open after the
            ' call.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Command.Transaction = tran
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO prepago_retencion (id,fecha,nro_retencion,importe_retenido,importe_neto,prefactura_pago_id,retencion_id) VALUES (?id,?fecha,?nro_retencion,?importe_retenido,?importe_neto,?prefactura_pago_id,?retencion_id)"
                ' The current id is sent as well. With id = 0 the server assigns a new key, and
                ' any other value is stored as given.
                _Command.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = id
                _Command.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0).Value = fecha
                _Command.Parameters.Add("?nro_retencion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20).Value = nro_retencion
                _Command.Parameters.Add("?importe_retenido", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = importe_retenido
                _Command.Parameters.Add("?importe_neto", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = importe_neto
                _Command.Parameters.Add("?prefactura_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = prefactura_pago_id
                _Command.Parameters.Add("?retencion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = retencion_id
                _Command.ExecuteNonQuery()
                ' Commits only a transaction begun above. With a caller's transaction the row
                ' stays uncommitted until the caller commits.
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Overwrites id with the key reported for this command, so the object matches its new
            ' row. For example, if the server assigns 42, both id and the return value become 42.
            id = _Command.LastInsertedId
            insert = _Command.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Updates the row whose key equals id with all the other fields. It returns True whenever no
    ''' exception occurs, even if no row had that id. Transaction handling is the same as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim tran As MySql.Data.MySqlClient.MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Command.Transaction = tran
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "UPDATE prepago_retencion SET fecha=?fecha,nro_retencion=?nro_retencion,importe_retenido=?importe_retenido,importe_neto=?importe_neto,prefactura_pago_id=?prefactura_pago_id,retencion_id=?retencion_id WHERE id=?id"
                _Command.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = id
                ' Sent as a Date parameter, so any time part of fecha is not kept.
                _Command.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0).Value = fecha
                _Command.Parameters.Add("?nro_retencion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20).Value = nro_retencion
                _Command.Parameters.Add("?importe_retenido", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = importe_retenido
                _Command.Parameters.Add("?importe_neto", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = importe_neto
                _Command.Parameters.Add("?prefactura_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = prefactura_pago_id
                _Command.Parameters.Add("?retencion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = retencion_id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on the table's unique keys. For example, with id = 15 already stored, the
    ''' existing row receives the new values. With an unused id, or 0, a row is inserted. It returns
    ''' the resulting id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim tran As MySql.Data.MySqlClient.MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Command.Transaction = tran
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO prepago_retencion (id,fecha,nro_retencion,importe_retenido,importe_neto,prefactura_pago_id,retencion_id) VALUES (?id,?fecha,?nro_retencion,?importe_retenido,?importe_neto,?prefactura_pago_id,?retencion_id)" & vbCrLf &
                 " ON DUPLICATE KEY UPDATE fecha=?fecha,nro_retencion=?nro_retencion,importe_retenido=?importe_retenido,importe_neto=?importe_neto,prefactura_pago_id=?prefactura_pago_id,retencion_id=?retencion_id"
                _Command.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = id
                _Command.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0).Value = fecha
                _Command.Parameters.Add("?nro_retencion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20).Value = nro_retencion
                _Command.Parameters.Add("?importe_retenido", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = importe_retenido
                _Command.Parameters.Add("?importe_neto", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = importe_neto
                _Command.Parameters.Add("?prefactura_pago_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = prefactura_pago_id
                _Command.Parameters.Add("?retencion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = retencion_id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the driver reports a positive LastInsertedId. Otherwise the
            ' current id is kept and returned unchanged.
            If _Command.LastInsertedId > 0 Then
                id = _Command.LastInsertedId
            End If

            InsertUpdate = id
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row whose key equals id and returns True whenever no exception occurs, including
    ''' when nothing matched. The in-memory object keeps its values, id included.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim tran As MySql.Data.MySqlClient.MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Command.Transaction = tran
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "DELETE FROM prepago_retencion WHERE id=?id"
                _Command.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
