' Maps rows of the orden_fornitura table to objects and back, with one instance per row holding
' its five columns plus related orden, fornitura and promocion_linea objects that are resolved on
' first read. Shared loaders build a SELECT over CAMPOS, fill a DataTable through a data adapter,
' and pass it to CargarLista, which turns each row into an instance through CargarFila. Insert,
' Update, InsertUpdate and Delete share one transaction pattern: open a closed connection, join
' the caller's transaction if one is passed or else start their own, and commit or roll back only
' a transaction they started. Read-only properties derive display text, a price and a subtotal
' from the resolved fornitura, the promotion line and the stored bonificacion.
Imports MySql.Data.MySqlClient
Public Class orden_fornitura
#Region " Propiedades y Variables "
    ''' <summary>
    ''' Primary key of the row; 0 means not stored yet. Insert fills it from LastInsertedId, and
    ''' InsertUpdate sends NULL instead of 0 so the database assigns one.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property
    ''' <summary>
    ''' Amount taken off the price in vSubTotal and shown as currency in vPromocionImp.
    ''' </summary>
    Private _bonificacion As Decimal
    Public Property bonificacion() As Decimal
        Get
            Return _bonificacion
        End Get
        Set(ByVal value As Decimal)
            Me._bonificacion = value
        End Set
    End Property

    Private _fornitura_id As Integer
    Public Property fornitura_id() As Integer
        Get
            Return _fornitura_id
        End Get
        Set(ByVal value As Integer)
            Me._fornitura_id = value
        End Set
    End Property

    Private _orden_id As Integer
    Public Property orden_id() As Integer
        Get
            Return _orden_id
        End Get
        Set(ByVal value As Integer)
            Me._orden_id = value
        End Set
    End Property

    ''' <summary>
    ''' 0 stands for no promotion line: every write method sends NULL for 0, and CargarFila turns a
    ''' NULL column back into 0.
    ''' </summary>
    Private _promocion_linea_id As Integer
    Public Property promocion_linea_id() As Integer
        Get
            Return _promocion_linea_id
        End Get
        Set(ByVal value As Integer)
            Me._promocion_linea_id = value
        End Set
    End Property
    ''' <summary>
    ''' No database method here reads or writes this value; only Clone copies it, and the
    ''' constructor leaves it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' On the first read this creates an empty orden and, only when orden_id is positive, loads it
    ''' with FillByorden on the connection from ClsVariablesSesion.Instancia.getConn. The result
    ''' stays cached, so later reads run no query and changing orden_id afterwards does not reload
    ''' it; setting Nothing makes the next read resolve again.
    ''' </summary>
    Private _Orden As orden
    Public Property Orden As orden
        Get
            If IsNothing(_Orden) Then
                _Orden = New orden
                If _orden_id > 0 Then _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property
    Private _Fornitura As fornitura
    Public Property Fornitura As fornitura
        Get
            ' Resolved from the in-memory ClsEnumerados.Instancia.lstFornituras list, not from the
            ' database. When the id is 0 or absent from the list, a new empty fornitura is cached
            ' instead, so this getter never returns Nothing.
            If IsNothing(_Fornitura) Then
                _Fornitura = New fornitura
                If _fornitura_id > 0 Then
                    Dim obj = ClsEnumerados.Instancia.lstFornituras.Find(Function(x) x.id = _fornitura_id)
                    If obj IsNot Nothing Then _Fornitura = obj
                End If
            End If
            Return _Fornitura
        End Get
        Set(value As fornitura)
            _Fornitura = value
        End Set
    End Property

    Private _PromocionLinea As promocion_linea
    Public Property PromocionLinea As promocion_linea
        Get
            ' Same pattern as Fornitura but against lstPromocionLinea. An unresolved id leaves a
            ' new promocion_linea cached, which vPromocionImp tells apart only by its id not being
            ' greater than 0.
            If IsNothing(_PromocionLinea) Then
                _PromocionLinea = New promocion_linea
                If _promocion_linea_id > 0 Then
                    Dim obj = ClsEnumerados.Instancia.lstPromocionLinea.Find(Function(x) x.id = promocion_linea_id)
                    If obj IsNot Nothing Then _PromocionLinea = obj
                End If
            End If
            Return _PromocionLinea
        End Get
        Set(value As promocion_linea)
            _PromocionLinea = value
        End Set
    End Property

    Public ReadOnly Property vPromocionImp As String
        Get
            ' Example: descripcion "Promo", tipo "PORCENTAJE", descuento 10, bonificacion 5 gives
            ' "Promo (10.00%): " followed by 5 in the current culture's currency format. Any other
            ' tipo skips the percentage part, and an unresolved line yields an empty string.
            Dim ret As String = ""
            With Me.PromocionLinea
                If .id > 0 Then
                    ret = .descripcion
                    If .tipo = "PORCENTAJE" Then ret &= " (" & String.Format("{0:N2}", .descuento) & "%)"
                    ret &= ": " & String.Format("{0:c}", Me.bonificacion)
                End If
            End With
            Return ret
        End Get
    End Property

#End Region
#Region "READ ONLY"

    Public ReadOnly Property v_ProdCodBar As String
        Get
            ' Always an empty string; no value is derived from the row.
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_ProdDescripcion As String
        Get
            ' This test always passes when reached through the getter, since Fornitura substitutes
            ' a new object; an unresolved id therefore returns whatever descripcion a new
            ' fornitura holds.
            If Me.Fornitura IsNot Nothing Then
                Return Me.Fornitura.descripcion
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Not stored in the row: read live from the resolved fornitura's precio, so it follows
    ''' whatever fornitura is currently cached or assigned.
    ''' </summary>
    Public ReadOnly Property precio_pactado As Decimal
        Get
            If Me.Fornitura IsNot Nothing Then
                Return Me.Fornitura.precio
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property vSubTotal As Decimal
        Get
            ' Example: precio 100 and bonificacion 15 give 85. Nothing clamps the result, so a
            ' bonificacion larger than the price gives a negative subtotal.
            Return Decimal.Subtract(Me.precio_pactado, Me.bonificacion)
        End Get
    End Property
#End Region
#Region " PK Entidad "
    Public Shared Function FillListByOrdenIds(OrdenIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using _Comando = New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            ' An empty id list returns an empty list without querying, which also keeps Remove
            ' below from running on an empty string and keeps the query from ending in "IN ()".
            If OrdenIDs.Count > 0 Then
                With _Comando
                    Dim Params As String = ""
                    For Each i In OrdenIDs : Params &= i & "," : Next
                    ' Drops the trailing comma; example: ids 3 and 7 build "3,7," and become
                    ' "3,7". The ids are Integers, so only their numeric text enters the query.
                    Params = Params.Remove(Params.Length - 1)

                    .CommandText = ("SELECT " & CAMPOS &
                                   " FROM orden_fornitura o" & vbCrLf &
                                   " WHERE orden_id IN (" & Params & ")")
                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(_Comando)
                    Dim dt As New DataTable : da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If

            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Column list with the alias o used by every SELECT here; CargarFila reads these exact names,
    ''' so adding a column means updating both.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "o.id,o.bonificacion,o.fornitura_id,o.orden_id,o.promocion_linea_id"
        End Get
    End Property
    ''' <summary>
    ''' Every id starts at 0, which the lazy getters and write methods treat as unset.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.bonificacion = 0
        Me.fornitura_id = 0
        Me.orden_id = 0
        Me.promocion_linea_id = 0

    End Sub
    ''' <summary>
    ''' Loads every row of the table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using _Comando = New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            _Comando.CommandText = ("SELECT " & CAMPOS &
                                     " FROM orden_fornitura o")
            _Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Comando)
            Dim dt As New DataTable : da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the lines of one orden; no match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using _Comando = New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            _Comando.CommandText = ("SELECT " & CAMPOS & _
                                   " FROM orden_fornitura o" & vbCrLf & _
                                  "WHERE orden_id = ?orden_id" _
                                   )
            With _Comando.Parameters
                .AddWithValue("?orden_id", orden_id)
            End With
            _Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Comando)
            Dim dt As New DataTable : da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every line that references one fornitura, across all ordenes.
    ''' </summary>
    Public Shared Function FillListByFornitura(ByVal fornitura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using _Comando = New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            _Comando.CommandText = ("SELECT " & CAMPOS & _
                                   " FROM orden_fornitura o" & vbCrLf & _
                                  "WHERE fornitura_id = ?fornitura_id" _
                                   )
            With _Comando.Parameters
                .AddWithValue("?fornitura_id", fornitura_id)
            End With
            _Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Comando)
            Dim dt As New DataTable : da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one instance per row in the table's order; an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_fornitura))
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim _T As New orden_fornitura
                CargarFila(_Fila, _T)
                Lista.Add(_T)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each NULL column becomes 0; a non-null value that cannot convert makes CType throw.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_fornitura)
        If Fila("id") IsNot DBNull.Value Then O.id = CType(Fila("id"), Integer) Else O.id = 0
        If Fila("bonificacion") IsNot DBNull.Value Then O.bonificacion = CType(Fila("bonificacion"), Decimal) Else O.bonificacion = 0
        If Fila("fornitura_id") IsNot DBNull.Value Then O.fornitura_id = CType(Fila("fornitura_id"), Integer) Else O.fornitura_id = 0
        If Fila("orden_id") IsNot DBNull.Value Then O.orden_id = CType(Fila("orden_id"), Integer) Else O.orden_id = 0
        If Fila("promocion_linea_id") IsNot DBNull.Value Then O.promocion_linea_id = CType(Fila("promocion_linea_id"), Integer) Else O.promocion_linea_id = 0
    End Sub


    ''' <summary>
    ''' Fills this instance in place from the first matching row. When no row matches, the instance
    ''' keeps its current values, so a caller spots a miss only by checking id.
    ''' </summary>
    Public Sub FillByorden_fornitura(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando = New MySqlCommand()
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_fornitura o WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim _Reader As New MySqlDataAdapter(_Comando)
            Dim _table As New DataTable
            _Reader.Fill(_table)
            If _table.Rows.Count > 0 Then
                Dim _Fila As DataRow = _table.Rows(0)
                CargarFila(_Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the five columns and EstadoFila but not the cached Orden, Fornitura or
    ''' PromocionLinea, so the clone resolves those again on first access.
    ''' </summary>
    Public Function Clone() As orden_fornitura
        Dim Tmp As New orden_fornitura
        Tmp.id = Me.id
        Tmp.bonificacion = Me.bonificacion
        Tmp.fornitura_id = Me.fornitura_id
        Tmp.orden_id = Me.orden_id
        Tmp.promocion_linea_id = Me.promocion_linea_id
        Tmp.EstadoFila = Me.EstadoFila
        Return Tmp
    End Function
    ''' <summary>
    ''' With no _tran this method owns the transaction and commits on success or rolls back on
    ''' failure; with a caller transaction it does neither, leaving the outcome to the caller.
    ''' Errors are rethrown as a plain Exception carrying only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter
        Dim _Transaction As MySqlTransaction

        Using _Comando = New MySqlCommand()
            ' A closed connection is opened here and left open afterwards for the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaction = _Conexion.BeginTransaction
            Else
                _Transaction = _tran
            End If

            _Comando.Transaction = _Transaction
            _Comando.Connection = _Conexion
            Try
                ' id is left out of the column list so the database assigns it; it is read back
                ' through LastInsertedId below.
                _Comando.CommandText = "INSERT INTO orden_fornitura (bonificacion,fornitura_id,orden_id,promocion_linea_id) VALUES (?bonificacion,?fornitura_id,?orden_id,?promocion_linea_id)"
                _Parametro = _Comando.Parameters.Add("?bonificacion", MySqlDbType.Decimal, 10)
                _Parametro.Value = Me.bonificacion
                _Parametro = _Comando.Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.fornitura_id
                _Parametro = _Comando.Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.orden_id
                _Parametro = _Comando.Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32, 10)
                ' A 0 promotion id is stored as NULL, matching how CargarFila reads it back.
                If Me.promocion_linea_id = 0 Then _Parametro.Value = DBNull.Value Else _Parametro.Value = Me.promocion_linea_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long and is narrowed into the Integer id.
            Me.id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose key equals id, with the same transaction ownership
    ''' as Insert. Returns True whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim _Transaction As MySqlTransaction

        Using _Comando = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaction = _Conexion.BeginTransaction
            Else
                _Transaction = _tran
            End If

            _Comando.Transaction = _Transaction
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE orden_fornitura SET bonificacion=?bonificacion,fornitura_id=?fornitura_id,orden_id=?orden_id,promocion_linea_id=?promocion_linea_id WHERE id=?id"
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.Int24, 6)
                _Parametro.Value = Me.id
                _Parametro = _Comando.Parameters.Add("?bonificacion", MySqlDbType.Decimal, 10)
                _Parametro.Value = Me.bonificacion
                _Parametro = _Comando.Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.fornitura_id
                _Parametro = _Comando.Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.orden_id
                _Parametro = _Comando.Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32, 10)
                If Me.promocion_linea_id = 0 Then _Parametro.Value = DBNull.Value Else _Parametro.Value = Me.promocion_linea_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' An id of 0 is sent as NULL so the database assigns a key and a new row is inserted; a
    ''' nonzero id that already exists hits ON DUPLICATE KEY UPDATE, which overwrites the other four
    ''' columns instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter
        Dim _Transaction As MySqlTransaction

        Using _Comando = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaction = _Conexion.BeginTransaction
            Else
                _Transaction = _tran
            End If

            _Comando.Transaction = _Transaction
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = ("INSERT INTO orden_fornitura (id,bonificacion,fornitura_id,orden_id,promocion_linea_id) VALUES (?id,?bonificacion,?fornitura_id,?orden_id,?promocion_linea_id)" & vbCrLf & _
                 " ON DUPLICATE KEY UPDATE bonificacion=?bonificacion,fornitura_id=?fornitura_id,orden_id=?orden_id,promocion_linea_id=?promocion_linea_id")
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.Int24, 6)
                If Me.id = 0 Then _Parametro.Value = DBNull.Value Else _Parametro.Value = Me.id
                _Parametro = _Comando.Parameters.Add("?bonificacion", MySqlDbType.Decimal, 10)
                _Parametro.Value = Me.bonificacion
                _Parametro = _Comando.Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.fornitura_id
                _Parametro = _Comando.Parameters.Add("?orden_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.orden_id
                _Parametro = _Comando.Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32, 10)
                If Me.promocion_linea_id = 0 Then _Parametro.Value = DBNull.Value Else _Parametro.Value = Me.promocion_linea_id

                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the driver reports a positive LastInsertedId, so a reported
            ' 0 keeps the existing id; the raw value, possibly 0, is still returned.
            If _Comando.LastInsertedId > 0 Then Me.id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row whose key equals id, with the same transaction ownership as Insert; returns
    ''' True whenever no exception occurs, whether or not a row existed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim _Transaction As MySqlTransaction
        Using _Comando = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaction = _Conexion.BeginTransaction
            Else
                _Transaction = _tran
            End If
            _Comando.Transaction = _Transaction
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM orden_fornitura WHERE id=?id"
                _Comando.Parameters.Add("?id", MySqlDbType.Int24, 6).Value = Me.id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region

End Class
