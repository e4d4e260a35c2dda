' Maps one row of the factura_linea_precio table, an amount (importe) in one currency for an
' invoice line plus a conciliado flag, onto an object, and reads and writes such rows over a MySQL
' connection. Shared FillList* functions run a SELECT on CAMPOS, fill a DataTable and pass it
' through CargarLista and CargarFila to build the objects. Insert, Update, InsertUpdate and Delete
' all locate the row by factura_linea_id, moneda_id and conciliado, and use the caller's
' transaction or their own. Moneda and Factura_linea load the related objects lazily on first
' read, and the v_* and vImporteSinIva properties use them to derive amounts without tax and
' converted amounts.
Imports modEntities.ClsFunciones
Imports MySql.Data.MySqlClient
''' <summary>
''' One instance stands for one row; the three key values (factura_linea_id, moneda_id, conciliado)
''' are what every write and FillByfactura_linea_precio match on, so change them only when the
''' object should point at a different row.
''' </summary>
Public Class factura_linea_precio
    Private _factura_linea_id As Int32
    Private _moneda_id As Int32
    Private _conciliado As Boolean
    Private _importe As Decimal
    ''' <summary>
    ''' Row-state marker that is never read from or written to the database; only Clone carries it
    ''' over.
    ''' </summary>
    Private _EstadoFila As Char

    'Propiedades
    Public Property factura_linea_id() As Int32
        Get
            Return _factura_linea_id
        End Get
        Set(value As Int32)
            _factura_linea_id = value
        End Set
    End Property
    Public Property moneda_id() As Int32
        Get
            Return _moneda_id
        End Get
        Set(value As Int32)
            _moneda_id = value
        End Set
    End Property
    Public Property conciliado() As Boolean
        Get
            Return _conciliado
        End Get
        Set(value As Boolean)
            _conciliado = value
        End Set
    End Property
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(value As Decimal)
            _importe = value
        End Set
    End Property
   
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Cache for the currency object; once set it is not refreshed when moneda_id changes later, so
    ''' assign Nothing here to force a new lookup.
    ''' </summary>
    Private _Moneda As moneda
    Public Property Moneda As moneda
        Get
            ' Looks the currency up in the shared in-memory list
            ' ClsEnumerados.Instancia.lst_Moneda, not in the database, so no connection is needed.
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                ' When moneda_id is 0 or less, a blank moneda is returned. When it is positive but
                ' missing from lst_Moneda, the blank moneda is kept.
                If _moneda_id > 0 Then
                    _Moneda = If((From m In ClsEnumerados.Instancia.lst_Moneda Where m.id = _moneda_id).FirstOrDefault, _Moneda)
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    ''' <summary>
    ''' Cache for the parent invoice line; like _Moneda it is filled once and kept even if
    ''' factura_linea_id changes afterwards.
    ''' </summary>
    Private _Factura_linea As factura_linea
    Public Property Factura_linea As factura_linea
        Get
            ' On first read, builds an empty factura_linea and loads it from the database with the
            ' session connection from ClsVariablesSesion, only when factura_linea_id is positive;
            ' with an id of 0 the empty object is returned.
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then
                    _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property
    'Propiedad de Campos
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Column list shared by every SELECT here; the alias f must match the alias in each
            ' FROM clause, and CargarFila reads these columns by name, so a renamed column must
            ' change in both places.
            Return "f.factura_linea_id,f.moneda_id,f.conciliado,f.importe"
        End Get
    End Property
    'Constructores
    Public Sub New()
        ' EstadoFila is not set and keeps the default Char value.
        Me.factura_linea_id = 0
        Me.moneda_id = 0
        Me.conciliado = False
        Me.importe = 0
       
    End Sub
    'Shared Sub
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_precio)
        ' Loads every row of the table with no filter; the connection is used as given and opened
        ' by the data adapter when it is closed.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Same load as FillList but filtered by currency through a bound parameter; a currency with no
    ''' rows yields an empty list.
    ''' </summary>
    Public Shared Function FillListByMoneda(ByVal moneda_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_precio)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbNewLine
                .CommandText &= "WHERE moneda_id = ?moneda_id"
                .Parameters.AddWithValue("?moneda_id", moneda_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Same load filtered on the conciliado flag, so it returns either all reconciled or all
    ''' unreconciled price rows.
    ''' </summary>
    Public Shared Function FillListByConciliado(ByVal conciliado As Boolean, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_precio)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbNewLine
                .CommandText &= "WHERE conciliado = ?conciliado"
                .Parameters.AddWithValue("?conciliado", conciliado)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Returns every currency and conciliado variant stored for one invoice line.
    ''' </summary>
    Public Shared Function FillListByFactura_linea(ByVal factura_linea_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_precio)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbNewLine
                .CommandText &= "WHERE factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' Adds to the list passed by the caller rather than making a new one; an empty DataTable
    ''' leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_linea_precio))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New factura_linea_precio
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull before conversion, since CInt, CBool and CDec throw on
    ''' DBNull.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_linea_precio)
        If Fila("factura_linea_id") IsNot DBNull.Value Then
            O.factura_linea_id = CInt(Fila("factura_linea_id"))
        Else
            ' Assigning Nothing to a value-type property gives its default, so a NULL column
            ' becomes 0, False or 0D rather than an empty value.
            O.factura_linea_id = Nothing
        End If
        If Fila("moneda_id") IsNot DBNull.Value Then
            O.moneda_id = CInt(Fila("moneda_id"))
        Else
            O.moneda_id = Nothing
        End If
        If Fila("conciliado") IsNot DBNull.Value Then
            O.conciliado = CBool(Fila("conciliado"))
        Else
            O.conciliado = Nothing
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = Nothing
        End If
    End Sub
    'Funciones generales
    Public Sub FillByfactura_linea_precio(ByVal factura_linea_id As Int32, ByVal moneda_id As Int32, ByVal conciliado As Boolean, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        ' Fills this instance in place from the row matching the three key values; when no row
        ' matches, every field keeps its earlier value, so the caller cannot tell a miss from a
        ' hit without checking the fields.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f WHERE factura_linea_id=?factura_linea_id " &
                                            "AND moneda_id=?moneda_id " &
                                            "AND conciliado=?conciliado"
                .Connection = _Conexion
                .Parameters.AddWithValue("factura_linea_id", factura_linea_id)
                .Parameters.AddWithValue("moneda_id", moneda_id)
                .Parameters.AddWithValue("conciliado", conciliado)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' Only the first row is read; the three-column WHERE is expected to match at most
                ' one.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the five plain fields only; the cached Moneda and Factura_linea objects are not
    ''' copied, so the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As factura_linea_precio
        Dim Campo As New factura_linea_precio
        With Campo
            .factura_linea_id = Me.factura_linea_id
            .moneda_id = Me.moneda_id
            .conciliado = Me.conciliado
            .importe = Me.importe
            .EstadoFila = Me.EstadoFila
        End With
        Return Campo
    End Function
    'Sub para insertar un nuevo Registro
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' Opens the connection when needed because BeginTransaction requires an open
            ' connection; it is not closed afterwards.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With no transaction from the caller the method begins, commits and rolls back its
            ' own; with one passed in it neither commits nor rolls back, leaving that to the
            ' caller.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO factura_linea_precio (factura_linea_id,moneda_id,conciliado,importe) " &
                    "VALUES (?factura_linea_id,?moneda_id,?conciliado,?importe)"
                    ' Parameter types follow the column types: unsigned 32-bit line id, unsigned
                    ' 24-bit currency id, one bit for the flag and a decimal for the amount.
                    Param = .Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Param.Value = Me.factura_linea_id
                    Param = .Parameters.Add("?moneda_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    Param.Value = Me.moneda_id
                    Param = .Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    Param.Value = Me.conciliado
                    Param = .Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    Param.Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    ' Rethrows with the message only, so the original exception type and stack
                    ' trace do not reach the caller.
                    Throw New Exception(ex.Message)
                End Try
                ' factura_linea_id is kept unless the server reports a positive id for this insert.
                If .LastInsertedId > 0 Then Me.factura_linea_id = CInt(.LastInsertedId)
                Return Me.factura_linea_id
            End With
        End Using
    End Function
    'Sub para actualizar el Registro
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    ' Only importe is changed; the three key columns sit in the WHERE clause, so
                    ' changing a key property makes this match a different row or none, and the
                    ' method still returns True.
                    .CommandText = "UPDATE factura_linea_precio " &
                             "SET importe=?importe " &
                             "WHERE factura_linea_id=?factura_linea_id " &
                                "AND moneda_id=?moneda_id " &
                                "AND conciliado=?conciliado"
                    Param = .Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Param.Value = Me.factura_linea_id
                    Param = .Parameters.Add("?moneda_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    Param.Value = Me.moneda_id
                    Param = .Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    Param.Value = Me.conciliado
                    Param = .Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    Param.Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
    'Sub para insertar o actualizar el Registro
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        ' Upsert: inserts the row, or when the key already exists only overwrites importe, using
        ' the same transaction handling as Insert.
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO factura_linea_precio (factura_linea_id,moneda_id,conciliado,importe) " &
                    "VALUES (?factura_linea_id,?moneda_id,?conciliado,?importe)" & vbNewLine &
                     " ON DUPLICATE KEY UPDATE importe=?importe"
                    Param = .Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Param.Value = Me.factura_linea_id
                    Param = .Parameters.Add("?moneda_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    Param.Value = Me.moneda_id
                    Param = .Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    Param.Value = Me.conciliado
                    Param = .Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    Param.Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The returned value is LastInsertedId as is, so it can be 0 even though
                ' factura_linea_id is kept; callers should not treat 0 as a failure.
                If .LastInsertedId > 0 Then
                    Me.factura_linea_id = CInt(.LastInsertedId)
                End If
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function
    'Funcion para borrar un Registro
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    ' Removes only the row matching all three key values, so other currencies or
                    ' the other conciliado state of the same line stay in place.
                    .CommandText = "DELETE FROM factura_linea_precio WHERE factura_linea_id=?factura_linea_id AND moneda_id=?moneda_id AND conciliado=?conciliado"
                    Param = .Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Param.Value = Me.factura_linea_id
                    Param = .Parameters.Add("?moneda_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                    Param.Value = Me.moneda_id
                    Param = .Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    Param.Value = Me.conciliado
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Returns True whether or not a row was deleted; failures show up only as
                ' exceptions.
                Return True
            End With
        End Using
    End Function
    ''' <summary>
    ''' Amount converted through the linked currency's Cotizar, which triggers the lazy currency
    ''' lookup in Moneda.
    ''' </summary>
    Public ReadOnly Property v_importePeso As Decimal
        Get
            Return Moneda.Cotizar(Me.importe)
        End Get
    End Property
    Public ReadOnly Property v_importePesoSinIva As Decimal
        Get
            ' Calls the dated version with no date, which falls back to the undated Cotizar.
            Return Me.v_importePesoSinIvaAFecha()
        End Get
    End Property
    Public ReadOnly Property v_importePesoSinIvaAFecha(Optional ByVal fechahora As Date = Nothing) As Decimal
        Get
            ' An omitted date arrives as the default Date value, which is what selects Cotizar
            ' over CotizarAFecha.
            If fechahora = Nothing Then
                Return Moneda.Cotizar(vImporteSinIva)
            Else
                Return Moneda.CotizarAFecha(vImporteSinIva, fechahora)
            End If
        End Get
    End Property

    Public ReadOnly Property vImporteSinIva() As Decimal
        Get
            ' Removes both tax percentages of the parent line from the amount: for importe 121
            ' with iva 21 and suntuario 0, 121 * 100 / (100 + 21 + 0) gives 100. Reading
            ' Factura_linea here can hit the database on first use.
            Return (Me.importe * 100) / (100 + Factura_linea.iva + Factura_linea.suntuario)
        End Get
    End Property

    Public Shared Function FillListByFacturaLineaIDS(ByVal FacturaLineaIds As List(Of Int32), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_linea_precio)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            ' An empty id list skips the query and returns an empty list, which also avoids an
            ' invalid "IN ()" clause.
            If FacturaLineaIds.Count > 0 Then
                Dim FacturaLineasIn As String
                For Each id In FacturaLineaIds
                    ' The string starts as Nothing, which &= treats as empty; ids are Int32 values
                    ' placed directly into the SQL text. For ids 3 and 7 this builds "3,7,".
                    FacturaLineasIn &= id & ","
                Next
                ' Drops the trailing comma, turning "3,7," into "3,7" for the IN list.
                FacturaLineasIn = FacturaLineasIn.Remove(FacturaLineasIn.Length - 1)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbNewLine
                    .CommandText &= "WHERE factura_linea_id IN (" & FacturaLineasIn & ")"
                    .Connection = _Conexion
                    Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With

            End If
            Return Lista
        End Using
    End Function
End Class
