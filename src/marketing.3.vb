''' <summary>
''' Holds one row of the marketing table (id, descripcion, fecha) and moves it to and from MySQL
''' through ADO.NET commands. FillList, FillByPromocion and FillBymarketing run a SELECT into a
''' DataTable and pass each row to CargarFila, which turns NULL columns into the same defaults the
''' constructor sets. Insert, Update, InsertUpdate and Delete open the connection when it is not
''' open. Each then either joins the caller's transaction or runs in one of its own that it commits
''' or rolls back. EstadoFila and lst_Punto are kept in memory only; none of the SQL here reads or
''' writes them.
''' </summary>
Public Class marketing
    Dim _id As Integer
    Dim _descripcion As String
    Dim _fecha As DateTime
    Dim _EstadoFila As Char

    '''<summary>
    ''' Constructor
    '''</summary>
    Public Sub New()
        id = 0
        descripcion = ""
        ' The string is converted implicitly to DateTime. 1900-01-01 midnight is the default date,
        ' the same one CargarFila assigns for a NULL fecha, so a new object and a row with no date
        ' look alike.
        fecha = "1900-01-01 00:00:00"
    End Sub

#Region "Columnas"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    Public Property fecha() As DateTime
        Get
            Return _fecha
        End Get
        Set(ByVal value As DateTime)
            _fecha = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
#End Region 'Columnas

#Region "FK Uno a muchos"

    Dim _lst_Punto As List(Of puntoMarketing)
    Public Property lst_Punto() As List(Of puntoMarketing)
        Get
            ' The list is created on first read, so callers get a list rather than Nothing. If the
            ' setter is given Nothing, the next read replaces it with a new empty list.
            If _lst_Punto Is Nothing Then _lst_Punto = New List(Of puntoMarketing)
            Return _lst_Punto
        End Get
        Set(ByVal value As List(Of puntoMarketing))
            _lst_Punto = value
        End Set
    End Property
#End Region 'FK Uno a muchos

