' Maps rows of the gift_card_movimiento table to objects and back. The two shared list loaders and
' the single-row filler all select the CAMPOS column list and pass each DataRow through
' CargarFila. Insert and Delete each write one row, either inside their own transaction or inside
' one the caller supplies. GiftCard and Usuario resolve their related objects from gift_card_id
' and usuario_id on first read, then cache them.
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
    ''' EstadoFila is copied by Clone, but the constructor never sets it and no query here reads or
    ''' writes it, so it only holds whatever the caller assigns.
    ''' </summary>
    Public Property EstadoFila As Char


    Public Sub New()
        id = 0
        gift_card_id = 0
        tipo = ""
        importe = 0.0
        saldo = 0.0
        ' The date default comes from dbCOLUMNS.getDefaultValue, the same value CargarFila uses
        ' for a NULL fechahora, so a new object and a row with a NULL date hold the same date.
        fechahora = CType(dbCOLUMNS.getDefaultValue(GetType(Date)), Date)
        sucursal_id = 0
        usuario_id = 0
        proceso_id = 0
        pago_id = 0
        observacion = ""
    End Sub

    ''' <summary>
    ''' Copies the column fields and EstadoFila only. The cached GiftCard and Usuario are not
    ''' carried over, so the clone looks them up again on first access.
    ''' </summary>
    Public Function Clone() As gift_card_movimiento
        Dim O As New gift_card_movimiento
        With O
            .id = id
            .gift_card_id = gift_card_id
            .tipo = tipo
            .importe = importe
            .saldo = saldo
            .fechahora = fechahora
            .sucursal_id = sucursal_id
            .usuario_id = usuario_id
            .proceso_id = proceso_id
            .pago_id = pago_id
            .observacion = observacion
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    Private _GiftCard As gift_card
    ''' <summary>
    ''' On first read, creates an empty gift_card and fills it through the session connection only
    ''' when gift_card_id is positive, so an id of 0 yields a blank card. The result is cached, so
    ''' changing gift_card_id later does not reload it unless the property is first set to Nothing.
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

    Private _Usuario As usuario
    ''' <summary>
    ''' Looks up usuario_id in the in-memory ClsEnumerados user list, not the database. When no user
    ''' matches, a blank usuario is cached, and later reads return that same blank object even if
    ''' the list gains the user.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                If _Usuario Is Nothing Then _Usuario = New usuario
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' The m alias must match the "gift_card_movimiento m" used in every SELECT here. The DataTable
    ''' columns carry the bare names (id, tipo, ...) that CargarFila reads, so a new column must be
    ''' added to both lists.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "m.id,m.gift_card_id,m.tipo,m.importe,m.saldo,m.fechahora," & _
                    "m.sucursal_id,m.usuario_id,m.proceso_id,m.pago_id,m.observacion"
        End Get
    End Property

    ''' <summary>
    ''' Returns every movement of one card, ordered by fechahora then id. For example, two movements
    ''' at the same instant with ids 8 and 5 come back as 5, then 8. An unknown card id gives an
    ''' empty list, never Nothing. The data adapter opens a closed connection for the fill and
    ''' closes it again.
    ''' </summary>
    Public Shared Function FillListByGiftCard(giftCardId As Integer,
                                              ByRef _Conexion As MySqlConnection) As List(Of gift_card_movimiento)
        Using oCmd As New MySqlCommand
            Dim Lista As New List(Of gift_card_movimiento)
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card_movimiento m" & vbCrLf
                .CommandText &= " WHERE m.gift_card_id = ?gift_card_id ORDER BY m.fechahora, m.id"
                .Parameters.AddWithValue("?gift_card_id", giftCardId)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                SDA.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Works like the card loader but filters on proceso_id and orders by id alone, so movements of
    ''' one process come back in key order.
    ''' </summary>
    Public Shared Function FillListByProceso(procesoId As Integer,
                                              ByRef _Conexion As MySqlConnection) As List(Of gift_card_movimiento)
        Using oCmd As New MySqlCommand
            Dim Lista As New List(Of gift_card_movimiento)
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card_movimiento m" & vbCrLf
                .CommandText &= " WHERE m.proceso_id = ?proceso_id ORDER BY m.id"
                .Parameters.AddWithValue("?proceso_id", procesoId)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                SDA.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty table leaves Lista untouched. Rows are appended in the order the query returned
    ''' them, so the ORDER BY clauses of the callers decide the list order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of gift_card_movimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim I As New gift_card_movimiento
                CargarFila(Fila, I)
                Lista.Add(I)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every NULL column falls back to the constructor's value (0, an empty string or the dbCOLUMNS
    ''' date default), so no field keeps a value from an earlier load of the same object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gift_card_movimiento)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If
        If Fila("gift_card_id") IsNot DBNull.Value Then
            O.gift_card_id = CType(Fila("gift_card_id"), Integer)
        Else
            O.gift_card_id = 0
        End If
        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = CType(Fila("tipo"), String)
        Else
            O.tipo = ""
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CType(Fila("importe"), Decimal)
        Else
            O.importe = 0.0
        End If
        If Fila("saldo") IsNot DBNull.Value Then
            O.saldo = CType(Fila("saldo"), Decimal)
        Else
            O.saldo = 0.0
        End If
        If Fila("fechahora") IsNot DBNull.Value Then
            O.fechahora = CType(Fila("fechahora"), Date)
        Else
            O.fechahora = CType(dbCOLUMNS.getDefaultValue(GetType(Date)), Date)
        End If
        If Fila("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = CType(Fila("sucursal_id"), Integer)
        Else
            O.sucursal_id = 0
        End If
        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = CType(Fila("usuario_id"), Integer)
        Else
            O.usuario_id = 0
        End If
        If Fila("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = CType(Fila("proceso_id"), Integer)
        Else
            O.proceso_id = 0
        End If
        If Fila("pago_id") IsNot DBNull.Value Then
            O.pago_id = CType(Fila("pago_id"), Integer)
        Else
            O.pago_id = 0
        End If
        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = CType(Fila("observacion"), String)
        Else
            O.observacion = ""
        End If
    End Sub

    ''' <summary>
    ''' Fills the current instance in place. If no row has this id, the object keeps its existing
    ''' values instead of being reset.
    ''' </summary>
    Public Sub FillBygift_card_movimiento(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using oCmd As New MySqlCommand
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card_movimiento m WHERE m.id=?id"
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
    ''' Without _tran, opens its own transaction and commits or rolls back around the single INSERT.
    ''' With _tran, it only joins that transaction and leaves committing to the caller. The
    ''' connection is opened if needed and left open. On success the new key is stored in id and
    ''' returned.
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
                        .CommandText = "INSERT INTO gift_card_movimiento (gift_card_id,tipo,importe,saldo,fechahora," & _
                                       "sucursal_id,usuario_id,proceso_id,pago_id,observacion)" & vbCrLf & _
                                       " VALUES (?gift_card_id,?tipo,?importe,?saldo,?fechahora," & _
                                       "?sucursal_id,?usuario_id,?proceso_id,?pago_id,?observacion)"
                        Parameter = .Parameters.Add("?gift_card_id", MySqlDbType.UInt32, 10)
                        Parameter.Value = gift_card_id
                        Parameter = .Parameters.Add("?tipo", MySqlDbType.VarChar, 15)
                        Parameter.Value = tipo
                        Parameter = .Parameters.Add("?importe", MySqlDbType.Decimal, 16)
                        Parameter.Value = importe
                        Parameter = .Parameters.Add("?saldo", MySqlDbType.Decimal, 16)
                        Parameter.Value = saldo
                        Parameter = .Parameters.Add("?fechahora", MySqlDbType.DateTime)
                        Parameter.Value = fechahora
                        Parameter = .Parameters.Add("?sucursal_id", MySqlDbType.UInt32, 10)
                        Parameter.Value = sucursal_id
                        Parameter = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                        Parameter.Value = usuario_id
                        Parameter = .Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                        Parameter.Value = proceso_id
                        Parameter = .Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                        ' A pago_id of 0 is written as NULL, so a movement with no payment stores
                        ' no pago reference: 0 stores NULL, 57 stores 57. The other ids are
                        ' written as given, zeros included.
                        If pago_id = 0 Then
                            Parameter.Value = DBNull.Value
                        Else
                            Parameter.Value = pago_id
                        End If
                        Parameter = .Parameters.Add("?observacion", MySqlDbType.VarChar, 255)
                        Parameter.Value = observacion
                        .ExecuteNonQuery()
                        If _tran Is Nothing Then Tran.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then Tran.Rollback()
                        ' The rethrow keeps only the message, so callers get a plain Exception
                        ' without the original type or stack trace. id stays unchanged because the
                        ' assignment below is skipped.
                        Throw New Exception(ex.Message)
                    End Try
                    ' LastInsertedId is a Long and is narrowed to Integer for both id and the
                    ' return value.
                    id = .LastInsertedId
                    Return .LastInsertedId
                End With
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes by the current id, using the same own-or-caller transaction rule as Insert. Returns
    ''' True whenever no exception occurs, including when no row matched.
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
                        .CommandText = "DELETE FROM gift_card_movimiento WHERE id=?id"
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
