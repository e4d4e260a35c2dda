' Maps rows of the ecom_alta table to objects and back through MySQL Connector/NET. On the read
' side, each SELECT method queries the CAMPOS column list and fills a DataTable, and CargarLista
' and CargarFila turn each row into an instance, replacing NULLs with the same defaults the
' constructor sets. On the write side, Insert and Update share CargarParametros, which writes zero
' ids, some empty strings and unset dates as NULL. Each write opens a closed connection and either
' joins the caller's transaction or starts and commits its own. The helpers normalize the document
' type, the jurisdiction and the amount before saving, and RegistrarResultado logs each send
' attempt.
Imports MySql.Data.MySqlClient

Public Class ecom_alta

#Region " ESTADOS "

    ''' <summary>
    ''' The five states stored in the estado column. FillListAEnviar repeats three of these values
    ''' as SQL literals, so renaming a constant also means editing those query strings.
    ''' </summary>
    Public Const ESTADO_PENDIENTE As String = "PENDIENTE"
    Public Const ESTADO_ENVIADA As String = "ENVIADA"
    Public Const ESTADO_ERROR As String = "ERROR"
    Public Const ESTADO_REBOTADA As String = "REBOTADA"
    Public Const ESTADO_MANUAL As String = "MANUAL"

#End Region

