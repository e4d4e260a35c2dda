' Maps rows of the factura_extra table, one amount per factura and moneda pair, to objects and
' back through MySQL Connector/NET. Reads fill a DataTable with a data adapter, and CargarLista
' then hands each row to CargarFila, which copies it into a new instance. Insert, Update,
' InsertUpdate and Delete share one pattern: open the connection if it is closed, join the
' caller's transaction or start their own, commit or roll back only their own, and rethrow errors
' with the message alone. The Moneda and Factura properties are loaded lazily from the stored ids,
' and the v_ properties derive display and converted values from Moneda.
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Public Class factura_extra

    Private _factura_id As Integer
    Private _moneda_id As Integer
    Private _importe As Decimal
    ''' <summary>
    ''' Row state marker that none of the SQL here reads or writes; Clone is the only method that
    ''' touches it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache for the Moneda property, filled on first read.
    ''' </summary>
    Private _Moneda As moneda
    Private _Factura As factura

    Public Property factura_id As Integer
        Get
            Return _factura_id
        End Get
        Set(value As Integer)
            _factura_id = value
        End Set
    End Property
    Public Property moneda_id As Integer
        Get
            Return _moneda_id
        End Get
        Set(value As Integer)
            _moneda_id = value
        End Set
    End Property
    Public Property importe As Decimal
        Get
            Return _importe
        End Get
        Set(value As Decimal)
            _importe = value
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

    Public Property Moneda As moneda
        Get

            ' The lookup runs once, so changing moneda_id after the first read does not refresh
            ' the cached moneda until the property is assigned.
            If _Moneda Is Nothing Then
                ' An empty moneda is kept when the id is zero or not in the list, so callers such
                ' as v_Moneda never get Nothing.
                _Moneda = New moneda
                If _moneda_id > 0 Then
                    ' Looks only in the in-memory list held by ClsEnumerados.Instancia, with no
                    ' database query.
                    Dim m = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = _moneda_id)
                    If Not m Is Nothing Then
                        _Moneda = m
                    End If

                End If
            End If

            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    Public Property Factura As factura
        Get

            ' Loaded once, on first read, with the session connection rather than a connection
            ' from the caller, and then cached just like Moneda.
            If _Factura Is Nothing Then
                _Factura = New factura
                If _factura_id > 0 Then
                    _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get

            ' Every SELECT here aliases the table as f, so this column list must stay in step with
            ' that alias and with the columns CargarFila reads.
            Return "f.factura_id,f.moneda_id,f.importe"
        End Get
    End Property

    ''' <summary>
    ''' EstadoFila is left at its default Char value.
    ''' </summary>
    Sub New()
        MyBase.New
        factura_id = 0
        moneda_id = 0
        importe = 0
    End Sub
    ''' <summary>
    ''' Returns every row of the table, and an empty list when there are none.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_extra)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim Lista As New List(Of factura_extra)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_extra f"

            cmd.Connection = _Conexion
            Dim DataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

            Dim Dt As New DataTable()

            DataAdapter.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista

        End Using

    End Function
    Public Shared Function FillListByMoneda(moneda_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_extra)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim Lista As New List(Of factura_extra)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_extra f" & vbCrLf
            ' The value is bound as a parameter, and the line break appended above keeps WHERE
            ' apart from the table alias.
            cmd.CommandText = cmd.CommandText & "WHERE moneda_id = ?moneda_id"

            cmd.Parameters.AddWithValue("?moneda_id", moneda_id)
            cmd.Connection = _Conexion
            Dim DataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

            Dim Dt As New DataTable()

            DataAdapter.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista

        End Using

    End Function
    Public Shared Function FillListByFactura(factura_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of factura_extra)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim Lista As New List(Of factura_extra)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_extra f" & vbCrLf
            cmd.CommandText = cmd.CommandText & "WHERE factura_id = ?factura_id"

            cmd.Parameters.AddWithValue("?factura_id", factura_id)
            cmd.Connection = _Conexion
            Dim DataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

            Dim Dt As New DataTable()

            DataAdapter.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista

        End Using

    End Function
    ''' <summary>
    ''' Appends to the list the caller passes in, one new object per row in table order; an empty
    ''' table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_extra))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New factura_extra
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If

    End Sub
    ''' <summary>
    ''' A DBNull column becomes 0, so a loaded object cannot be told apart from one whose stored id
    ''' or importe really is zero.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_extra)

        If Fila("factura_id") IsNot System.DBNull.Value Then
            O.factura_id = CInt(Fila("factura_id"))
        Else
            O.factura_id = 0
        End If
        If Fila("moneda_id") IsNot System.DBNull.Value Then
            O.moneda_id = CInt(Fila("moneda_id"))
        Else
            O.moneda_id = 0
        End If
        If Fila("importe") IsNot System.DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = 0
        End If

    End Sub
    ''' <summary>
    ''' Matches on factura_id only, so when one factura has rows for several monedas only the first
    ''' returned row is copied into this instance.
    ''' </summary>
    Public Sub FillByfactura_extra(Id As Integer, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_extra f WHERE factura_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim DataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

            Dim Dt As New DataTable()

            DataAdapter.Fill(Dt)
            ' With no matching row the current field values stay as they were.
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow
                Fila = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Only the scalar fields are copied; the cached Moneda and Factura are not, so the clone loads
    ''' its own on first access.
    ''' </summary>
    Public Function Clone() As factura_extra
        Dim c As New factura_extra
        c.factura_id = factura_id
        c.moneda_id = moneda_id
        c.importe = importe
        c.EstadoFila = EstadoFila

        Return c
    End Function
    ''' <summary>
    ''' A connection that was closed is opened here and left open afterwards, so closing it is up to
    ''' the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter

        Using cmm As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim t As MySqlTransaction
            ' A transaction passed by the caller is neither committed nor rolled back here, which
            ' lets several writes succeed or fail together.
            If _tran Is Nothing Then
                t = _Conexion.BeginTransaction
            Else
                t = _tran
            End If

            cmm.Transaction = t

            cmm.Connection = _Conexion
            Try
                cmm.CommandText = "INSERT INTO factura_extra (factura_id,moneda_id,importe) VALUES (?factura_id,?moneda_id,?importe)"

                cmm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = factura_id
                cmm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = moneda_id
                cmm.Parameters.Add("?importe", MySqlDbType.Decimal, 9).Value = importe

                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    t.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    t.Rollback()
                End If
                ' Only the message survives, so the original exception type and its stack trace
                ' are lost to callers.
                Throw New Exception(ex.Message)
            End Try
            ' factura_id is kept when the driver reports no generated key.
            If cmm.LastInsertedId > 0 Then factura_id = CInt(cmm.LastInsertedId)
            ' The driver's value is returned as is, even in the case where the guard above left
            ' factura_id unchanged.
            Return CInt(cmm.LastInsertedId)

        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever no exception occurs, even when no row matched the key pair.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter

        Using cmm As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim t As MySqlTransaction
            If _tran Is Nothing Then
                t = _Conexion.BeginTransaction
            Else
                t = _tran
            End If

            cmm.Transaction = t

            cmm.Connection = _Conexion
            Try
                ' Only importe is written, on the row of this factura_id and moneda_id.
                cmm.CommandText = "UPDATE factura_extra SET importe=?importe WHERE factura_id=?factura_id AND moneda_id=?moneda_id"

                cmm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = factura_id
                cmm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = moneda_id
                cmm.Parameters.Add("?importe", MySqlDbType.Decimal, 9).Value = importe

                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    t.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    t.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' A plain insert when the factura_id and moneda_id pair is new; when the insert hits an
    ''' existing key, only importe is overwritten. For example, if factura 7 with moneda 2 already
    ''' holds 150, calling with importe 200 changes that row to 200 and adds no new row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter

        Using cmm As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim t As MySqlTransaction
            If _tran Is Nothing Then
                t = _Conexion.BeginTransaction
            Else
                t = _tran
            End If

            cmm.Transaction = t

            cmm.Connection = _Conexion
            Try
                ' The clause reuses the same ?importe parameter, so the updated value is the one
                ' just bound for the insert.
                cmm.CommandText = "INSERT INTO factura_extra (factura_id,moneda_id,importe) VALUES (?factura_id,?moneda_id,?importe)" & vbCrLf & " ON DUPLICATE KEY UPDATE importe=?importe"

                cmm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = factura_id
                cmm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = moneda_id
                cmm.Parameters.Add("?importe", MySqlDbType.Decimal, 9).Value = importe

                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    t.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    t.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Same id handling as Insert, so a row that was only updated may still report a key
            ' value here.
            If cmm.LastInsertedId > 0 Then
                factura_id = CInt(cmm.LastInsertedId)

            End If
            Return CInt(cmm.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the factura_id and moneda_id pair alone; importe is not consulted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter

        Using cmm As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim t As MySqlTransaction
            If _tran Is Nothing Then
                t = _Conexion.BeginTransaction
            Else
                t = _tran
            End If
            cmm.Transaction = t
            cmm.Connection = _Conexion
            Try
                cmm.CommandText = "DELETE FROM factura_extra WHERE factura_id=?factura_id AND moneda_id=?moneda_id"

                cmm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10).Value = factura_id
                cmm.Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5).Value = moneda_id


                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    t.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    t.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' As with Update, the number of affected rows is not checked.
            Return True
        End Using
    End Function

    Public ReadOnly Property v_Moneda As String
        Get
            ' Reading this triggers the lazy load of Moneda, so with moneda_id 0 it returns the
            ' nombre of an empty moneda.
            Return Moneda.nombre
        End Get
    End Property
    Public ReadOnly Property v_ImportePeso As Decimal
        Get
            ' Conversion is delegated entirely to Moneda.Cotizar with the stored importe.
            Return Moneda.Cotizar(importe)
        End Get
    End Property
    Public ReadOnly Property v_ImportePesoAFecha(fechaCotizacion As DateTime) As Decimal
        Get
            ' Same as v_ImportePeso, but the given date is passed on to Moneda.CotizarAFecha.
            Return Moneda.CotizarAFecha(importe, fechaCotizacion)
        End Get
    End Property
    ''' <summary>
    ''' An empty id list skips the query and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByFacturaIDS(FacturaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_extra)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of factura_extra)
            If FacturaIds.Count > 0 Then
                Dim s As String
                For Each f In FacturaIds
                    ' Builds the IN list from the integer ids: for ids 3, 8 and 12 the text
                    ' becomes "3,8,12," here.
                    s = s & f & ","
                Next
                ' Drops the trailing comma, turning "3,8,12," into "3,8,12" for IN (3,8,12);
                ' repeated ids still return each matching row only once.
                s = s.Remove(s.Length - 1)
                cmd.CommandText = "SELECT " & CAMPOS & vbCrLf
                cmd.CommandText &= " FROM factura_extra f" & vbCrLf
                cmd.CommandText &= "WHERE factura_id IN (" & s & ")"
                cmd.Connection = _Conexion
                Dim DataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)

                Dim Dt As New DataTable()

                DataAdapter.Fill(Dt)

                CargarLista(Dt, Lista)

            End If
            Return Lista
        End Using
    End Function
End Class
