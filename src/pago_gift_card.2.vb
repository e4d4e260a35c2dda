' Stores links between a payment and a gift card in the pago_gift_card table. FillBypago_gift_card
' and FillByPago read one row through CargarFila into the current instance. Insert and Delete
' write with the same own-or-caller transaction rule: they commit themselves only when no
' transaction is passed in. GiftCard loads its card from gift_card_id on first read, while Pago
' only ever returns an assigned or blank pago.
Imports MySql.Data.MySqlClient

Public Class pago_gift_card
    Public Property id As Integer

    Public Property pago_id As Integer

    Public Property gift_card_id As Integer

    Public Property EstadoFila As Char


    Public Sub New()
        id = 0
        pago_id = 0
        gift_card_id = 0
    End Sub

    Public Function Clone() As pago_gift_card
        Dim O As New pago_gift_card
        With O
            .id = id
            .pago_id = pago_id
            .gift_card_id = gift_card_id
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    Private _GiftCard As gift_card
    ''' <summary>
    ''' Loads through the session connection only when gift_card_id is positive, then caches the
    ''' card, so later changes to gift_card_id are not reflected.
    ''' </summary>
    Public Property GiftCard As gift_card
        Get
            If _GiftCard Is Nothing Then
                _GiftCard = New gift_card
                If gift_card_id > 0 Then
                    _GiftCard.FillBygift_card(gift_card_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _GiftCard
        End Get
        Set(value As gift_card)
            _GiftCard = value
        End Set
    End Property

    Private _Pago As pago
    ''' <summary>
    ''' Never reads pago_id. Returns whatever pago was assigned, or creates and caches an empty one.
    ''' </summary>
    Public Property Pago As pago
        Get
            If _Pago Is Nothing Then
                _Pago = New pago
            End If
            Return _Pago
        End Get
        Set(value As pago)
            _Pago = value
        End Set
    End Property

    ''' <summary>
    ''' The p alias matches both SELECTs. The bare column names it yields are the ones CargarFila
    ''' reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.pago_id,p.gift_card_id"
        End Get
    End Property

    ''' <summary>
    ''' NULL columns fall back to 0, the constructor's value, so a reload never keeps an old id.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_gift_card)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If
        If Fila("pago_id") IsNot DBNull.Value Then
            O.pago_id = CType(Fila("pago_id"), Integer)
        Else
            O.pago_id = 0
        End If
        If Fila("gift_card_id") IsNot DBNull.Value Then
            O.gift_card_id = CType(Fila("gift_card_id"), Integer)
        Else
            O.gift_card_id = 0
        End If
    End Sub

    ''' <summary>
    ''' If no row matches, the instance keeps its current values.
    ''' </summary>
    Public Sub FillBypago_gift_card(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using oCmd As New MySqlCommand
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_gift_card p WHERE p.id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DA As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Only the first returned row is loaded. The query has no ORDER BY, so when one payment has
    ''' several links, the query does not fix which one is chosen. If nothing matches, the instance
    ''' is left unchanged.
    ''' </summary>
    Public Sub FillByPago(pagoId As Integer, ByRef _Conexion As MySqlConnection)
        Using oCmd As New MySqlCommand
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_gift_card p WHERE p.pago_id=?pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", pagoId)
                Dim DA As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Both ids are written as given, zero included. On success, id receives the new key, narrowed
    ''' from LastInsertedId's Long, and the same value is returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction

        Using oCmd As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                oCmd.Transaction = Tran
                oCmd.Connection = _Conexion
                With oCmd
                    Try
                        .CommandText = "INSERT INTO pago_gift_card (pago_id,gift_card_id) VALUES (?pago_id,?gift_card_id)"
                        Parameter = .Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                        Parameter.Value = pago_id
                        Parameter = .Parameters.Add("?gift_card_id", MySqlDbType.UInt32, 10)
                        Parameter.Value = gift_card_id
                        .ExecuteNonQuery()
                        ' Commits only a transaction opened here; a caller's transaction stays
                        ' open for further statements.
                        If _tran Is Nothing Then Tran.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then Tran.Rollback()
                        ' Only the message survives the rethrow, and id is not updated because the
                        ' assignment below is skipped.
                        Throw New Exception(ex.Message)
                    End Try
                    id = .LastInsertedId
                    Return .LastInsertedId
                End With
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Removes the link by the current id. Returns True on any run without an exception, even if no
    ''' row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction

        Using oCmd As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                oCmd.Transaction = Tran
                oCmd.Connection = _Conexion
                With oCmd
                    Try
                        .CommandText = "DELETE FROM pago_gift_card WHERE id=?id"
                        Parameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                        Parameter.Value = id
                        .ExecuteNonQuery()
                        If _tran Is Nothing Then Tran.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then Tran.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                    Return True
                End With
            Finally
            End Try
        End Using
    End Function
End Class
