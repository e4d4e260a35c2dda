' Maps rows of the prefactura_impuesto table, each pairing a factura_id with an impuesto_id and an
' amount, to objects, and writes them back. The shared Fill methods build a SELECT from CAMPOS,
' fill a DataTable through a MySqlDataAdapter and hand it to CargarLista, which turns each row
' into an object through CargarFila. Insert, Update, InsertUpdate and Delete find a row by its
' pair of ids. They either join the caller's transaction or run in one of their own. The Factura
' and Impuesto properties load their related objects on first read and cache them, so changing an
' id after that first read does not refresh them.
Imports MySql.Data.MySqlClient
Public Class prefactura_impuesto
    Public ReadOnly Property v_ImpuestoImporte() As String
        Get
            ' "{0:C2}" formats with the current culture's currency symbol and two decimals, so
            ' under en-US an importe of 1234.5 gives "<name> = $1,234.50". Reading this property
            ' forces the Impuesto lookup below.
            Return Impuesto.v_nombre & " = " & String.Format("{0:C2}", importe)
        End Get
    End Property
    ''' <summary>
    ''' Filters on the factura_id column. An empty id list runs no query and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByPrefacturaIDS(PrefacturaIds As List(Of Int32), ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using _Command = New MySqlCommand()
            Dim Lista = New List(Of prefactura_impuesto)()

            If (PrefacturaIds.Count > 0) Then
                ' The ids are joined into a comma list for the IN clause. For {3, 7} the loop
                ' builds "3,7,", and the Remove below drops the trailing comma to give "3,7".
                Dim FilterIds = ""
                For Each _Id As Integer In PrefacturaIds
                    ' Each value is an Integer, so each piece added to the SQL text is only digits
                    ' and an optional minus sign.
                    FilterIds += CStr(_Id) & ","
                Next
                ' The list is known to be non-empty here, so there is always a trailing comma to
                ' remove.
                FilterIds = FilterIds.Remove(FilterIds.Length - 1)
                With _Command
                    .CommandText = "
SELECT " & CAMPOS & "
FROM prefactura_impuesto f 
WHERE factura_id IN (" & FilterIds & ")"

                    .Connection = _Conexion

                    Dim _Dp = New MySqlDataAdapter(_Command)
                    Dim _Dt = New DataTable()
                    ' Fill opens a closed connection for the query and closes it again afterwards,
                    ' so the caller need not open it.
                    _Dp.Fill(_Dt)
                    CargarLista(_Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    Public Property factura_id() As Integer
        Get
            Return _factura_id
        End Get
        Set(ByVal value As Integer)
            _factura_id = value
        End Set
    End Property
    Public Property impuesto_id() As Integer
        Get
            Return _impuesto_id
        End Get
        Set(ByVal value As Integer)
            _impuesto_id = value
        End Set
    End Property
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal value As Decimal)
            _importe = value
        End Set
    End Property
    ''' <summary>
    ''' No query here reads or writes this field. It is carried only through Clone.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    ' Relations
    '**********************FK

    Private _Factura As factura

    Public Property Factura() As factura
        Get
            ' Created on first read and then cached. With factura_id 0 or less it stays an empty
            ' factura and no query runs. The fill uses the session connection, not any connection
            ' passed to this object's methods.
            If (_Factura Is Nothing) Then
                _Factura = New factura()
                If (_factura_id > 0) Then
                    _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(ByVal value As factura)
            _Factura = value
        End Set
    End Property
    Private _Impuesto As impuesto

    ''' <summary>
    ''' Looked up once in the cached tax list. An id with no match gives an empty
    ''' impuesto, as Modelo in producto_modelo falls back to an empty object.
    ''' </summary>
    Public Property Impuesto() As impuesto
        Get
            ' Cached after the first read, so setting impuesto_id later does not change the tax
            ' returned until Impuesto is assigned again.
            If (_Impuesto Is Nothing) Then
                _Impuesto = New impuesto()
                If (_impuesto_id > 0) Then
                    ' With two arguments, If() returns its second argument only when the first is
                    ' Nothing.
                    _Impuesto = If(ClsEnumerados.Instancia.lst_impuesto.FirstOrDefault(Function(i) i.id = impuesto_id), _Impuesto)
                End If
            End If
            Return _Impuesto
        End Get
        Set(ByVal value As impuesto)
            _Impuesto = value
        End Set
    End Property
    Private _factura_id As Integer
    Private _impuesto_id As Integer
    Private _importe As Decimal
    Private _EstadoFila As Char

    ''' <summary>
    ''' Shared by every SELECT here. The f prefix matches the alias that each FROM clause gives the
    ''' table.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "f.factura_id,f.impuesto_id,f.importe"
        End Get
    End Property

    ''' <summary>
    ''' EstadoFila is not set here, so it keeps Char's default of Chr(0).
    ''' </summary>
    Public Sub New()
        factura_id = 0
        impuesto_id = 0
        importe = 0
    End Sub
    ''' <summary>
    ''' Copies the four stored fields only. The cached Factura and Impuesto are not copied, so the
    ''' clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As prefactura_impuesto
        Dim clon As New prefactura_impuesto()
        With clon
            .factura_id = factura_id
            .impuesto_id = impuesto_id
            .importe = importe
            .EstadoFila = EstadoFila
        End With
        Return clon
    End Function
    ''' <summary>
    ''' Returns every row of the table, unfiltered. An empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using _Command = New MySqlCommand()
            Dim Lista = New List(Of prefactura_impuesto)()
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f"

                .Connection = _Conexion

                Dim _Dp = New MySqlDataAdapter(_Command)
                Dim _Dt = New DataTable()
                _Dp.Fill(_Dt)
                CargarLista(_Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    Public Shared Function FillListByFactura(factura_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using _Command = New MySqlCommand()
            Dim Lista = New List(Of prefactura_impuesto)()
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f
"
                ' The SELECT text above ends in a line break, which separates the appended WHERE
                ' clause.
                .CommandText += "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion

                Dim _Dp = New MySqlDataAdapter(_Command)
                Dim _Dt = New DataTable()
                _Dp.Fill(_Dt)
                CargarLista(_Dt, Lista)
            End With

            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same pattern as FillListByFactura, filtered by a parameter on impuesto_id. No match gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function FillListByImpuesto(impuesto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of prefactura_impuesto)
        Using _Command = New MySqlCommand()
            Dim Lista = New List(Of prefactura_impuesto)()
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f
"
                .CommandText += "WHERE impuesto_id = ?impuesto_id"
                .Parameters.AddWithValue("?impuesto_id", impuesto_id)
                .Connection = _Conexion

                Dim _Dp = New MySqlDataAdapter(_Command)
                Dim _Dt = New DataTable()
                _Dp.Fill(_Dt)
                CargarLista(_Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list passed in rather than creating a new one. An empty table leaves that
    ''' list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prefactura_impuesto))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New prefactura_impuesto()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each NULL column becomes 0, so a loaded object never holds DBNull. The cached Factura and
    ''' Impuesto are left as they are.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prefactura_impuesto)
        If (Fila("factura_id") IsNot DBNull.Value) Then
            O.factura_id = CInt(Fila("factura_id"))
        Else
            O.factura_id = 0
        End If

        If (Fila("impuesto_id") IsNot DBNull.Value) Then
            O.impuesto_id = CInt(Fila("impuesto_id"))
        Else
            O.impuesto_id = 0
        End If

        If (Fila("importe") IsNot DBNull.Value) Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = 0
        End If

    End Sub

    ''' <summary>
    ''' Finds the row by this object's current factura_id and impuesto_id, which must be set before
    ''' the call. When no row matches, the object keeps its values.
    ''' </summary>
    Public Sub FillByprefactura_impuesto(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using _Command = New MySqlCommand()
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM prefactura_impuesto f WHERE factura_id=?factura_id AND impuesto_id=?impuesto_id"

                .Connection = _Conexion
                .Parameters.AddWithValue("factura_id", factura_id)
                .Parameters.AddWithValue("impuesto_id", impuesto_id)

                Dim _Dp = New MySqlDataAdapter(_Command)
                Dim _Dt = New DataTable()
                _Dp.Fill(_Dt)
                If (_Dt.Rows.Count() > 0) Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Opens a closed connection. When no _tran is given, it starts its own transaction, commits it
    ''' on success and rolls it back on failure. A caller's transaction is never committed or rolled
    ''' back here, so the caller owns that outcome.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param = New MySqlParameter()
        Dim _InternalTran As MySqlTransaction
        Using _Command As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                _InternalTran = _Conexion.BeginTransaction()
            Else
                _InternalTran = _tran
            End If
            _Command.Transaction = _InternalTran
            _Command.Connection = _Conexion
            Try
                With _Command

                    ' The parameter types follow the columns: an unsigned 32-bit id, an unsigned
                    ' 24-bit id and a decimal amount.
                    .CommandText = "INSERT INTO prefactura_impuesto (factura_id,impuesto_id,importe) VALUES (?factura_id,?impuesto_id,?importe)"
                    ' primary not null fields
                    _Param = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    _Param.Value = factura_id
                    _Param = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    _Param.Value = impuesto_id
                    _Param = .Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                    _Param.Value = importe

                    .ExecuteNonQuery()
                    If (_tran Is Nothing) Then
                        _InternalTran.Commit()
                    End If

                End With
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    _InternalTran.Rollback()
                End If
                ' Any failure is raised again as a plain Exception that carries only the original
                ' message.
                Throw New Exception(ex.Message)
            End Try
            ' Returns the driver's LastInsertedId, converted to Integer.
            Return CInt(_Command.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Changes only importe, on the row that matches both ids. Returns True whenever no exception
    ''' is raised, including when no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param = New MySqlParameter()
        Dim _InternalTran As MySqlTransaction
        Using _Command As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                _InternalTran = _Conexion.BeginTransaction()
            Else
                _InternalTran = _tran
            End If
            _Command.Transaction = _InternalTran
            _Command.Connection = _Conexion
            Try
                With _Command

                    .CommandText = "UPDATE prefactura_impuesto SET importe=?importe WHERE factura_id=?factura_id AND impuesto_id=?impuesto_id"

                    ' primary not null fields
                    _Param = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    _Param.Value = factura_id
                    _Param = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    _Param.Value = impuesto_id
                    ' values would update
                    _Param = .Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                    _Param.Value = importe
                    .ExecuteNonQuery()
                    If (_tran Is Nothing) Then
                        _InternalTran.Commit()
                    End If
                End With
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    _InternalTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upserts the row. When the key already exists, MySQL's ON DUPLICATE KEY UPDATE sets importe
    ''' instead of inserting. Transaction handling follows Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param = New MySqlParameter()
        Dim _InternalTran As MySqlTransaction
        Using _Command As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                _InternalTran = _Conexion.BeginTransaction()
            Else
                _InternalTran = _tran
            End If
            _Command.Transaction = _InternalTran
            _Command.Connection = _Conexion
            Try
                With _Command

                    .CommandText = "INSERT INTO prefactura_impuesto (factura_id,impuesto_id,importe) VALUES (?factura_id,?impuesto_id,?importe)
 ON DUPLICATE KEY UPDATE importe=?importe"

                    ' values would insert
                    _Param = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    _Param.Value = factura_id
                    _Param = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    _Param.Value = impuesto_id
                    _Param = .Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                    _Param.Value = importe

                    .ExecuteNonQuery()
                    If (_tran Is Nothing) Then
                        _InternalTran.Commit()
                    End If
                End With
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    _InternalTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' When the driver reports a positive last-inserted id, that value is written into
            ' factura_id. Otherwise factura_id stays as it was, and either way it is returned.
            If (_Command.LastInsertedId > 0) Then
                factura_id = CInt(_Command.LastInsertedId)
            End If
            Return factura_id
        End Using
    End Function
    ''' <summary>
    ''' Removes the row that matches both ids and returns True unless an exception is raised.
    ''' Transaction handling follows Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param = New MySqlParameter()
        Dim _InternalTran As MySqlTransaction
        Using _Command As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                _InternalTran = _Conexion.BeginTransaction()
            Else
                _InternalTran = _tran
            End If
            _Command.Transaction = _InternalTran
            _Command.Connection = _Conexion
            Try
                With _Command

                    .CommandText = "DELETE FROM prefactura_impuesto WHERE factura_id=?factura_id AND impuesto_id=?impuesto_id"

                    ' primary not null fields

                    _Param = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    _Param.Value = factura_id
                    _Param = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    _Param.Value = impuesto_id
                    .ExecuteNonQuery()
                    If (_tran Is Nothing) Then
                        _InternalTran.Commit()
                    End If
                End With
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    _InternalTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using
    End Function
End Class
