' Maps rows of the factura_linea_precio table to objects and back through MySQL. The shared
' FillList functions build a SELECT over the CAMPOS column list, fill a DataTable and pass it to
' CargarLista, which creates one object per row through CargarFila. FillByfactura_linea_precio
' loads a single row into the current instance instead. Insert, Update, InsertUpdate and Delete
' write the current instance, identifying a row by factura_linea_id, moneda_id and conciliado, and
' run either inside a caller's transaction or inside one they open and settle themselves. Moneda
' and Factura_linea are loaded lazily on first read and feed the derived amount properties.
Imports MySql.Data.MySqlClient

Public Class factura_linea_precio
    Public Property factura_linea_id As Integer
    Public Property moneda_id As Integer
    Public Property conciliado As Boolean
    Public Property importe As Decimal

    ''''''''''''''''''''''' CAMPOS DE EXTENSIÓN '''''''''''''''''''''''
    Dim _EstadoFila As Char

    ''' <summary>
    ''' EstadoFila is never read or written by the SQL methods or by CargarFila; it lives only in
    ''' memory, and Clone is the one member that carries it over to a copy.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property


    ''''''''''''''''''''''' MIEMBROS '''''''''''''''''''''''
    Dim _Moneda As moneda
    Public Property Moneda() As moneda
        Get
            ' The lookup uses the in-memory ClsEnumerados.Instancia.lst_Moneda, so no database
            ' call happens here; a moneda_id of 0 or less returns a new empty moneda.
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                If _moneda_id > 0 Then
                    ' An id missing from lst_Moneda leaves the empty moneda. The result is
                    ' cached, so changing moneda_id later does not refresh Moneda until it is set
                    ' again.
                    _Moneda = If(ClsEnumerados.Instancia.lst_Moneda.FirstOrDefault(Function(m) m.id = _moneda_id), _Moneda)
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property

    Dim _Factura_linea As factura_linea

    Public Property Factura_linea() As factura_linea
        Get
            ' The first read queries the database through the session connection from
            ' ClsVariablesSesion, not through any connection passed to this class's methods. The
            ' object is cached after that, so later changes to factura_linea_id are not picked up
            ' until Factura_linea is set again. An id of 0 or less yields an empty factura_linea
            ' without a query.
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Factura_linea.FillByfactura_linea(factura_linea_id, .getConn)
                    End With
                End If
            End If
            Return _Factura_linea
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property


    ''''''''''''''''''''' CONSTRUCTORES ''''''''''''''''''''''
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Every SELECT here aliases the table as f, and these four names are exactly the ones
            ' CargarFila reads back, so a column added here must also be read there.
            Return "f.factura_linea_id,f.moneda_id,f.conciliado,f.importe"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match what CargarFila assigns for NULL columns, so a fresh object and a row
    ''' of NULLs look the same.
    ''' </summary>
    Sub New()
        factura_linea_id = 0
        moneda_id = 0
        conciliado = False
        importe = 0D
    End Sub

    ''''''''''''''''''''''''' RUTINAS '''''''''''''''''''''''''
    Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_linea_precio)
        ' Reads the whole table with no filter; the data adapter opens a closed connection for the
        ' fill and closes it again afterwards.
        Using comm As New MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            comm.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f"
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            FillList = Lista
        End Using
    End Function

    Overloads Shared Function FillListByMoneda(ByVal moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea_precio)
        Using comm As New MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            comm.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbCrLf
            ' The filter value goes in as a parameter; a moneda_id with no rows returns an empty
            ' list, never Nothing.
            comm.CommandText &= "WHERE moneda_id = ?moneda_id"
            comm.Parameters.AddWithValue("?moneda_id", moneda_id)
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            FillListByMoneda = Lista
        End Using
    End Function

    Overloads Shared Function FillListByConciliado(ByVal conciliado As Boolean, ByRef _Conexion As MySqlConnection) As List(Of factura_linea_precio)
        Using comm As New MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            comm.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbCrLf
            comm.CommandText &= "WHERE conciliado = ?conciliado"
            comm.Parameters.AddWithValue("?conciliado", conciliado)
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            FillListByConciliado = Lista
        End Using
    End Function

    Overloads Shared Function FillListByFactura_linea(ByVal factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea_precio)
        Using comm As New MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            comm.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbCrLf
            ' Returns all rows with that factura_linea_id, in whatever order the server gives
            ' them; several can come back, differing in moneda_id or conciliado.
            comm.CommandText &= "WHERE factura_linea_id = ?factura_linea_id"
            comm.Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            FillListByFactura_linea = Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_linea_precio))
        ' An empty table leaves Lista untouched; rows are appended, so a list passed in with items
        ' keeps them ahead of the new ones.
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim nuevoFactura_linea_Precio As New factura_linea_precio
                CargarFila(fila, nuevoFactura_linea_Precio)
                Lista.Add(nuevoFactura_linea_Precio)
            Next

        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_linea_precio)
        ' Each column falls back to the constructor's default when NULL; otherwise CType converts
        ' the provider's value, and a value that cannot convert to the property type throws here.
        If Fila.Item("factura_linea_id") IsNot DBNull.Value Then
            O.factura_linea_id = CType(Fila.Item("factura_linea_id"), Integer)
        Else
            O.factura_linea_id = 0
        End If

        If Fila.Item("moneda_id") IsNot DBNull.Value Then
            O.moneda_id = CType(Fila.Item("moneda_id"), Integer)
        Else
            O.moneda_id = 0
        End If

        If Fila.Item("conciliado") IsNot DBNull.Value Then
            O.conciliado = CType(Fila.Item("conciliado"), Boolean)
        Else
            O.conciliado = False
        End If

        If Fila.Item("importe") IsNot DBNull.Value Then
            O.importe = CType(Fila.Item("importe"), Decimal)
        Else
            O.importe = 0D
        End If
    End Sub

    Sub FillByfactura_linea_precio(ByVal factura_linea_id As Integer, ByVal moneda_id As Integer, ByVal conciliado As Boolean, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            comm.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f WHERE factura_linea_id=?factura_linea_id AND moneda_id=?moneda_id AND conciliado=?conciliado"
            comm.Connection = _Conexion
            With comm.Parameters
                .AddWithValue("factura_linea_id", factura_linea_id)
                .AddWithValue("moneda_id", moneda_id)
                .AddWithValue("conciliado", conciliado)
            End With
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first matching row is loaded into this instance; when nothing matches,
            ' every field keeps its previous value, so callers must reset the fields first if they
            ' need to detect a miss.
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the four column values and EstadoFila but not the cached Moneda or Factura_linea, so
    ''' the copy reloads them on first read from its own ids.
    ''' </summary>
    Function Clone() As factura_linea_precio
        Dim _factura_linea_precio As New factura_linea_precio
        _factura_linea_precio.factura_linea_id = Me.factura_linea_id
        _factura_linea_precio.moneda_id = Me.moneda_id
        _factura_linea_precio.conciliado = Me.conciliado
        _factura_linea_precio.importe = Me.importe
        _factura_linea_precio.EstadoFila = Me.EstadoFila
        Return _factura_linea_precio
    End Function

    Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim rup As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            ' The connection is opened when closed and left open afterwards; closing it is up to
            ' the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' With no transaction passed in, this method owns one, committing on success and
            ' rolling back on error. A caller-supplied transaction is neither committed nor rolled
            ' back here, so the caller decides the outcome of the whole batch.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO factura_linea_precio (factura_linea_id,moneda_id,conciliado,importe) VALUES (?factura_linea_id,?moneda_id,?conciliado,?importe)"
                comm.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10).Value = Me.factura_linea_id
                comm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                comm.Parameters.Add("?conciliado", MySqlDbType.Bit, 1).Value = Me.conciliado
                comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = Me.importe
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Callers see a plain Exception carrying only the original message, so catching
                ' MySqlException around these methods never matches.
                Throw New Exception(ex.Message)
            End Try
            ' factura_linea_id is kept when the server reports no generated key.
            If comm.LastInsertedId > 0 Then factura_linea_id = CInt(comm.LastInsertedId)
            ' Returns the generated id, which is 0 when the server reports none, even though
            ' factura_linea_id then keeps the caller's value.
            Insert = CInt(comm.LastInsertedId)
        End Using
    End Function

    Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim rup As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' Only importe changes. The three key columns come from this instance, so changing
                ' any of them in memory before calling makes the WHERE target a different row, or
                ' none.
                comm.CommandText = "UPDATE factura_linea_precio SET importe=?importe WHERE factura_linea_id=?factura_linea_id AND moneda_id=?moneda_id AND conciliado=?conciliado"
                comm.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10).Value = Me.factura_linea_id
                comm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                comm.Parameters.Add("?conciliado", MySqlDbType.Bit, 1).Value = Me.conciliado
                comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = Me.importe
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurs, including when no row matched.
            Update = True
        End Using
    End Function

    Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim rup As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO factura_linea_precio (factura_linea_id,moneda_id,conciliado,importe) VALUES (?factura_linea_id,?moneda_id,?conciliado,?importe)" & vbCrLf &
                                   " ON DUPLICATE KEY UPDATE importe=?importe"
                comm.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10).Value = Me.factura_linea_id
                comm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                comm.Parameters.Add("?conciliado", MySqlDbType.Bit, 1).Value = Me.conciliado
                comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = Me.importe
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' When LastInsertedId is 0, factura_linea_id is left alone and 0 is returned.
            If comm.LastInsertedId > 0 Then
                factura_linea_id = CInt(comm.LastInsertedId)
            End If
            InsertUpdate = CInt(comm.LastInsertedId)
        End Using
    End Function

    Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim rup As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' Removes only rows matching all three key values; importe plays no part, and True
                ' is returned even if nothing was deleted.
                comm.CommandText = "DELETE FROM factura_linea_precio WHERE factura_linea_id=?factura_linea_id AND moneda_id=?moneda_id AND conciliado=?conciliado"
                comm.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10).Value = Me.factura_linea_id
                comm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = Me.moneda_id
                comm.Parameters.Add("?conciliado", MySqlDbType.Bit, 1).Value = Me.conciliado
                comm.ExecuteNonQuery()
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
        End Using
    End Function

    ReadOnly Property v_importePeso() As Decimal
        Get
            ' Passes the stored importe, before the vImporteSinIva deduction, to Moneda.Cotizar;
            ' the first read may trigger the lazy Moneda lookup.
            Return Moneda.Cotizar(importe)
        End Get
    End Property

    ReadOnly Property v_importePesoSinIva() As Decimal
        Get
            ' Calls the indexed property with its default date, which takes the Cotizar branch.
            Return v_importePesoSinIvaAFecha()
        End Get
    End Property

    ReadOnly Property v_importePesoSinIvaAFecha(Optional ByVal fechahora As DateTime = Nothing) As Decimal
        Get
            ' The default for a DateTime parameter is DateTime.MinValue, so passing MinValue
            ' explicitly is treated like passing nothing and uses Cotizar rather than
            ' CotizarAFecha.
            If fechahora = Nothing Then
                Return Moneda.Cotizar(vImporteSinIva)
            Else
                Return Moneda.CotizarAFecha(vImporteSinIva, fechahora)
            End If
        End Get
    End Property

    ReadOnly Property vImporteSinIva() As Decimal
        Get
            ' Removes the percentages iva and suntuario from importe. With importe 121, iva 21 and
            ' suntuario 0, the result is 12100 / 121 = 100. Reading it may trigger the lazy
            ' database load of Factura_linea.
            Return (Me.importe * 100) / (100 + Factura_linea.iva + Factura_linea.suntuario)
        End Get
    End Property

    Public Shared Function FillListByFacturaLineaIDS(FacturaLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_linea_precio)
        Using comm As New MySqlCommand
            Dim Lista As New List(Of factura_linea_precio)
            ' Only an empty list skips the query. The integer ids are concatenated for the IN
            ' list: {3, 7} builds "3,7," and Remove drops the final comma to give "3,7".
            If FacturaLineaIds.Count > 0 Then
                Dim fac_ids As String
                For Each fid As Integer In FacturaLineaIds
                    fac_ids &= fid & ","
                Next
                fac_ids = fac_ids.Remove(fac_ids.Length - 1)
                comm.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbCrLf
                comm.CommandText &= "WHERE factura_linea_id IN (" + fac_ids + ")"
                comm.Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End If
            FillListByFacturaLineaIDS = Lista
        End Using
    End Function

    Overloads Shared Function FillListByFactura_lineaIds(ByVal factura_linea_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_linea_precio)
        Dim Lista As New List(Of factura_linea_precio)
        ' Nothing and an empty list both return an empty list without touching the connection,
        ' since IN () would not be valid SQL.
        If factura_linea_ids Is Nothing OrElse factura_linea_ids.Count = 0 Then
            FillListByFactura_lineaIds = Lista
            Exit Function
        End If
        Using comm As New MySqlCommand
            comm.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_precio f" & vbCrLf
            ' String.Join yields the same "3,7" form with no trailing comma; because the values
            ' are integers, the inlined list holds only digits, minus signs and commas.
            comm.CommandText &= "WHERE factura_linea_id IN(" & String.Join(",", factura_linea_ids) & ")"
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
        End Using
        FillListByFactura_lineaIds = Lista
    End Function
End Class