#Region "metodos de acceso a BD"


    ''' <summary>
    ''' Reads every marketing row with no filter or order and returns an empty list, not Nothing,
    ''' when the table has no rows. The adapter opens a closed connection for the fill and closes it
    ''' again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of marketing)
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As List(Of marketing) = New List(Of marketing)()
            With cms
                .CommandText = "SELECT id,descripcion,fecha FROM marketing"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cms)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Creates one marketing per row in table order. EstadoFila on each stays at its default Char
    ''' value because no column feeds it.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of marketing))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New marketing
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As marketing)
        ' Each column is tested against DBNull first, because converting DBNull to an Integer,
        ' String or DateTime property throws. NULL becomes 0, "" or the 1900-01-01 default.
        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("descripcion") Is DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Not Fila("fecha") Is DBNull.Value Then
            ' fecha is converted through its text form, so it is formatted and parsed back using
            ' the current culture's settings.
            O.fecha = DateTime.Parse(Fila("fecha").ToString())
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If

    End Sub

    ''' <summary>
    ''' Loads into this object the marketing row that the given promocion points to through
    ''' promocion.marketing_id. Only the first matching row is used. If the promocion does not exist
    ''' or no marketing row matches, the object keeps its current values.
    ''' </summary>
    Public Sub FillByPromocion(ByVal promocion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            With cms
                .CommandText = "SELECT m.id as id,m.descripcion as descripcion,fecha FROM marketing m" & vbCrLf & _
                    " JOIN promocion p  ON p.marketing_id = m.id" & vbCrLf & _
                    " WHERE p.id = ?promocion_id" & vbCrLf
                .Parameters.AddWithValue("promocion_id", promocion_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cms)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Reloads this object from the row with the given id. When no row matches, nothing changes, so
    ''' check id afterwards if the lookup may miss.
    ''' </summary>
    Public Sub FillBymarketing(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            With cms
                .CommandText = "SELECT id,descripcion,fecha FROM marketing WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cms)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the four scalar fields into a new instance. lst_Punto is not copied, so the clone
    ''' gets an empty list on first read.
    ''' </summary>
    Public Function Clone() As marketing
        Dim O As New marketing
        O.id = Me.id
        O.descripcion = Me.descripcion
        O.fecha = Me.fecha
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function
    ''' <summary>
    ''' Inserts descripcion and fecha without an id and lets the database assign the key. On
    ''' success, both id and the return value take LastInsertedId; for example, a reported 42 sets
    ''' id to 42 and returns 42.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Resultado As Integer? = Nothing
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTran As MySql.Data.MySqlClient.MySqlTransaction
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            Try
                ' The connection is opened here if needed and is left open afterwards, so closing
                ' it is up to the caller.
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                ' With no transaction passed in, the method owns one and commits or rolls it back
                ' itself. With one passed in, the command only joins it and the caller decides
                ' when to commit.
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If
                cms.Transaction = _MyTran
                cms.Connection = _Conexion
                Try
                    cms.CommandText = "INSERT INTO marketing (descripcion,fecha) VALUES (?descripcion,?fecha)"
                    Param = cms.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                    ' An empty descripcion is stored as NULL, which CargarFila reads back as "",
                    ' so empty and NULL round-trip to the same value.
                    If descripcion = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = descripcion
                    End If
                    Param = cms.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                    Param.Value = fecha
                    cms.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    ' Rollback runs only on a self-owned transaction and leaves a caller's
                    ' transaction for the caller. The error is rethrown as a plain Exception that
                    ' carries only the original message.
                    If _tran Is Nothing Then _MyTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' This is reached only when the insert did not throw, so a failed insert never
                ' changes id.
                id = cms.LastInsertedId
                Resultado = cms.LastInsertedId
            Finally
                If Not cms Is Nothing Then CType(cms, IDisposable).Dispose()
            End Try
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Writes descripcion and fecha to the row whose key is id. True is returned whenever no
    ''' exception occurs, including when no row has that id, since the affected-row count is not
    ''' checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Resultado As Boolean = False
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTran As MySql.Data.MySqlClient.MySqlTransaction
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If
                cms.Transaction = _MyTran
                cms.Connection = _Conexion
                Try
                    cms.CommandText = "UPDATE marketing SET descripcion=?descripcion,fecha=?fecha WHERE id=?id"
                    Param = cms.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Param.Value = id
                    Param = cms.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                    If descripcion = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = descripcion
                    End If
                    Param = cms.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                    Param.Value = fecha
                    cms.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MyTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Resultado = True
            Finally
                If Not cms Is Nothing Then CType(cms, IDisposable).Dispose()
            End Try
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' A nonzero id is inserted as given, or updates the existing row when that key already exists.
    ''' An id of 0 is sent as NULL instead of a key value. For example, with id 0 and a reported
    ''' LastInsertedId of 15, id becomes 15 and 15 is returned; with id 7 already in the table, that
    ''' row is updated and 7 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Resultado As Integer? = Nothing
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTran As MySql.Data.MySqlClient.MySqlTransaction
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If
                cms.Transaction = _MyTran
                cms.Connection = _Conexion
                Try
                    cms.CommandText = "INSERT INTO marketing (id,descripcion,fecha) VALUES (?id,?descripcion,?fecha)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE descripcion=?descripcion,fecha=?fecha"
                    Param = cms.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    If id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = id
                    End If
                    Param = cms.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                    If descripcion = "" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = descripcion
                    End If
                    Param = cms.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                    Param.Value = fecha
                    cms.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MyTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id is replaced only by a positive LastInsertedId, so an updated row keeps its id.
                If cms.LastInsertedId > 0 Then id = cms.LastInsertedId
                Resultado = id
            Finally
                If Not cms Is Nothing Then CType(cms, IDisposable).Dispose()
            End Try
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Deletes the row whose key is id. True is returned whenever no exception occurs, even if no
    ''' row matched, and the object's own fields are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Resultado As Boolean = False
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim _MyTran As MySql.Data.MySqlClient.MySqlTransaction
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If
                cms.Transaction = _MyTran
                cms.Connection = _Conexion
                Try
                    cms.CommandText = "DELETE FROM marketing WHERE id=?id"
                    Param = cms.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Param.Value = id
                    cms.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MyTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Resultado = True
            Finally
                If Not cms Is Nothing Then CType(cms, IDisposable).Dispose()
            End Try
        End Using
        Return Resultado
    End Function
#End Region 'metodos de acceso a BD
End Class
