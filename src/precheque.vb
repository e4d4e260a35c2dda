' Maps rows of the MySQL precheque table to precheque objects and writes them back. Reads select
' the CAMPOS column list into a DataTable and turn each row into an object through CargarLista and
' CargarFila, which replace database nulls with the same defaults the constructor uses. Each write
' method opens the connection if it is closed. It then either runs in its own transaction and
' commits or rolls it back, or joins a transaction the caller passes and leaves the commit to the
' caller. The Prefactura_pago property loads the related payment record lazily, on first read,
' through the session connection.
Option Strict On
Option Explicit On


Imports MySql.Data.MySqlClient
Public Class precheque
    Public Property id As Integer
    Public Property fecha_emision As Date
    Public Property vencimiento As Date
    Public Property nro_cheque As String
    Public Property banco As String
    Public Property importe As Decimal
    Public Property pertenece As String
    Public Property conciliacion_banco As Boolean
    Public Property conciliacion_prov As Boolean
    Public Property pago_prov_id As Integer
    Public Property pago_id As Integer
    ''' <summary>
    ''' Working flag kept with the object: the constructor and CargarFila never set it and no SQL
    ''' here reads or writes it, so it keeps the Char default until a caller assigns it. Clone is
    ''' the only method here that copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Backing field for the lazy property below; it stays Nothing until the property is first read
    ''' or explicitly set.
    ''' </summary>
    Private _Prefactura_pago As prefactura_pago
    Public Property Prefactura_pago As prefactura_pago
        Get
            ' The first read creates the instance and caches it. It queries the database only when
            ' pago_id is positive; for 0 it returns an empty prefactura_pago. Because the cached
            ' instance is kept, changing pago_id afterwards does not reload it unless the property
            ' is set back to Nothing.
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If _pago_id > 0 Then
                    _Prefactura_pago.FillByprefactura_pago(_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Prefactura_pago
        End Get
        Set(value As prefactura_pago)
            _Prefactura_pago = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias p, so any query that uses this list must alias precheque as
    ''' p. CargarFila looks up columns by these names, so each name must be present in the result.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            'Armo esto para hacer mas rapida la escritura de los 
            'Select, siempre es lo mismo, no importa que haya 
            'Join, se llama a esta property desde los otros
            'Metodos Fill
            Return "p.id,p.fecha_emision,p.vencimiento,p.nro_cheque,p.banco,p.importe,p.pertenece,p.conciliacion_banco,p.conciliacion_prov,p.pago_prov_id,p.pago_id"
        End Get
    End Property
    ''' <summary>
    ''' 1900-01-01 serves as the "no date" value. CargarFila uses the same value for null dates, so
    ''' a new object and a loaded row with null dates look the same.
    ''' </summary>
    Public Sub New()
        id = 0
        fecha_emision = CDate("1900-01-01 00:00:00")
        vencimiento = CDate("1900-01-01 00:00:00")
        nro_cheque = ""
        banco = ""
        importe = 0
        pertenece = ""
        conciliacion_banco = False
        conciliacion_prov = False
        pago_prov_id = 0
        pago_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table. If the table is empty, the result is an empty list, not
    ''' Nothing. The data adapter opens and closes the connection itself when it is passed in
    ''' closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of precheque)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of precheque)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM precheque p"
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns all cheques tied to one payment; a pago_id with no matches gives an empty list.
    ''' </summary>
    Public Shared Function FillListByPrefactura_pago(pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of precheque)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of precheque)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM precheque p" & vbCrLf
            Comm.CommandText &= "WHERE pago_id = ?pago_id"
            Comm.Parameters.AddWithValue("?pago_id", pago_id)
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it receives without clearing it, so a list that already has items keeps
    ''' them. Each row becomes a new precheque filled by CargarFila.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of precheque))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New precheque
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Every column is checked for DBNull one by one, and the fallback always equals the
    ''' constructor default: 0, "", False or 1900-01-01. Dates are rebuilt from the value's text
    ''' form with Date.Parse rather than cast directly.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As precheque)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("fecha_emision") IsNot DBNull.Value Then
            O.fecha_emision = Date.Parse(Fila("fecha_emision").ToString)
        Else
            O.fecha_emision = CDate("1900-01-01 00:00:00")
        End If
        If Fila("vencimiento") IsNot DBNull.Value Then
            O.vencimiento = Date.Parse(Fila("vencimiento").ToString)
        Else
            O.vencimiento = CDate("1900-01-01 00:00:00")
        End If
        If Fila("nro_cheque") IsNot DBNull.Value Then
            O.nro_cheque = CStr(Fila("nro_cheque"))
        Else
            O.nro_cheque = ""
        End If
        If Fila("banco") IsNot DBNull.Value Then
            O.banco = CStr(Fila("banco"))
        Else
            O.banco = ""
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = 0
        End If
        If Fila("pertenece") IsNot DBNull.Value Then
            O.pertenece = CStr(Fila("pertenece"))
        Else
            O.pertenece = ""
        End If
        If Fila("conciliacion_banco") IsNot DBNull.Value Then
            O.conciliacion_banco = CBool(Fila("conciliacion_banco"))
        Else
            O.conciliacion_banco = False
        End If
        If Fila("conciliacion_prov") IsNot DBNull.Value Then
            O.conciliacion_prov = CBool(Fila("conciliacion_prov"))
        Else
            O.conciliacion_prov = False
        End If
        If Fila("pago_prov_id") IsNot DBNull.Value Then
            O.pago_prov_id = CInt(Fila("pago_prov_id"))
        Else
            O.pago_prov_id = 0
        End If
        If Fila("pago_id") IsNot DBNull.Value Then
            O.pago_id = CInt(Fila("pago_id"))
        Else
            O.pago_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Loads the row with the given id into this instance. If no row matches, the object keeps its
    ''' current values, so callers can test id = 0 on a new object to see whether anything was
    ''' found.
    ''' </summary>
    Public Sub FillByprecheque(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM precheque p WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Loads only the first row returned for the payment, and the query sets no order. When several
    ''' cheques share a pago_id, FillListByPrefactura_pago returns all of them.
    ''' </summary>
    Public Sub FillPreChequeByPago(pagoID As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM precheque p WHERE pago_id=?pago_id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("pago_id", pagoID)
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Copies every scalar field, including EstadoFila, but not the cached Prefactura_pago. The
    ''' clone therefore loads its own related payment when first read, or gets an empty one if
    ''' pago_id is 0.
    ''' </summary>
    Public Function Clone() As precheque
        Dim NewO As New precheque
        NewO.id = Me.id
        NewO.fecha_emision = Me.fecha_emision
        NewO.vencimiento = Me.vencimiento
        NewO.nro_cheque = Me.nro_cheque
        NewO.banco = Me.banco
        NewO.importe = Me.importe
        NewO.pertenece = Me.pertenece
        NewO.conciliacion_banco = Me.conciliacion_banco
        NewO.conciliacion_prov = Me.conciliacion_prov
        NewO.pago_prov_id = Me.pago_prov_id
        NewO.pago_id = Me.pago_id
        NewO.EstadoFila = Me.EstadoFila

        Return NewO
    End Function

    ''' <summary>
    ''' Writes a new row without sending id, so the database assigns the key. Any error is thrown
    ''' again as a plain Exception carrying only the message. Pass _tran to group this insert with
    ''' other writes; otherwise it commits by itself.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim CmdInsert As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            ' The connection is opened here when needed but never closed by this method, so the
            ' caller owns its lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With no caller transaction a private one is started. The later Commit and Rollback
            ' are guarded by the same test, so a caller's transaction is never ended here.
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO precheque (fecha_emision,vencimiento,nro_cheque,banco,importe,pertenece,conciliacion_banco,conciliacion_prov,pago_prov_id,pago_id) VALUES " &
                                   "(?fecha_emision,?vencimiento,?nro_cheque,?banco,?importe,?pertenece,?conciliacion_banco,?conciliacion_prov,?pago_prov_id,?pago_id)"
                CmdInsert = Comm.Parameters.Add("?fecha_emision", MySqlDbType.Date, 0)
                CmdInsert.Value = fecha_emision
                CmdInsert = Comm.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                CmdInsert.Value = vencimiento
                CmdInsert = Comm.Parameters.Add("?nro_cheque", MySqlDbType.VarChar, 30)
                CmdInsert.Value = nro_cheque
                CmdInsert = Comm.Parameters.Add("?banco", MySqlDbType.VarChar, 80)
                ' An empty banco is stored as NULL rather than an empty string. CargarFila reads
                ' that NULL back as "", so the round trip keeps the value the same.
                If Me.banco = "" Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = banco
                CmdInsert = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                CmdInsert.Value = importe
                CmdInsert = Comm.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                ' pertenece is sent as an enum value: "" becomes NULL, and any other text must
                ' match one of the column's allowed values.
                If pertenece = "" Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = pertenece
                CmdInsert = Comm.Parameters.Add("?conciliacion_banco", MySqlDbType.Bit, 1)
                CmdInsert.Value = conciliacion_banco
                CmdInsert = Comm.Parameters.Add("?conciliacion_prov", MySqlDbType.Bit, 1)
                CmdInsert.Value = conciliacion_prov
                CmdInsert = Comm.Parameters.Add("?pago_prov_id", MySqlDbType.UInt32, 10)
                ' A pago_prov_id of 0 means no provider payment and is stored as NULL. pago_id, by
                ' contrast, is always sent as it is, even when it is 0.
                If pago_prov_id = 0 Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = pago_prov_id
                CmdInsert = Comm.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                CmdInsert.Value = pago_id
                Comm.ExecuteNonQuery()

                ' Only a transaction started by this method is committed here; a caller's
                ' transaction stays open for its remaining commands.
                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)

            End Try
            ' The generated key is copied back, so after an insert that creates row 57 both Me.id
            ' and the return value are 57.
            Me.id = CInt(Comm.LastInsertedId)
            Return CInt(Comm.LastInsertedId)
        End Using

    End Function
    ''' <summary>
    ''' Rewrites every column of the row whose key equals id. It returns True whenever no exception
    ''' occurs, even if no row had that id, because the affected-row count is not checked.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim CmdInsert As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE precheque SET fecha_emision=?fecha_emision,vencimiento=?vencimiento,nro_cheque=?nro_cheque,banco=?banco,importe=?importe,pertenece=?pertenece,conciliacion_banco=?conciliacion_banco,conciliacion_prov=?conciliacion_prov,pago_prov_id=?pago_prov_id,pago_id=?pago_id WHERE id=?id"
                CmdInsert = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                CmdInsert.Value = id
                CmdInsert = Comm.Parameters.Add("?fecha_emision", MySqlDbType.Date, 0)
                CmdInsert.Value = fecha_emision
                CmdInsert = Comm.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                CmdInsert.Value = vencimiento
                CmdInsert = Comm.Parameters.Add("?nro_cheque", MySqlDbType.VarChar, 30)
                CmdInsert.Value = nro_cheque
                CmdInsert = Comm.Parameters.Add("?banco", MySqlDbType.VarChar, 80)
                If Me.banco = "" Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = banco
                CmdInsert = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                CmdInsert.Value = importe
                CmdInsert = Comm.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                If pertenece = "" Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = pertenece
                CmdInsert = Comm.Parameters.Add("?conciliacion_banco", MySqlDbType.Bit, 1)
                CmdInsert.Value = conciliacion_banco
                CmdInsert = Comm.Parameters.Add("?conciliacion_prov", MySqlDbType.Bit, 1)
                CmdInsert.Value = conciliacion_prov
                CmdInsert = Comm.Parameters.Add("?pago_prov_id", MySqlDbType.UInt32, 10)
                If pago_prov_id = 0 Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = pago_prov_id
                CmdInsert = Comm.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                CmdInsert.Value = pago_id
                Comm.ExecuteNonQuery()

                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Insert-or-update keyed on id. If id is 0 it is sent as NULL so the database picks the key,
    ''' as in Insert. If a row with that id already exists, ON DUPLICATE KEY UPDATE overwrites all
    ''' of its other columns with this object's values.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim CmdInsert As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO precheque (id,fecha_emision,vencimiento,nro_cheque,banco,importe,pertenece,conciliacion_banco,conciliacion_prov,pago_prov_id,pago_id) VALUES " &
                                   "(?id,?fecha_emision,?vencimiento,?nro_cheque,?banco,?importe,?pertenece,?conciliacion_banco,?conciliacion_prov,?pago_prov_id,?pago_id)" & vbCrLf &
                                   " ON DUPLICATE KEY UPDATE fecha_emision=?fecha_emision,vencimiento=?vencimiento,nro_cheque=?nro_cheque,banco=?banco,importe=?importe,pertenece=?pertenece,conciliacion_banco=?conciliacion_banco,conciliacion_prov=?conciliacion_prov,pago_prov_id=?pago_prov_id,pago_id=?pago_id"
                CmdInsert = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' Sending NULL instead of 0 keeps the zero default of a new object from being
                ' written as a literal key.
                If id = 0 Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = id
                CmdInsert = Comm.Parameters.Add("?fecha_emision", MySqlDbType.Date, 0)
                CmdInsert.Value = fecha_emision
                CmdInsert = Comm.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                CmdInsert.Value = vencimiento
                CmdInsert = Comm.Parameters.Add("?nro_cheque", MySqlDbType.VarChar, 30)
                CmdInsert.Value = nro_cheque
                CmdInsert = Comm.Parameters.Add("?banco", MySqlDbType.VarChar, 80)
                If Me.banco = "" Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = banco
                CmdInsert = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                CmdInsert.Value = importe
                CmdInsert = Comm.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                If pertenece = "" Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = pertenece
                CmdInsert = Comm.Parameters.Add("?conciliacion_banco", MySqlDbType.Bit, 1)
                CmdInsert.Value = conciliacion_banco
                CmdInsert = Comm.Parameters.Add("?conciliacion_prov", MySqlDbType.Bit, 1)
                CmdInsert.Value = conciliacion_prov
                CmdInsert = Comm.Parameters.Add("?pago_prov_id", MySqlDbType.UInt32, 10)
                If pago_prov_id = 0 Then CmdInsert.Value = DBNull.Value Else CmdInsert.Value = pago_prov_id
                CmdInsert = Comm.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                CmdInsert.Value = pago_id
                Comm.ExecuteNonQuery()

                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)

            End Try
            ' Only a positive LastInsertedId replaces id, so an existing id is kept when the
            ' driver reports 0. The raw value is still returned, so a 0 from this function does
            ' not mean the row is missing.
            If Comm.LastInsertedId > 0 Then Me.id = CInt(Comm.LastInsertedId)
            Return CInt(Comm.LastInsertedId)
        End Using

    End Function

    ''' <summary>
    ''' Deletes the row matching id and returns True whenever no exception occurs, including when no
    ''' row matched. The object's fields, id included, stay unchanged afterwards.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim CmdInsert As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM precheque WHERE id=?id"
                Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                Comm.ExecuteNonQuery()

                If _tran Is Nothing Then Trans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Trans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


End Class
