' Stores the link between a payment and a gift card in the pago_gift_card table.
' FillBypago_gift_card and FillByPago load one row into the current instance through CargarFila,
' using the CAMPOS list under alias p. Insert and Delete either run inside the caller's
' transaction or open and finish their own. GiftCard is loaded lazily from the database, while
' Pago only ever yields an empty object unless one is assigned.
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class pago_gift_card
    Public Property id As Integer
    Public Property pago_id As Integer
    Public Property gift_card_id As Integer

    Public Property EstadoFila As Char
    ''' <summary>
    ''' On first read this creates a gift_card and fills it from the session connection only when
    ''' gift_card_id is positive, then caches it until replaced. A later change to gift_card_id does
    ''' not reload it.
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
    ''' Never queries the database or looks at pago_id. The first read caches an empty pago, so a
    ''' real payment must be assigned through the setter.
    ''' </summary>
    Public Property Pago As pago
        Get
            If _Pago Is Nothing Then _Pago = New pago
            Return _Pago
        End Get
        Set(value As pago)
            _Pago = value
        End Set
    End Property
    Private _Pago As pago

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.pago_id,p.gift_card_id"
        End Get
    End Property
    Public Sub New()
        id = 0
        pago_id = 0
        gift_card_id = 0
    End Sub

    ''' <summary>
    ''' Copies the ids and EstadoFila but not the cached GiftCard or Pago, which a clone rebuilds on
    ''' first read.
    ''' </summary>
    Public Function Clone() As pago_gift_card
        Dim _clon As New pago_gift_card
        _clon.id = Me.id
        _clon.pago_id = Me.pago_id
        _clon.gift_card_id = Me.gift_card_id
        _clon.EstadoFila = Me.EstadoFila
        Return _clon
    End Function

    ''' <summary>
    ''' A NULL in any of the three columns becomes 0. The column names must match CAMPOS without the
    ''' p. prefix.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_gift_card)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("pago_id") IsNot DBNull.Value Then O.pago_id = Fila("pago_id") Else O.pago_id = 0
        If Fila("gift_card_id") IsNot DBNull.Value Then O.gift_card_id = Fila("gift_card_id") Else O.gift_card_id = 0
    End Sub

    Public Sub FillBypago_gift_card(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            Dim DT As DataTable
            cmd.CommandText = "SELECT " + pago_gift_card.CAMPOS + " FROM pago_gift_card p WHERE p.id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            DT = New DataTable()
            da.Fill(DT)
            If DT.Rows.Count > 0 Then
                pago_gift_card.CargarFila(DT.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Loads only the first row returned for the payment. The query has no ORDER BY, so when
    ''' several cards share a pago_id, which row is loaded is not fixed. With no match, the instance
    ''' is left unchanged.
    ''' </summary>
    Public Sub FillByPago(pagoId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            Dim DT As DataTable
            cmd.CommandText = "SELECT " + pago_gift_card.CAMPOS + " FROM pago_gift_card p WHERE p.pago_id=?pago_id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("pago_id", pagoId)
            Dim da As New MySqlDataAdapter(cmd)
            DT = New DataTable()
            da.Fill(DT)
            If DT.Rows.Count > 0 Then
                pago_gift_card.CargarFila(DT.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Unlike gift_card_movimiento.Insert, this sends a 0 id as 0 rather than NULL. A failure is
    ''' rethrown as a plain Exception carrying only the message. A closed connection is opened and
    ''' left open.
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
                cmd.CommandText = "INSERT INTO pago_gift_card (pago_id,gift_card_id) VALUES (?pago_id,?gift_card_id)"
                cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10).Value = pago_id
                cmd.Parameters.Add("?gift_card_id", MySqlDbType.UInt32, 10).Value = gift_card_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The generated key is written into id so that Delete on this same object removes the
            ' new link.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the link by the current id and returns True whenever no exception occurs, whether or
    ''' not a row was deleted.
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

                cmd.CommandText = "DELETE FROM pago_gift_card WHERE id=?id"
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
