' Maps rows of the MySQL table pago_vale_linea to objects and back. FillList, FillListByPago_vale
' and FillBypago_vale_linea each run a SELECT over the shared CAMPOS column list into a DataTable,
' whose rows CargarFila copies field by field, using defaults for NULL columns. Insert, Update,
' InsertUpdate and Delete send the object's current property values as typed parameters. They run
' inside a transaction the caller passes in, or else open, commit and roll back one of their own.
' The parent pago_vale is loaded lazily, on first access, through the Pago_vale property using the
' session connection.
Imports MySql.Data.MySqlClient
Public Class pago_vale_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _nro_comprobante As String
    Public Property nro_comprobante() As String
        Get
            Return _nro_comprobante
        End Get
        Set(ByVal value As String)
            _nro_comprobante = value
        End Set
    End Property
    Private _cuota As Integer
    Public Property cuota() As Integer
        Get
            Return _cuota
        End Get
        Set(ByVal value As Integer)
            _cuota = value
        End Set
    End Property
    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal value As Decimal)
            _importe = value
        End Set
    End Property
    Private _vencimiento As Date
    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal value As Date)
            _vencimiento = value
        End Set
    End Property
    Private _pago_vale_id As Integer
    Public Property pago_vale_id() As Integer
        Get
            Return _pago_vale_id
        End Get
        Set(ByVal value As Integer)
            _pago_vale_id = value
        End Set
    End Property
    Private _cobrado As Boolean
    Public Property cobrado() As Boolean
        Get
            Return _cobrado
        End Get
        Set(ByVal value As Boolean)
            _cobrado = value
        End Set
    End Property
    ''' <summary>
    ''' Not in CAMPOS and never read or written by the SQL methods here. Only Clone copies it, and
    ''' the constructor leaves it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
#Region "Objetos Relacionados"
    ''' <summary>
    ''' Cache for the parent object. It stays Nothing until the Pago_vale getter first runs or a
    ''' caller assigns it.
    ''' </summary>
    Private _Pago_vale As pago_vale
    Public Property Pago_vale() As pago_vale
        Get
            ' When pago_vale_id is 0 or negative, an empty pago_vale is cached and no query runs.
            ' A later change to pago_vale_id does not reload the cache unless the property is
            ' first set back to Nothing.
            If _Pago_vale Is Nothing Then
                _Pago_vale = New pago_vale
                If Me._pago_vale_id > 0 Then _Pago_vale.FillBypago_vale(Me._pago_vale_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago_vale
        End Get
        Set(ByVal value As pago_vale)
            _Pago_vale = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Columns use the alias p that every SELECT here gives the table. CargarFila reads them back
    ''' by name, so a column added here must also be handled there, and the reverse.
    ''' </summary>
    Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.nro_comprobante,p.cuota,p.importe,p.vencimiento,p.pago_vale_id,p.cobrado"
        End Get
    End Property
    ''' <summary>
    ''' These defaults are the same values CargarFila uses for NULL columns, so a new object and a
    ''' row of all NULLs look alike. An id of 0 is what InsertUpdate treats as "no id yet".
    ''' </summary>
    Public Sub New()
        id = 0
        nro_comprobante = ""
        cuota = 0
        importe = 0.0D
        ' The string is converted implicitly to a Date. It is the same empty-date value CargarFila
        ' assigns when vencimiento is NULL.
        vencimiento = "1900-01-01 00:00:00"
        pago_vale_id = 0
        cobrado = False
    End Sub
    ''' <summary>
    ''' Copies the scalar fields, including EstadoFila, but not the cached Pago_vale. The copy loads
    ''' its own parent on first access.
    ''' </summary>
    Public Function Clone() As pago_vale_linea
        Dim pago_vale_lineaC As New pago_vale_linea
        pago_vale_lineaC.id = Me.id
        pago_vale_lineaC.nro_comprobante = Me.nro_comprobante
        pago_vale_lineaC.cuota = Me.cuota
        pago_vale_lineaC.importe = Me.importe
        pago_vale_lineaC.vencimiento = Me.vencimiento
        pago_vale_lineaC.pago_vale_id = Me.pago_vale_id
        pago_vale_lineaC.cobrado = Me.cobrado
        pago_vale_lineaC.EstadoFila = Me.EstadoFila
        Return pago_vale_lineaC
    End Function
    ''' <summary>
    ''' Returns every row of the table, with no filter or ordering, as new objects. An empty table
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As System.Collections.Generic.List(Of pago_vale_linea)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim pago_vale_lineas As New List(Of pago_vale_linea)
            _Comando.CommandText = "SELECT " & CAMPOS _
                                & " FROM pago_vale_linea p"
            _Comando.Connection = _Conexion
            Dim AdapterpggG As New MySqlDataAdapter(_Comando)
            Dim DtpggG As New DataTable
            ' The data adapter opens a closed connection for the fill and closes it again
            ' afterward. An already open connection is left open.
            AdapterpggG.Fill(DtpggG)
            CargarLista(DtpggG, pago_vale_lineas)
            Return pago_vale_lineas
        End Using
    End Function
    ''' <summary>
    ''' Returns only the lines whose pago_vale_id matches. If none match, the list is empty, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillListByPago_vale(ByVal pago_vale_id As Integer, ByRef _Conexion As MySqlConnection) As System.Collections.Generic.List(Of pago_vale_linea)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim pago_vale_lineas As New List(Of pago_vale_linea)
            _Comando.CommandText = "SELECT " & CAMPOS _
                                & " FROM pago_vale_linea p" & vbCrLf _
                                & "WHERE pago_vale_id = ?pago_vale_id"
            _Comando.Parameters.AddWithValue("?pago_vale_id", pago_vale_id)
            _Comando.Connection = _Conexion
            Dim AdapterpggG As New MySqlDataAdapter(_Comando)
            Dim DtpggG As New DataTable
            AdapterpggG.Fill(DtpggG)
            CargarLista(DtpggG, pago_vale_lineas)
            Return pago_vale_lineas
        End Using
    End Function
    ''' <summary>
    ''' Appends to Lista and does not clear it first, so objects already in the list are kept. An
    ''' empty table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.pago_vale_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim obj As New modEntities.pago_vale_linea
                CargarFila(Fila, obj)
                Lista.Add(obj)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Each column is read by name, so a DataTable that lacks any CAMPOS column makes the DataRow
    ''' indexer throw. Every NULL column is replaced with the same default the constructor uses.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.pago_vale_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("nro_comprobante") IsNot DBNull.Value Then
            O.nro_comprobante = CStr(Fila("nro_comprobante"))
        Else
            O.nro_comprobante = ""
        End If
        If Fila("cuota") IsNot DBNull.Value Then
            O.cuota = CInt(Fila("cuota"))
        Else
            O.cuota = 0
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = 0.0
        End If
        If Fila("vencimiento") IsNot DBNull.Value Then
            ' The value is turned into text and parsed again, so it relies on the current culture
            ' reading back its own date format.
            O.vencimiento = Date.Parse(Fila("vencimiento").ToString)
        Else
            O.vencimiento = "1900-01-01 00:00:00"
        End If
        If Fila("pago_vale_id") IsNot DBNull.Value Then
            O.pago_vale_id = CInt(Fila("pago_vale_id"))
        Else
            O.pago_vale_id = 0
        End If
        If Fila("cobrado") IsNot DBNull.Value Then
            ' Any nonzero value becomes True.
            O.cobrado = CBool(Fila("cobrado"))
        Else
            O.cobrado = False
        End If

    End Sub

    ''' <summary>
    ''' Overwrites this object's fields with the row whose id matches. If no row matches, the object
    ''' keeps its previous values and no error is raised.
    ''' </summary>
    Public Sub FillBypago_vale_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            _Comando.CommandText = "SELECT " & CAMPOS _
                                & " FROM pago_vale_linea p" _
                                & " WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim AdapterpggG As New MySqlDataAdapter(_Comando)
            Dim DtpggG As New DataTable
            AdapterpggG.Fill(DtpggG)
            If DtpggG.Rows.Count > 0 Then
                CargarFila(DtpggG.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The id column is left out of the INSERT so the database assigns it. The new id is written
    ''' back to this object and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            ' BeginTransaction needs an open connection. None of these write methods closes the
            ' connection, so closing it stays with the caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With no transaction passed in, the method owns _tran2 and commits or rolls it back
            ' itself. With one passed in, it only enlists the command, and committing is left to
            ' the caller.
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If

            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "INSERT INTO pago_vale_linea (nro_comprobante,cuota,importe,vencimiento,pago_vale_id,cobrado)" _
                                    & " VALUES (?nro_comprobante,?cuota,?importe,?vencimiento,?pago_vale_id,?cobrado)"
                _Comando.Parameters.Add("?nro_comprobante", MySqlDbType.VarChar, 20).Value = Me.nro_comprobante
                _Comando.Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.cuota
                _Comando.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = Me.importe
                _Comando.Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date, 0).Value = Me.vencimiento
                _Comando.Parameters.Add("?pago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.pago_vale_id
                _Comando.Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.cobrado
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                ' Only a transaction this method opened is rolled back. The rethrown exception
                ' carries only the message, so the original exception type and stack trace are not
                ' passed on.
                If _tran Is Nothing Then _tran2.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long and is converted implicitly to the Integer id.
            Me.id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose id equals Me.id. It returns True whenever no
    ''' exception occurs, because the affected-row count is ignored, so an id that matches no row
    ''' still reports True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If

            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "UPDATE pago_vale_linea SET nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,pago_vale_id=?pago_vale_id,cobrado=?cobrado" _
                                     & " WHERE id=?id"
                _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.id
                _Comando.Parameters.Add("?nro_comprobante", MySqlDbType.VarChar, 20).Value = Me.nro_comprobante
                _Comando.Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3).Value = Me.cuota
                _Comando.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = Me.importe
                _Comando.Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date, 0).Value = Me.vencimiento
                _Comando.Parameters.Add("?pago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.pago_vale_id
                _Comando.Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.cobrado
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tran2.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on id. A new row is inserted when id is absent, and when the id already exists
    ''' the ON DUPLICATE KEY clause updates the other columns of that row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If

            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "INSERT INTO pago_vale_linea (id,nro_comprobante,cuota,importe,vencimiento,pago_vale_id,cobrado)" _
                                     & " VALUES (?id,?nro_comprobante,?cuota,?importe,?vencimiento,?pago_vale_id,?cobrado)" & vbCrLf _
                                     & " ON DUPLICATE KEY UPDATE nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,pago_vale_id=?pago_vale_id,cobrado=?cobrado"
                _Param = _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' For an Integer, comparing with Nothing is the same as comparing with 0. For
                ' example, id 0 is sent as NULL, letting the database generate a key and insert a
                ' new row, while id 15 is sent as 15 and updates row 15 if it exists.
                If Me.id = Nothing Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.id
                End If
                _Param = _Comando.Parameters.Add("?nro_comprobante", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20)
                _Param.Value = Me.nro_comprobante
                _Param = _Comando.Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                _Param.Value = Me.cuota
                _Param = _Comando.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
                _Param.Value = Me.importe
                _Param = _Comando.Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                _Param.Value = Me.vencimiento
                _Param = _Comando.Parameters.Add("?pago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Param.Value = Me.pago_vale_id
                _Param = _Comando.Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                _Param.Value = Me.cobrado
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tran2.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current id when the driver reports 0. The return value is the
            ' raw LastInsertedId, which may be 0.
            If _Comando.LastInsertedId > 0 Then Me.id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id only. It returns True whenever no exception occurs, even if no row matched,
    ''' and this object's fields, including id, are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If

            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "DELETE FROM pago_vale_linea WHERE id=?id"
                _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tran2.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
