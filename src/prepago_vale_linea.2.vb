' Maps rows of the prepago_vale_linea table to objects of this class and writes them back through
' MySQL. Reads build a SELECT from CAMPOS, fill a DataTable and turn each row into an object
' through CargarLista and CargarFila, which replace NULL columns with the same defaults the
' properties start with. The four write methods share one pattern: open the connection if needed,
' then use the caller's transaction if one is passed, or start their own and commit or roll back
' only that one. The Prepago_vale property lazily loads the parent vale through the session
' connection, keyed by prepago_vale_id.
Imports MySql.Data.MySqlClient

Public Class prepago_vale_linea

    Public Property id As Integer = 0
   
    Public Property nro_comprobante As String = ""
   
    Public Property cuota As Integer = 0
   
    Public Property importe As Decimal = 0
   
    ''' <summary>
    ''' The string is converted to Date and serves as the "no date" value; CargarFila assigns the
    ''' same value when the column is NULL.
    ''' </summary>
    Public Property vencimiento As Date = "1900-01-01 00:00:00"
   
    ''' <summary>
    ''' The 0 converts to False.
    ''' </summary>
    Public Property cobrado As Boolean = 0
   
    Public Property prepago_vale_id As Integer = 0
   
    ''' <summary>
    ''' No SQL statement in this class reads or writes this value; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Stays Nothing until the property is first read or set, which is what triggers the lazy load.
    ''' </summary>
    Private _Prepago_vale As prepago_vale

    Public Property Prepago_vale As prepago_vale
        Get
            ' The parent is built once and then cached, so changing prepago_vale_id afterwards
            ' does not reload it unless the property is set to Nothing first.
            If _Prepago_vale Is Nothing Then
                _Prepago_vale = New prepago_vale
                ' With an id of 0 or less, an empty prepago_vale is returned without any query.
                If Me.prepago_vale_id > 0 Then
                    ' Uses the session connection, not a connection passed by the caller.
                    Call _Prepago_vale.FillByprepago_vale(Me.prepago_vale_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Prepago_vale
        End Get
        Set(value As prepago_vale)
            _Prepago_vale = value
        End Set
    End Property



    ''' <summary>
    ''' Every SELECT here aliases the table as p to match these names, and CargarFila reads the same
    ''' column names, so a new column must be added in both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
        Return _
        "p.id," &
        "p.nro_comprobante," &
        "p.cuota," &
        "p.importe," &
        "p.vencimiento," &
        "p.cobrado," &
        "p.prepago_vale_id"
        End Get
    End Property

    ''' <summary>
    ''' Función para clonar fácilmente un objeto
    ''' </summary>
    Public Function Clone() As prepago_vale_linea
        ' Copies the scalar fields and EstadoFila but not the cached parent, so the clone loads
        ' its own Prepago_vale on first access.
        Dim Nuevo As New prepago_vale_linea
        With Nuevo
            .id = Me.id
            .nro_comprobante = Me.nro_comprobante
            .cuota = Me.cuota
            .importe = Me.importe
            .vencimiento = Me.vencimiento
            .cobrado = Me.cobrado
            .prepago_vale_id = Me.prepago_vale_id
            .EstadoFila = Me.EstadoFila
        End With
        Return Nuevo
    End Function

    ''' <summary>
    ''' Función que devuelve una lista de Objetos del tipo  prepago_vale_linea
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prepago_vale_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of prepago_vale_linea)
            With Comando
                ' Has no WHERE clause, so every row of the table is loaded.
                .CommandText = "SELECT " & prepago_vale_linea.CAMPOS & " FROM prepago_vale_linea p"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New Data.DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByPrepago_vale(ByVal prepago_vale_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prepago_vale_linea)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of prepago_vale_linea)
            With Comando
                ' The vbCrLf keeps the WHERE clause apart from the table alias in the joined SQL
                ' text.
                .CommandText = "SELECT " & prepago_vale_linea.CAMPOS & " FROM prepago_vale_linea p" & vbCrLf
                .CommandText &= "WHERE prepago_vale_id = ?prepago_vale_id"
                .Parameters.AddWithValue("?prepago_vale_id", prepago_vale_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New Data.DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As Data.DataTable, ByRef Lista As List(Of prepago_vale_linea))
        ' An empty result leaves Lista as it was; rows are appended and the list is never cleared.
        If Dt.Rows.Count > 0 Then
            For Each Fila As Data.DataRow In Dt.Rows
                Dim O As New prepago_vale_linea
                Call CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull separately, so a NULL in one column sets only that
    ''' property to its default and the rest still load.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As Data.DataRow, ByRef O As prepago_vale_linea)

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
            O.importe = 0
        End If

        If Fila("vencimiento") IsNot DBNull.Value Then
            ' The value goes through its text form and is parsed back with the current culture's
            ' date rules.
            O.vencimiento = Date.Parse(Fila("vencimiento").ToString())
        Else
            O.vencimiento = "1900-01-01 00:00:00"
        End If

        If Fila("cobrado") IsNot DBNull.Value Then
            ' CBool gives True for any nonzero value, so a bit column of 1 becomes True.
            O.cobrado = CBool(Fila("cobrado"))
        Else
            O.cobrado = 0
        End If

        If Fila("prepago_vale_id") IsNot DBNull.Value Then
            O.prepago_vale_id = CInt(Fila("prepago_vale_id"))
        Else
            O.prepago_vale_id = 0
        End If
    End Sub



    ''' <summary>
    ''' Loads the row with the given id into this same object; if no row matches, every property
    ''' keeps its current value.
    ''' </summary>
    Public Sub FillByprepago_vale_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & prepago_vale_linea.CAMPOS & " FROM prepago_vale_linea p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comando)
                Dim Dt As New Data.DataTable
                Da.Fill(Dt)


                ' Only the first row is used, though matching on id should return at most one.
                If Dt.Rows.Count > 0 Then
                    Call CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserta un nuevo objeto a la base de datos y actualiza el id del objeto 
    ''' </summary>    
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Reassigned by every Parameters.Add below, so the starting instance is never used.
        Dim Parametro As New MySqlParameter

        Dim Tran As MySqlTransaction

        Using Comando As New MySqlCommand
            ' The connection is opened if needed but never closed here, so it stays open for the
            ' caller.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            ' Without a caller transaction the method owns its own and commits or rolls it back;
            ' with one, the outcome is left to the caller, who must commit it.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                ' id is left out so the database assigns it, and LastInsertedId reads it back
                ' after the insert.
                Comando.CommandText = "INSERT INTO prepago_vale_linea (nro_comprobante,cuota,importe,vencimiento,cobrado,prepago_vale_id) VALUES (?nro_comprobante,?cuota,?importe,?vencimiento,?cobrado,?prepago_vale_id)"

                Parametro = Comando.Parameters.Add("?nro_comprobante", MySqlDbType.VarChar, 20)
                Parametro.Value = Me.nro_comprobante

                Parametro = Comando.Parameters.Add("?cuota", MySqlDbType.Int16, 4)
                Parametro.Value = Me.cuota

                Parametro = Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                Parametro.Value = Me.importe

                Parametro = Comando.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                Parametro.Value = Me.vencimiento

                Parametro = Comando.Parameters.Add("?cobrado", MySqlDbType.Bit, 1)
                Parametro.Value = Me.cobrado

                Parametro = Comando.Parameters.Add("?prepago_vale_id", MySqlDbType.UInt32, 10)
                Parametro.Value = Me.prepago_vale_id

                Comando.ExecuteNonQuery()

                ' Only the transaction this method started is committed here.
                If _tran Is Nothing Then
                    Tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try

            ' Read after the commit; for example, if the database assigns 57, Me.id becomes 57 and
            ' 57 is returned.
            Me.id = CInt(Comando.LastInsertedId)
            Return CInt(Comando.LastInsertedId)
        End Using
    End Function


    ''' <summary>
    ''' Actualiza el objeto en la base de datos. Requiere que el objeto tenga ID (no nulo ni 0)
    ''' </summary>    
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Reassigned by every Parameters.Add below.
        Dim Parametro As New MySqlParameter

        Dim Tran As MySqlTransaction

        Using Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            ' Same ownership rule as Insert: only a transaction started here is committed or
            ' rolled back here.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                Comando.CommandText = "UPDATE prepago_vale_linea SET nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,cobrado=?cobrado,prepago_vale_id=?prepago_vale_id WHERE id=?id"

                ' The WHERE matches on Me.id, so with id 0 only a row whose id is 0 could be
                ' changed.
                Parametro = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parametro.Value = Me.id

                Parametro = Comando.Parameters.Add("?nro_comprobante", MySqlDbType.VarChar, 20)
                Parametro.Value = Me.nro_comprobante

                Parametro = Comando.Parameters.Add("?cuota", MySqlDbType.Int16, 4)
                Parametro.Value = Me.cuota

                Parametro = Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                Parametro.Value = Me.importe

                Parametro = Comando.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                Parametro.Value = Me.vencimiento

                Parametro = Comando.Parameters.Add("?cobrado", MySqlDbType.Bit, 1)
                Parametro.Value = Me.cobrado

                Parametro = Comando.Parameters.Add("?prepago_vale_id", MySqlDbType.UInt32, 10)
                Parametro.Value = Me.prepago_vale_id

                Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try

            ' Returns True whenever no exception occurs, even if no row matched the id.
            Return True
        End Using
    End Function


    ''' <summary>
    ''' Inserta un nuevo objeto si no existiera en la base de datos y actualiza el id del objeto,
    ''' o actualiza el objeto en la base de datos.
    ''' </summary>    
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Reassigned by every Parameters.Add below.
        Dim Parametro As New MySqlParameter

        Dim Tran As MySqlTransaction

        Using Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                ' When the id already exists the row is updated instead of inserted, and its id
                ' stays the same.
                Comando.CommandText = "INSERT INTO prepago_vale_linea (id,nro_comprobante,cuota,importe,vencimiento,cobrado,prepago_vale_id) VALUES (?id,?nro_comprobante,?cuota,?importe,?vencimiento,?cobrado,?prepago_vale_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,cobrado=?cobrado,prepago_vale_id=?prepago_vale_id"


                Parametro = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)

                ' An id of 0 is sent as NULL so the database assigns a new id; for example, id 0
                ' inserts a new row, while id 8 updates row 8 if it exists.
                If Me.id = 0 Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = Me.id
                End If

                Parametro = Comando.Parameters.Add("?nro_comprobante", MySqlDbType.VarChar, 20)
                Parametro.Value = Me.nro_comprobante

                Parametro = Comando.Parameters.Add("?cuota", MySqlDbType.Int16, 4)
                Parametro.Value = Me.cuota

                Parametro = Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                Parametro.Value = Me.importe

                Parametro = Comando.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                Parametro.Value = Me.vencimiento

                Parametro = Comando.Parameters.Add("?cobrado", MySqlDbType.Bit, 1)
                Parametro.Value = Me.cobrado

                Parametro = Comando.Parameters.Add("?prepago_vale_id", MySqlDbType.UInt32, 10)
                Parametro.Value = Me.prepago_vale_id

                Comando.ExecuteNonQuery()

                ' Only the transaction this method started is committed here.
                If _tran Is Nothing Then
                    Tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try

            ' A positive insert id replaces Me.id; otherwise the existing id is kept and returned
            ' as is.
            If Comando.LastInsertedId > 0 Then
                Me.id = CInt(Comando.LastInsertedId)
            End If

            Return Me.id
        End Using
    End Function

    ''' <summary>
    ''' elimina el objeto a la base de datos
    ''' </summary>    
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Reassigned by the single Parameters.Add below.
        Dim Parametro As New MySqlParameter

        Dim Tran As MySqlTransaction

        Using Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            ' Same ownership rule as the other writes: only a transaction started here is
            ' committed or rolled back here.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            Comando.Transaction = Tran
            Comando.Connection = _Conexion

            Try
                Comando.CommandText = "DELETE FROM prepago_vale_linea WHERE id=?id"

                Parametro = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' The row is found by Me.id alone, so the other properties play no part in the
                ' delete.
                Parametro.Value = Me.id

                Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try

            ' Returns True even when no row had that id, and Me.id is not reset after the delete.
            Return True
        End Using
    End Function
End Class
