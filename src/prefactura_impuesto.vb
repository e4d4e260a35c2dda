' Maps rows of the prefactura_impuesto table, each pairing a factura_id with an impuesto_id and an
' amount, to objects and back. The shared FillList methods build a SELECT from CAMPOS, fill a
' DataTable and hand it to CargarLista, which creates one object per row through CargarFila. The
' instance methods Insert, Update, InsertUpdate and Delete write the current field values, either
' in a transaction they open and commit themselves or inside one the caller passes. Factura and
' Impuesto resolve their related objects lazily on first read and keep them for later reads.
Imports MySql.Data.MySqlClient

Public Class prefactura_impuesto
    ' TABLE `prefactura_impuesto` 
    Private _factura_id As Integer
    Private _impuesto_id As Integer
    Private _importe As Decimal
    ''' <summary>
    ''' Row-state marker kept only in memory: no query here reads or writes it, but Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Private _Factura As factura
    Private _Impuesto As impuesto
    ''' <summary>
    ''' Joins the resolved tax name and the amount, shown in the current culture's currency format
    ''' with two decimals, so an amount of 1234.5 appears as 1,234.50 with that culture's symbol and
    ''' separators. Reading it triggers the lazy Impuesto lookup.
    ''' </summary>
    Public ReadOnly Property v_ImpuestoImporte() As String
        Get
            Return Impuesto.v_nombre & " = " & String.Format("{0:C2}", importe)
        End Get
    End Property
    ''' <summary>
    ''' Loads the tax rows of several prefacturas in one query. The ids are joined into an IN list:
    ''' for 5, 8 and 12 the loop builds "5,8,12," and the trailing comma is removed, giving
    ''' "5,8,12". With an empty list no query runs and an empty list is returned; the Count check
    ''' also keeps Remove from running on an empty string, where Length - 1 would be -1 and throw.
    ''' </summary>
    Public Shared Function FillListByPrefacturaIDS(ByVal PrefacturaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using com As New MySqlCommand
            Dim lst As New List(Of prefactura_impuesto)
            If PrefacturaIds.Count > 0 Then
                Dim strIds As String = ""
                For Each Id As Integer In PrefacturaIds
                    strIds &= Id & ","
                Next
                strIds = strIds.Remove(strIds.Length - 1)
                With com
                    .CommandText = "
SELECT " & CAMPOS & "
FROM prefactura_impuesto f 
WHERE factura_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(com)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, lst)
                End With
            End If
            FillListByPrefacturaIDS = lst
        End Using
    End Function
    Public Property factura_id() As Integer
        Get
            factura_id = _factura_id
        End Get
        Set(ByVal Value As Integer)
            _factura_id = Value
        End Set
    End Property

    Public Property impuesto_id() As Integer
        Get
            impuesto_id = _impuesto_id
        End Get
        Set(ByVal Value As Integer)
            _impuesto_id = Value
        End Set
    End Property

    Public Property importe() As Decimal
        Get
            importe = _importe
        End Get
        Set(ByVal Value As Decimal)
            _importe = Value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            EstadoFila = _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads the factura on first read through the session connection, and only when factura_id is
    ''' positive; otherwise an empty factura is returned. The result is cached, so changing
    ''' factura_id afterwards does not reload it unless the property is first set to Nothing.
    ''' </summary>
    Public Property Factura() As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If Me._factura_id > 0 Then
                    Me._Factura.FillByfactura(Me._factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(ByVal value As factura)
            _Factura = value
        End Set
    End Property
    ''' <summary>
    ''' Resolved from the cached tax list, not the database. With impuesto_id 0, or an
    ''' id no cached tax has, it returns an empty impuesto.
    ''' </summary>
    Public Property Impuesto() As impuesto
        Get
            If _Impuesto Is Nothing Then
                _Impuesto = New impuesto
                If Me._impuesto_id > 0 Then
                    ' If keeps the empty impuesto created above when FirstOrDefault finds nothing;
                    ' as with Factura, the result is kept until the property is set again.
                    _Impuesto = If(ClsEnumerados.Instancia.lst_impuesto.FirstOrDefault(Function(i) i.id = Me.impuesto_id), _Impuesto)
                End If
            End If
            Return _Impuesto
        End Get
        Set(ByVal value As impuesto)
            _Impuesto = value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT in this class, qualified with the alias f that each query
    ''' gives the table; CargarFila reads these same three names from the result rows.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "f.factura_id,f.impuesto_id,f.importe"
        End Get
    End Property

    ''' <summary>
    ''' Starts with zero ids and amount; EstadoFila keeps its default Char value and both related
    ''' objects stay Nothing until first read.
    ''' </summary>
    Public Sub New()
        With Me
            .factura_id = 0
            .impuesto_id = 0
            .importe = 0.0
        End With
    End Sub

    ''' <summary>
    ''' Copies only the four scalar fields. The cached Factura and Impuesto are not carried over, so
    ''' the clone resolves them again from its own ids when read.
    ''' </summary>
    Public Function Clone() As prefactura_impuesto
        Dim clon As New prefactura_impuesto
        With clon
            .factura_id = Me.factura_id
            .impuesto_id = Me.impuesto_id
            .importe = Me.importe
            .EstadoFila = Me.EstadoFila
        End With
        Clone = clon
    End Function

    ''' <summary>
    ''' Returns every row of the table, one object per row, through the given connection.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using com As New MySqlCommand
            Dim lst As New List(Of prefactura_impuesto)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            FillList = lst
        End Using
    End Function
    ''' <summary>
    ''' Rows for one factura, with the id bound as a parameter; an id with no rows gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using com As New MySqlCommand
            Dim lst As New List(Of prefactura_impuesto)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f
"
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            FillListByFactura = lst
        End Using
    End Function
    ''' <summary>
    ''' Same pattern as FillListByFactura but filtered on the tax, so the result can span many
    ''' facturas.
    ''' </summary>
    Public Shared Function FillListByImpuesto(ByVal impuesto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using com As New MySqlCommand
            Dim lst As New List(Of prefactura_impuesto)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f
"
                .CommandText &= "WHERE impuesto_id = ?impuesto_id"
                .Parameters.AddWithValue("?impuesto_id", impuesto_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            FillListByImpuesto = lst
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list the caller passed instead of creating one, so each FillList method
    ''' returns exactly the rows of its query, in the order the DataTable holds them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prefactura_impuesto))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New prefactura_impuesto
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Maps each column to its property and turns a database NULL into 0, so every field is set;
    ''' the Object values are converted implicitly to Integer and Decimal.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prefactura_impuesto)
        If Fila("factura_id") IsNot System.DBNull.Value Then O.factura_id = Fila("factura_id") Else O.factura_id = 0
        If Fila("impuesto_id") IsNot System.DBNull.Value Then O.impuesto_id = Fila("impuesto_id") Else O.impuesto_id = 0
        If Fila("importe") IsNot System.DBNull.Value Then O.importe = Fila("importe") Else O.importe = 0.0
    End Sub

    ''' <summary>
    ''' The row is chosen by this instance's current factura_id and impuesto_id, so both must be set
    ''' before the call. When no row matches, the fields keep their values; on a match the three
    ''' mapped columns are overwritten.
    ''' </summary>
    Public Sub FillByprefactura_impuesto(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f WHERE factura_id=?factura_id AND impuesto_id=?impuesto_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("factura_id", factura_id)
                .Parameters.AddWithValue("impuesto_id", impuesto_id)
                Dim da As New MySqlDataAdapter(com)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Opens the connection if it is closed and leaves it open afterwards. Without a caller
    ''' transaction it begins its own, commits after the insert and rolls back on failure; with one,
    ''' commit and rollback are left to the caller. Errors are rethrown as a plain Exception
    ''' carrying only the message. The return value is the command's LastInsertedId.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim com = New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            With com
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO prefactura_impuesto (factura_id,impuesto_id,importe) VALUES (?factura_id,?impuesto_id,?importe)"
                    .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = Me.factura_id
                    .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5).Value = Me.impuesto_id
                    .Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Insert = .LastInsertedId
            End With
        Finally
            If Not com Is Nothing Then
                com.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Changes only importe of the row matching factura_id and impuesto_id; the key fields cannot
    ''' be changed through it. Returns True whenever no exception occurs, including when no row
    ''' matched. Connection and transaction handling are the same as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim com = New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            With com
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE prefactura_impuesto SET importe=?importe WHERE factura_id=?factura_id AND impuesto_id=?impuesto_id"
                    .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = Me.factura_id
                    .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5).Value = Me.impuesto_id
                    .Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Update = True
            End With
        Finally
            If Not com Is Nothing Then
                com.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts the row or, when it collides with an existing key, overwrites only its importe, so
    ''' calling it twice with the same ids leaves one row holding the latest amount. Returns
    ''' factura_id, first replaced by LastInsertedId when that value is positive.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim com = New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            With com
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO prefactura_impuesto (factura_id,impuesto_id,importe) VALUES (?factura_id,?impuesto_id,?importe)
 ON DUPLICATE KEY UPDATE importe=?importe"
                    .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = Me.factura_id
                    .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5).Value = Me.impuesto_id
                    .Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                If .LastInsertedId > 0 Then
                    Me.factura_id = .LastInsertedId
                End If
                InsertUpdate = Me.factura_id
            End With
        Finally
            If Not com Is Nothing Then
                com.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes the row matching both ids and returns True even if no such row existed. Connection
    ''' and transaction handling are the same as in Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Dim com = New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            With com
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM prefactura_impuesto WHERE factura_id=?factura_id AND impuesto_id=?impuesto_id"
                    .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = Me.factura_id
                    .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5).Value = Me.impuesto_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Delete = True
            End With
        Finally
            If Not com Is Nothing Then
                com.Dispose()
            End If
        End Try
    End Function
End Class
