' Maps rows of the cred_deb_tipo MySQL table to objects and writes them back. Reads go through
' FillList, FillListByCuenta or FillBycred_deb_tipo, which all select the CAMPOS column list, fill
' a DataTable and convert each row with CargarFila. Writes go through Insert, Update, InsertUpdate
' and Delete, which share one pattern: open the connection if it is closed, join the caller's
' transaction or start a private one, run a parameterized statement, and commit or roll back only
' a private transaction. The Cuenta property resolves cuenta_id lazily against the shared account
' list held by ClsEnumerados.Instancia.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class cred_deb_tipo
    Private _id As Integer
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Private _descripcion As String
    Public Property descripcion As String
        Get
            Return _descripcion
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property
    Private _aplicable As String
    Public Property aplicable As String
        Get
            Return _aplicable
        End Get
        Set(value As String)
            _aplicable = value
        End Set
    End Property
    Private _tipo_nota As String
    Public Property tipo_nota As String
        Get
            Return _tipo_nota
        End Get
        Set(value As String)
            _tipo_nota = value
        End Set
    End Property
    Private _tipo As String
    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(value As String)
            _tipo = value
        End Set
    End Property
    Private _tiene_gastos As Boolean
    Public Property tiene_gastos As Boolean
        Get
            Return _tiene_gastos
        End Get
        Set(value As Boolean)
            _tiene_gastos = value
        End Set
    End Property
    Private _cuenta_id As Integer
    Public Property cuenta_id As Integer
        Get
            Return _cuenta_id
        End Get
        Set(value As Integer)
            _cuenta_id = value
        End Set
    End Property
    ''' <summary>
    ''' Row state marker that no method here reads. The constructor leaves it at the default Char
    ''' value, and only Clone copies it, so its meaning is assigned by callers.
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
    Private _Cuenta As cuenta
    Public Property Cuenta As cuenta
        Get
            ' Resolved once and then cached. The first read builds a blank cuenta and replaces it
            ' with the matching entry from ClsEnumerados.Instancia.Cuentas when cuenta_id is
            ' positive and found. With cuenta_id = 0, or an id not in the list, callers get an
            ' empty cuenta rather than Nothing. Changing cuenta_id after the first read does not
            ' refresh the cached object; set Cuenta to Nothing to force a new lookup on the next
            ' read.
            If IsNothing(_Cuenta) Then
                _Cuenta = New cuenta
                If _cuenta_id > 0 Then
                    Dim xCuenta As cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = _cuenta_id)
                    If Not IsNothing(xCuenta) Then
                        _Cuenta = xCuenta
                    End If
                End If
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here aliases the table as c, so queries using this list must keep that alias.
    ''' The column names must also match the names CargarFila reads from each row.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.descripcion,c.aplicable,c.tipo_nota,c.tipo,c.tiene_gastos,c.cuenta_id"
        End Get
    End Property
    Sub New()
        'Constructor para la clase. Inicializa todas las propiedades para asegurarse que no tengan referencias nulas.
        id = 0
        descripcion = ""
        aplicable = ""
        tipo_nota = ""
        tipo = ""
        tiene_gastos = False
        cuenta_id = 0

    End Sub
    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the cached Cuenta object. The copy therefore
    ''' resolves its own Cuenta from cuenta_id on first access and shares no reference with the
    ''' original.
    ''' </summary>
    Public Function Clone() As cred_deb_tipo
        Dim bProp As New cred_deb_tipo
        bProp.id = id
        bProp.descripcion = descripcion
        bProp.aplicable = aplicable
        bProp.tipo_nota = tipo_nota
        bProp.tipo = tipo
        bProp.tiene_gastos = tiene_gastos
        bProp.cuenta_id = cuenta_id
        bProp.EstadoFila = EstadoFila
        Return bProp
    End Function


    ''' <summary>
    ''' Loads every row of the table. _Conexion is only assigned to the command;
    ''' MySqlDataAdapter.Fill opens a closed connection for the call and closes it again, and leaves
    ''' an open one open. An empty table yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cred_deb_tipo)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of cred_deb_tipo)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM cred_deb_tipo c"
            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cred_deb_tipo)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of cred_deb_tipo)
            ' The string literal ends with a line break, which separates the table alias from the
            ' appended WHERE clause. Without that whitespace the SQL would read cWHERE.
            Comando.CommandText = "SELECT " & CAMPOS & " FROM cred_deb_tipo c
"
            Comando.CommandText &= "WHERE cuenta_id = ?cuenta_id"
            ' A value of 0 matches only rows stored with 0, not rows whose cuenta_id is NULL,
            ' because NULL never equals 0 in SQL.
            Comando.Parameters.AddWithValue("?cuenta_id", cuenta_id)

            Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list passed in, so any entries the caller already put there are kept. Zero
    ''' rows leave the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cred_deb_tipo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim NewT As New cred_deb_tipo
                CargarFila(Fila, NewT)
                Lista.Add(NewT)
            Next
        End If
    End Sub
    'Carga una clase cred_deb_tipo desde una fila de una tabla.
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cred_deb_tipo)
        ' Each NULL column falls back to the same default the constructor uses (0, an empty string
        ' or False). A loaded object therefore never holds Nothing in its string fields.
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Fila("descripcion") IsNot DBNull.Value Then O.descripcion = CStr(Fila("descripcion")) Else O.descripcion = ""
        If Fila("aplicable") IsNot DBNull.Value Then O.aplicable = CStr(Fila("aplicable")) Else O.aplicable = ""
        If Fila("tipo_nota") IsNot DBNull.Value Then O.tipo_nota = CStr(Fila("tipo_nota")) Else O.tipo_nota = ""
        If Fila("tipo") IsNot DBNull.Value Then O.tipo = CStr(Fila("tipo")) Else O.tipo = ""
        If Fila("tiene_gastos") IsNot DBNull.Value Then O.tiene_gastos = CBool(Fila("tiene_gastos")) Else O.tiene_gastos = False
        If Fila("cuenta_id") IsNot DBNull.Value Then O.cuenta_id = CInt(Fila("cuenta_id")) Else O.cuenta_id = 0
    End Sub
    ''' <summary>
    ''' Loads into the current instance instead of returning a new one. When no row has the given
    ''' id, the object keeps whatever values it held before the call.
    ''' </summary>
    Public Sub FillBycred_deb_tipo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS & " FROM cred_deb_tipo c WHERE id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts a new row with a server-generated id, stores that id in the id property and returns
    ''' it. When _tran is supplied, the statement joins it and the caller owns commit and rollback;
    ''' otherwise a private transaction is begun and finished here. The connection is opened if
    ''' closed and left open afterward.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Paramt As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim newTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If IsNothing(_tran) Then
                newTran = _Conexion.BeginTransaction
            Else
                newTran = _tran
            End If

            cmd.Transaction = newTran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO cred_deb_tipo (descripcion,aplicable,tipo_nota,tipo,tiene_gastos,cuenta_id) VALUES (?descripcion,?aplicable,?tipo_nota,?tipo,?tiene_gastos,?cuenta_id)"
                cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120).Value = descripcion
                ' Enum and Set columns receive plain text, so aplicable, tipo and tipo_nota must
                ' hold values that match the members allowed by the column definitions.
                cmd.Parameters.Add("?aplicable", MySqlDbType.Enum, 0).Value = aplicable
                cmd.Parameters.Add("?tipo_nota", MySqlDbType.Set, 0).Value = tipo_nota
                cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = tipo
                cmd.Parameters.Add("?tiene_gastos", MySqlDbType.Bit, 1).Value = tiene_gastos
                cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10).Value = cuenta_id
                cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then newTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then newTran.Rollback()
                ' Errors are rethrown as a plain Exception carrying only the message. Callers lose
                ' the original exception type and stack trace and cannot catch MySqlException
                ' specifically.
                Throw New Exception(ex.Message)
            End Try
            ' This sits after the Try block, so it runs only when the statement succeeded.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id, with the same transaction handling
    ''' as Insert. It returns True whenever no exception occurs, including when no row matched, so
    ''' True does not prove that a row changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Paramt As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim newTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If IsNothing(_tran) Then
                newTran = _Conexion.BeginTransaction
            Else
                newTran = _tran
            End If
            cmd.Transaction = newTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE cred_deb_tipo SET descripcion=?descripcion,aplicable=?aplicable,tipo_nota=?tipo_nota,tipo=?tipo,tiene_gastos=?tiene_gastos,cuenta_id=?cuenta_id WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120).Value = descripcion
                cmd.Parameters.Add("?aplicable", MySqlDbType.Enum, 0).Value = aplicable
                cmd.Parameters.Add("?tipo_nota", MySqlDbType.Set, 0).Value = tipo_nota
                cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = tipo
                cmd.Parameters.Add("?tiene_gastos", MySqlDbType.Bit, 1).Value = tiene_gastos
                cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10).Value = cuenta_id
                cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then newTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then newTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert. With id = 0, the key is sent as NULL so the server assigns a new id. A nonzero id
    ''' inserts with that key or, if the key already exists, updates the other columns in place. A
    ''' cuenta_id of 0 is stored as NULL here, unlike Insert and Update, which send 0.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Paramt As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim newTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If IsNothing(_tran) Then
                newTran = _Conexion.BeginTransaction
            Else
                newTran = _tran
            End If
            cmd.Transaction = newTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cred_deb_tipo (id,descripcion,aplicable,tipo_nota,tipo,tiene_gastos,cuenta_id) VALUES (?id,?descripcion,?aplicable,?tipo_nota,?tipo,?tiene_gastos,?cuenta_id)
 ON DUPLICATE KEY UPDATE descripcion=?descripcion,aplicable=?aplicable,tipo_nota=?tipo_nota,tipo=?tipo,tiene_gastos=?tiene_gastos,cuenta_id=?cuenta_id"
                Paramt = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                If id = 0 Then Paramt.Value = DBNull.Value Else Paramt.Value = id
                Paramt = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120)
                Paramt.Value = descripcion
                Paramt = cmd.Parameters.Add("?aplicable", MySqlDbType.Enum, 0)
                Paramt.Value = aplicable
                Paramt = cmd.Parameters.Add("?tipo_nota", MySqlDbType.Set, 0)
                Paramt.Value = tipo_nota
                Paramt = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                Paramt.Value = tipo
                Paramt = cmd.Parameters.Add("?tiene_gastos", MySqlDbType.Bit, 1)
                Paramt.Value = tiene_gastos
                Paramt = cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                If cuenta_id = 0 Then Paramt.Value = DBNull.Value Else Paramt.Value = cuenta_id
                cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then newTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then newTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the driver reports a positive generated id, so a
            ' caller-supplied id is otherwise kept. The raw LastInsertedId is still returned.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row whose key equals id, with the same transaction handling as Insert. It
    ''' returns True even when no row had that id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Paramt As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim newTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If IsNothing(_tran) Then
                newTran = _Conexion.BeginTransaction
            Else
                newTran = _tran
            End If
            cmd.Transaction = newTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM cred_deb_tipo WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                cmd.ExecuteNonQuery()
                If IsNothing(_tran) Then newTran.Commit()
            Catch ex As Exception
                If IsNothing(_tran) Then newTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Reading this goes through the Cuenta getter, so it triggers the lazy lookup. When no account
    ''' matches, it yields the value from the blank cuenta.
    ''' </summary>
    Public ReadOnly Property v_Cuenta As String
        Get
            Return Cuenta.v_IdDescripcion
        End Get
    End Property
End Class
