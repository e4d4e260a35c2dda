' Maps rows of the MySQL table entidad_cuenta to objects and back, and cuts the stored cbu string
' into pieces at fixed positions. Reads fill a DataTable through a MySqlDataAdapter, and
' CargarLista and CargarFila turn each row into an instance, replacing database NULLs with 0 or an
' empty string. Insert, Update, InsertUpdate and Delete follow one pattern: open the connection if
' it is closed, use the caller's transaction or start their own, and commit or roll back only a
' transaction they started. The related entidad and the pago_prov_cuenta list load lazily on first
' read through the session connection from ClsVariablesSesion. The v_cbu properties return an
' empty string unless cbu is exactly 22 characters long.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports Newtonsoft.Json
Public Class entidad_cuenta
#Region "Propiedades"
    Property id As Int32
    Property descripcion As String
    Property tipo As String
    Property banco As String
    Property cbu As String
    Property cuit As String
    Property entidad_id As Int32
#End Region
#Region "Subclases"
    ''' <summary>
    ''' No loader or the constructor sets this; only Clone copies it, so it keeps its default until
    ''' code elsewhere assigns it.
    ''' </summary>
    Property EstadoFila As Char
    Private _Entidad As entidad
    ''' <summary>
    ''' Lazily built on the first read and then cached in _Entidad, so later reads never query
    ''' again.
    ''' </summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                ' When entidad_id is 0 the caller gets an empty, unsaved entidad. Because the
                ' result is cached, changing entidad_id after the first read does not reload the
                ' related entity; assign Entidad or Nothing through the setter to force a new
                ' load.
                If _entidad_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Entidad.FillByEntidad(_entidad_id, .getConn)
                    End With
                End If
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property
    Private _lstPagoProvCuenta As List(Of pago_prov_cuenta)
    ''' <summary>
    ''' Lazy and cached like Entidad, but keyed on this account's own id rather than entidad_id.
    ''' </summary>
    Public Property lstPagoProvCuenta As List(Of pago_prov_cuenta)
        Get
            If _lstPagoProvCuenta Is Nothing Then
                _lstPagoProvCuenta = New List(Of pago_prov_cuenta)
                ' For an unsaved account (id 0) the cached value stays an empty list, even after
                ' Insert later assigns an id.
                If id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _lstPagoProvCuenta = pago_prov_cuenta.FillListByEntidad_cuenta(id, .getConn)
                    End With
                End If
            End If
            Return _lstPagoProvCuenta
        End Get
        Set(ByVal value As List(Of pago_prov_cuenta))
            _lstPagoProvCuenta = value
        End Set
    End Property
#End Region
#Region "Funciones Generales"
    ''' <summary>
    ''' Every SELECT in the class aliases the table as e, so these prefixed names only work with
    ''' that alias; the result columns still come back unprefixed, which is what CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "e.id,e.descripcion,e.tipo,e.banco,e.cbu,e.cuit,e.entidad_id"
        End Get
    End Property
    ''' <summary>
    ''' Starts every text field at an empty string and both ids at 0, matching what CargarFila
    ''' writes for NULL columns.
    ''' </summary>
    Public Sub New()
        MyBase.New
        id = 0
        descripcion = ""
        tipo = ""
        banco = ""
        cbu = ""
        cuit = ""
        entidad_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila; the cached Entidad and lstPagoProvCuenta are
    ''' not carried over, so the copy loads its own on first access.
    ''' </summary>
    Public Function Clone() As entidad_cuenta
        Dim _entidad_cuenta As New entidad_cuenta
        With _entidad_cuenta
            .id = id
            .descripcion = descripcion
            .tipo = tipo
            .banco = banco
            .cbu = cbu
            .cuit = cuit
            .entidad_id = entidad_id
            .EstadoFila = EstadoFila
        End With
        Return _entidad_cuenta
    End Function
    ''' <summary>
    ''' Loads every row of the table with no filter or ordering; an empty table yields an empty
    ''' list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of entidad_cuenta)
        Using Cmd As New MySqlCommand
            Dim List As New List(Of entidad_cuenta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, List)
            End With
            Return (List)
        End Using
    End Function
    ''' <summary>
    ''' Same as FillList but restricted to one owning entity through a bound parameter; an unknown
    ''' entidad_id gives an empty list.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of entidad_cuenta)
        Using Cmd As New MySqlCommand
            Dim List As New List(Of entidad_cuenta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e" & vbCrLf
                .CommandText += "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, List)
            End With
            Return (List)
        End Using
    End Function
#End Region


    ''' <summary>
    ''' Appends to the list it is given and does not clear it first, so callers pass a fresh list.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of entidad_cuenta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New entidad_cuenta
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull separately, so a row with NULLs still produces a usable
    ''' object with 0 or "" in those fields.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As entidad_cuenta)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If
        If Fila("banco") IsNot DBNull.Value Then
            O.banco = Fila("banco")
        Else
            O.banco = ""
        End If
        If Fila("cbu") IsNot DBNull.Value Then
            O.cbu = Fila("cbu")
        Else
            O.cbu = ""
        End If
        If Fila("cuit") IsNot DBNull.Value Then
            O.cuit = Fila("cuit")
        Else
            O.cuit = ""
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads into the current instance. If no row has this id, the object is left exactly as it
    ''' was, so callers cannot tell a miss from a hit except by checking the fields.
    ''' </summary>
    Public Sub FillByentidad_cuenta(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Returns the new row id and also stores it in id. Without a transaction argument the row is
    ''' committed here; with one, the caller must commit.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' A supplied transaction is never committed or rolled back here, so several calls can
            ' share one unit of work.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    ' id is not sent; the value read back from LastInsertedId after execution
                    ' becomes this object's id.
                    .CommandText = "INSERT INTO entidad_cuenta (descripcion,tipo,banco,cbu,cuit,entidad_id) VALUES (?descripcion,?tipo,?banco,?cbu,?cuit,?entidad_id)"
                    oParam = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
                    oParam.Value = descripcion
                    oParam = .Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                    oParam.Value = tipo
                    oParam = .Parameters.Add("?banco", MySqlDbType.VarChar, 60)
                    oParam.Value = banco
                    oParam = .Parameters.Add("?cbu", MySqlDbType.VarChar, 30)
                    oParam.Value = cbu
                    oParam = .Parameters.Add("?cuit", MySqlDbType.VarChar, 13)
                    oParam.Value = cuit
                    oParam = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    oParam.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    ' The original exception is replaced by a new Exception carrying only its
                    ' message text.
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the commit from the same command. The value is a Long narrowed into
                ' the Integer id and return value.
                id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function
    ''' <summary>
    ''' Writes every field to the row matching id. Returns True whenever no exception occurs,
    ''' including when no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE entidad_cuenta SET descripcion=?descripcion,tipo=?tipo,banco=?banco,cbu=?cbu,cuit=?cuit,entidad_id=?entidad_id WHERE id=?id"
                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = id
                    oParam = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
                    oParam.Value = descripcion
                    oParam = .Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                    oParam.Value = tipo
                    oParam = .Parameters.Add("?banco", MySqlDbType.VarChar, 60)
                    oParam.Value = banco
                    oParam = .Parameters.Add("?cbu", MySqlDbType.VarChar, 30)
                    oParam.Value = cbu
                    oParam = .Parameters.Add("?cuit", MySqlDbType.VarChar, 13)
                    oParam.Value = cuit
                    oParam = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    oParam.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on id: inserts a new row or, when the key already exists, overwrites the other
    ''' columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO entidad_cuenta (id,descripcion,tipo,banco,cbu,cuit,entidad_id) VALUES (?id,?descripcion,?tipo,?banco,?cbu,?cuit,?entidad_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE descripcion=?descripcion,tipo=?tipo,banco=?banco,cbu=?cbu,cuit=?cuit,entidad_id=?entidad_id"
                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    ' An id of 0 is sent as NULL so the insert path lets the table supply the key
                    ' instead of trying to store 0.
                    If id = 0 Then
                        oParam.Value = DBNull.Value
                    Else
                        oParam.Value = id
                    End If
                    oParam = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
                    oParam.Value = descripcion
                    oParam = .Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                    oParam.Value = tipo
                    oParam = .Parameters.Add("?banco", MySqlDbType.VarChar, 60)
                    oParam.Value = banco
                    oParam = .Parameters.Add("?cbu", MySqlDbType.VarChar, 30)
                    oParam.Value = cbu
                    oParam = .Parameters.Add("?cuit", MySqlDbType.VarChar, 13)
                    oParam.Value = cuit
                    oParam = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    oParam.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' id changes only when the server reports a positive generated id; otherwise the
                ' existing id is kept and returned.
                If .LastInsertedId > 0 Then
                    id = .LastInsertedId
                End If
                Return id
            End With
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching id and returns True on any non-failing execution, whether or not a
    ''' row was deleted; the object itself keeps its field values.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM entidad_cuenta WHERE id=?id"
                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function


    ''' <summary>
    ''' Joins without checking cbu's length, so a short or empty cbu still gives banco followed by a
    ''' space.
    ''' </summary>
    Public ReadOnly Property v_banco_cbu() As String
        Get
            Return banco & " " & cbu
        End Get
    End Property
    ''' <summary>
    ''' v_cbuCuenta is empty unless cbu has 22 characters, so such accounts end in a trailing space.
    ''' </summary>
    Public ReadOnly Property v_descripcion_banco_cuenta() As String
        Get
            Return descripcion & " " & banco & " " & v_cbuCuenta
        End Get
    End Property
    ''' <summary>
    ''' Zero-based slices used by these getters: 0–2 here, 3–6 for v_cbuSucursal, 7 for
    ''' v_cbuVerificadorBloque1, 8–20 for v_cbuCuenta and 21 for v_cbuVerificadorBloque2.
    ''' </summary>
    Public ReadOnly Property v_cbuBanco() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(0, 3)
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_cbuSucursal() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(3, 4)
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_cbuVerificadorBloque1() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(7, 1)
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_cbuCuenta() As String
        Get
            If cbu.Length = 22 Then
                ' Substring(8, 13) covers indexes 8 through 20, stopping before the final
                ' character at index 21.
                Return cbu.Substring(8, 13)
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_cbuCuentaNro() As String
        Get
            If cbu.Length = 22 Then
                ' Takes the last 10 of v_cbuCuenta's 13 characters, indexes 11 through 20; that is
                ' the same span FillByNroCuenta matches with SUBSTR(cbu,12,10).
                Return Right(v_cbuCuenta, 10)
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Builds one string from the character at index 8, the last three characters of the
    ''' 4-character v_cbuSucursal, and v_cbuCuentaNro passed through FuncUtiles.CerosAIzq with 11
    ''' and "0".
    ''' </summary>
    Public ReadOnly Property v_cbuNroCuentaMacro() As String
        Get
            If cbu.Length = 22 Then
                Dim _tipoCuenta As String = cbu.Substring(8, 1)
                Dim _sucursal As String = Right(v_cbuSucursal, 3)
                Dim _NroCuenta As String = FuncUtiles.CerosAIzq(v_cbuCuentaNro, 11, "0", True)
                Return _tipoCuenta & _sucursal & _NroCuenta
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Reassembles the 22-character cbu into a longer layout: the slices are concatenated in order
    ''' with a leading "0" and the fixed fillers "000" and "00" inserted between them.
    ''' </summary>
    Public ReadOnly Property v_cbuGalicia() As String
        Get
            If cbu.Length = 22 Then
                Dim _banco As String = cbu.Substring(0, 3)
                Dim _sucursal As String = cbu.Substring(3, 4)
                Dim _verificador As String = cbu.Substring(7, 1)
                Dim _tipoCuenta As String = cbu.Substring(8, 1)
                Dim _monedaCuenta As String = cbu.Substring(9, 1)
                Dim _folioCuenta As String = cbu.Substring(10, 7)
                Dim _tipoMoneda As String = cbu.Substring(18, 1)
                Dim _verificador_de_cuenta As String = cbu.Substring(19, 1)
                Dim _blancos As String = cbu.Substring(20, 1)
                ' Lengths add up to 1+3+4+1+3+1+1+2+7+1+1+1 = 26 characters; indexes 17 and 21 of
                ' cbu are not copied.
                Return "0" & _banco & _sucursal & _verificador & "000" & _tipoCuenta & _monedaCuenta & "00" & _folioCuenta & _tipoMoneda & _verificador_de_cuenta & _blancos
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Single character at index 8, the same one v_cbuNroCuentaMacro puts first.
    ''' </summary>
    Public ReadOnly Property v_cbuTipoCuenta() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(8, 1)
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Single character at index 9, the one v_cbuGalicia places right after the type character.
    ''' </summary>
    Public ReadOnly Property v_cbuMonedaCuenta() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(9, 1)
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Seven characters at indexes 10 through 16, the slice v_cbuGalicia places after its "00"
    ''' filler.
    ''' </summary>
    Public ReadOnly Property v_cbuFolioCuenta() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(10, 7)
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Because each part is empty for a cbu that is not 22 characters, this is either 8 characters
    ''' (indexes 0–7) or an empty string.
    ''' </summary>
    Public ReadOnly Property v_cbuBloque1() As String
        Get
            Return v_cbuBanco & v_cbuSucursal & v_cbuVerificadorBloque1
        End Get
    End Property
    ''' <summary>
    ''' Substring(8, 14) runs to the end, indexes 8 through 21, so it includes the character
    ''' v_cbuVerificadorBloque2 returns separately.
    ''' </summary>
    Public ReadOnly Property v_cbuBloque2() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(8, 14)
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_cbuVerificadorBloque2() As String
        Get
            If cbu.Length = 22 Then
                Return cbu.Substring(21, 1)
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' An empty id list skips the query and returns an empty list. The ids are joined into the SQL
    ''' text rather than bound as parameters.
    ''' </summary>
    Public Shared Function FillListByEntidadIds(ByVal EntidadIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of entidad_cuenta)
        Using Cmd As New MySqlCommand
            Dim pipe As String
            Dim List As New List(Of entidad_cuenta)
            If EntidadIds.Count > 0 Then
                For Each DeudaId As Integer In EntidadIds
                    ' Builds a comma-separated list; for ids 4 and 7 this gives "4,7," before the
                    ' trailing comma is removed.
                    pipe = pipe & DeudaId & ","
                Next
                ' Drops the last comma, turning "4,7," into "4,7" for the IN clause.
                pipe = pipe.Remove(pipe.Length - 1)
                With Cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e" & vbCrLf & " where entidad_id IN (" & pipe & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, List)
                End With
            End If
            Return (List)
        End Using
    End Function
    ''' <summary>
    ''' Uses the session connection instead of taking one as an argument, and loads only the first
    ''' matching row into this instance; with no match the object is unchanged.
    ''' </summary>
    Public Sub FillByNroCuenta(ByVal NroCuenta As String)
        Using Cmd As New MySqlCommand
            With Cmd
                ' SUBSTR is 1-based, so positions 12 to 21 correspond to zero-based indexes 11 to
                ' 20, the same characters v_cbuCuentaNro returns.
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e WHERE SUBSTR(cbu,12,10)=?NroCuenta"
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("NroCuenta", NroCuenta)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    'de acuerdo a la cuenta puedo recuperar la entidad
    Public Shared Function FillByCBU(ByVal CBU As String) As entidad_cuenta
        ' Shared lookup on the session connection that compares the whole cbu exactly.
        Using Cmd As New MySqlCommand
            Dim entidad_cuentas As New List(Of entidad_cuenta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e WHERE cbu=?CBU"
                .Parameters.AddWithValue("CBU", CBU)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, entidad_cuentas)
            End With
            ' Several rows with the same cbu are all loaded but only the first is returned; no
            ' match returns Nothing.
            Return entidad_cuentas.FirstOrDefault
        End Using
    End Function
End Class