#Region " PROPIEDADES "

    ''' <summary>
    ''' Primary key; 0 means the row has not been saved yet. Insert fills it from LastInsertedId,
    ''' and Update, Delete and RegistrarResultado all use it as their WHERE filter.
    ''' </summary>
    Public Property id As Integer
    Public Property factura_id As Integer
    Public Property proceso_id As Integer
    Public Property entidad_id As Integer
    ''' <summary>
    ''' Unlike the id columns, dni is always written as a number, so a 0 is stored as 0 and not as
    ''' NULL.
    ''' </summary>
    Public Property dni As Integer
    ''' <summary>
    ''' Document type code: 1=LE, 2=LC, 3=DNI, as decoded by v_TipoDoc and produced by TipoDocEcom;
    ''' 3 is the default in both the constructor and CargarFila.
    ''' </summary>
    Public Property tipo_doc As Integer
    Public Property jurisdiccion As String
    Public Property nya As String
    Public Property concepto As String
    Public Property proveedor As String
    Public Property comprobante As String
    Public Property descripcion As String
    ''' <summary>
    ''' The per-installment amount is split in two: entero holds the whole part and deci holds two
    ''' cents digits as text. For example, 1234.5 is stored as entero 1234 and deci "50";
    ''' v_ImporteCuota joins them back together.
    ''' </summary>
    Public Property entero As Integer
    Public Property deci As String
    Public Property nro_cuotas As Integer
    ''' <summary>
    ''' Nothing (Date.MinValue) means no due date; CargarParametros writes that as NULL and
    ''' CargarFila turns NULL back into Nothing.
    ''' </summary>
    Public Property vencimiento As Date
    Public Property estado As String
    Public Property respuesta As String
    Public Property intentos As Integer
    Public Property fechahora As Date
    Public Property usuario_id As Integer
    ''' <summary>
    ''' Not part of CAMPOS, not set by CargarFila and not written by any SQL here; only Clone copies
    ''' it. The constructor leaves it at the default Char value.
    ''' </summary>
    Public Property EstadoFila As Char

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Every column is prefixed with the alias e, so any query using CAMPOS must alias
            ' ecom_alta as e. CargarFila reads each of these columns by name and fails if one is
            ' missing from the result.
            Return "e.id,e.factura_id,e.proceso_id,e.entidad_id,e.dni,e.tipo_doc,e.jurisdiccion,e.nya,e.concepto,e.proveedor,e.comprobante,e.descripcion,e.entero,e.deci,e.nro_cuotas,e.vencimiento,e.estado,e.respuesta,e.intentos,e.fechahora,e.usuario_id"
        End Get
    End Property

#End Region

#Region " CONSTRUCTOR "

    ''' <summary>
    ''' These defaults must match the NULL fallbacks in CargarFila, so a freshly built object and a
    ''' row read with NULLs look the same.
    ''' </summary>
    Public Sub New()
        id = 0
        factura_id = 0
        proceso_id = 0
        entidad_id = 0
        dni = 0
        tipo_doc = 3
        jurisdiccion = ""
        nya = ""
        concepto = ""
        proveedor = ""
        comprobante = ""
        descripcion = ""
        entero = 0
        deci = "00"
        nro_cuotas = 1
        vencimiento = Nothing
        estado = ESTADO_PENDIENTE
        respuesta = ""
        intentos = 0
        fechahora = Nothing
        usuario_id = 0
    End Sub

#End Region

#Region " COPIA "

    ''' <summary>
    ''' Copies every property, EstadoFila included. All properties are value types or immutable
    ''' strings, so the copy shares no mutable state with the source.
    ''' </summary>
    Public Function Clone() As ecom_alta
        Dim Nuevo As New ecom_alta()
        With Nuevo
            .id = id
            .factura_id = factura_id
            .proceso_id = proceso_id
            .entidad_id = entidad_id
            .dni = dni
            .tipo_doc = tipo_doc
            .jurisdiccion = jurisdiccion
            .nya = nya
            .concepto = concepto
            .proveedor = proveedor
            .comprobante = comprobante
            .descripcion = descripcion
            .entero = entero
            .deci = deci
            .nro_cuotas = nro_cuotas
            .vencimiento = vencimiento
            .estado = estado
            .respuesta = respuesta
            .intentos = intentos
            .fechahora = fechahora
            .usuario_id = usuario_id
            .EstadoFila = EstadoFila
        End With
        Return Nuevo
    End Function

#End Region

#Region " SELECT "

    ''' <summary>
    ''' Reads the whole table in no set order. An empty table gives an empty list. The data adapter
    ''' opens a closed connection for the fill and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ecom_alta)
        Using cmd As New MySqlCommand
            Dim r As New List(Of ecom_alta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ecom_alta e"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function

    ''' <summary>
    ''' Returns every record tied to one invoice; the list is empty if the invoice has none.
    ''' </summary>
    Public Shared Function FillListByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ecom_alta)
        Using cmd As New MySqlCommand
            Dim r As New List(Of ecom_alta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ecom_alta e" & vbCrLf
                .CommandText &= "WHERE e.factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function

    ''' <summary>
    ''' Matches estado exactly; the results are sorted by dni and then id, so records for the same
    ''' person come together.
    ''' </summary>
    Public Shared Function FillListByEstado(estado As String, ByRef _Conexion As MySqlConnection) As List(Of ecom_alta)
        Using cmd As New MySqlCommand
            Dim r As New List(Of ecom_alta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ecom_alta e" & vbCrLf
                .CommandText &= "WHERE e.estado = ?estado ORDER BY e.dni, e.id"
                .Parameters.AddWithValue("?estado", estado)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function

    ''' <summary>
    ''' Adds to whatever Lista already holds, keeping the row order of the DataTable.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ecom_alta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim oEcom_alta As New ecom_alta()
                CargarFila(Fila, oEcom_alta)
                Lista.Add(oEcom_alta)
            Next Fila
        End If
    End Sub

    ''' <summary>
    ''' For each column, a NULL becomes the constructor's default and any other value is converted
    ''' with CInt, CStr or CDate. A value that cannot be converted throws, and so does a column
    ''' missing from the row.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ecom_alta)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = 0
        End If
        If Fila.Item("factura_id") IsNot DBNull.Value Then
            O.factura_id = CInt(Fila.Item("factura_id"))
        Else
            O.factura_id = 0
        End If
        If Fila.Item("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = CInt(Fila.Item("proceso_id"))
        Else
            O.proceso_id = 0
        End If
        If Fila.Item("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila.Item("entidad_id"))
        Else
            O.entidad_id = 0
        End If
        If Fila.Item("dni") IsNot DBNull.Value Then
            O.dni = CInt(Fila.Item("dni"))
        Else
            O.dni = 0
        End If
        If Fila.Item("tipo_doc") IsNot DBNull.Value Then
            O.tipo_doc = CInt(Fila.Item("tipo_doc"))
        Else
            ' A NULL document type falls back to 3 (DNI), the same default the constructor uses.
            O.tipo_doc = 3
        End If
        If Fila.Item("jurisdiccion") IsNot DBNull.Value Then
            O.jurisdiccion = CStr(Fila.Item("jurisdiccion"))
        Else
            O.jurisdiccion = ""
        End If
        If Fila.Item("nya") IsNot DBNull.Value Then
            O.nya = CStr(Fila.Item("nya"))
        Else
            O.nya = ""
        End If
        If Fila.Item("concepto") IsNot DBNull.Value Then
            O.concepto = CStr(Fila.Item("concepto"))
        Else
            O.concepto = ""
        End If
        If Fila.Item("proveedor") IsNot DBNull.Value Then
            O.proveedor = CStr(Fila.Item("proveedor"))
        Else
            O.proveedor = ""
        End If
        If Fila.Item("comprobante") IsNot DBNull.Value Then
            O.comprobante = CStr(Fila.Item("comprobante"))
        Else
            O.comprobante = ""
        End If
        If Fila.Item("descripcion") IsNot DBNull.Value Then
            O.descripcion = CStr(Fila.Item("descripcion"))
        Else
            O.descripcion = ""
        End If
        If Fila.Item("entero") IsNot DBNull.Value Then
            O.entero = CInt(Fila.Item("entero"))
        Else
            O.entero = 0
        End If
        If Fila.Item("deci") IsNot DBNull.Value Then
            O.deci = CStr(Fila.Item("deci"))
        Else
            ' A NULL deci becomes "00", so v_ImporteCuota reads it as zero cents.
            O.deci = "00"
        End If
        If Fila.Item("nro_cuotas") IsNot DBNull.Value Then
            O.nro_cuotas = CInt(Fila.Item("nro_cuotas"))
        Else
            O.nro_cuotas = 1
        End If
        If Fila.Item("vencimiento") IsNot DBNull.Value Then
            O.vencimiento = CDate(Fila.Item("vencimiento"))
        Else
            O.vencimiento = Nothing
        End If
        If Fila.Item("estado") IsNot DBNull.Value Then
            O.estado = CStr(Fila.Item("estado"))
        Else
            ' A NULL estado becomes PENDIENTE, which makes the row sendable according to
            ' v_EsEnviable.
            O.estado = ESTADO_PENDIENTE
        End If
        If Fila.Item("respuesta") IsNot DBNull.Value Then
            O.respuesta = CStr(Fila.Item("respuesta"))
        Else
            O.respuesta = ""
        End If
        If Fila.Item("intentos") IsNot DBNull.Value Then
            O.intentos = CInt(Fila.Item("intentos"))
        Else
            O.intentos = 0
        End If
        If Fila.Item("fechahora") IsNot DBNull.Value Then
            O.fechahora = CDate(Fila.Item("fechahora"))
        Else
            O.fechahora = Nothing
        End If
        If Fila.Item("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = CInt(Fila.Item("usuario_id"))
        Else
            O.usuario_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads the row into this instance. If no row has that id, the object keeps all its previous
    ''' values, so callers must check id themselves to detect a miss.
    ''' </summary>
    Public Sub FillByecom_alta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ecom_alta e WHERE e.id=?id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", Id)
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region " INSERT UPDATE DELETE "

    ''' <summary>
    ''' Adds the 20 named parameters used by both the INSERT and the UPDATE; ?id is not among them
    ''' and Update adds it separately. For the foreign-key ids, 0 is written as NULL, so a row read
    ''' back with NULL gets 0 again.
    ''' </summary>
    Private Sub CargarParametros(ByRef cmd As MySqlCommand)
        Dim _Parameter As MySqlParameter

        _Parameter = cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
        If factura_id = 0 Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = factura_id
        End If

        _Parameter = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
        If proceso_id = 0 Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = proceso_id
        End If

        _Parameter = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
        If entidad_id = 0 Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = entidad_id
        End If

        ' dni and tipo_doc are written as they are, with no zero-to-NULL conversion.
        _Parameter = cmd.Parameters.Add("?dni", MySqlDbType.UInt32, 10)
        _Parameter.Value = dni

        _Parameter = cmd.Parameters.Add("?tipo_doc", MySqlDbType.UByte, 3)
        _Parameter.Value = tipo_doc

        ' An empty jurisdiccion is written as an empty string, not NULL, unlike nya just below.
        _Parameter = cmd.Parameters.Add("?jurisdiccion", MySqlDbType.VarChar, 10)
        _Parameter.Value = jurisdiccion

        _Parameter = cmd.Parameters.Add("?nya", MySqlDbType.VarChar, 100)
        ' An empty name is saved as NULL; CargarFila turns that back into an empty string when
        ' reading.
        If nya = "" Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = nya
        End If

        _Parameter = cmd.Parameters.Add("?concepto", MySqlDbType.VarChar, 3)
        _Parameter.Value = concepto

        _Parameter = cmd.Parameters.Add("?proveedor", MySqlDbType.VarChar, 5)
        _Parameter.Value = proveedor

        _Parameter = cmd.Parameters.Add("?comprobante", MySqlDbType.VarChar, 8)
        _Parameter.Value = comprobante

        _Parameter = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
        _Parameter.Value = descripcion

        _Parameter = cmd.Parameters.Add("?entero", MySqlDbType.UInt32, 10)
        _Parameter.Value = entero

        _Parameter = cmd.Parameters.Add("?deci", MySqlDbType.VarChar, 2)
        _Parameter.Value = deci

        _Parameter = cmd.Parameters.Add("?nro_cuotas", MySqlDbType.UInt16, 5)
        _Parameter.Value = nro_cuotas

        _Parameter = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date)
        ' Compares against Date.MinValue, the value a Date holds when set to Nothing.
        If vencimiento = Nothing Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = vencimiento
        End If

        _Parameter = cmd.Parameters.Add("?estado", MySqlDbType.VarChar, 15)
        _Parameter.Value = estado

        _Parameter = cmd.Parameters.Add("?respuesta", MySqlDbType.VarChar, 1000)
        ' An empty response is saved as NULL. The 1000 size matches the length RegistrarResultado
        ' cuts messages down to.
        If respuesta = "" Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = respuesta
        End If

        _Parameter = cmd.Parameters.Add("?intentos", MySqlDbType.UInt16, 5)
        _Parameter.Value = intentos

        _Parameter = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime)
        If fechahora = Nothing Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = fechahora
        End If

        _Parameter = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
        If usuario_id = 0 Then
            _Parameter.Value = DBNull.Value
        Else
            _Parameter.Value = usuario_id
        End If

    End Sub

    ''' <summary>
    ''' Opens the connection if it is closed and leaves it open afterwards. With no _tran, the
    ''' insert runs in its own transaction that is committed here; with a _tran, it joins that
    ''' transaction and the caller must commit it. Returns the new id and also stores it in id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim cmd As New MySqlCommand()
        Try
            Dim localTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then localTran = _Conexion.BeginTransaction() Else localTran = _tran
            cmd.Transaction = localTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO ecom_alta (factura_id,proceso_id,entidad_id,dni,tipo_doc,jurisdiccion,nya,concepto,proveedor,comprobante,descripcion,entero,deci,nro_cuotas,vencimiento,estado,respuesta,intentos,fechahora,usuario_id)" & vbCrLf &
                                      " VALUES (?factura_id,?proceso_id,?entidad_id,?dni,?tipo_doc,?jurisdiccion,?nya,?concepto,?proveedor,?comprobante,?descripcion,?entero,?deci,?nro_cuotas,?vencimiento,?estado,?respuesta,?intentos,?fechahora,?usuario_id)"
                CargarParametros(cmd)
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    localTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    localTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read from the command after the commit; with a caller's
            ' transaction, the id is returned even though the row is not committed yet.
            Me.id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes every column from CargarParametros, using id as the key. It returns True whenever no
    ''' exception occurs, even if no row matched id and nothing changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim cmd As New MySqlCommand()
        Try
            Dim localTran As MySqlTransaction
            Dim _Parameter As MySqlParameter
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then localTran = _Conexion.BeginTransaction() Else localTran = _tran
            cmd.Transaction = localTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE ecom_alta SET factura_id=?factura_id,proceso_id=?proceso_id,entidad_id=?entidad_id,dni=?dni,tipo_doc=?tipo_doc,jurisdiccion=?jurisdiccion,nya=?nya,concepto=?concepto,proveedor=?proveedor,comprobante=?comprobante,descripcion=?descripcion,entero=?entero,deci=?deci,nro_cuotas=?nro_cuotas,vencimiento=?vencimiento,estado=?estado,respuesta=?respuesta,intentos=?intentos,fechahora=?fechahora,usuario_id=?usuario_id" & vbCrLf &
                                      " WHERE id=?id"
                CargarParametros(cmd)
                ' ?id is added after CargarParametros so the WHERE clause has its value.
                _Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Parameter.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    localTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    localTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose key is id, using the same transaction rules as Insert. The object
    ''' keeps its values, id included, after the delete.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim cmd As New MySqlCommand()
        Try
            Dim localTran As MySqlTransaction
            Dim _Parameter As MySqlParameter
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then localTran = _Conexion.BeginTransaction() Else localTran = _tran
            cmd.Transaction = localTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM ecom_alta WHERE id=?id"
                _Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Parameter.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    localTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    localTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

