' Maps rows of producto_stk_datos, identified here by producto_stk_id, to objects and inserts them
' through MySQL. Read methods fill a DataTable and pass it to CargarLista, which builds one object
' per row through CargarFila. FillByproducto_stk_datos uses CargarFila to fill the current
' instance instead. InsertUpdate writes the properties inside the caller's transaction or its own.
' Empty strings are stored as NULL, and CargarFila turns NULL back into empty strings on read.
Imports MySql.Data.MySqlClient

Public Class producto_stk_datos

    Private _producto_stk_id As Integer
    Private _mac As String
    Private _version As String
    Private _numeroserie As String
    ''' <summary>
    ''' Clone copies this field, but the constructor does not set it and nothing loads it here, so
    ''' it holds the default Char value until assigned.
    ''' </summary>
    Private _EstadoFila As Char


    Property producto_stk_id() As Integer
        Get
            Return _producto_stk_id
        End Get
        Set(Value As Integer)
            _producto_stk_id = Value
        End Set
    End Property
    Property mac() As String
        Get
            Return _mac
        End Get
        Set(Value As String)
            _mac = Value
        End Set
    End Property
    Property version() As String
        Get
            Return _version
        End Get
        Set(Value As String)
            _version = Value
        End Set
    End Property
    Property numeroserie() As String
        Get
            Return _numeroserie
        End Get
        Set(Value As String)
            _numeroserie = Value
        End Set
    End Property
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached related object. The first read builds it and loads it through the session connection
    ''' only for a positive producto_stk_id. Later changes to that id do not reload it.
    ''' </summary>
    Private _Producto_stk As producto_stk
    Property Producto_stk() As producto_stk
        Get
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk
                If (_producto_stk_id > 0) Then
                    _Producto_stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)

                End If
            End If
            Return _Producto_stk
        End Get
        Set(Value As producto_stk)
            _Producto_stk = Value
        End Set
    End Property


    ''' <summary>
    ''' The columns carry the p alias, so the FROM clause must name the table as p.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.producto_stk_id,p.mac,p.version,p.numeroserie"
        End Get
    End Property


    Public Sub New()
        producto_stk_id = 0
        mac = ""
        version = ""
        numeroserie = ""

    End Sub


    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto_stk_datos)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of producto_stk_datos)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk_datos p"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Can return several rows for one producto_stk_id, unlike FillByproducto_stk_datos, which
    ''' keeps only the first.
    ''' </summary>
    Public Shared Function FillListByProducto_stk(producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk_datos)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of producto_stk_datos)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk_datos p " & vbCrLf
                .CommandText += "WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using

    End Function


    ''' <summary>
    ''' Appends to the list it is given; an empty table leaves the list unchanged. CargarFila is an
    ''' instance method, so it is called on the new object, which is also passed as the target.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_stk_datos))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New producto_stk_datos
                O.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes into O, which need not be Me. DBNull becomes 0 or an empty string, and each column
    ''' name must be present in the row or the indexer throws.
    ''' </summary>
    Private Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_stk_datos)

        If Fila("producto_stk_id") IsNot DBNull.Value Then
            O.producto_stk_id = Fila("producto_stk_id")
        Else
            O.producto_stk_id = 0
        End If

        If Fila("mac") IsNot DBNull.Value Then
            O.mac = Fila("mac")
        Else
            O.mac = ""
        End If

        If Fila("version") IsNot DBNull.Value Then
            O.version = Fila("version")
        Else
            O.version = ""
        End If

        If Fila("numeroserie") IsNot DBNull.Value Then
            O.numeroserie = Fila("numeroserie")
        Else
            O.numeroserie = ""
        End If

    End Sub

    ''' <summary>
    ''' Id is matched against producto_stk_id. Only the first returned row is loaded, and if none
    ''' matches, the instance keeps its current values.
    ''' </summary>
    Public Sub FillByproducto_stk_datos(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk_datos p WHERE producto_stk_id=?producto_stk_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("producto_stk_id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Me.CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Copies the four column values and EstadoFila. The copy loads its own Producto_stk on first
    ''' read.
    ''' </summary>
    Public Function Clone() As producto_stk_datos
        Dim obj As producto_stk_datos = New producto_stk_datos()

        With obj
            .producto_stk_id = Me.producto_stk_id
            .mac = Me.mac
            .version = Me.version
            .numeroserie = Me.numeroserie
            .EstadoFila = Me.EstadoFila
        End With

        Return obj
    End Function


    ''' <summary>
    ''' Runs a plain INSERT with no duplicate-key clause, so the outcome for a key the table already
    ''' holds rests on the table's constraints. Returns producto_stk_id as the caller set it; no
    ''' generated key is read back.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim objCmdParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using objCmd As New MySqlCommand
            ' Opens the connection only when it is Closed and leaves it open. A transaction passed
            ' in is neither committed nor rolled back here.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            objCmd.Transaction = tran
            objCmd.Connection = _Conexion
            Try

                objCmd.CommandText = "INSERT INTO producto_stk_datos (producto_stk_id,mac,version,numeroserie) VALUES (?producto_stk_id,?mac,?version,?numeroserie)"
                objCmdParameter = objCmd.Parameters.Add("?producto_stk_id", MySqlDbType.Int32, 10)
                objCmdParameter.Value = producto_stk_id
                objCmdParameter = objCmd.Parameters.Add("?mac", MySqlDbType.String, 100)
                ' Empty strings go to the database as NULL. CargarFila maps NULL back to "", so an
                ' empty value reads back unchanged.
                If mac = "" Then
                    objCmdParameter.Value = DBNull.Value
                Else
                    objCmdParameter.Value = mac
                End If

                objCmdParameter = objCmd.Parameters.Add("?version", MySqlDbType.String, 100)
                If version = "" Then
                    objCmdParameter.Value = DBNull.Value
                Else
                    objCmdParameter.Value = version
                End If

                objCmdParameter = objCmd.Parameters.Add("?numeroserie", MySqlDbType.String, 100)
                If numeroserie = "" Then
                    objCmdParameter.Value = DBNull.Value
                Else
                    objCmdParameter.Value = numeroserie
                End If


                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If

                ' Callers get a plain Exception carrying only the original message.
                Throw New Exception(ex.Message)

            End Try
            Return producto_stk_id
        End Using


    End Function


End Class
