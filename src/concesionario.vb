' Maps the concesionario table, whose rows reference an entidad row by entidad_id, onto objects
' that derive from entidad and also hold a separate, lazily loaded Entidad for the person data.
' Reads join both tables using the CAMPOS column list and pass every row through CargarFila, which
' sets entidad_id and then the Entidad's fields. Writes take a connection and an optional
' transaction. When no transaction is passed they open one and commit or roll back themselves;
' otherwise the caller owns commit and rollback. Insert and Update write the Entidad first and the
' concesionario row second, while saldo sums ledger entries through the session connection.
Imports MySql.Data.MySqlClient

Public Class concesionario
    Inherits entidad

    ''' <summary>
    ''' Key shared with the entidad row; its backing field _entidad_id is also read and written
    ''' directly by the constructor, the Entidad getter and Insert.
    ''' </summary>
    Public Property entidad_id As Integer
    Public Property EstadoFila As Char
    Private _Entidad As entidad
    ''' <summary>
    ''' Created on first read. If entidad_id is already above zero, that first read also loads the
    ''' row through FillByEntidad on the session connection, so a later change of entidad_id does
    ''' not reload it.
    ''' </summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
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

    Private _lstCliente As List(Of cliente)
    ''' <summary>
    ''' Created empty on first read when no list was assigned; the setter replaces it wholesale.
    ''' </summary>
    Public Property lstCliente As List(Of cliente)
        Get
            If _lstCliente Is Nothing Then
                _lstCliente = New List(Of cliente)
                If entidad_id > 0 Then
                    Dim Unclientes As New cliente
                End If
            End If
            Return _lstCliente
        End Get
        Set(value As List(Of cliente))
            _lstCliente = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT here. CargarFila reads these columns by name, so a column
    ''' added to CargarFila must also be added here or the row lookup fails.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.entidad_id,e.id,e.cuil,e.apellido,e.nombre,e.estado_civil,e.sexo,e.domicilio," +
            "e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.observacion,e.iva,e.foto,e.baja,e.localidad_id"
        End Get
    End Property

    ''' <summary>
    ''' Starting at 0 keeps the Entidad getter from querying the database until a real id is
    ''' assigned.
    ''' </summary>
    Sub New()
        _entidad_id = 0
    End Sub
    ''' <summary>
    ''' The copy receives only entidad_id and EstadoFila. Its Entidad is not copied, so reading it
    ''' on the copy loads a fresh one from the database when entidad_id is above zero.
    ''' </summary>
    Public Function Clone() As concesionario
        Dim n As New concesionario
        Dim ObjE As IEntidad = Me
        ObjE.Clone()
        n.entidad_id = _entidad_id
        n.EstadoFila = EstadoFila
        Return n
    End Function

    ''' <summary>
    ''' Loads the first matching row into this instance; with no match the fields are left as they
    ''' were. The data adapter opens a closed connection for the fill and closes it again.
    ''' </summary>
    Sub FillByconcesionario(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id) WHERE entidad_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' A conflicting key turns the insert into an update that sets entidad_id to the same value, so
    ''' saving an existing row raises no error.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim lParam As New MySqlParameter
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            ' Without a caller transaction the method owns one and commits or rolls it back
            ' itself; with one, commit and rollback are left to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "INSERT INTO concesionario (entidad_id) VALUES (?entidad_id)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE entidad_id=VALUES(entidad_id)"

                cmd.Parameters.Add("?entidad_id", MySqlDbType.Int32, 10).Value = entidad_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try

            ' When the server reports a generated id above zero, it replaces entidad_id; otherwise
            ' entidad_id keeps its value and 0 is returned.
            If cmd.LastInsertedId > 0 Then
                entidad_id = CInt(cmd.LastInsertedId)
            End If

            Return CInt(cmd.LastInsertedId)
        End Using
    End Function


    ''' <summary>
    ''' Removes only the concesionario row and leaves the entidad row in place. Errors are rethrown,
    ''' so the result is True whenever the method returns.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim lParam As New MySqlParameter
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM concesionario WHERE entidad_id=?entidad_id"

                cmd.Parameters.Add("?entidad_id", MySqlDbType.Int32, 10).Value = entidad_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Public ReadOnly Property v_descripcion As String
        Get
            ' Formats the name and town, so vAyN "A" with locality "B" gives "A (B)". Reading it
            ' may trigger the lazy Entidad load.
            Return Entidad.vAyN & " (" & Entidad.Localidad.nombre & ")"
        End Get
    End Property

    Private _AyN As String

    Public Property AyN() As String
        Get
            ' With entidad_id 0 the name is returned as an empty string.
            If Not entidad_id = 0 Then
                Return Entidad.vAyN
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            _AyN = value
        End Set
    End Property

    Public ReadOnly Property v_mail As String
        Get
            ' Each address is followed by " | ", so addresses x and y give "x | y | " with a
            ' trailing separator; no addresses give "".
            If Entidad.lstMail.Count > 0 Then
                Dim mails As String = ""
                For Each unmail As mail In Entidad.lstMail
                    mails &= unmail.direccion & " | "
                Next
                Return mails
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_domicilio As String
        Get
            Return Entidad.domicilio
        End Get
    End Property

    Public ReadOnly Property v_observacion As String
        Get
            Return Entidad.observacion
        End Get
    End Property

    Public ReadOnly Property v_localidad As String
        Get
            Return Entidad.vCiudad
        End Get
    End Property

    ''' <summary>
    ''' Returns every concesionario with no filter or row limit, building the objects through
    ''' CargarLista.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of concesionario)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of concesionario)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id)"
            cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Same query and effect as FillByconcesionario, with the column qualified by the table alias.
    ''' </summary>
    Sub FillByEntidad(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id) WHERE c.entidad_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Arguments must not be Nothing because their Length is read. An empty string skips that
    ''' filter, so a call with only the connection returns up to 100 unfiltered rows.
    ''' </summary>
    Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional ByVal apellido As String = "", Optional ByVal nombre As String = "", Optional ByVal nro_documento As String = "") As List(Of concesionario)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of concesionario)
            With cmd
                ' WHERE 1=1 lets each filter below start with AND, whichever filters are present.
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id)" & vbCrLf &
                    " WHERE 1=1 "

                If nro_documento.Length > 0 Then
                    .CommandText &= " AND e.nro_documento LIKE ?nro_documento"
                    ' Wrapping the value in % makes a substring match: apellido "ez" becomes LIKE
                    ' "%ez%" and matches any surname containing ez.
                    .Parameters.AddWithValue("nro_documento", "%" & nro_documento & "%")
                End If

                If apellido.Length > 0 Then
                    .CommandText &= " AND e.apellido LIKE ?apellido"
                    .Parameters.AddWithValue("apellido", "%" & apellido & "%")
                End If

                If nombre.Length > 0 Then
                    .CommandText &= " AND e.nombre LIKE ?nombre"
                    .Parameters.AddWithValue("nombre", "%" & nombre & "%")
                End If

                ' Caps the result at 100 rows. There is no ORDER BY, so the server decides which
                ' rows come back.
                .CommandText &= " LIMIT 100"

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one object per row, in table order, to the given list; an empty table leaves the
    ''' list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of concesionario))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New concesionario
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' NULL columns get defaults: empty strings, 0 for numbers, 1900-01-01 for the birth date,
    ''' Nothing for the photo and False for baja.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As concesionario)
        ' entidad_id is set first, so the first O.Entidad access below runs the lazy load for that
        ' id before these column values overwrite its fields.
        If Fila("entidad_id") IsNot DBNull.Value Then O.entidad_id = CInt(Fila("entidad_id")) Else O.entidad_id = 0
        If Fila("cuil") IsNot DBNull.Value Then O.Entidad.cuil = CStr(Fila("cuil")) Else O.Entidad.cuil = ""
        If Fila("apellido") IsNot DBNull.Value Then O.Entidad.apellido = CStr(Fila("apellido")) Else O.Entidad.apellido = ""
        If Fila("nombre") IsNot DBNull.Value Then O.Entidad.nombre = CStr(Fila("nombre")) Else O.Entidad.nombre = ""
        If Fila("estado_civil") IsNot DBNull.Value Then O.Entidad.estado_civil = CStr(Fila("estado_civil")) Else O.Entidad.estado_civil = ""
        If Fila("sexo") IsNot DBNull.Value Then O.Entidad.sexo = CStr(Fila("sexo")) Else O.Entidad.sexo = ""
        If Fila("domicilio") IsNot DBNull.Value Then O.Entidad.domicilio = CStr(Fila("domicilio")) Else O.Entidad.domicilio = ""
        ' The date goes through its string form and Date.Parse, so parsing follows the current
        ' culture's format.
        If Fila("fecha_nacimiento") IsNot DBNull.Value Then O.Entidad.fecha_nacimiento = Date.Parse(Fila("fecha_nacimiento").ToString) Else O.Entidad.fecha_nacimiento = CDate("1900-01-01 00:00:00")
        If Fila("tipo_documento") IsNot DBNull.Value Then O.Entidad.tipo_documento = CStr(Fila("tipo_documento")) Else O.Entidad.tipo_documento = ""
        ' CUInt throws on a negative or non-numeric document number instead of falling back to a
        ' default.
        If Fila("nro_documento") IsNot DBNull.Value Then O.Entidad.nro_documento = CUInt(Fila("nro_documento")) Else O.Entidad.nro_documento = 0
        If Fila("observacion") IsNot DBNull.Value Then O.Entidad.observacion = CStr(Fila("observacion")) Else O.Entidad.observacion = ""
        If Fila("iva") IsNot DBNull.Value Then O.Entidad.iva = CStr(Fila("iva")) Else O.Entidad.iva = ""
        If Fila("foto") IsNot DBNull.Value Then O.Entidad.foto = CType(Fila("foto"), Byte()) Else O.Entidad.foto = Nothing
        If Fila("baja") IsNot DBNull.Value Then O.Entidad.baja = CBool(Fila("baja")) Else O.Entidad.baja = False
        If Fila("localidad_id") IsNot DBNull.Value Then O.Entidad.localidad_id = CInt(Fila("localidad_id")) Else O.Entidad.localidad_id = 0
    End Sub


    ''' <summary>
    ''' Writes the entidad first so that a new one supplies the id the concesionario row uses. The
    ''' return value is the generated id of the concesionario insert, not entidad_id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim lParam As New MySqlParameter
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
            With CType(Entidad, IEntidad)
                ' An id of 0 means there is no entidad row yet, so one is inserted and its
                ' returned id becomes entidad_id; otherwise the existing entidad is updated.
                If _entidad_id = 0 Then
                    _entidad_id = .Insert(_Conexion, _tran)
                    entidad_id = _entidad_id
                Else
                    .Update(_Conexion, _tran)
                End If
            End With

                ' Unlike InsertUpdate, this is a plain INSERT, so a key conflict throws and rolls
                ' back an owned transaction.
                cmd.CommandText = "INSERT INTO concesionario (entidad_id) VALUES (?entidad_id)"

                cmd.Parameters.Add("?entidad_id", MySqlDbType.Int32, 10).Value = entidad_id


                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function


    ''' <summary>
    ''' Updates the entidad fields and then the concesionario row. Errors are rethrown, so the
    ''' result is True whenever the method returns.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim lParam As New MySqlParameter
        Using cmd As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If

                Dim tran As MySqlTransaction
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If

                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try
                With Entidad
                    ' Copying entidad_id into Entidad.id makes the entidad update target the row
                    ' this concesionario points to.
                    .id = entidad_id
                    .Update(_Conexion, _tran)
                End With

                    ' The statement sets entidad_id to the value it already has, so the
                    ' concesionario row's data does not change.
                    cmd.CommandText = "UPDATE concesionario SET entidad_id=?entidad_id WHERE entidad_id=?entidad_id"

                    cmd.Parameters.Add("?entidad_id", MySqlDbType.Int32, 10).Value = entidad_id


                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Uses the session connection rather than a passed one. ExecuteScalar needs that connection
    ''' already open, since nothing here opens it.
    ''' </summary>
    Function saldo(AlFecha As Date) As Decimal
        Using cmd As New MySqlCommand
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            ' Only entries whose vencimiento equals AlFecha exactly are counted, not those up to
            ' that date. For example, debe entries of 500 and 200 with a haber of 300 give 700 -
            ' 300 = 400.
            cmd.CommandText = "SELECT sum(debe)-sum(haber) as saldo FROM libro_diario l" & vbCrLf &
                              " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf &
                              " WHERE entidad_id=?entidadID AND l.cuenta_id in " & vbCrLf &
                              "(SELECT id FROM cuenta WHERE madre_id=11410100) AND vencimiento=?vencimiento" & vbCrLf
            With cmd.Parameters
                .AddWithValue("?entidadID", entidad_id)
                .AddWithValue("?vencimiento", AlFecha)
            End With
            Dim valor = cmd.ExecuteScalar
            ' With no matching rows SUM yields NULL, which arrives as DBNull and is reported as 0.
            If valor IsNot DBNull.Value Then
                Return CDec(valor)
            Else
                Return 0D
            End If
        End Using
    End Function

End Class
