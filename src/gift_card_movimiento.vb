' Maps rows of the gift_card_movimiento table to objects and writes them back through MySQL. The
' list loaders (by card and by process) and the single-row loader by id all select the CAMPOS
' column list under alias m and pass each row to CargarFila, which turns database NULLs into 0, an
' empty string or the default date. Insert and Delete either join a transaction the caller passes
' in or open, commit and roll back their own. GiftCard and Usuario are lazy: each is resolved on
' first read and cached until the setter replaces it.
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class gift_card_movimiento
    Public Property id As Integer
    Public Property gift_card_id As Integer
    Public Property tipo As String
    Public Property importe As Decimal
    Public Property saldo As Decimal
    Public Property fechahora As Date
    Public Property sucursal_id As Integer
    Public Property usuario_id As Integer
    Public Property proceso_id As Integer
    Public Property pago_id As Integer
    Public Property observacion As String

    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, so it keeps the Char default; Clone is the
    ''' only member here that copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' On first read this creates a gift_card and fills it from the session connection only when
    ''' gift_card_id is positive. With id 0 it caches an empty gift_card. The cached object stays
    ''' even if gift_card_id changes later, until the setter replaces it.
    ''' </summary>
    Public Property GiftCard As gift_card
        Get
            If _GiftCard Is Nothing Then
                _GiftCard = New gift_card
                If Me.gift_card_id > 0 Then
                    _GiftCard.FillBygift_card(Me.gift_card_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _GiftCard
        End Get
        Set(value As gift_card)
            _GiftCard = value
        End Set
    End Property
    Private _GiftCard As gift_card

    ''' <summary>
    ''' Resolved from the in-memory list ClsEnumerados.Instancia.lst_Usuario by usuario_id, with no
    ''' query. When no user matches, an empty usuario is cached, so the getter never returns
    ''' Nothing.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me.usuario_id)
                If _Usuario Is Nothing Then _Usuario = New usuario
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    Private _Usuario As usuario
    ''' <summary>
    ''' Every SELECT in this class uses alias m with this list. CargarFila reads the same names
    ''' without the prefix, so a column added here must also be read there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "m.id,m.gift_card_id,m.tipo,m.importe,m.saldo,m.fechahora,m.sucursal_id,m.usuario_id,m.proceso_id,m.pago_id,m.observacion"
        End Get
    End Property
    Public Sub New()
        id = 0
        gift_card_id = 0
        tipo = ""
        importe = 0
        saldo = 0
        ' This uses the same default date that CargarFila substitutes for a NULL fechahora, so a
        ' new object and a loaded NULL row look alike.
        fechahora = dbCOLUMNS.getDefaultValue(GetType(Date))
        sucursal_id = 0
        usuario_id = 0
        proceso_id = 0
        pago_id = 0
        observacion = ""

    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the cached GiftCard or Usuario, so the clone
    ''' resolves those again on its first read.
    ''' </summary>
    Public Function Clone() As gift_card_movimiento
        Dim _clon As New gift_card_movimiento
        _clon.id = Me.id
        _clon.gift_card_id = Me.gift_card_id
        _clon.tipo = Me.tipo
        _clon.importe = Me.importe
        _clon.saldo = Me.saldo
        _clon.fechahora = Me.fechahora
        _clon.sucursal_id = Me.sucursal_id
        _clon.usuario_id = Me.usuario_id
        _clon.proceso_id = Me.proceso_id
        _clon.pago_id = Me.pago_id
        _clon.observacion = Me.observacion
        _clon.EstadoFila = Me.EstadoFila
        Return _clon
    End Function

    ''' <summary>
    ''' Returns every movement of one card, or an empty list when none match. Rows are ordered by
    ''' fechahora, and rows with the same timestamp fall back to id order, so a running saldo reads
    ''' in sequence.
    ''' </summary>
    Public Shared Function FillListByGiftCard(giftCardId As Integer, ByRef _Conexion As MySqlConnection) As List(Of gift_card_movimiento)
        Using cmd As New MySqlCommand
            Dim _Tabla As DataTable
            Dim _Lista As New List(Of gift_card_movimiento)



            cmd.CommandText = "SELECT " + gift_card_movimiento.CAMPOS + " FROM gift_card_movimiento m
