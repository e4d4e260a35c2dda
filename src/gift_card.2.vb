' Models one row of the MySQL gift_card table and its life cycle of issue, consumption, reversal
' and voiding. Reads build a SELECT from CAMPOS and map each row through CargarFila, and Insert
' and Update bind values through CargarParametros. Emitir gets a free code from GenerarCodigo,
' inserts the card so that id is set, then logs an EMISION movement. Consumir, Revertir and Anular
' first run their own UPDATE, then apply the same change to the in-memory fields, then call
' RegistrarMovimiento. RegistrarMovimiento stores the new balance on a gift_card_movimiento row
' and appends that row to lstGiftCardMovimiento, and the optional transaction is passed down to
' each command and to the movement insert.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class gift_card
    Public Property id As Integer
    Public Property codigo As String
    Public Property importe_inicial As Decimal
    Public Property saldo As Decimal
    Public Property estado As String
    Public Property fechahora As Date
    Public Property vencimiento As Date
    Public Property sucursal_id As Integer
    Public Property usuario_id As Integer
    Public Property factura_linea_id As Integer
    Public Property observacion As String
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Values for estado. Consumir moves ACTIVA to CONSUMIDA once the balance reaches zero,
    ''' Revertir moves CONSUMIDA back to ACTIVA, and Anular sets ANULADA.
    ''' </summary>
    Public Const ESTADO_ACTIVA As String = "ACTIVA"
    Public Const ESTADO_CONSUMIDA As String = "CONSUMIDA"
    Public Const ESTADO_ANULADA As String = "ANULADA"

    ''' <summary>
    ''' Movement types written by RegistrarMovimiento. Emitir logs EMISION with a positive amount,
    ''' Consumir logs CONSUMO with a negative amount, Revertir logs REVERSA with a positive amount,
    ''' and Anular logs ANULACION with the negated remaining balance.
    ''' </summary>
    Public Const MOV_EMISION As String = "EMISION"
    Public Const MOV_CONSUMO As String = "CONSUMO"
    Public Const MOV_ANULACION As String = "ANULACION"
    Public Const MOV_REVERSA As String = "REVERSA"

    ''' <summary>
    ''' GenerarCodigoAlAzar picks characters only from these 27, so a 5-character code has 27^5 =
    ''' 14,348,907 possible values.
    ''' </summary>
    Private Const ALFABETO_CODIGO As String = "234679ACDEFGHJKMNPQRTUVWXYZ"
    ''' <summary>
    ''' Sets both the number of random bytes drawn and the code length. It must stay within the
    ''' 10-character size that CargarParametros gives the codigo parameter.
    ''' </summary>
    Public Const LARGO_CODIGO As Integer = 5

    ''' <summary>
    ''' Resolved lazily from the cached branch list on the first read. If no branch matches, an
    ''' empty sucursal is cached instead. Once cached, a later change to sucursal_id is not picked
    ''' up unless this property is set to Nothing.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                If _Sucursal Is Nothing Then _Sucursal = New sucursal
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Private _Sucursal As sucursal

    ''' <summary>
    ''' Same lazy lookup as Sucursal, keyed by usuario_id, with an empty usuario cached when nothing
    ''' matches.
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
    Private _Usuario As usuario

    ''' <summary>
    ''' Never returns Nothing. It holds only the movements logged through this instance by
    ''' RegistrarMovimiento, because the load methods do not fill it.
    ''' </summary>
    Public Property lstGiftCardMovimiento As List(Of gift_card_movimiento)
        Get
            If _lstGiftCardMovimiento Is Nothing Then _lstGiftCardMovimiento = New List(Of gift_card_movimiento)
            Return _lstGiftCardMovimiento
        End Get
        Set(value As List(Of gift_card_movimiento))
            _lstGiftCardMovimiento = value
        End Set
    End Property
    Private _lstGiftCardMovimiento As List(Of gift_card_movimiento)

    ''' <summary>
    ''' Every SELECT here uses the alias g with this list, and CargarFila reads each of these
    ''' columns by name, so a new column has to be added both here and there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "g.id,g.codigo,g.importe_inicial,g.saldo,g.estado,g.fechahora,g.vencimiento,g.sucursal_id,g.usuario_id,g.factura_linea_id,g.observacion"
        End Get
    End Property

    ''' <summary>
    ''' The two dates start at the date default from dbCOLUMNS. CargarParametros compares
    ''' vencimiento to that same value to decide when to write NULL.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.codigo = ""
        Me.importe_inicial = 0D
        Me.saldo = 0D
        Me.estado = ESTADO_ACTIVA
        Me.fechahora = dbCOLUMNS.getDefaultValue(GetType(Date))
        Me.vencimiento = dbCOLUMNS.getDefaultValue(GetType(Date))
        Me.sucursal_id = 0
        Me.usuario_id = 0
        Me.factura_linea_id = 0
        Me.observacion = ""
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The clone starts with no cached Sucursal,
    ''' Usuario or movement list and resolves its own on first use.
    ''' </summary>
    Public Function Clone() As gift_card
        Dim _Clon As New gift_card
        With _Clon
            .id = Me.id
            .codigo = Me.codigo
            .importe_inicial = Me.importe_inicial
            .saldo = Me.saldo
            .estado = Me.estado
            .fechahora = Me.fechahora
            .vencimiento = Me.vencimiento
            .sucursal_id = Me.sucursal_id
            .usuario_id = Me.usuario_id
            .factura_linea_id = Me.factura_linea_id
            .observacion = Me.observacion
            .EstadoFila = Me.EstadoFila
        End With
        Return _Clon
    End Function

    ''' <summary>
    ''' Loads every card with no filter and no ORDER BY, so row order is whatever the server
    ''' returns.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of gift_card)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of gift_card)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card g"
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                Call CargarLista(_Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' WHERE 1=1 lets each filter that is present simply append an AND clause. codigo is trimmed
    ''' and matched as a substring, and estado is trimmed and uppercased. The hasta date becomes
    ''' strictly less than midnight of the next day, so every time on the hasta day is included.
    ''' Results come back newest first.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional codigo As String = "", Optional estado As String = "", Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing, Optional soloConSaldo As Boolean = False) As List(Of gift_card)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of gift_card)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE 1=1" & vbCrLf
                If Not String.IsNullOrWhiteSpace(codigo) Then
                    .CommandText &= " AND g.codigo LIKE ?codigo" & vbCrLf
                    .Parameters.AddWithValue("?codigo", "%" & codigo.Trim() & "%")
                End If
                If Not String.IsNullOrWhiteSpace(estado) Then
                    .CommandText &= " AND g.estado = ?estado" & vbCrLf
                    .Parameters.AddWithValue("?estado", estado.Trim().ToUpper())
                End If
                If desde.HasValue Then
                    .CommandText &= " AND g.fechahora >= ?desde" & vbCrLf
                    .Parameters.AddWithValue("?desde", desde.Value.Date)
                End If
                If hasta.HasValue Then
                    .CommandText &= " AND g.fechahora < ?hasta" & vbCrLf
                    .Parameters.AddWithValue("?hasta", hasta.Value.Date.AddDays(1))
                End If
                If soloConSaldo Then
                    .CommandText &= " AND g.saldo > 0" & vbCrLf
                End If
                .CommandText &= " ORDER BY g.fechahora DESC"
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                Call CargarLista(_Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one gift_card to Lista per row. An empty table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of gift_card))
        If Dt.Rows.Count > 0 Then
            For Each _Row As DataRow In Dt.Rows
                Dim Obj As New gift_card
                Call CargarFila(_Row, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL column maps to a fallback value. Numeric columns take Nothing, which is 0, so a
    ''' missing id reads as 0. codigo and observacion take Nothing rather than "", estado falls back
    ''' to ACTIVA, and the dates fall back to the same default the constructor uses.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gift_card)
        If Not Fila.Item("id") Is DBNull.Value Then O.id = Fila.Item("id") Else O.id = Nothing
        If Not Fila.Item("codigo") Is DBNull.Value Then O.codigo = Fila.Item("codigo") Else O.codigo = Nothing
        If Not Fila.Item("importe_inicial") Is DBNull.Value Then O.importe_inicial = Fila.Item("importe_inicial") Else O.importe_inicial = Nothing
        If Not Fila.Item("saldo") Is DBNull.Value Then O.saldo = Fila.Item("saldo") Else O.saldo = Nothing
        If Not Fila.Item("estado") Is DBNull.Value Then O.estado = Fila.Item("estado") Else O.estado = ESTADO_ACTIVA
        If Not Fila.Item("fechahora") Is DBNull.Value Then O.fechahora = Fila.Item("fechahora") Else O.fechahora = dbCOLUMNS.getDefaultValue(GetType(Date))
        If Not Fila.Item("vencimiento") Is DBNull.Value Then O.vencimiento = Fila.Item("vencimiento") Else O.vencimiento = dbCOLUMNS.getDefaultValue(GetType(Date))
        If Not Fila.Item("sucursal_id") Is DBNull.Value Then O.sucursal_id = Fila.Item("sucursal_id") Else O.sucursal_id = Nothing
        If Not Fila.Item("usuario_id") Is DBNull.Value Then O.usuario_id = Fila.Item("usuario_id") Else O.usuario_id = Nothing
        If Not Fila.Item("factura_linea_id") Is DBNull.Value Then O.factura_linea_id = Fila.Item("factura_linea_id") Else O.factura_linea_id = Nothing
        If Not Fila.Item("observacion") Is DBNull.Value Then O.observacion = Fila.Item("observacion") Else O.observacion = Nothing
    End Sub

    ''' <summary>
    ''' Fills Me from the row whose id matches. If no row matches, every field keeps its current
    ''' value, so a fresh instance still reports id 0.
    ''' </summary>
    Public Sub FillBygift_card(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE g.id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Da As New MySqlDataAdapter(Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    Call CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Null becomes "", and the code is trimmed and uppercased before an exact match. When nothing
    ''' is found id stays 0, which vPuedeUsarse and vMotivoNoUsable treat as a card that does not
    ''' exist.
    ''' </summary>
    Public Sub FillByCodigo(codigoBuscado As String, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE g.codigo=?codigo"
                .Connection = _Conexion
                .Parameters.AddWithValue("?codigo", (If(codigoBuscado, "")).Trim().ToUpper())
                Dim _Da As New MySqlDataAdapter(Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    Call CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Opens the connection if needed. With no _tran it creates, commits or rolls back its own
    ''' transaction. With a caller's transaction it leaves commit and rollback to the caller. Any
    ''' failure is rethrown as a new Exception that carries only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim sqlParam As New MySqlParameter
        Dim TransLocal As MySqlTransaction
        Using Com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then TransLocal = _Conexion.BeginTransaction Else TransLocal = _tran
            Com.Transaction = TransLocal
            Com.Connection = _Conexion
            Try
                Com.CommandText = "INSERT INTO gift_card (codigo,importe_inicial,saldo,estado,fechahora,vencimiento,sucursal_id,usuario_id,factura_linea_id,observacion)" & vbCrLf &
                                  " VALUES (?codigo,?importe_inicial,?saldo,?estado,?fechahora,?vencimiento,?sucursal_id,?usuario_id,?factura_linea_id,?observacion)"
                Call CargarParametros(Com, sqlParam)
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then TransLocal.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then TransLocal.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when the insert succeeded. It sets id, which Emitir needs before it
            ' logs the EMISION movement.
            Me.id = Com.LastInsertedId
            Return Com.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Uses the same transaction rules as Insert and writes every column by id. It returns True on
    ''' success, and any failure throws rather than returning False.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim sqlParam As New MySqlParameter
        Dim TransLocal As MySqlTransaction
        Using Com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then TransLocal = _Conexion.BeginTransaction Else TransLocal = _tran
            Com.Transaction = TransLocal
            Com.Connection = _Conexion
            Try
                Com.CommandText = "UPDATE gift_card SET codigo=?codigo,importe_inicial=?importe_inicial,saldo=?saldo,estado=?estado," & vbCrLf &
                                  " fechahora=?fechahora,vencimiento=?vencimiento,sucursal_id=?sucursal_id,usuario_id=?usuario_id," & vbCrLf &
                                  " factura_linea_id=?factura_linea_id,observacion=?observacion WHERE id=?id"
                ' ?id is added here, before CargarParametros adds the other ten parameters.
                sqlParam = Com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                sqlParam.Value = id
                Call CargarParametros(Com, sqlParam)
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then TransLocal.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then TransLocal.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' sqlParam is only a scratch reference reused for each parameter. The sizes limit codigo to
    ''' 10, estado to 15 and observacion to 255 characters.
    ''' </summary>
    Private Sub CargarParametros(ByRef cmd As MySqlCommand, ByRef sqlParam As MySqlParameter)
        sqlParam = cmd.Parameters.Add("?codigo", MySqlDbType.VarChar, 10)
        sqlParam.Value = codigo
        sqlParam = cmd.Parameters.Add("?importe_inicial", MySqlDbType.Decimal, 16)
        sqlParam.Value = importe_inicial
        sqlParam = cmd.Parameters.Add("?saldo", MySqlDbType.Decimal, 16)
        sqlParam.Value = saldo
        sqlParam = cmd.Parameters.Add("?estado", MySqlDbType.VarChar, 15)
        sqlParam.Value = estado
        sqlParam = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime)
        sqlParam.Value = fechahora
        sqlParam = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date)
        ' A vencimiento still equal to the date default is stored as NULL. Emitir never sets
        ' vencimiento, so every card it issues has a NULL expiry.
        If vencimiento = dbCOLUMNS.getDefaultValue(GetType(Date)) Then
            sqlParam.Value = DBNull.Value
        Else
            sqlParam.Value = vencimiento
        End If
        sqlParam = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt32, 10)
        sqlParam.Value = sucursal_id
        sqlParam = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
        sqlParam.Value = usuario_id
        sqlParam = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10)
        sqlParam.Value = factura_linea_id
        sqlParam = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 255)
        sqlParam.Value = observacion
    End Sub

    ''' <summary>
    ''' Deletes only the gift_card row by id, using the same transaction rules as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim sqlParam As New MySqlParameter
        Dim TransLocal As MySqlTransaction
        Using Com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then TransLocal = _Conexion.BeginTransaction Else TransLocal = _tran
            Com.Transaction = TransLocal
            Com.Connection = _Conexion
            Try
                Com.CommandText = "DELETE FROM gift_card WHERE id=?id"
                sqlParam = Com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                sqlParam.Value = id
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then TransLocal.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then TransLocal.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Public ReadOnly Property vDescripcion As String
        Get
            ' Shows the code followed by the balance, formatted as currency for the current
            ' culture.
            Return String.Format("{0} - Saldo {1}", codigo, String.Format("{0:C2}", saldo))
        End Get
    End Property

    Public ReadOnly Property vPuedeUsarse As Boolean
        Get
            ' True only for a card that was loaded (id above 0), is ACTIVA and still has a
            ' positive balance.
            Return id > 0 AndAlso estado = ESTADO_ACTIVA AndAlso saldo > 0
        End Get
    End Property

    ''' <summary>
    ''' Checks run in order: not found, voided, no balance, any other state. An empty string means
    ''' the card is usable. A CONSUMIDA card with balance 0 therefore gets the no-balance message,
    ''' because the balance check comes before the state check.
    ''' </summary>
    Public ReadOnly Property vMotivoNoUsable As String
        Get
            If id = 0 Then Return "No existe ninguna gift card con ese código."
            If estado = ESTADO_ANULADA Then Return "La gift card está anulada."
            If saldo <= 0 Then Return "La gift card no tiene saldo disponible."
            If estado <> ESTADO_ACTIVA Then Return String.Format("La gift card está en estado {0}.", estado)
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Tries up to 20 random codes and checks each against the table inside the caller's
    ''' transaction. The first free code is returned, and the method throws after 20 collisions.
    ''' </summary>
    Public Shared Function GenerarCodigo(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As String
        Dim intento As Integer = 1
        Do
            Dim codigo As String = GenerarCodigoAlAzar()
            If Not ExisteCodigo(codigo, _Conexion, _tran) Then
                Return codigo
            End If
            intento += 1
        Loop While intento <= 20
        Throw New Exception("No se pudo generar un código único para la gift card. Intente nuevamente.")
    End Function

    ''' <summary>
    ''' Draws LARGO_CODIGO bytes from the cryptographic generator. Each byte Mod 27 indexes
    ''' ALFABETO_CODIGO, so byte 30 selects index 3.
    ''' </summary>
    Private Shared Function GenerarCodigoAlAzar() As String
        Dim bytes(LARGO_CODIGO - 1) As Byte
        Using random As New Security.Cryptography.RNGCryptoServiceProvider
            random.GetBytes(bytes)
        End Using
        Dim resultado As New Text.StringBuilder(LARGO_CODIGO)
        For i As Integer = 0 To LARGO_CODIGO - 1
            resultado.Append(ALFABETO_CODIGO(bytes(i) Mod ALFABETO_CODIGO.Length))
        Next
        Return resultado.ToString
    End Function

    ''' <summary>
    ''' The first query only finds the matching rows. Each card is then reloaded by id through
    ''' FillBygift_card, which runs one extra query per row.
    ''' </summary>
    Public Shared Function FillListByFacturaLinea(facturaLineaId As Integer, ByRef _Conexion As MySqlConnection) As List(Of gift_card)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of gift_card)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE g.factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", facturaLineaId)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                For Each _Row As DataRow In _Dt.Rows
                    Dim Obj As New gift_card
                    Call Obj.FillBygift_card(_Row("id"), _Conexion)
                    Lista.Add(Obj)
                Next
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An id of 0 or less returns 0 without querying. The COUNT result is converted implicitly to
    ''' Integer on return.
    ''' </summary>
    Public Shared Function CantidadEmitidasPorLinea(facturaLineaId As Integer, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        If facturaLineaId <= 0 Then Return 0
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT COUNT(*) FROM gift_card WHERE factura_linea_id = ?factura_linea_id"
            Cmd.Parameters.AddWithValue("?factura_linea_id", facturaLineaId)
            Cmd.Connection = _Conexion
            If Not _tran Is Nothing Then Cmd.Transaction = _tran
            Return Cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Exact comparison with no trimming or case change. The codes produced by GenerarCodigoAlAzar
    ''' are already uppercase.
    ''' </summary>
    Private Shared Function ExisteCodigo(codigoBuscado As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT COUNT(*) FROM gift_card WHERE codigo = ?codigo"
            Cmd.Parameters.AddWithValue("?codigo", codigoBuscado)
            Cmd.Connection = _Conexion
            If Not _tran Is Nothing Then Cmd.Transaction = _tran
            Return CInt(Cmd.ExecuteScalar) > 0
        End Using
    End Function

    ''' <summary>
    ''' The amount must be positive, and branch and user come from the session. The code is
    ''' generated before the insert, and the insert runs before the movement because the movement
    ''' needs the new id. Emitir(500, ...) gives importe_inicial 500, saldo 500 and an EMISION
    ''' movement of +500 with balance 500.
    ''' </summary>
    Public Shared Function Emitir(importe As Decimal, facturaLineaId As Integer, procesoId As Integer, fechahora As Date, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As gift_card
        If importe <= 0 Then Throw New Exception("El importe de la gift card debe ser mayor a cero.")
        Dim gc As New gift_card
        With gc
            .codigo = GenerarCodigo(_Conexion, _tran)
            .importe_inicial = importe
            .saldo = importe
            .estado = ESTADO_ACTIVA
            .fechahora = fechahora
            .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
            .usuario_id = ClsVariablesSesion.Instancia.Usuario.id
            .factura_linea_id = facturaLineaId
            .Insert(_Conexion, _tran)
        End With
        gc.RegistrarMovimiento(MOV_EMISION, importe, procesoId, 0, "", _Conexion, _tran)
        Return gc
    End Function

    ''' <summary>
    ''' A single conditional UPDATE applies the charge only if the card is ACTIVA and holds at least
    ''' importe. MySQL evaluates single-table SET assignments left to right, so estado is listed
    ''' first so that its CASE sees the balance before the deduction. With saldo 100 and importe 100
    ''' the card becomes CONSUMIDA with 0. With importe 120 no row changes.
    ''' </summary>
    Public Function Consumir(importe As Decimal, procesoId As Integer, pagoId As Integer, fechahora As Date, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        If importe <= 0 Then Throw New Exception("El importe a descontar de la gift card debe ser mayor a cero.")
        Dim filas As Integer
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "UPDATE gift_card SET estado = CASE WHEN saldo - ?importe <= 0 THEN ?consumida ELSE estado END," & vbCrLf &
                              " saldo = saldo - ?importe" & vbCrLf &
                              " WHERE id = ?id AND estado = ?activa AND saldo >= ?importe"
            Cmd.Parameters.AddWithValue("?importe", importe)
            Cmd.Parameters.AddWithValue("?consumida", ESTADO_CONSUMIDA)
            Cmd.Parameters.AddWithValue("?activa", ESTADO_ACTIVA)
            Cmd.Parameters.AddWithValue("?id", id)
            Cmd.Connection = _Conexion
            If Not _tran Is Nothing Then Cmd.Transaction = _tran
            filas = Cmd.ExecuteNonQuery()
        End Using
        ' No matched row means the card is missing, not ACTIVA or short on balance. In that case
        ' the method returns False and changes no field and logs nothing. On success the in-memory
        ' balance is reduced from its own current value.
        If filas = 0 Then Return False
        saldo -= importe
        If saldo <= 0 Then estado = ESTADO_CONSUMIDA
        ' The movement amount is negative and records pagoId. Its time comes from the session, not
        ' from the fechahora argument.
        RegistrarMovimiento(MOV_CONSUMO, -importe, procesoId, pagoId, "", _Conexion, _tran)
        Return True
    End Function

    ''' <summary>
    ''' Zero or negative amounts return quietly. The UPDATE has no state condition, so the balance
    ''' is added back in any state. Only CONSUMIDA returns to ACTIVA, and ANULADA keeps its state. A
    ''' CONSUMIDA card at 0 reverted by 30 becomes ACTIVA at 30 and logs REVERSA +30.
    ''' </summary>
    Public Sub Revertir(importe As Decimal, procesoId As Integer, observacionMov As String, fechahora As Date, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing)
        If importe <= 0 Then Exit Sub
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "UPDATE gift_card SET saldo = saldo + ?importe," & vbCrLf &
                              " estado = CASE WHEN estado = ?consumida THEN ?activa ELSE estado END" & vbCrLf &
                              " WHERE id = ?id"
            Cmd.Parameters.AddWithValue("?importe", importe)
            Cmd.Parameters.AddWithValue("?consumida", ESTADO_CONSUMIDA)
            Cmd.Parameters.AddWithValue("?activa", ESTADO_ACTIVA)
            Cmd.Parameters.AddWithValue("?id", id)
            Cmd.Connection = _Conexion
            If Not _tran Is Nothing Then Cmd.Transaction = _tran
            Cmd.ExecuteNonQuery()
        End Using
        saldo += importe
        If estado = ESTADO_CONSUMIDA Then estado = ESTADO_ACTIVA
        RegistrarMovimiento(MOV_REVERSA, importe, procesoId, 0, observacionMov, _Conexion, _tran)
    End Sub

    ''' <summary>
    ''' The balance is captured before it is zeroed, so the movement can record what was removed. A
    ''' card with saldo 45 ends as ANULADA at 0, with the reason stored in observacion and an
    ''' ANULACION movement of -45.
    ''' </summary>
    Public Sub Anular(motivo As String, fechahora As Date, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing)
        Dim saldoAnterior As Decimal = saldo
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "UPDATE gift_card SET saldo = 0, estado = ?anulada, observacion = ?observacion WHERE id = ?id"
            Cmd.Parameters.AddWithValue("?anulada", ESTADO_ANULADA)
            Cmd.Parameters.AddWithValue("?observacion", motivo)
            Cmd.Parameters.AddWithValue("?id", id)
            Cmd.Connection = _Conexion
            If Not _tran Is Nothing Then Cmd.Transaction = _tran
            Cmd.ExecuteNonQuery()
        End Using
        saldo = 0
        estado = ESTADO_ANULADA
        observacion = motivo
        ' A card with no balance left is voided without any movement row.
        If saldoAnterior > 0 Then
            RegistrarMovimiento(MOV_ANULACION, -saldoAnterior, 0, 0, motivo, _Conexion, _tran)
        End If
    End Sub

    ''' <summary>
    ''' Stores the current saldo as the balance after the movement, so each caller must update saldo
    ''' in memory before calling this. Time, branch and user come from the session. The new movement
    ''' is also appended to lstGiftCardMovimiento.
    ''' </summary>
    Private Sub RegistrarMovimiento(tipoMov As String, importeMov As Decimal, procesoId As Integer, pagoId As Integer, observacionMov As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing)
        Dim mov As New gift_card_movimiento
        With mov
            .gift_card_id = id
            .tipo = tipoMov
            .importe = importeMov
            .saldo = saldo
            .fechahora = ClsVariablesSesion.Instancia.FechaHora
            .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
            .usuario_id = ClsVariablesSesion.Instancia.Usuario.id
            .proceso_id = procesoId
            .pago_id = pagoId
            .observacion = observacionMov
            .Insert(_Conexion, _tran)
        End With
        Me.lstGiftCardMovimiento.Add(mov)
    End Sub

End Class
