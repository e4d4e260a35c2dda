' Maps rows of the fiscal_lote_linea table, each linking one fiscal lote to one factura, to
' objects and back. The shared Fill methods run a SELECT over the CAMPOS column list into a
' DataTable and pass the rows to CargarLista and CargarFila, which copy columns into properties.
' The instance Fill methods load the first matching row into the object itself. The write methods
' open the connection if it is closed, then either join the caller's transaction or open, commit
' and roll back their own. The related fiscal_lote and factura are loaded lazily on first access
' through the session connection, and the v_ properties read display values from the loaded
' factura.
Imports MySql.Data.MySqlClient
Public Class fiscal_lote_linea
    Public Property id As Integer
    Public Property fiscal_lote_id As Integer
    Public Property factura_id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache for the lazily loaded lote; it stays Nothing until the property is first read or set.
    ''' </summary>
    Private _FiscalLote As fiscal_lote
    Public Property FiscalLote As fiscal_lote
        Get
            ' On first read this creates an empty fiscal_lote and queries only when fiscal_lote_id
            ' is positive, so a line with id 0 gets a blank lote rather than Nothing. Once cached,
            ' a later change to fiscal_lote_id is not reflected until the property is set again.
            If _FiscalLote Is Nothing Then
                _FiscalLote = New fiscal_lote
                If fiscal_lote_id > 0 Then
                    _FiscalLote.FillByfiscal_lote(fiscal_lote_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _FiscalLote
        End Get
        Set(value As fiscal_lote)
            _FiscalLote = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as FiscalLote, keyed on factura_id.
    ''' </summary>
    Private _Factura As factura
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                ' _factura_id is the generated backing field of the factura_id auto-property, so
                ' this test reads the same value as the property.
                If _factura_id > 0 Then
                    _Factura.FillByfactura(factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the f alias that every SELECT here gives the table. CargarFila reads the columns by
    ''' these names, so a new column must be added in both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.id,f.fiscal_lote_id,f.factura_id"
        End Get
    End Property
    Public Sub New()
        id = 0
        fiscal_lote_id = 0
        factura_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields; the cached FiscalLote and Factura are not carried over, so
    ''' the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As fiscal_lote_linea
        Dim nue As New fiscal_lote_linea
        nue.id = id
        nue.fiscal_lote_id = fiscal_lote_id
        nue.factura_id = factura_id
        nue.EstadoFila = EstadoFila
        Return nue
    End Function
    ''' <summary>
    ''' Returns every row in the table; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote_linea)
        Using Comm As New MySqlCommand
            Dim Dt As New DataTable
            Dim Lista As New List(Of fiscal_lote_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f"
            Comm.Connection = _Conexion
            Dim DA As New MySqlDataAdapter(Comm)
            DA.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByFiscalLote(fiscal_lote_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote_linea)
        Using Comm As New MySqlCommand
            Dim Dt As DataTable
            Dim Lista As New List(Of fiscal_lote_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f" & vbCrLf
            Comm.CommandText &= "WHERE fiscal_lote_id = ?fiscal_lote_id"
            Comm.Parameters.AddWithValue("?fiscal_lote_id", fiscal_lote_id)
            Comm.Connection = _Conexion
            Dim DA As New MySqlDataAdapter(Comm)
            Dt = New DataTable
            DA.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Loads into Me the first row whose factura_id matches. If there is no match, the current
    ''' values are left as they were. If several rows share the factura, only the first one returned
    ''' by the server is used.
    ''' </summary>
    Public Sub FillByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Dim Dt As DataTable
            Comm.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f" & vbCrLf
            Comm.CommandText &= "WHERE factura_id = ?factura_id"
            Comm.Parameters.AddWithValue("?factura_id", factura_id)
            Comm.Connection = _Conexion
            Dim DA As New MySqlDataAdapter(Comm)
            Dt = New DataTable
            DA.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Appends one new object per row to the caller's list and keeps any entries already in it.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fiscal_lote_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim I As New fiscal_lote_linea
                CargarFila(Fila, I)
                Lista.Add(I)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column becomes 0, the same as the constructor's default, so 0 throughout this class
    ''' means no value.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fiscal_lote_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If
        If Fila("fiscal_lote_id") IsNot DBNull.Value Then
            O.fiscal_lote_id = CType(Fila("fiscal_lote_id"), Integer)
        Else
            O.fiscal_lote_id = 0
        End If
        If Fila("factura_id") IsNot DBNull.Value Then
            O.factura_id = CType(Fila("factura_id"), Integer)
        Else
            O.factura_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads the row with this primary key into Me; no match leaves the fields unchanged.
    ''' </summary>
    Public Sub FillByfiscal_lote_linea(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Dim Dt As New DataTable
            Comm.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim DA As New MySqlDataAdapter(Comm)
            DA.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Uses its own transaction only when _tran is Nothing; a caller's transaction is neither
    ''' committed nor rolled back here. Any failure is rethrown as a plain Exception that carries
    ''' only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Resp As New MySqlParameter
        Using Comm As New MySqlCommand
            ' The connection is opened only if closed and is left open afterwards.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO fiscal_lote_linea (fiscal_lote_id,factura_id) VALUES (?fiscal_lote_id,?factura_id)"
                Comm.Parameters.Add("?fiscal_lote_id", MySqlDbType.UInt24, 5).Value = fiscal_lote_id
                Comm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = factura_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is the auto-increment key generated by the INSERT. Storing it in id
            ' lets a later Update or Delete target the new row.
            id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites both link columns of the row whose key equals id. It returns True whenever no
    ''' exception occurs, even if no row matched, as with id 0.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Resp As New MySqlParameter
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE fiscal_lote_linea SET fiscal_lote_id=?fiscal_lote_id,factura_id=?factura_id WHERE id=?id"
                Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                Comm.Parameters.Add("?fiscal_lote_id", MySqlDbType.UInt24, 5).Value = fiscal_lote_id
                Comm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = factura_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Runs an upsert. An id of 0 is sent as NULL so MySQL assigns an auto-increment key and
    ''' inserts. A nonzero id inserts with that key or, if the key exists, updates the two link
    ''' columns of that row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Resp As New MySqlParameter
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO fiscal_lote_linea (id,fiscal_lote_id,factura_id) VALUES (?id,?fiscal_lote_id,?factura_id)" & vbCrLf _
                                    & " ON DUPLICATE KEY UPDATE fiscal_lote_id=?fiscal_lote_id,factura_id=?factura_id"
                Resp = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    Resp.Value = DBNull.Value
                Else
                    Resp.Value = id
                End If
                Resp = Comm.Parameters.Add("?fiscal_lote_id", MySqlDbType.UInt24, 5)
                Resp.Value = fiscal_lote_id
                Resp = Comm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                Resp.Value = factura_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when a positive key is reported, so an id that is already set
            ' survives when none is. The return value is whatever LastInsertedId reports.
            If Comm.LastInsertedId > 0 Then id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row whose key equals id and returns True whenever no exception occurs, even if
    ''' nothing was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Resp As New MySqlParameter
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM fiscal_lote_linea WHERE id=?id"
                Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Each v_ property reads through Factura, so the first access per line may trigger a database
    ''' query. For example, showing 50 lines can run up to 50 factura lookups.
    ''' </summary>
    Public ReadOnly Property v_fecha As String
        Get
            If factura_id > 0 Then
                ' The short date format follows the current culture.
                Return Factura.fecha.ToShortDateString
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_Comprobante As String
        Get
            If factura_id > 0 Then
                Return Factura.v_PrefijoTipoNro
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when the line has no factura, and otherwise the factura's computed total.
    ''' </summary>
    Public ReadOnly Property v_Importe As Decimal
        Get
            If factura_id > 0 Then
                Return Factura.v_TotalFactura
            Else
                Return 0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Builds a literal IN list from the ids, so [3, 7, 9] produces "WHERE factura_id IN (3,7,9)".
    ''' An empty input returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListByFacturaIDs(FacturaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of fiscal_lote_linea)
            If FacturaIDs.Count > 0 Then
                Dim Ids As String
                For Each id As Integer In FacturaIDs
                    Ids &= id & ","
                Next
                ' Removes the trailing comma left by the loop; "3,7,9," becomes "3,7,9". The Count
                ' check above ensures the string is never empty here.
                Ids = Ids.Remove(Ids.Length - 1)

                Comm.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote_linea f" & vbCrLf
                Comm.CommandText &= "WHERE factura_id IN (" & Ids & ")"
                Comm.Connection = _Conexion
                Dim DA As New MySqlDataAdapter(Comm)
                Dim Dt = New DataTable
                DA.Fill(Dt)
                CargarLista(Dt, Lista)
            End If
            Return Lista
        End Using
    End Function
End Class
