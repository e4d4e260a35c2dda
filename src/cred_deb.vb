' Maps rows of the cred_deb table, which link a credit or debit note line (cred_deb_linea_id) to
' an invoice line (factura_linea_id) with optional observaciones and caracteristica_id, to and
' from cred_deb objects over a MySQL connection. The shared Fill methods each build a SELECT over
' the CAMPOS column list, fill a DataTable, and pass it to CargarLista, which calls CargarFila
' once per row. The related invoice line, note line and caracteristica are loaded lazily on first
' access through the session connection and then cached. The v_ display properties read from the
' cached note line. Insert, Update, InsertUpdate and Delete run inside a caller's transaction when
' one is given, or otherwise open, commit or roll back their own.
Imports MySql.Data.MySqlClient
Imports System.Data
Imports modEntities.ModuloEntidades

''' <summary>
''' Each instance holds one cred_deb row. The two line ids identify it, and Update, Delete and
''' FillBycred_deb locate the row by cred_deb_linea_id alone.
''' </summary>
Public Class cred_deb

    Private _observaciones As String
    Private _cred_deb_linea_id As Integer
    Private _factura_linea_id As Integer
    ''' <summary>
    ''' EstadoFila is not read or written by any SQL here; only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Each v_ getter goes through Cred_Deb_Linea, so the first read on an instance may query the
    ''' database to load that line; later reads use the cached object.
    ''' </summary>
    Public ReadOnly Property v_cantidad As Decimal
        Get
            Return Me.Cred_Deb_Linea.cantidad
        End Get
    End Property

    Public ReadOnly Property v_descripcion As String
        Get
            Return Me.Cred_Deb_Linea.descripcion
        End Get
    End Property

    ''' <summary>
    ''' The note line's precio is returned through a String property, so the value is converted to
    ''' text implicitly using the current culture.
    ''' </summary>
    Public ReadOnly Property v_precio As String
        Get
            Return Me.Cred_Deb_Linea.precio
        End Get
    End Property

    Public ReadOnly Property v_iva As String
        Get
            Return Me.Cred_Deb_Linea.iva
        End Get
    End Property

    ''' <summary>
    ''' The subtotal is rounded to two decimals before it is converted to text; for example, 12.3456
    ''' becomes 12.35.
    ''' </summary>
    Public ReadOnly Property v_subtotal As String
        Get
            Return Math.Round(Me.Cred_Deb_Linea.v_Subtotal, 2)
        End Get
    End Property

    Public ReadOnly Property v_bonificacion As String
        Get
            Return Me.Cred_Deb_Linea.bonificacion
        End Get
    End Property

    ''' <summary>
    ''' The NC-prefixed properties return the same note-line values as the unprefixed ones, plus the
    ''' barcode (cod_bar). Both sets read Cred_Deb_Linea, not Factura_linea.
    ''' </summary>
    Public ReadOnly Property v_NCcantidad As String
        Get
            Return Me.Cred_Deb_Linea.cantidad
        End Get
    End Property

    Public ReadOnly Property v_NCdescripcion As String
        Get
            Return Me.Cred_Deb_Linea.descripcion
        End Get
    End Property

    Public ReadOnly Property v_NCCodigo As String
        Get
            Return Me.Cred_Deb_Linea.cod_bar
        End Get
    End Property

    Public ReadOnly Property v_NCprecio As String
        Get
            Return Me.Cred_Deb_Linea.precio
        End Get
    End Property

    Public ReadOnly Property v_NCiva As String
        Get
            Return Me.Cred_Deb_Linea.iva
        End Get
    End Property

    Public ReadOnly Property v_NCsubtotal As String
        Get
            Return Math.Round(Me.Cred_Deb_Linea.v_Subtotal, 2)
        End Get
    End Property

    Public ReadOnly Property v_NCbonificacion As String
        Get
            Return Me.Cred_Deb_Linea.bonificacion
        End Get
    End Property

    ''' <summary>
    ''' Returns every cred_deb row whose factura_linea_id is in the given list, with the ids written
    ''' directly into an IN clause. An empty list returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListByFacturaLineaIDS(FacturaLineaIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cred_deb)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim _Lista As New List(Of cred_deb)

            ' This guard is needed because cadena starts as Nothing. Without ids, the Remove call
            ' below would run on Nothing and throw.
            If FacturaLineaIds.Count > 0 Then
                Dim cadena As String

                For Each lineaId As Integer In FacturaLineaIds
                    ' For ids 5, 9 and 12, cadena grows to "5,9,12," because a Nothing string
                    ' concatenates as empty.
                    cadena = cadena + CType(lineaId, String) + ","
                Next

                ' This drops the trailing comma, so the example above becomes "5,9,12" for the IN
                ' list.
                cadena = cadena.Remove(cadena.Length() - 1)

                cmd.CommandText = "SELECT " + CAMPOS + " FROM cred_deb cd" & vbCrLf
                cmd.CommandText += "WHERE factura_linea_id IN (" & cadena & ")"

                cmd.Connection = _Conexion

                ' If the connection is closed, the data adapter opens it for Fill and closes it
                ' again afterwards.
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End If
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByFacturaLineaIDS, except that the IN list filters on cred_deb_linea_id.
    ''' </summary>
    Public Shared Function FillListByCredDebLineaIDS(CredDebLineaIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cred_deb)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim _Lista As New List(Of cred_deb)

            If CredDebLineaIds.Count > 0 Then
                Dim cadena As String

                For Each lineaId As Integer In CredDebLineaIds
                    cadena = cadena + CType(lineaId, String) + ","
                Next

                cadena = cadena.Remove(cadena.Length() - 1)

                cmd.CommandText = "SELECT " + CAMPOS + " FROM cred_deb cd" & vbCrLf
                cmd.CommandText += "WHERE cred_deb_linea_id IN (" & cadena & ")"

                cmd.Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End If
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns cred_deb rows whose note line belongs to an invoice (factura) dated in the range.
    ''' The date parameters are bound, not concatenated.
    ''' </summary>
    Public Shared Function FillListDesdeHastaSegunNotaDeCredito(desde As Date, hasta As Date, _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cred_deb)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of cred_deb)
            With cmd
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)

                .CommandText = "SELECT DISTINCT " + CAMPOS + vbCrLf
                ' The join runs from cd.cred_deb_linea_id, not cd.factura_linea_id, so the
                ' filtering date is that of the document holding the note line.
                .CommandText += "FROM cred_deb cd INNER JOIN factura_linea fl ON fl.id = cd.cred_deb_linea_id " & vbCrLf
                .CommandText += "                 INNER JOIN factura f ON f.id= fl.factura_id " & vbCrLf
                ' Both sides are reduced with DATE(), so a note dated at any time on the hasta day
                ' is still included.
                .CommandText += "WHERE (DATE(f.fecha) BETWEEN DATE(?desde) AND DATE(?hasta))"

                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With

            Return _Lista
        End Using
    End Function