"

            cmd.CommandText += " WHERE m.gift_card_id = ?gift_card_id ORDER BY m.fechahora, m.id"
            cmd.Parameters.AddWithValue("?gift_card_id", giftCardId)

            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            _Tabla = New DataTable
            da.Fill(_Tabla)

            gift_card_movimiento.CargarLista(_Tabla, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Collects the movements tagged with one proceso_id, ordered only by id, through the same
    ''' CargarLista path as FillListByGiftCard.
    ''' </summary>
    Public Shared Function FillListByProceso(procesoId As Integer, ByRef _Conexion As MySqlConnection) As List(Of gift_card_movimiento)
        Using cmd As New MySqlCommand
            Dim _Tabla As DataTable
            Dim _Lista As New List(Of gift_card_movimiento)



            cmd.CommandText = "SELECT " + gift_card_movimiento.CAMPOS + " FROM gift_card_movimiento m
"

            cmd.CommandText += " WHERE m.proceso_id = ?proceso_id ORDER BY m.id"
            cmd.Parameters.AddWithValue("?proceso_id", procesoId)

            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            _Tabla = New DataTable
            da.Fill(_Tabla)

            gift_card_movimiento.CargarLista(_Tabla, _Lista)
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row in table order, so the ORDER BY of the query is kept. An
    ''' empty table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of gift_card_movimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows()
                Dim O As New gift_card_movimiento
                gift_card_movimiento.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column falls back to the same value the constructor uses when it is NULL. For example,
    ''' a NULL pago_id becomes 0, which matches what Insert turns back into NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gift_card_movimiento)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("gift_card_id") IsNot DBNull.Value Then O.gift_card_id = Fila("gift_card_id") Else O.gift_card_id = 0
        If Fila("tipo") IsNot DBNull.Value Then O.tipo = Fila("tipo") Else O.tipo = ""
        If Fila("importe") IsNot DBNull.Value Then O.importe = Fila("importe") Else O.importe = 0
        If Fila("saldo") IsNot DBNull.Value Then O.saldo = Fila("saldo") Else O.saldo = 0
        If Fila("fechahora") IsNot DBNull.Value Then O.fechahora = Fila("fechahora") Else O.fechahora = dbCOLUMNS.getDefaultValue(GetType(Date))
        If Fila("sucursal_id") IsNot DBNull.Value Then O.sucursal_id = Fila("sucursal_id") Else O.sucursal_id = 0
        If Fila("usuario_id") IsNot DBNull.Value Then O.usuario_id = Fila("usuario_id") Else O.usuario_id = 0
        If Fila("proceso_id") IsNot DBNull.Value Then O.proceso_id = Fila("proceso_id") Else O.proceso_id = 0
        If Fila("pago_id") IsNot DBNull.Value Then O.pago_id = Fila("pago_id") Else O.pago_id = 0
        If Fila("observacion") IsNot DBNull.Value Then O.observacion = Fila("observacion") Else O.observacion = ""
    End Sub
    ''' <summary>
    ''' Overwrites this instance with the row whose id matches. When no row matches, every field
    ''' keeps its previous value and nothing signals the miss.
    ''' </summary>
    Sub FillBygift_card_movimiento(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            Dim DT As DataTable
            cmd.CommandText = "SELECT " + gift_card_movimiento.CAMPOS + " FROM gift_card_movimiento m WHERE m.id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            DT = New DataTable()
            da.Fill(DT)
            If DT.Rows.Count > 0 Then
                gift_card_movimiento.CargarFila(DT.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' When _tran is Nothing, this opens its own transaction on the connection and commits or rolls
    ''' it back here. Otherwise the caller owns the commit. A closed connection is opened and left
    ''' open. A failure is rethrown as a plain Exception that carries only the message, so the
    ''' original type and stack are lost.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _res As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO gift_card_movimiento (gift_card_id,tipo,importe,saldo,fechahora,sucursal_id,usuario_id,proceso_id,pago_id,observacion)
 VALUES (?gift_card_id,?tipo,?importe,?saldo,?fechahora,?sucursal_id,?usuario_id,?proceso_id,?pago_id,?observacion)"
                _res = cmd.Parameters.Add("?gift_card_id", MySqlDbType.UInt32, 10)
                _res.Value = gift_card_id
                _res = cmd.Parameters.Add("?tipo", MySqlDbType.VarChar, 15)
                _res.Value = tipo
                _res = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 16)
                _res.Value = importe
                _res = cmd.Parameters.Add("?saldo", MySqlDbType.Decimal, 16)
                _res.Value = saldo
                _res = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime)
                _res.Value = fechahora
                _res = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt32, 10)
                _res.Value = sucursal_id
                _res = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                _res.Value = usuario_id
                _res = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                _res.Value = proceso_id
                _res = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                ' A pago_id of 0 means there is no payment and is stored as NULL. CargarFila reads
                ' NULL back as 0, so the value survives a round trip.
                If pago_id = 0 Then _res.Value = DBNull.Value Else _res.Value = pago_id
                _res = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 255)
                _res.Value = observacion


                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The generated key is stored in id so that a later Delete or reload on this object
            ' targets the new row. It is also the return value.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row matching the current id and uses the same transaction ownership rule as
    ''' Insert. It returns True whenever no exception occurs, even if no row matched, for example
    ''' when id is still 0.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _res As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try

                cmd.CommandText = "DELETE FROM gift_card_movimiento WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