#End Region

#Region " PROPIEDADES CALCULADAS "

    'importe de la cuota en decimal (entero + deci/100)
    Public ReadOnly Property v_ImporteCuota() As Decimal
        Get
            ' If deci does not parse, c stays 0. For example, entero 1234 with deci "05" or "5"
            ' gives 1234.05, and with "50" gives 1234.50.
            Dim c As Integer = 0
            Integer.TryParse(deci, c)
            Return entero + (CDec(c) / 100)
        End Get
    End Property

    'importe total = importe de la cuota por la cantidad de cuotas
    Public ReadOnly Property v_ImporteTotal() As Decimal
        Get
            ' For example, 1234.05 times 3 installments gives 3702.15.
            Return v_ImporteCuota * nro_cuotas
        End Get
    End Property

    'el codigo tipo_doc (3=DNI,2=LC,1=LE) a un string legible
    Public ReadOnly Property v_TipoDoc() As String
        Get
            Select Case tipo_doc
                Case 1 : Return "LE"
                Case 2 : Return "LC"
                Case 3 : Return "DNI"
                ' An unknown code is shown as its number, so the 0 that TipoDocEcom returns for
                ' unrecognized text displays as "0".
                Case Else : Return tipo_doc.ToString
            End Select
        End Get
    End Property

    'documento completo (TIPO NRO)
    Public ReadOnly Property v_Documento() As String
        Get
            ' For example, tipo_doc 3 with dni 1234 gives "DNI 1234".
            Return v_TipoDoc & " " & dni
        End Get
    End Property

    'true si el estado actual permite envio
    Public ReadOnly Property v_EsEnviable() As Boolean
        Get
            ' MANUAL and ENVIADA are not sendable; every other state, known or not, is checked
            ' against these three exact strings.
            Return estado = ESTADO_PENDIENTE OrElse estado = ESTADO_ERROR OrElse estado = ESTADO_REBOTADA
        End Get
    End Property

