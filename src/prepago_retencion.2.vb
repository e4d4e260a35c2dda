' Maps rows of the MySQL table prepago_retencion to objects and writes them back. Reads either
' build lists (FillList, FillListByRetencion) or load one row into the current instance
' (FillByPrefactura_Pago, FillByprepago_retencion). Every read goes through CargarFila, which
' turns null columns into the same defaults the constructor sets. The four write methods open the
' connection if it is closed and either join the caller's transaction or run in one of their own.
' The related retencion and prefactura_pago objects are resolved lazily from the two foreign-key
' ids and then cached.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class prepago_retencion

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Private _fecha As Date
    Public Property fecha() As Date
        Get
            Return _fecha
        End Get
        Set(value As Date)
            _fecha = value
        End Set
    End Property

    Private _nro_retencion As String
    Public Property nro_retencion() As String
        Get
            Return _nro_retencion
        End Get
        Set(value As String)
            _nro_retencion = value
        End Set
    End Property

    Private _importe_retenido As Decimal
    Public Property importe_retenido() As Decimal
        Get
            Return _importe_retenido
        End Get
        Set(value As Decimal)
            _importe_retenido = value
        End Set
    End Property

    Private _importe_neto As Decimal
    Public Property importe_neto() As Decimal
        Get
            Return _importe_neto
        End Get
        Set(value As Decimal)
            _importe_neto = value
        End Set
    End Property

    Private _prefactura_pago_id As Integer
    Public Property prefactura_pago_id() As Integer
        Get
            Return _prefactura_pago_id
        End Get
        Set(value As Integer)
            _prefactura_pago_id = value
        End Set
    End Property

    Private _retencion_id As Integer
    Public Property retencion_id() As Integer
        Get
            Return _retencion_id
        End Get
        Set(value As Integer)
            _retencion_id = value
        End Set
    End Property

    ''' <summary>
    ''' Row-state marker that is not among the CAMPOS columns, so no query here reads or writes it.
    ''' Only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Retencion As retencion
    Public Property Retencion As retencion
        Get
            ' Lazy lookup. The first read starts from a blank retencion and, when retencion_id is
            ' positive, replaces it with the match from the shared list held by
            ' ClsEnumerados.Instancia. The result is cached, so changing retencion_id afterwards
            ' does not refresh it unless the property is first set to Nothing.
            If _Retencion Is Nothing Then
                _Retencion = New retencion

                If _retencion_id > 0 Then
                    Dim Ot = ClsEnumerados.Instancia.lstRetencion.Find(Function(x) x.id = _retencion_id)
                    ' If no entry in the list has this id, the blank retencion stays cached. An id
                    ' of 0 or less gets the same blank object.
                    If Not Ot Is Nothing Then _Retencion = Ot
                End If
            End If
            Return _Retencion
        End Get
        Set(value As retencion)
            _Retencion = value
        End Set
    End Property

    Private _Prefactura_pago As prefactura_pago
    Public Property Prefactura_pago() As prefactura_pago
        Get
            ' Same caching pattern as Retencion, but it loads from the database through the
            ' session connection on the first read. For example, prefactura_pago_id = 0 yields an
            ' empty prefactura_pago without a query.
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If _prefactura_pago_id > 0 Then _Prefactura_pago.FillByprefactura_pago(_prefactura_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Prefactura_pago
        End Get
        Set(value As prefactura_pago)
            _Prefactura_pago = value
        End Set
    End Property

    ''' <summary>
    ''' Column list aliased to p and used by every SELECT here. CargarFila reads the same column
    ''' names, so a new column has to be added here, in CargarFila and in the write statements
    ''' together.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.fecha,p.nro_retencion,p.importe_retenido,p.importe_neto,p.prefactura_pago_id,p.retencion_id"
        End Get
    End Property

    Public Sub New()
        id = 0
        ' The string is converted implicitly to a Date and serves as the "no date" value.
        ' CargarFila uses the same value for a null fecha.
        fecha = "1900-01-01 00:00:00"
        nro_retencion = ""
        importe_retenido = 0
        importe_neto = 0
        prefactura_pago_id = 0
        retencion_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached Retencion and Prefactura_pago are
    ''' not copied, so the clone resolves them again from its ids on first access.
    ''' </summary>
    Public Function Clone() As prepago_retencion
        Dim Est As New prepago_retencion With {
         .id = id,
         .fecha = fecha,
         .nro_retencion = nro_retencion,
         .importe_retenido = importe_retenido,
         .importe_neto = importe_neto,
         .prefactura_pago_id = prefactura_pago_id,
         .retencion_id = retencion_id,
         .EstadoFila = EstadoFila
        }
        Return Est
    End Function

    ''' <summary>
    ''' Returns every row in the table with no ORDER BY, so list order is whatever the server
    ''' returns. An empty table gives an empty list. The connection is not opened here; the data
    ''' adapter's Fill opens a closed connection itself for the duration of the query.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prepago_retencion)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of prepago_retencion)
            With Comm
                .CommandText = "SELECT " & prepago_retencion.CAMPOS() & " FROM prepago_retencion p"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByRetencion(retencion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prepago_retencion)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of prepago_retencion)
            With Comm
                ' The vbCrLf keeps the WHERE clause separated from the table alias when the two
                ' strings are joined.
                .CommandText = "SELECT " & prepago_retencion.CAMPOS() & " FROM prepago_retencion p" & vbCrLf
                .CommandText &= "WHERE retencion_id = ?retencion_id"
                .Parameters.AddWithValue("?retencion_id", retencion_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads the first row returned for this prefactura_pago_id into this instance. Without an
    ''' ORDER BY, the chosen row is not fixed when several rows share the id. When no row matches,
    ''' the instance keeps its current values unchanged.
    ''' </summary>
    Public Sub FillByPrefactura_Pago(prefactura_pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand()
            With Comm
                .CommandText = "SELECT " & prepago_retencion.CAMPOS() & " FROM prepago_retencion p WHERE prefactura_pago_id=?prefactura_pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("prefactura_pago_id", prefactura_pago_id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prepago_retencion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                ' Each row gets its own new instance, so list entries never share state.
                Dim Mod_entity As New prepago_retencion
                CargarFila(Fila, Mod_entity)
                Lista.Add(Mod_entity)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one DataRow into O column by column, falling back to the constructor's defaults for
    ''' null values. For example, a null importe_neto becomes 0 and a null fecha becomes the
    ''' 1900-01-01 sentinel. Non-null values are assigned through VB's implicit conversion from
    ''' Object. fecha is round-tripped through ToString and Date.Parse, so it depends on the current
    ''' culture's date format.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_retencion)
        If Not Fila("id") Is DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Not Fila("fecha") Is DBNull.Value Then O.fecha = Date.Parse(Fila("fecha").ToString()) Else O.fecha = "1900-01-01 00:00:00"
        If Not Fila("nro_retencion") Is DBNull.Value Then O.nro_retencion = Fila("nro_retencion") Else O.nro_retencion = ""
        If Not Fila("importe_retenido") Is DBNull.Value Then O.importe_retenido = Fila("importe_retenido") Else O.importe_retenido = 0
        If Not Fila("importe_neto") Is DBNull.Value Then O.importe_neto = Fila("importe_neto") Else O.importe_neto = 0
        If Not Fila("prefactura_pago_id") Is DBNull.Value Then O.prefactura_pago_id = Fila("prefactura_pago_id") Else O.prefactura_pago_id = 0
        If Not Fila("retencion_id") Is DBNull.Value Then O.retencion_id = Fila("retencion_id") Else O.retencion_id = 0
    End Sub

    ''' <summary>
    ''' Lookup by primary key. If the id does not exist, nothing is assigned and the instance keeps
    ''' its previous values.
    ''' </summary>
    Public Sub FillByprepago_retencion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand()
            With Comm
                .CommandText = "SELECT " & prepago_retencion.CAMPOS() & " FROM prepago_retencion p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts this object, including the id column, and returns the new id. When id is 0 on an
    ''' AUTO_INCREMENT column, MySQL generates the key, and LastInsertedId reports it afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim _tranLoc As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened if needed but never closed here, so the caller owns its
            ' lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' When no transaction is passed in, this method begins one and owns its commit and
            ' rollback. When one is passed in, both are left to the caller, so several saves can
            ' succeed or fail together.
            If _tran Is Nothing Then
                _tranLoc = _Conexion.BeginTransaction
            Else
                _tranLoc = _tran
            End If
            cmd.Transaction = _tranLoc
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO prepago_retencion (id,fecha,nro_retencion,importe_retenido,importe_neto,prefactura_pago_id,retencion_id) VALUES (?id,?fecha,?nro_retencion,?importe_retenido,?importe_neto,?prefactura_pago_id,?retencion_id)"
                Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parameter.Value = id
                ' MySqlDbType.Date sends the date, so any time part of fecha is not kept by this
                ' column type.
                Parameter = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                Parameter.Value = fecha
                Parameter = cmd.Parameters.Add("?nro_retencion", MySqlDbType.VarChar, 20)
                Parameter.Value = nro_retencion
                Parameter = cmd.Parameters.Add("?importe_retenido", MySqlDbType.Decimal, 9)
                Parameter.Value = importe_retenido
                Parameter = cmd.Parameters.Add("?importe_neto", MySqlDbType.Decimal, 9)
                Parameter.Value = importe_neto
                Parameter = cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10)
                Parameter.Value = prefactura_pago_id
                Parameter = cmd.Parameters.Add("?retencion_id", MySqlDbType.UInt32, 10)
                Parameter.Value = retencion_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tranLoc.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLoc.Rollback()
                ' Callers receive a plain Exception carrying only the message text, so the
                ' original exception type and inner details do not reach them.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when no exception was thrown, so id changes only after a successful
            ' insert. LastInsertedId is a Long and is narrowed into the Integer property.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id equals this object's id. The affected-row count
    ''' from ExecuteNonQuery is not checked, so it returns True even when no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim _tranLoc As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _tranLoc = _Conexion.BeginTransaction
            Else
                _tranLoc = _tran
            End If
            cmd.Transaction = _tranLoc
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE prepago_retencion SET fecha=?fecha,nro_retencion=?nro_retencion,importe_retenido=?importe_retenido,importe_neto=?importe_neto,prefactura_pago_id=?prefactura_pago_id,retencion_id=?retencion_id WHERE id=?id"
                ' Parameters are matched by name, so adding ?id before the SET values does not
                ' matter.
                Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parameter.Value = id
                Parameter = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                Parameter.Value = fecha
                Parameter = cmd.Parameters.Add("?nro_retencion", MySqlDbType.VarChar, 20)
                Parameter.Value = nro_retencion
                Parameter = cmd.Parameters.Add("?importe_retenido", MySqlDbType.Decimal, 9)
                Parameter.Value = importe_retenido
                Parameter = cmd.Parameters.Add("?importe_neto", MySqlDbType.Decimal, 9)
                Parameter.Value = importe_neto
                Parameter = cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10)
                Parameter.Value = prefactura_pago_id
                Parameter = cmd.Parameters.Add("?retencion_id", MySqlDbType.UInt32, 10)
                Parameter.Value = retencion_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tranLoc.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLoc.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Insert-or-update in one statement. If the insert hits an existing key, ON DUPLICATE KEY
    ''' UPDATE rewrites the other six columns of that row instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim _tranLoc As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _tranLoc = _Conexion.BeginTransaction
            Else
                _tranLoc = _tran
            End If
            cmd.Transaction = _tranLoc
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO prepago_retencion (id,fecha,nro_retencion,importe_retenido,importe_neto,prefactura_pago_id,retencion_id) VALUES (?id,?fecha,?nro_retencion,?importe_retenido,?importe_neto,?prefactura_pago_id,?retencion_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fecha=?fecha,nro_retencion=?nro_retencion,importe_retenido=?importe_retenido,importe_neto=?importe_neto,prefactura_pago_id=?prefactura_pago_id,retencion_id=?retencion_id"
                Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parameter.Value = id
                Parameter = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                Parameter.Value = fecha
                Parameter = cmd.Parameters.Add("?nro_retencion", MySqlDbType.VarChar, 20)
                Parameter.Value = nro_retencion
                Parameter = cmd.Parameters.Add("?importe_retenido", MySqlDbType.Decimal, 9)
                Parameter.Value = importe_retenido
                Parameter = cmd.Parameters.Add("?importe_neto", MySqlDbType.Decimal, 9)
                Parameter.Value = importe_neto
                Parameter = cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10)
                Parameter.Value = prefactura_pago_id
                Parameter = cmd.Parameters.Add("?retencion_id", MySqlDbType.UInt32, 10)
                Parameter.Value = retencion_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tranLoc.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLoc.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' A positive LastInsertedId replaces id, for example a new row given 57 makes id 57.
            ' When the server reports 0, the id already on the object is kept, so the return value
            ' is the object's id either way.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Removes the row with this object's id. It returns True even if no row existed and leaves the
    ''' object's fields as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim _tranLoc As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _tranLoc = _Conexion.BeginTransaction
            Else
                _tranLoc = _tran
            End If
            cmd.Transaction = _tranLoc
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM prepago_retencion WHERE id=?id"
                Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parameter.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tranLoc.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLoc.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
