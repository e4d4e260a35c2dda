' Holds one bank file, identified by bank key and format, with its raw bytes, a SHA-256 hash of
' the content and the per-line outcomes the caller adds. Leer builds the object from disk, then
' the caller adds lines through AgregarLinea. YaProcesado lists earlier registrations of the same
' content. Registrar writes one header row in convenio_archivo_procesado and one rendicion_proceso
' row per line, inside the caller's transaction. Both the lookup and the writes depend on a
' shared, once-computed check that the hash and banco_key columns exist; without them nothing is
' checked or written.
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports modFunciones

Public Class ClsArchivoProcesado

    Public Const BANCO_NBCH As String = "NBCH"
    Public Const BANCO_ECOM As String = "ECOM"

    Public Const FORMATO_DD As String = "DD"
    Public Const FORMATO_DA As String = "DA"
    Public Const FORMATO_DESCUENTO As String = "DESCUENTO"

    ''' <summary>
    ''' Shared cache of the schema check, where Nothing means not checked yet. Once set it is never
    ''' refreshed, so a column added while the program runs is not seen until restart.
    ''' </summary>
    Private Shared _Disponible As Boolean? = Nothing

    Public Property BancoKey As String = ""
    Public Property Formato As String = ""
    Public Property NombreArchivo As String = ""
    Public Property Hash As String = ""
    Public Property Contenido As Byte()

    Public ReadOnly Property Lineas As New List(Of Linea)

    ''' <summary>
    ''' The whole file is loaded into memory. The hash depends only on content, so the same bytes
    ''' saved under another name still match an earlier registration.
    ''' </summary>
    Public Shared Function Leer(bancoKey As String, formato As String, ruta As String) As ClsArchivoProcesado
        Dim af As New ClsArchivoProcesado
        af.BancoKey = bancoKey
        af.Formato = formato
        af.NombreArchivo = IO.Path.GetFileName(ruta)
        af.Contenido = IO.File.ReadAllBytes(ruta)
        Using sha As SHA256 = SHA256.Create
            ' BitConverter gives pairs like "AB-3F-..."; dropping the dashes and lowercasing
            ' leaves 64 lowercase hex characters, the form compared against the hash column.
            af.Hash = BitConverter.ToString(sha.ComputeHash(af.Contenido)).Replace("-", "").ToLower
        End Using
        Return af
    End Function

    ''' <summary>
    ''' Lines keep call order. A Nothing respuesta becomes "", and leaving fechaRendicion at its
    ''' default later stores a null date.
    ''' </summary>
    Public Sub AgregarLinea(entidad_id As Integer, confirmado As Boolean, importe As Decimal, Optional respuesta As String = "", Optional fechaRendicion As Date = Nothing)
        Lineas.Add(New Linea With {
            .entidad_id = entidad_id,
            .Confirmado = confirmado,
            .Importe = importe,
            .Respuesta = If(respuesta, ""),
            .FechaRendicion = fechaRendicion
        })
    End Sub

    ''' <summary>
    ''' Returns "" both when the history columns are missing and when nothing matches, so an empty
    ''' result does not tell those cases apart.
    ''' </summary>
    Public Function YaProcesado() As String
        If Not Disponible(ClsVariablesSesion.Instancia.getConn) Then Return ""
        Return Anteriores(ClsVariablesSesion.Instancia.getConn)
    End Function

    Public Shared Function HistorialDisponible() As Boolean
        ' cara publica para la UI: ¿ya se migraron hash y banco_key?
        Return Disponible(ClsVariablesSesion.Instancia.getConn)
    End Function

    ''' <summary>
    ''' Counts how many of the two required columns exist in the current database; only a count of
    ''' exactly 2 enables history. The transaction is passed so the query can run on a connection
    ''' that has one open.
    ''' </summary>
    Private Shared Function Disponible(cn As MySqlConnection, Optional tran As MySqlTransaction = Nothing) As Boolean
        If Not _Disponible.HasValue Then
            Using c As New MySqlCommand("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=DATABASE() AND ((table_name='convenio_archivo_procesado' AND column_name='hash') OR (table_name='convenio_banco_config' AND column_name='banco_key'))", cn, tran)
                _Disponible = CInt(c.ExecuteScalar) = 2
            End Using
        End If
        Return _Disponible.Value
    End Function

    ''' <summary>
    ''' Meant to run inside the caller's transaction. A duplicate hash or a missing active config
    ''' throws before any insert, so the caller can roll back. If the schema check fails it returns
    ''' without writing.
    ''' </summary>
    Public Sub Registrar(proceso_id As Integer, cn As MySqlConnection, tran As MySqlTransaction)
        If Not Disponible(cn, tran) Then Exit Sub

        ' si este archivo ya se proceso lo separa sin meter nada
        Dim ya = Anteriores(cn, tran)
        If ya <> "" Then Throw New Exception("Este archivo ya fue procesado:" & vbCrLf & ya & vbCrLf & "No se registro nada. Para volver a procesarlo hay que revertir la corrida anterior.")

        ' convenio_id = primer banco de config para ese banco+formato
        ' (el archivo entra entero a nombre del convenio); la cuenta arranca
        ' nula y toma la primera de cuentas_cta_cte si hay alguna
        Dim convenio_id As Integer
        Dim cuenta_id As Object = DBNull.Value
        Using c As New MySqlCommand("SELECT id, cuentas_cta_cte FROM convenio_banco_config WHERE banco_key=?banco AND formato=?formato AND baja IS NULL ORDER BY id LIMIT 1", cn, tran)
            c.Parameters.AddWithValue("?banco", BancoKey)
            c.Parameters.AddWithValue("?formato", Formato)
            Using rd = c.ExecuteReader
                If Not rd.Read Then Throw New Exception("No hay un convenio " & BancoKey & " " & Formato & " en convenio_banco_config. Hay que darlo de alta para poder guardar el historial del archivo.")
                convenio_id = CInt(rd("id"))
                Dim cuentas As String = If(IsDBNull(rd("cuentas_cta_cte")), "", rd("cuentas_cta_cte").ToString)
                ' For example, cuentas_cta_cte "12, 15" gives cuenta_id 12. A non-numeric first
                ' entry makes CInt throw.
                If cuentas.Trim <> "" Then cuenta_id = CInt(cuentas.Split(","c)(0).Trim)
            End Using
        End Using

        ' una cabecera por archivo con los totales de aceptadas, las que no
        ' aplicaron (confirmado=False) quedan afuera
        Dim aceptadas = Lineas.Where(Function(l) l.Confirmado).ToList
        Using c As New MySqlCommand
            c.Connection = cn
            c.Transaction = tran
            ' empresa_id is the smallest id in empresa, ruta_relativa is left empty and
            ' recibos_generados starts at 0.
            c.CommandText = "INSERT INTO convenio_archivo_procesado (empresa_id,convenio_id,banco_key,nombre_archivo,ruta_relativa,fecha_proceso,usuario_id,proceso_id,cant_aceptadas,cant_rechazadas,recibos_generados,total_cobrado,hash,contenido)" & vbCrLf &
                " VALUES ((SELECT MIN(id) FROM empresa),?convenio_id,?banco_key,?nombre_archivo,'',NOW(),?usuario_id,?proceso_id,?cant_aceptadas,?cant_rechazadas,0,?total_cobrado,?hash,?contenido)"
            c.Parameters.AddWithValue("?convenio_id", convenio_id)
            c.Parameters.AddWithValue("?banco_key", BancoKey)
            c.Parameters.AddWithValue("?nombre_archivo", Truncar(NombreArchivo, 255))
            c.Parameters.AddWithValue("?usuario_id", ClsVariablesSesion.Instancia.Usuario.id)
            c.Parameters.AddWithValue("?proceso_id", proceso_id)
            c.Parameters.AddWithValue("?cant_aceptadas", aceptadas.Count)
            ' For example, 10 lines with 7 confirmed store 7 accepted and 3 rejected, and
            ' total_cobrado is the sum of the 7 amounts rounded to 2 decimals.
            c.Parameters.AddWithValue("?cant_rechazadas", Lineas.Count - aceptadas.Count)
            c.Parameters.AddWithValue("?total_cobrado", Math.Round(aceptadas.Sum(Function(l) l.Importe), 2))
            c.Parameters.AddWithValue("?hash", Hash)
            ' Typed as Blob so the file bytes go as binary rather than text.
            c.Parameters.Add("?contenido", MySqlDbType.Blob).Value = Contenido
            c.ExecuteNonQuery()
        End Using

        ' una linea por comprobante (las que estaban en el archivo, aplicadas o no)
        ' en bloques para no mandar un insert gigante de golpe
        ' la descripcion va en adicionales como una sola cadena de clave=valor
        ' separado por coma, nombre de archivo sin comas ni signos igual por si al
        ' caso tiene las comas tipicas de cuando lo nombra a mano alzada
        Dim nombreTxt = NombreArchivo.Replace(",", " ").Replace("=", " ")
        ' For example, 1,234 lines give blocks at 0, 500 and 1000 holding 500, 500 and 234 rows.
        ' With no lines the loop does not run and only the header is written.
        For i = 0 To Lineas.Count - 1 Step 500
            Dim bloque = Lineas.Skip(i).Take(500).ToList
            Using c As New MySqlCommand
                c.Connection = cn
                c.Transaction = tran
                Dim sql As New Text.StringBuilder("INSERT INTO rendicion_proceso (factura_id,entidad_id,proceso_id,fecha_hora,respuesta,fecha_rendicion,cuenta_id,adicionales) VALUES ")
                For r = 0 To bloque.Count - 1
                    Dim l = bloque(r)
                    If r > 0 Then sql.Append(",")
                    ' Parameter names carry the row's index within the block. They restart at 0
                    ' for every block because each block uses a new command.
                    sql.Append(String.Format("(NULL,?e{0},?proceso_id,NOW(),?r{1},?f{2},?cuenta_id,?a{3})", r, r, r, r))
                    c.Parameters.AddWithValue(String.Format("?e{0}", r), l.entidad_id)
                    ' Confirmed lines store an empty response; rejected ones keep their reason,
                    ' cut to 255 characters.
                    c.Parameters.AddWithValue(String.Format("?r{0}", r), If(l.Confirmado, "", Truncar(l.Respuesta, 255)))
                    ' Comparing with Nothing tests for the default date; that case stores null,
                    ' otherwise only the date part is kept.
                    c.Parameters.AddWithValue(String.Format("?f{0}", r), If(l.FechaRendicion = Nothing, CType(DBNull.Value, Object), l.FechaRendicion.Date))
                    ' For example,
                    ' "archivo_nombre=pagos.txt,confirmado=SI,es_reversion=0,importe=1234.57". The
                    ' invariant culture keeps a dot as the decimal separator. The 300-character
                    ' cut applies to the whole string, so a long name can cut off the importe
                    ' part.
                    c.Parameters.AddWithValue(String.Format("?a{0}", r), Truncar("archivo_nombre=" & nombreTxt & ",confirmado=" & If(l.Confirmado, "SI", "NO") & ",es_reversion=0,importe=" & Math.Round(l.Importe, 2).ToString(Globalization.CultureInfo.InvariantCulture), 300))
                Next
                ' The shared parameters are added once and reused by every row in the block.
                c.Parameters.AddWithValue("?proceso_id", proceso_id)
                c.Parameters.AddWithValue("?cuenta_id", cuenta_id)
                c.CommandText = sql.ToString
                c.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' archivos con el mismo hash que se registraron antes,
    ' con proceso, fecha y monto para mostrarlos y decidir si se sigue
    Private Function Anteriores(cn As MySqlConnection, Optional tran As MySqlTransaction = Nothing) As String
        Dim s As String = ""
        Using c As New MySqlCommand("SELECT a.banco_key, a.nombre_archivo, a.fecha_proceso, a.proceso_id, p.fecha_operacion, a.cant_aceptadas, a.total_cobrado, u.usuario" & vbCrLf &
            " FROM convenio_archivo_procesado a" & vbCrLf &
            " LEFT JOIN proceso p ON p.id=a.proceso_id" & vbCrLf &
            " LEFT JOIN usuario u ON u.entidad_id=a.usuario_id" & vbCrLf &
            " WHERE a.hash=?hash AND a.baja IS NULL ORDER BY a.id", cn, tran)
            c.Parameters.AddWithValue("?hash", Hash)
            Using rd = c.ExecuteReader
                Do While rd.Read
                    s &= "- " & rd("nombre_archivo").ToString & " (" & rd("banco_key").ToString & ") procesado el " & CDate(rd("fecha_proceso")).ToString("dd/MM/yyyy HH:mm") & If(IsDBNull(rd("usuario")), "", " por " & rd("usuario").ToString) & If(IsDBNull(rd("fecha_operacion")), "", ", imputado al " & CDate(rd("fecha_operacion")).ToString("dd/MM/yyyy")) & ", proceso " & rd("proceso_id").ToString & ", " & rd("cant_aceptadas").ToString & " registros por " & String.Format("{0:c}", rd("total_cobrado")) & vbCrLf
                Loop
            End Using
        End Using
        Return s
    End Function

    ''' <summary>
    ''' Nothing becomes "", and longer strings are cut to largo characters, so callers never pass
    ''' null to the database.
    ''' </summary>
    Private Shared Function Truncar(s As String, largo As Integer) As String
        If s Is Nothing Then Return ""
        Return If(s.Length > largo, s.Substring(0, largo), s)
    End Function

    ''' <summary>
    ''' One comprobante from the file. Only Confirmado lines count toward accepted totals, but every
    ''' line gets a rendicion_proceso row.
    ''' </summary>
    Public Class Linea
        Public Property entidad_id As Integer
        Public Property Confirmado As Boolean
        Public Property Importe As Decimal
        Public Property Respuesta As String = ""
        ' fecha que informe el archivo para esa operacion, si no trajo o no se uso queda Nothing (rendicion_proceso la deja null)
        Public Property FechaRendicion As Date = Nothing
    End Class
End Class
