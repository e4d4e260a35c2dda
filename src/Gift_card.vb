' Maps rows of the gift_card table to objects and runs a gift card's life cycle: issuing,
' spending, restoring and voiding its balance. Reads go through CAMPOS, a DataTable and
' CargarFila, while Insert and Update share CargarParametros so both write the same columns.
' Emitir, Consumir, Revertir and Anular change balance and state in the database first, then
' mirror the change on the object, then call RegistrarMovimiento, which stores a
' gift_card_movimiento holding the resulting saldo and appends it to lstGiftCardMovimiento. Every
' write method takes an optional transaction so a caller can group a card change with its movement
' and other work.
Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' One instance per gift_card row; an id of 0 marks an object that was never saved or that a lookup
''' did not find.
''' </summary>
Public Class gift_card
    Private _id As Integer
    Private _codigo As String
    ''' <summary>
    ''' importe_inicial keeps the amount issued, while saldo is the remaining balance that Consumir
    ''' lowers, Revertir raises and Anular sets to zero.
    ''' </summary>
    Private _importe_inicial As Decimal
    Private _saldo As Decimal
    Private _estado As String
    Private _fechahora As DateTime
    Private _vencimiento As DateTime
    Private _sucursal_id As Integer
    Private _usuario_id As Integer
    ''' <summary>
    ''' Invoice line that issued the card; CantidadEmitidasPorLinea and FillListByFacturaLinea
    ''' search by this column.
    ''' </summary>
    Private _factura_linea_id As Integer
    Private _observacion As String
    ''' <summary>
    ''' Values stored in the estado column; ACTIVA is the only state in which vPuedeUsarse is True
    ''' and Consumir's UPDATE matches a row.
    ''' </summary>
    Public Const ESTADO_ACTIVA As String = "ACTIVA"
    Public Const ESTADO_CONSUMIDA As String = "CONSUMIDA"
    Public Const ESTADO_ANULADA As String = "ANULADA"
    ''' <summary>
    ''' Values for the movement tipo: Emitir writes EMISION, Consumir writes CONSUMO, Anular writes
    ''' ANULACION and Revertir writes REVERSA.
    ''' </summary>
    Public Const MOV_EMISION As String = "EMISION"
    Public Const MOV_CONSUMO As String = "CONSUMO"
    Public Const MOV_ANULACION As String = "ANULACION"
    Public Const MOV_REVERSA As String = "REVERSA"
    ''' <summary>
    ''' Codes are built only from these 27 characters; with LARGO_CODIGO at 5 there are 27^5 =
    ''' 14,348,907 possible codes.
    ''' </summary>
    Private Const ALFABETO_CODIGO As String = "234679ACDEFGHJKMNPQRTUVWXYZ"
    Public Const LARGO_CODIGO As Integer = 5
    Public Sub New()
        Me.id = 0
        Me.codigo = ""
        Me.importe_inicial = 0
        Me.saldo = 0
        Me.estado = ESTADO_ACTIVA
        ' fechahora and vencimiento start at the value dbCOLUMNS gives for DateTime;
        ' CargarParametros compares vencimiento with that same value to decide when to write NULL.
        Me.fechahora = CDate(dbCOLUMNS.getDefaultValue(GetType(DateTime)))
        Me.vencimiento = CDate(dbCOLUMNS.getDefaultValue(GetType(DateTime)))
        Me.sucursal_id = 0
        Me.usuario_id = 0
        Me.factura_linea_id = 0
        Me.observacion = ""
    End Sub
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property codigo() As String
        Get
            Return _codigo
        End Get
        Set(ByVal Value As String)
            _codigo = Value
        End Set
    End Property
    Public Property importe_inicial() As Decimal
        Get
            Return _importe_inicial
        End Get
        Set(ByVal Value As Decimal)
            _importe_inicial = Value
        End Set
    End Property
    Public Property saldo() As Decimal
        Get
            Return _saldo
        End Get
        Set(ByVal Value As Decimal)
            _saldo = Value
        End Set
    End Property
    Public Property estado() As String
        Get
            Return _estado
        End Get
        Set(ByVal Value As String)
            _estado = Value
        End Set
    End Property
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As Date)
            _fechahora = Value
        End Set
    End Property
    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal Value As Date)
            _vencimiento = Value
        End Set
    End Property
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal Value As Integer)
            _sucursal_id = Value
        End Set
    End Property
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_id = Value
        End Set
    End Property
    Public Property factura_linea_id() As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(ByVal Value As Integer)
            _factura_linea_id = Value
        End Set
    End Property
    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(ByVal Value As String)
            _observacion = Value
        End Set
    End Property
