''' <summary>
''' Maps rows of the mesa_entrada_moneda table to objects that hold an amount, a currency id and a
''' line id, and writes them back through MySQL. The shared FillList variants SELECT the CAMPOS
''' columns into a DataTable and hand it to CargarLista, which builds one object per row through
''' CargarFila; FillBymesa_entrada_moneda loads a single row into the current instance the same way.
''' Insert, Update, InsertUpdate and Delete share one pattern: open the connection if it is closed,
''' use the caller's transaction or start and own a local one, and rethrow any failure as a plain
''' Exception. Moneda and Mesa_entrada_linea are resolved lazily from the stored ids on first read
''' and then cached.
''' </summary>
Public Class mesa_entrada_moneda
    Public Property id As Integer
    Public Property importe As Decimal
    Public Property mesa_entrada_linea_id As Integer
    Public Property moneda_id As Integer
    ''' <summary>
    ''' Lives only in memory: no query reads or writes this value, CargarFila leaves it at its
    ''' default, and only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Cache for the Moneda property; it stays filled after the first read, so a later change to
    ''' moneda_id is not reflected until this is set again.
    ''' </summary>
    Private _Moneda As moneda
    Public Property Moneda() As moneda
        Get
            ' The getter never returns Nothing: it starts from an empty moneda and replaces it
            ' with the match from the shared lst_Moneda list only when moneda_id is above 0 and a
            ' match exists. Setting the property to Nothing makes the next read rebuild it.
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                ' _moneda_id is the hidden backing field of the moneda_id auto-property, so this
                ' reads the current id.
                If _moneda_id > 0 Then
                    Dim newMoneda As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = _moneda_id)
                    If newMoneda IsNot Nothing Then
                        _Moneda = newMoneda
                    End If
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    Private _Mesa_entrada_linea As mesa_entrada_linea
    Public Property Mesa_entrada_linea() As mesa_entrada_linea
        Get
            ' Same lazy pattern as Moneda, but the line is read from the database with the session
            ' connection. For an id of 0 the caller gets an empty, unsaved mesa_entrada_linea
            ' instead of Nothing.
            If _Mesa_entrada_linea Is Nothing Then
                _Mesa_entrada_linea = New mesa_entrada_linea
                If _mesa_entrada_linea_id > 0 Then
                    _Mesa_entrada_linea.FillBymesa_entrada_linea(_mesa_entrada_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Mesa_entrada_linea
        End Get
        Set(value As mesa_entrada_linea)
            _Mesa_entrada_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT in the class uses this list with the alias m, and CargarFila reads these same
    ''' four column names, so a new column must be added in both places.
    ''' </summary>
    Public Shared ReadOnly Property [CAMPOS] As [String]
        Get
            Return "m.id,m.importe,m.mesa_entrada_linea_id,m.moneda_id"
        End Get
    End Property

    ''' <summary>
    ''' An id of 0 marks an object that has no stored row yet; InsertUpdate depends on this.
    ''' </summary>
    Public Sub New()
        id = 0
        importe = 0
        mesa_entrada_linea_id = 0
        moneda_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table, or an empty list when there are none.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of mesa_entrada_moneda)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of mesa_entrada_moneda)
            _Command.CommandText = "SELECT " & CAMPOS & " FROM mesa_entrada_moneda m"
            _Command.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same as FillList, restricted to rows with the given currency id, which is passed as a
    ''' parameter.
    ''' </summary>
    Public Shared Function FillListByMoneda(ByVal moneda_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of mesa_entrada_moneda)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of mesa_entrada_moneda)
            _Command.CommandText = "SELECT " & CAMPOS & " FROM mesa_entrada_moneda m" & vbCrLf
            _Command.CommandText += "WHERE moneda_id = ?moneda_id"

            _Command.Parameters.AddWithValue("?moneda_id", moneda_id)
            _Command.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same as FillList, restricted to one line id.
    ''' </summary>
    Public Shared Function FillListByMesa_entrada_linea(ByVal mesa_entrada_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of mesa_entrada_moneda)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of mesa_entrada_moneda)
            _Command.CommandText = "SELECT " & CAMPOS & " FROM mesa_entrada_moneda m" & vbCrLf
            _Command.CommandText += "WHERE mesa_entrada_linea_id = ?mesa_entrada_linea_id"

            _Command.Parameters.AddWithValue("?mesa_entrada_linea_id", mesa_entrada_linea_id)
            _Command.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given and does not clear it, so existing items are kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of mesa_entrada_moneda))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New mesa_entrada_moneda
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column that comes back as DBNull becomes 0, so a loaded object never holds Nothing in
    ''' these fields.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As mesa_entrada_moneda)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CType(Fila("importe"), Decimal)
        Else
            O.importe = 0
        End If
        If Fila("mesa_entrada_linea_id") IsNot DBNull.Value Then
            O.mesa_entrada_linea_id = CType(Fila("mesa_entrada_linea_id"), Integer)
        Else
            O.mesa_entrada_linea_id = 0
        End If
        If Fila("moneda_id") IsNot DBNull.Value Then
            O.moneda_id = CType(Fila("moneda_id"), Integer)
        Else
            O.moneda_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Fills the current instance in place. When no row matches, every field keeps its previous
    ''' value and no error is raised.
    ''' </summary>
    Public Sub FillBymesa_entrada_moneda(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            _Command.CommandText = "SELECT " & CAMPOS & " FROM mesa_entrada_moneda m WHERE id=?id"
            _Command.Connection = _Conexion
            _Command.Parameters.AddWithValue("id", Id)
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            ' Only the first row is used; id is the key, so at most one row is expected.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub

    ''' <summary>
    ''' Copies the five scalar values only. The cached Moneda and Mesa_entrada_linea are not carried
    ''' over, so the clone resolves them again from its ids on first read.
    ''' </summary>
    Public Function Clone() As mesa_entrada_moneda
        Dim Obj As New mesa_entrada_moneda()
        Obj.id = Me.id
        Obj.importe = Me.importe
        Obj.mesa_entrada_linea_id = Me.mesa_entrada_linea_id
        Obj.moneda_id = Me.moneda_id
        Obj.EstadoFila = Me.EstadoFila
        Return Obj
    End Function

    ''' <summary>
    ''' The id column is left out of the INSERT so the database assigns it. The new value is copied
    ''' into id and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            ' The connection is opened here when needed but is never closed by this method; the
            ' caller keeps ownership of it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim localTrans As MySql.Data.MySqlClient.MySqlTransaction
            ' With no transaction passed in, this method starts its own and commits or rolls it
            ' back itself. With one passed in, it only runs inside it, and committing is left to
            ' the caller.
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction() Else localTrans = _tran
            _Command.Transaction = localTrans
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO mesa_entrada_moneda (importe,mesa_entrada_linea_id,moneda_id) VALUES (?importe,?mesa_entrada_linea_id,?moneda_id)"
                _Command.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 18).Value = importe
                _Command.Parameters.Add("?mesa_entrada_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = mesa_entrada_linea_id
                _Command.Parameters.Add("?moneda_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = moneda_id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                ' Only the message survives; the original exception type and stack trace are
                ' dropped.
                Throw New Exception(ex.Message)
            End Try
            ' Read after the commit; the value comes from the command that ran the INSERT.
            id = _Command.LastInsertedId
            Return _Command.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites the three data columns of the row whose key equals id. It returns True whenever
    ''' no exception occurs, even when no row matched, because the ExecuteNonQuery count is ignored.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim localTrans As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction() Else localTrans = _tran
            _Command.Transaction = localTrans
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "UPDATE mesa_entrada_moneda SET importe=?importe,mesa_entrada_linea_id=?mesa_entrada_linea_id,moneda_id=?moneda_id WHERE id=?id"
                _Command.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = id
                _Command.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 18).Value = importe
                _Command.Parameters.Add("?mesa_entrada_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = mesa_entrada_linea_id
                _Command.Parameters.Add("?moneda_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = moneda_id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert: an id of 0 is sent as NULL so the database assigns a new key, while a nonzero id
    ''' inserts with that key or, if the key exists, updates that row's three data columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim localTrans As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction() Else localTrans = _tran
            _Command.Transaction = localTrans
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO mesa_entrada_moneda (id,importe,mesa_entrada_linea_id,moneda_id) VALUES (?id,?importe,?mesa_entrada_linea_id,?moneda_id)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE importe=?importe,mesa_entrada_linea_id=?mesa_entrada_linea_id,moneda_id=?moneda_id"
                _Parameter = _Command.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' Example: id = 0 sends NULL, a new row is created, and if its key is 57 then id
                ' becomes 57. With id = 12 and row 12 already present, the row is updated instead.
                If id = 0 Then _Parameter.Value = DBNull.Value Else _Parameter.Value = id
                _Parameter = _Command.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 18)
                _Parameter.Value = importe
                _Parameter = _Command.Parameters.Add("?mesa_entrada_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Parameter.Value = mesa_entrada_linea_id
                _Parameter = _Command.Parameters.Add("?moneda_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                _Parameter.Value = moneda_id

                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current id whenever the command reports 0, so a known id is not
            ' wiped.
            If _Command.LastInsertedId > 0 Then id = _Command.LastInsertedId
            Return _Command.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose key equals id. It returns True whenever no exception occurs, even if
    ''' nothing was deleted, and it leaves the in-memory id unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim localTrans As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then localTrans = _Conexion.BeginTransaction() Else localTrans = _tran
            _Command.Transaction = localTrans
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "DELETE FROM mesa_entrada_moneda WHERE id=?id"
                _Command.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then localTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then localTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Passes importe to Cotizar on the resolved currency. Because the Moneda getter never returns
    ''' Nothing, an unknown moneda_id still reaches Cotizar, through an empty moneda.
    ''' </summary>
    Public ReadOnly Property v_ImportePeso As Decimal
        Get
            Return Moneda.Cotizar(importe)
        End Get
    End Property
    ''' <summary>
    ''' Loads the rows for many lines in one query. An empty input list returns an empty list
    ''' without touching the database, which also avoids sending the invalid clause IN ().
    ''' </summary>
    Public Shared Function FillListByMesaEntradaLineaIds(ByVal MesaEntradaLineaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of mesa_entrada_moneda)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of mesa_entrada_moneda)
            If MesaEntradaLineaIDs.Count > 0 Then
                ' The ids are Integers joined with commas, so [3, 8] becomes "3,8" and the IN
                ' clause contains only numbers and commas.
                Dim strLineasIDs As String = String.Join(",", MesaEntradaLineaIDs)
                _Command.CommandText = "SELECT " & CAMPOS & vbCrLf &
                    " FROM mesa_entrada_moneda m " & vbCrLf &
                    " WHERE mesa_entrada_linea_id IN (" & strLineasIDs & ")"
                _Command.Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End If

            Return Lista
        End Using
    End Function
End Class