#End Region

#Region " HELPERS "

    'transforma el texto de tipo_doc de la persona (DNI / LC / LE) al codigo de ecom
    'acepta strings completos y variantes (libreta civica, libreta de enrolamiento, etc)
    Public Shared Function TipoDocEcom(tipoDocumento As String) As Integer
        ' Nothing becomes an empty string. Only letters are kept after upper-casing, so "D.N.I."
        ' becomes "DNI" and returns 3. Accented letters are kept too, so "Libreta Cívica" becomes
        ' "LIBRETACÍVICA" and falls through to 0.
        Dim s As String = UCase(If(tipoDocumento, ""))
        s = New String(s.Where(Function(c) Char.IsLetter(c)).ToArray())
        Select Case s
            Case "DNI", "DOCUMENTONACIONALDEIDENTIDAD" : Return 3
            Case "LC", "LIBRETACIVICA" : Return 2
            Case "LE", "LIBRETADEENROLAMIENTO", "LIBRETAENROLAMIENTO" : Return 1
            Case Else : Return 0
        End Select
    End Function

    'la jurisdiccion en ecom se manda solo con digitos y sin ceros al inicio
    Public Shared Function JurisdiccionEcom(valor As String) As String
        ' Keeps only digits and then drops leading zeros. For example, "B-0012" becomes "0012" and
        ' then "12", while "000" or Nothing both give an empty string.
        If valor Is Nothing Then valor = ""
        Dim s = New String(valor.Where(Function(c) Char.IsDigit(c)).ToArray())
        s = s.TrimStart("0"c)
        Return s
    End Function

    'parte un importe decimal en entero y deci (2 digitos), listo para persistir
    Public Shared Sub PartirImporte(ByVal importe As Decimal, ByRef entero As Integer, ByRef deci As String)
        ' Math.Round with no mode uses banker's rounding, so 12.345 becomes 12.34 and 12.355
        ' becomes 12.36. Then, for example, 1234.567 rounds to 1234.57, giving entero 1234 and
        ' deci "57". Amounts outside the Integer range throw on Convert.ToInt32.
        Dim i = Math.Round(importe, 2)
        entero = Convert.ToInt32(Math.Truncate(i))
        deci = Convert.ToInt32(Math.Round((i - Math.Truncate(i)) * 100)).ToString("00")
    End Sub

    'indica si ya existe un ecom_alta para la misma cuota
    Public Shared Function Existe(dni As Integer, comprobante As String, proveedor As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Matches on dni, comprobante and proveedor whatever the estado is. ExecuteScalar needs
        ' the connection to be open already, because this method does not open it.
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT COUNT(1) FROM ecom_alta WHERE dni=?dni AND comprobante=?comprobante AND proveedor=?proveedor"
                .Connection = _Conexion
                If _tran IsNot Nothing Then .Transaction = _tran
                .Parameters.AddWithValue("?dni", dni)
                .Parameters.AddWithValue("?comprobante", comprobante)
                .Parameters.AddWithValue("?proveedor", proveedor)
                Return CInt(.ExecuteScalar()) > 0
            End With
        End Using
    End Function

    'devuelve los ids de facturas con cuotas que vencen entre <desde> y <hasta>
    'y que todavia no tienen ningun registro en ecom_alta
    Public Shared Function IdsFacturasSinInformar(desde As Date, hasta As Date, ByRef _Conexion As MySqlConnection) As List(Of Integer)
        ' The LEFT JOIN combined with ea.id IS NULL keeps only invoices that have no ecom_alta row
        ' at all. DISTINCT is needed because one invoice can join to many pago and pago_ctacte
        ' rows. BETWEEN includes both desde and hasta.
        Dim res As New List(Of Integer)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT DISTINCT f.id FROM factura f" & vbCrLf
                .CommandText &= "JOIN pago p ON p.factura_id = f.id" & vbCrLf
                .CommandText &= "JOIN pago_ctacte pc ON pc.pago_id = p.id" & vbCrLf
                .CommandText &= "LEFT JOIN ecom_alta ea ON ea.factura_id = f.id" & vbCrLf
                ' A NULL anulado counts as not cancelled.
                .CommandText &= "WHERE COALESCE(f.anulado,0) = 0" & vbCrLf
                .CommandText &= "AND f.tipo_factura IN ('VENTA','ORDEN BENEFICIO')" & vbCrLf
                .CommandText &= "AND pc.cuotas > 0" & vbCrLf
                .CommandText &= "AND pc.vencimiento BETWEEN ?desde AND ?hasta" & vbCrLf
                .CommandText &= "AND ea.id IS NULL" & vbCrLf
                .CommandText &= "ORDER BY f.id"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                For Each Fila As DataRow In Dt.Rows
                    res.Add(CInt(Fila("id")))
                Next
            End With
        End Using
        Return res
    End Function

#End Region

#Region " CONSULTAS PARA EL ENVIO "

    'lista a enviar con filtros; si soloConError=True devuelve solo los que quedaron con error/rebotada,
    'no los pendientes (para reintentar envios).
    Public Shared Function FillListAEnviar(ByRef _Conexion As MySqlConnection, Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional jurisdiccion As String = "", Optional soloConError As Boolean = False, Optional incluirEnviadas As Boolean = False) As List(Of ecom_alta)
        ' incluirEnviadas takes priority over soloConError and removes the state filter
        ' completely, so ENVIADA and MANUAL rows are included too. The starting WHERE clause,
        ' including "1=1", lets each optional filter below begin with AND. A desde or hasta left
        ' as Nothing, or an empty jurisdiccion, adds no condition. Both date bounds are inclusive.
        Using cmd As New MySqlCommand
            Dim r As New List(Of ecom_alta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ecom_alta e" & vbCrLf
                If incluirEnviadas Then
                    .CommandText &= "WHERE 1=1" & vbCrLf
                ElseIf soloConError Then
                    .CommandText &= "WHERE e.estado IN ('ERROR','REBOTADA')" & vbCrLf
                Else
                    .CommandText &= "WHERE e.estado IN ('PENDIENTE','ERROR','REBOTADA')" & vbCrLf
                End If
                If desde <> Nothing Then
                    .CommandText &= "AND e.vencimiento >= ?desde" & vbCrLf
                    .Parameters.AddWithValue("?desde", desde)
                End If
                If hasta <> Nothing Then
                    .CommandText &= "AND e.vencimiento <= ?hasta" & vbCrLf
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                If jurisdiccion <> "" Then
                    ' Compared exactly against the stored text, so the value must be in the same
                    ' form as the one saved in the row.
                    .CommandText &= "AND e.jurisdiccion = ?jurisdiccion" & vbCrLf
                    .Parameters.AddWithValue("?jurisdiccion", jurisdiccion)
                End If
                .CommandText &= "ORDER BY e.dni, e.id"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, r)
            End With
            Return r
        End Using
    End Function

    'actualiza el estado del registro + bitacoriza ultima respuesta / intentos / fechahora
    Public Sub RegistrarResultado(nuevoEstado As String, mensaje As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing)
        ' Updates the object in memory before the SQL runs, so if ExecuteNonQuery throws, the
        ' object already shows the new state and the extra attempt. Only these four columns are
        ' written. No transaction is started here, and the connection must already be open.
        estado = nuevoEstado
        respuesta = If(mensaje, "")
        ' Messages are cut to 1000 characters, the size the respuesta parameter uses in
        ' CargarParametros. Unlike that method, an empty message is stored as an empty string, not
        ' NULL.
        If respuesta.Length > 1000 Then respuesta = respuesta.Substring(0, 1000)
        intentos = intentos + 1
        ' Uses the local clock of the machine running this code, not the database server's clock.
        fechahora = Now
        Using cmd As New MySqlCommand
            With cmd
                .Connection = _Conexion
                If _tran IsNot Nothing Then .Transaction = _tran
                .CommandText = "UPDATE ecom_alta SET estado=?estado, respuesta=?respuesta, intentos=?intentos, fechahora=?fechahora WHERE id=?id"
                .Parameters.AddWithValue("?estado", estado)
                .Parameters.AddWithValue("?respuesta", respuesta)
                .Parameters.AddWithValue("?intentos", intentos)
                .Parameters.AddWithValue("?fechahora", fechahora)
                .Parameters.AddWithValue("?id", id)
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

End Class