#Region "Propiedades Complejas"
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' Copies the column values and EstadoFila into a new object; the cached Sucursal, Usuario and
    ''' movement list are not copied, so the clone looks them up again when first read.
    ''' </summary>
    Public Function Clone() As gift_card
        Dim O As New gift_card
        O.id = Me.id
        O.codigo = Me.codigo
        O.importe_inicial = Me.importe_inicial
        O.saldo = Me.saldo
        O.estado = Me.estado
        O.fechahora = Me.fechahora
        O.vencimiento = Me.vencimiento
        O.sucursal_id = Me.sucursal_id
        O.usuario_id = Me.usuario_id
        O.factura_linea_id = Me.factura_linea_id
        O.observacion = Me.observacion
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function
    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            ' Looked up once from the shared sucursal list by sucursal_id and cached; if none
            ' matches, an empty sucursal is cached so callers never get Nothing. Later changes to
            ' sucursal_id are not reflected until the property is set.
            If _Sucursal Is Nothing Then
                _Sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                If _Sucursal Is Nothing Then _Sucursal = New sucursal
            End If
            Return _Sucursal
        End Get
        Set(ByVal Value As sucursal)
            _Sucursal = Value
        End Set
    End Property
    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            ' Same lazy, cached lookup as Sucursal, keyed on usuario_id, with an empty usuario as
            ' the fallback.
            If _Usuario Is Nothing Then
                _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                If _Usuario Is Nothing Then _Usuario = New usuario
            End If
            Return _Usuario
        End Get
        Set(ByVal Value As usuario)
            _Usuario = Value
        End Set
    End Property
    Private _lstGiftCardMovimiento As List(Of gift_card_movimiento)
    Public Property lstGiftCardMovimiento As List(Of gift_card_movimiento)
        Get
            ' Created on first read so RegistrarMovimiento can always append to it; unless a
            ' caller assigns a list, it holds only movements recorded through this object, not
            ' those already in the database.
            If _lstGiftCardMovimiento Is Nothing Then
                _lstGiftCardMovimiento = New List(Of gift_card_movimiento)
            End If
            Return _lstGiftCardMovimiento
        End Get
        Set(ByVal value As List(Of gift_card_movimiento))
            _lstGiftCardMovimiento = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Column list with the g alias used by every SELECT here; CargarFila reads these names, so a
    ''' column added here must also be read there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "g.id,g.codigo,g.importe_inicial,g.saldo,g.estado,g.fechahora,g.vencimiento,g.sucursal_id,g.usuario_id,g.factura_linea_id,g.observacion"
        End Get
    End Property
    ''' <summary>
    ''' Loads every row of the table, with no filter and no ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of gift_card)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of gift_card)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM gift_card g"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>Consulta gift cards por filtros sobre campos propios de la tabla.</summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional codigo As String = "",
                                            Optional estado As String = "", Optional desde As Date? = Nothing,
                                            Optional hasta As Date? = Nothing, Optional soloConSaldo As Boolean = False) As List(Of gift_card)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of gift_card)
            ' WHERE 1=1 lets each optional filter below be appended as an AND clause whichever of
            ' them are present.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE 1=1" & vbCrLf
            If Not String.IsNullOrWhiteSpace(codigo) Then
                ' Substring match on the trimmed text: a search for 7K finds any code containing
                ' 7K.
                cmd.CommandText &= " AND g.codigo LIKE ?codigo" & vbCrLf
                cmd.Parameters.AddWithValue("?codigo", "%" & codigo.Trim() & "%")
            End If
            If Not String.IsNullOrWhiteSpace(estado) Then
                cmd.CommandText &= " AND g.estado = ?estado" & vbCrLf
                ' Uppercased so that a lowercase argument still matches the ESTADO_ constants.
                cmd.Parameters.AddWithValue("?estado", estado.Trim().ToUpper)
            End If
            If desde.HasValue Then
                cmd.CommandText &= " AND g.fechahora >= ?desde" & vbCrLf
                ' The time of day is dropped, so desde includes its whole first day.
                cmd.Parameters.AddWithValue("?desde", desde.Value.Date)
            End If
            If hasta.HasValue Then
                cmd.CommandText &= " AND g.fechahora < ?hasta" & vbCrLf
                ' Exclusive bound on the following midnight: hasta at 15:30 on some day becomes
                ' 00:00 of the next day, so cards issued at any time on the hasta day are
                ' included.
                cmd.Parameters.AddWithValue("?hasta", hasta.Value.Date.AddDays(1))
            End If
            If soloConSaldo Then
                cmd.CommandText &= " AND g.saldo > 0" & vbCrLf
            End If
            cmd.CommandText &= " ORDER BY g.fechahora DESC"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one gift_card per row to the passed list; an empty table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of gift_card))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim Obj As New gift_card
                CargarFila(Dr, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each NULL column falls back to the value the constructor uses, so a NULL vencimiento comes
    ''' back as the default date that CargarParametros turns into NULL again.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gift_card)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("codigo") IsNot DBNull.Value Then O.codigo = Fila("codigo") Else O.codigo = ""
        If Fila("importe_inicial") IsNot DBNull.Value Then O.importe_inicial = Fila("importe_inicial") Else O.importe_inicial = 0
        If Fila("saldo") IsNot DBNull.Value Then O.saldo = Fila("saldo") Else O.saldo = 0
        If Fila("estado") IsNot DBNull.Value Then O.estado = Fila("estado") Else O.estado = ESTADO_ACTIVA
        If Fila("fechahora") IsNot DBNull.Value Then O.fechahora = Fila("fechahora") Else O.fechahora = CDate(dbCOLUMNS.getDefaultValue(GetType(DateTime)))
        If Fila("vencimiento") IsNot DBNull.Value Then O.vencimiento = Fila("vencimiento") Else O.vencimiento = CDate(dbCOLUMNS.getDefaultValue(GetType(DateTime)))
        If Fila("sucursal_id") IsNot DBNull.Value Then O.sucursal_id = Fila("sucursal_id") Else O.sucursal_id = 0
        If Fila("usuario_id") IsNot DBNull.Value Then O.usuario_id = Fila("usuario_id") Else O.usuario_id = 0
        If Fila("factura_linea_id") IsNot DBNull.Value Then O.factura_linea_id = Fila("factura_linea_id") Else O.factura_linea_id = 0
        If Fila("observacion") IsNot DBNull.Value Then O.observacion = Fila("observacion") Else O.observacion = ""
    End Sub
    ''' <summary>
    ''' Fills this instance in place; if no row has that id, the object keeps the values it already
    ''' had.
    ''' </summary>
    Public Sub FillBygift_card(ByVal IdBuscado As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE g.id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", IdBuscado)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Dr As DataRow = Dt.Rows(0)
                CargarFila(Dr, Me)
            End If
        End Using
    End Sub
    Public Sub FillByCodigo(ByVal codigoBuscado As String, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE g.codigo=?codigo"
            cmd.Connection = _Conexion
            ' Nothing is treated as an empty string, and the text is trimmed and uppercased to
            ' match generated codes, which contain only uppercase letters and digits; the match is
            ' exact, unlike FillListByFilter. With no match, id stays as it was, which for a new
            ' object is 0, so vMotivoNoUsable reports that the card does not exist.
            cmd.Parameters.AddWithValue("?codigo", (If(codigoBuscado, "")).Trim().ToUpper)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Dr As DataRow = Dt.Rows(0)
                CargarFila(Dr, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts the card and sets id from the generated key. The connection is opened if closed;
    ''' with no transaction passed, the method runs in its own and commits or rolls it back itself,
    ''' while a passed transaction is left for the caller to finish. Errors are rethrown as a new
    ''' Exception carrying the same message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim sqlParam As New MySqlParameter
        Dim TRAN As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                TRAN = _Conexion.BeginTransaction()
            Else
                TRAN = _tran
            End If
            cmd.Transaction = TRAN
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO gift_card (codigo,importe_inicial,saldo,estado,fechahora,vencimiento,sucursal_id,usuario_id,factura_linea_id,observacion)" & vbCrLf &
                                  " VALUES (?codigo,?importe_inicial,?saldo,?estado,?fechahora,?vencimiento,?sucursal_id,?usuario_id,?factura_linea_id,?observacion)"
                CargarParametros(cmd, sqlParam)
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then TRAN.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then TRAN.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when ExecuteNonQuery succeeded, since a failure rethrows first; the key
            ' is read from the same command after any commit.
            Me.id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Writes every column of the row matching id, with the same connection and transaction rules
    ''' as Insert; it returns True whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim sqlParam As New MySqlParameter
        Dim TRAN As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                TRAN = _Conexion.BeginTransaction()
            Else
                TRAN = _tran
            End If
            cmd.Transaction = TRAN
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE gift_card SET codigo=?codigo,importe_inicial=?importe_inicial,saldo=?saldo,estado=?estado," & vbCrLf &
                                  " fechahora=?fechahora,vencimiento=?vencimiento,sucursal_id=?sucursal_id,usuario_id=?usuario_id," & vbCrLf &
                                  " factura_linea_id=?factura_linea_id,observacion=?observacion WHERE id=?id"
                ' ?id is added before the shared parameters; parameters are bound by name, so this
                ' order has no effect on the statement.
                sqlParam = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                sqlParam.Value = Me.id
                CargarParametros(cmd, sqlParam)
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then TRAN.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then TRAN.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Adds one typed parameter per column except id, shared by Insert and Update; sqlParam serves
    ''' only as a scratch reference that each Add overwrites.
    ''' </summary>
    Private Sub CargarParametros(ByRef cmd As MySqlCommand, ByRef sqlParam As MySqlParameter)
        sqlParam = cmd.Parameters.Add("?codigo", MySqlDbType.VarChar, 10)
        sqlParam.Value = Me.codigo
        sqlParam = cmd.Parameters.Add("?importe_inicial", MySqlDbType.Decimal, 16)
        sqlParam.Value = Me.importe_inicial
        sqlParam = cmd.Parameters.Add("?saldo", MySqlDbType.Decimal, 16)
        sqlParam.Value = Me.saldo
        sqlParam = cmd.Parameters.Add("?estado", MySqlDbType.VarChar, 15)
        sqlParam.Value = Me.estado
        sqlParam = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime)
        sqlParam.Value = Me.fechahora
        sqlParam = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date)
        ' A vencimiento still at the constructor's default is written as NULL rather than as that
        ' date, and CargarFila maps NULL back to the default, so the value survives a save and
        ' reload.
        If Me.vencimiento = dbCOLUMNS.getDefaultValue(GetType(DateTime)) Then
            sqlParam.Value = DBNull.Value
        Else
            sqlParam.Value = Me.vencimiento
        End If
        sqlParam = cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt32, 10)
        sqlParam.Value = Me.sucursal_id
        sqlParam = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
        sqlParam.Value = Me.usuario_id
        sqlParam = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10)
        sqlParam.Value = Me.factura_linea_id
        sqlParam = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 255)
        sqlParam.Value = Me.observacion
    End Sub
    ''' <summary>
    ''' Removes the row by id with the same connection and transaction rules as Insert; movement
    ''' rows are not touched by this statement.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim sqlParam As New MySqlParameter
        Dim TRAN As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                TRAN = _Conexion.BeginTransaction()
            Else
                TRAN = _tran
            End If
            cmd.Transaction = TRAN
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM gift_card WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then TRAN.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then TRAN.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>Descripción para mostrar en selectores: código + saldo.</summary>
    Public ReadOnly Property vDescripcion As String
        Get
            ' Example: code 7KQ2M with saldo 150 gives "7KQ2M - Saldo " followed by 150 formatted
            ' as currency with two decimals in the current culture.
            Return String.Format("{0} - Saldo {1}", Me.codigo, String.Format("{0:C2}", Me.saldo))
        End Get
    End Property
    ''' <summary>Una gift card puede usarse como pago sólo si está ACTIVA y con saldo disponible.</summary>
    Public ReadOnly Property vPuedeUsarse As Boolean
        Get
            ' id > 0 excludes an object that FillByCodigo or FillBygift_card did not find.
            Return Me.id > 0 AndAlso Me.estado = ESTADO_ACTIVA AndAlso Me.saldo > 0
        End Get
    End Property
    Public ReadOnly Property vMotivoNoUsable As String
        Get
            ' Checks run in this order so an ANULADA card, whose saldo Anular sets to 0, reports
            ' being voided rather than having no balance, while a CONSUMIDA card at saldo 0
            ' reports no balance. An empty string means none of the reasons apply, which for a
            ' positive id coincides with vPuedeUsarse being True.
            If Me.id = 0 Then Return "No existe ninguna gift card con ese código."
            If Me.estado = ESTADO_ANULADA Then Return "La gift card está anulada."
            If Me.saldo <= 0 Then Return "La gift card no tiene saldo disponible."
            If Me.estado <> ESTADO_ACTIVA Then Return String.Format("La gift card está en estado {0}.", Me.estado)
            Return ""
        End Get
    End Property
    ''' <summary>Genera un código aleatorio único (sin prefijo), reintentando ante colisión.</summary>
    Public Shared Function GenerarCodigo(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As String
        ' Tries up to 20 random codes and returns the first one not found in the table; the check
        ' runs in the caller's transaction when one is given, so codes inserted earlier in that
        ' same transaction count as taken.
        For intento As Integer = 1 To 20
            Dim codigo As String = GenerarCodigoAlAzar()
            If Not ExisteCodigo(codigo, _Conexion, _tran) Then Return codigo
        Next
        ' Reached only after 20 consecutive draws all matched existing codes.
        Throw New Exception("No se pudo generar un código único para la gift card. Intente nuevamente.")
    End Function
    Private Shared Function GenerarCodigoAlAzar() As String
        Dim bytes(LARGO_CODIGO - 1) As Byte
        ' Bytes come from the cryptographic generator rather than System.Random.
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Dim sb As New System.Text.StringBuilder(LARGO_CODIGO)
        For i As Integer = 0 To LARGO_CODIGO - 1
            ' Each byte picks a character by remainder: a byte of 200 gives 200 Mod 27 = 11, the
            ' twelfth character of the alphabet, G.
            sb.Append(ALFABETO_CODIGO(bytes(i) Mod ALFABETO_CODIGO.Length))
        Next
        Return sb.ToString()
    End Function
    ''' <summary>Trae las gift cards emitidas a partir de una línea de factura.</summary>
    Public Shared Function FillListByFacturaLinea(ByVal facturaLineaId As Integer, ByRef _Conexion As MySqlConnection) As List(Of gift_card)
        ' Collects the matching ids, then reloads each card through FillBygift_card, so n matching
        ' cards cost n + 1 queries; the list comes back in the order the database returned the
        ' rows.
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of gift_card)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM gift_card g WHERE g.factura_linea_id = ?factura_linea_id"
            cmd.Parameters.AddWithValue("?factura_linea_id", facturaLineaId)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            For Each Dr As DataRow In Dt.Rows
                Dim Obj As New gift_card
                Obj.FillBygift_card(CInt(Dr("id")), _Conexion)
                Lista.Add(Obj)
            Next
            Return Lista
        End Using
    End Function
    ''' <summary>Cantidad de gift cards ya emitidas por una línea de factura (para no re-emitir).</summary>
    Public Shared Function CantidadEmitidasPorLinea(ByVal facturaLineaId As Integer, ByRef _Conexion As MySqlConnection,
                                                    Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A zero or negative line id returns 0 without querying.
        If facturaLineaId <= 0 Then Return 0
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT COUNT(*) FROM gift_card WHERE factura_linea_id = ?factura_linea_id"
            cmd.Parameters.AddWithValue("?factura_linea_id", facturaLineaId)
            cmd.Connection = _Conexion
            ' Running in the caller's transaction makes cards inserted earlier in that transaction
            ' count toward the total.
            If _tran IsNot Nothing Then cmd.Transaction = _tran
            Return CInt(cmd.ExecuteScalar)
        End Using
    End Function
    Private Shared Function ExisteCodigo(ByVal codigoBuscado As String, ByRef _Conexion As MySqlConnection,
                                         Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT COUNT(*) FROM gift_card WHERE codigo = ?codigo"
            cmd.Parameters.AddWithValue("?codigo", codigoBuscado)
            cmd.Connection = _Conexion
            If _tran IsNot Nothing Then cmd.Transaction = _tran
            Return CInt(cmd.ExecuteScalar) > 0
        End Using
    End Function
    ''' <summary>Crea una gift card con saldo inicial al vender su importe y registra el movimiento de emisión.</summary>
    Public Shared Function Emitir(ByVal importe As Decimal, ByVal facturaLineaId As Integer, ByVal procesoId As Integer,
                                  ByVal fechahora As DateTime, ByRef _Conexion As MySqlConnection,
                                  Optional ByRef _tran As MySqlTransaction = Nothing) As gift_card
        ' Order matters: the code is generated before the insert, and the insert comes before the
        ' movement because Insert sets the id that RegistrarMovimiento stores on the movement.
        ' Branch and user come from the session, and vencimiento stays at the default, so it is
        ' saved as NULL.
        If importe <= 0 Then Throw New Exception("El importe de la gift card debe ser mayor a cero.")
        Dim gc As New gift_card
        gc.codigo = GenerarCodigo(_Conexion, _tran)
        gc.importe_inicial = importe
        gc.saldo = importe
        gc.estado = ESTADO_ACTIVA
        gc.fechahora = fechahora
        gc.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
        gc.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
        gc.factura_linea_id = facturaLineaId
        gc.Insert(_Conexion, _tran)
        ' The EMISION movement carries the full positive amount, a saldo equal to it and no
        ' payment id.
        gc.RegistrarMovimiento(MOV_EMISION, importe, procesoId, 0, "", _Conexion, _tran)
        Return gc
    End Function
    ''' <summary>Descuenta del saldo. El UPDATE condiciona saldo y estado para evitar saldos negativos
    ''' por consumos concurrentes. Devuelve True si el descuento fue aplicado.</summary>
    Public Function Consumir(ByVal importe As Decimal, ByVal procesoId As Integer, ByVal pagoId As Integer,
                             ByVal fechahora As DateTime, ByRef _Conexion As MySqlConnection,
                             Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        If importe <= 0 Then Throw New Exception("El importe a descontar de la gift card debe ser mayor a cero.")
        Dim filasAfectadas As Integer
        Using cmd As New MySqlCommand
            ' MySQL evaluates single-table SET assignments left to right, so the CASE sees the
            ' balance before the subtraction; with saldo listed first it would test the reduced
            ' balance. Example: saldo 100 and importe 100 give 100 - 100 = 0, so estado becomes
            ' CONSUMIDA and saldo 0; importe 30 on saldo 20 fails saldo >= importe, so no row
            ' changes.
            cmd.CommandText = "UPDATE gift_card SET estado = CASE WHEN saldo - ?importe <= 0 THEN ?consumida ELSE estado END," & vbCrLf &
                              " saldo = saldo - ?importe" & vbCrLf &
                              " WHERE id = ?id AND estado = ?activa AND saldo >= ?importe"
            cmd.Parameters.AddWithValue("?importe", importe)
            cmd.Parameters.AddWithValue("?consumida", ESTADO_CONSUMIDA)
            cmd.Parameters.AddWithValue("?activa", ESTADO_ACTIVA)
            cmd.Parameters.AddWithValue("?id", Me.id)
            cmd.Connection = _Conexion
            If _tran IsNot Nothing Then cmd.Transaction = _tran
            filasAfectadas = cmd.ExecuteNonQuery
        End Using
        ' No row changed: the card is not ACTIVA, its database balance is below the amount, or the
        ' id does not exist; the object and its movement list are left as they were.
        If filasAfectadas = 0 Then Return False
        ' The object is reduced by the same amount, then the CONSUMO movement is stored with a
        ' negative importe and the resulting saldo.
        Me.saldo -= importe
        If Me.saldo <= 0 Then Me.estado = ESTADO_CONSUMIDA
        RegistrarMovimiento(MOV_CONSUMO, -importe, procesoId, pagoId, "", _Conexion, _tran)
        Return True
    End Function
    ''' <summary>Devuelve saldo (reversa de un consumo o de la anulación de una venta).</summary>
    Public Sub Revertir(ByVal importe As Decimal, ByVal procesoId As Integer, ByVal observacionMov As String,
                        ByVal fechahora As DateTime, ByRef _Conexion As MySqlConnection,
                        Optional ByRef _tran As MySqlTransaction = Nothing)
        ' A zero or negative amount returns without any change or movement, unlike Consumir, which
        ' throws.
        If importe <= 0 Then Return
        Using cmd As New MySqlCommand
            ' The WHERE filters only on id, so the balance is added in any state; only a CONSUMIDA
            ' card goes back to ACTIVA, and an ANULADA card keeps its state.
            cmd.CommandText = "UPDATE gift_card SET saldo = saldo + ?importe," & vbCrLf &
                              " estado = CASE WHEN estado = ?consumida THEN ?activa ELSE estado END" & vbCrLf &
                              " WHERE id = ?id"
            cmd.Parameters.AddWithValue("?importe", importe)
            cmd.Parameters.AddWithValue("?consumida", ESTADO_CONSUMIDA)
            cmd.Parameters.AddWithValue("?activa", ESTADO_ACTIVA)
            cmd.Parameters.AddWithValue("?id", Me.id)
            cmd.Connection = _Conexion
            If _tran IsNot Nothing Then cmd.Transaction = _tran
            cmd.ExecuteNonQuery()
        End Using
        ' Mirrors the database change on the object before RegistrarMovimiento reads saldo for the
        ' REVERSA movement.
        Me.saldo += importe
        If Me.estado = ESTADO_CONSUMIDA Then Me.estado = ESTADO_ACTIVA
        RegistrarMovimiento(MOV_REVERSA, importe, procesoId, 0, observacionMov, _Conexion, _tran)
    End Sub
    ''' <summary>Anula la gift card y pone el saldo en cero (su valor ya fue liquidado).</summary>
    Public Sub Anular(ByVal motivo As String, ByVal fechahora As DateTime, ByRef _Conexion As MySqlConnection,
                      Optional ByRef _tran As MySqlTransaction = Nothing)
        ' The balance is captured before it is zeroed so the ANULACION movement can record minus
        ' that amount; a card already at 0, including one voided a second time, gets no movement.
        ' The motivo replaces any previous observacion.
        Dim saldoVigente As Decimal = Me.saldo
        Using cmd As New MySqlCommand
            cmd.CommandText = "UPDATE gift_card SET saldo = 0, estado = ?anulada, observacion = ?observacion WHERE id = ?id"
            cmd.Parameters.AddWithValue("?anulada", ESTADO_ANULADA)
            cmd.Parameters.AddWithValue("?observacion", motivo)
            cmd.Parameters.AddWithValue("?id", Me.id)
            cmd.Connection = _Conexion
            If _tran IsNot Nothing Then cmd.Transaction = _tran
            cmd.ExecuteNonQuery()
        End Using
        Me.saldo = 0
        Me.estado = ESTADO_ANULADA
        Me.observacion = motivo
        If saldoVigente > 0 Then RegistrarMovimiento(MOV_ANULACION, -saldoVigente, 0, 0, motivo, _Conexion, _tran)
    End Sub
    ''' <summary>
    ''' Builds and inserts one movement from the object's current id and saldo, so callers must
    ''' apply their balance change first; its date, branch and user are read from the session. The
    ''' movement joins lstGiftCardMovimiento only after its insert returns, so a failed insert
    ''' leaves the list unchanged.
    ''' </summary>
    Private Sub RegistrarMovimiento(ByVal tipoMov As String, ByVal importeMov As Decimal, ByVal procesoId As Integer,
                                    ByVal pagoId As Integer, ByVal observacionMov As String,
                                    ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing)
        Dim mov As New gift_card_movimiento
        mov.gift_card_id = Me.id
        mov.tipo = tipoMov
        mov.importe = importeMov
        mov.saldo = Me.saldo
        mov.fechahora = ClsVariablesSesion.Instancia.FechaHora
        mov.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
        mov.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
        mov.proceso_id = procesoId
        mov.pago_id = pagoId
        mov.observacion = observacionMov
        mov.Insert(_Conexion, _tran)
        Me.lstGiftCardMovimiento.Add(mov)
    End Sub
End Class