#Region "Properties"
    Public Property observaciones As String
        Get
            Return _observaciones
        End Get
        Set(value As String)
            _observaciones = value
        End Set
    End Property

    Public Property cred_deb_linea_id As Integer
        Get
            Return _cred_deb_linea_id
        End Get
        Set(value As Integer)
            _cred_deb_linea_id = value
        End Set
    End Property

    Public Property factura_linea_id As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(value As Integer)
            _factura_linea_id = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _caracteristica_id As Integer
    Public Property caracteristica_id As Integer
        Get
            Return _caracteristica_id
        End Get
        Set(value As Integer)
            _caracteristica_id = value
        End Set
    End Property

    Private _Factura_linea As factura_linea
    Public Property Factura_linea As factura_linea
        Get
            ' The new object is cached even when the id is 0 or the load finds nothing. Changing
            ' factura_linea_id afterwards will not reload it unless the setter first assigns
            ' Nothing.
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If Me.factura_linea_id > 0 Then
                    _Factura_linea.FillByfactura_linea(Me.factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property


    Private _cred_deb_Linea As factura_linea
    Public Property Cred_Deb_Linea As factura_linea
        Get
            If _cred_deb_Linea Is Nothing Then
                _cred_deb_Linea = New factura_linea
                ' Same lazy pattern keyed on cred_deb_linea_id. Factura_linea and Cred_Deb_Linea
                ' are both factura_linea objects, so the note line is loaded the same way as the
                ' invoice line.
                If Me.cred_deb_linea_id > 0 Then
                    _cred_deb_Linea.FillByfactura_linea(Me.cred_deb_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _cred_deb_Linea
        End Get
        Set(value As factura_linea)
            _cred_deb_Linea = value
        End Set
    End Property

    Private _Caracteristica As caracteristica
    Public Property Caracteristica As caracteristica
        Get
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                ' Reads the backing field rather than the property. A zero id yields an empty
                ' caracteristica with no query.
                If Me._caracteristica_id > 0 Then
                    _Caracteristica.FillBycaracteristica(Me._caracteristica_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Caracteristica
        End Get
        Set(value As caracteristica)
            _Caracteristica = value
        End Set
    End Property

    ''' <summary>
    ''' These column names are shared by every SELECT here. CargarFila reads the result columns by
    ''' their bare names, so any column added here must also be mapped there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "cd.observaciones,cd.cred_deb_linea_id,cd.factura_linea_id,caracteristica_id"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Defaults mirror what CargarFila sets for NULL columns. caracteristica_id and EstadoFila keep
    ''' their type defaults.
    ''' </summary>
    Public Sub New()
        Me.observaciones = ""
        Me.cred_deb_linea_id = 0
        Me.factura_linea_id = 0
    End Sub

    ''' <summary>
    ''' Loads every row of cred_deb without a filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cred_deb)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of cred_deb)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM cred_deb cd"
            cmd.Connection = _Conexion
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns all rows linked to one invoice line. An invoice line can be linked to several note
    ''' lines, so this returns a list.
    ''' </summary>
    Public Shared Function FillListByFactura_linea(ByVal factura_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cred_deb)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of cred_deb)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM cred_deb cd" & vbCrLf
            cmd.CommandText += "WHERE factura_linea_id = ?factura_linea_id"
            cmd.Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
            cmd.Connection = _Conexion
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns all rows linked to one note line, filtering on cred_deb_linea_id with a bound
    ''' parameter.
    ''' </summary>
    Public Shared Function FillListByNotaCreditoLinea(ByVal cred_deb_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cred_deb)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of cred_deb)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM cred_deb cd" & vbCrLf
            cmd.CommandText += "WHERE cred_deb_linea_id = ?cred_deb_linea_id"
            cmd.Parameters.AddWithValue("?cred_deb_linea_id", cred_deb_linea_id)
            cmd.Connection = _Conexion
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new cred_deb per row to the caller's list, in table order. An empty table leaves
    ''' the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cred_deb))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New cred_deb
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each DBNull becomes "" or 0. This matches Insert, which writes "" and a zero
    ''' caracteristica_id as NULL, so these values round-trip.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cred_deb)
        If Fila.Item("observaciones") IsNot DBNull.Value Then
            O.observaciones = Fila.Item("observaciones")
        Else
            O.observaciones = ""
        End If
        If Fila.Item("cred_deb_linea_id") IsNot DBNull.Value Then
            O.cred_deb_linea_id = Fila.Item("cred_deb_linea_id")
        Else
            O.cred_deb_linea_id = 0
        End If
        If Fila.Item("factura_linea_id") IsNot DBNull.Value Then
            O.factura_linea_id = Fila.Item("factura_linea_id")
        Else
            O.factura_linea_id = 0
        End If
        If Fila.Item("caracteristica_id") IsNot DBNull.Value Then
            O.caracteristica_id = Fila.Item("caracteristica_id")
        Else
            O.caracteristica_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads into this instance the first row whose cred_deb_linea_id matches. If none is found,
    ''' the current values are left as they were.
    ''' </summary>
    Sub FillBycred_deb(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " + CAMPOS + " FROM cred_deb cd WHERE cred_deb_linea_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If

        End Using
    End Sub

    ''' <summary>
    ''' The copy gets the text, both ids and EstadoFila. Cached related objects are not shared, so
    ''' the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As cred_deb
        Dim O As New cred_deb
        O.observaciones = Me.observaciones

        O.cred_deb_linea_id = Me.cred_deb_linea_id
        O.factura_linea_id = Me.factura_linea_id

        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

    'FIN DE LOS SELECT
    Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        ' Inserts this row with all four columns. If a transaction is passed in, the caller owns
        ' it: nothing here commits it or rolls it back.
        Dim pmt As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' The connection is opened only when it is closed, and it is left open afterwards,
            ' since BeginTransaction and ExecuteNonQuery need an open connection.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' A transaction passed in must belong to _Conexion. Otherwise a local one is started
            ' and finished in this method.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cred_deb (" & _
                "observaciones," & _
                "cred_deb_linea_id," & _
                "factura_linea_id," & _
                "caracteristica_id) VALUES (" & _
                "?observaciones," & _
                "?cred_deb_linea_id," & _
                "?factura_linea_id," & _
                "?caracteristica_id)"
                pmt = cmd.Parameters.Add("?observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar, 200)
                ' An empty text is stored as NULL rather than as an empty string.
                If Me.observaciones = "" Then
                    pmt.Value = System.DBNull.Value
                Else
                    pmt.Value = Me.observaciones
                End If

                pmt = cmd.Parameters.Add("?cred_deb_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.cred_deb_linea_id
                pmt = cmd.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.factura_linea_id
                pmt = cmd.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' A zero caracteristica_id is stored as NULL.
                If Me.caracteristica_id = 0 Then
                    pmt.Value = System.DBNull.Value
                Else
                    pmt.Value = Me.caracteristica_id
                End If

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                ' Only a locally started transaction is rolled back here. A caller's transaction
                ' is left for the caller to roll back after catching the rethrown exception.
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' The rethrown exception carries only the message, so the original exception type
                ' and stack trace do not reach callers.
                Throw New Exception(ex.Message)
            End Try
            ' The key is the note's line, not generated by the server: only a positive
            ' LastInsertedId replaces it.
            If cmd.LastInsertedId > 0 Then Me.cred_deb_linea_id = cmd.LastInsertedId
            ' The caller gets LastInsertedId unchanged, so the returned value can be zero.
            Return cmd.LastInsertedId
        End Using

    End Function
    ''' <summary>
    ''' Rewrites observaciones for every row that has this instance's cred_deb_linea_id. The ids and
    ''' caracteristica_id are not changed.
    ''' </summary>
    Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim pmt As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE cred_deb SET " & _
                "observaciones=?observaciones" & _
                " WHERE cred_deb_linea_id=?cred_deb_linea_id"

                pmt = cmd.Parameters.Add("?observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar, 200)
                ' Same rule as Insert: an empty text clears the column to NULL.
                If Me.observaciones = "" Then
                    pmt.Value = System.DBNull.Value
                Else
                    pmt.Value = Me.observaciones
                End If

                pmt = cmd.Parameters.Add("?cred_deb_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.cred_deb_linea_id

                pmt = cmd.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.factura_linea_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' True is returned whenever no exception occurred, even if no row matched the key.
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts the row, or on a key clash keeps the existing row and overwrites only observaciones.
    ''' caracteristica_id is not supplied on either path.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim pmt As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cred_deb (observaciones,cred_deb_linea_id,factura_linea_id) VALUES (?observaciones,?cred_deb_linea_id,?factura_linea_id)" & vbCrLf
                cmd.CommandText += " ON DUPLICATE KEY UPDATE observaciones=?observaciones"
                pmt = cmd.Parameters.Add("?observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar, 200)
                If Me.observaciones = "" Then
                    pmt.Value = System.DBNull.Value
                Else
                    pmt.Value = Me.observaciones
                End If

                pmt = cmd.Parameters.Add("?cred_deb_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.cred_deb_linea_id
                pmt = cmd.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.factura_linea_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try


            ' Follows the same rule as Insert: the id is replaced only when the server reports a
            ' positive generated value.
            If cmd.LastInsertedId > 0 Then
                Me.cred_deb_linea_id = cmd.LastInsertedId
            End If

            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes every row whose cred_deb_linea_id matches, whatever factura_linea_id it links to.
    ''' Transactions are handled the same way as in Insert.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim pmt As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM cred_deb WHERE cred_deb_linea_id=?cred_deb_linea_id"
                pmt = cmd.Parameters.Add("?cred_deb_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.cred_deb_linea_id
                pmt = cmd.Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                pmt.Value = Me.factura_linea_id
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' True is returned on any completed run, including when no row was deleted.
            Return True
        End Using
    End Function

End Class
