' Represents one stock movement: a single stock unit (producto_stk_id) entering or leaving a
' deposit. It also holds every MySQL read and write for the movimiento table. Read methods build a
' SELECT from the shared CAMPOS column list under the alias m, fill a DataTable and turn each row
' into an object through CargarLista and CargarFila, which hand the column mapping to dbTABLAS.
' Related records are loaded lazily on first access and then stay cached on the instance: deposit,
' user and state come from the ClsEnumerados caches, while invoice, order line, remito,
' pre-invoice and stock unit come from a query on the session connection. Display properties build
' text from those records by checking the document link ids in a fixed order. Write methods share
' one pattern: open the connection if it is closed, use the caller's transaction or start their
' own, and commit or roll back only a transaction they started.
Imports MySql.Data.MySqlClient

Public Class movimiento
    ''' <summary>
    ''' Backing field for npCantidad. It starts at 0 on every instance and lives only in memory,
    ''' because none of the write methods below binds a parameter for it.
    ''' </summary>
    Private Property _npCantidad As Integer = 0

    ''' <summary>
    ''' Builds a short reason text from the document link that is set, checking factura_id,
    ''' orden_linea_id, remito_id and prefactura_id in that order. The first id above zero wins, so
    ''' a movement with factura_id 12 and remito_id 40 reads as an invoice. Only that one related
    ''' record is loaded lazily.
    ''' </summary>
    Public ReadOnly Property v_Motivo() As String
        Get
            If factura_id > 0 Then
                ' This is a substring test on tipo_factura, so any type whose text contains
                ' CREDITO or NC anywhere takes this branch. It runs before the debit test, so a
                ' type containing both NC and ND is reported as a credit note.
                If Factura.tipo_factura.Contains("CREDITO") Or Factura.tipo_factura.Contains("NC") Then
                    Return "Por Nota de Crédito Nro: " & Factura.nro_factura
                ElseIf Factura.tipo_factura.Contains("DEBITO") Or Factura.tipo_factura.Contains("ND") Then
                    Return "Por Nota de Débito Nro: " & Factura.nro_factura
                Else
                    Return "Por Factura Nro: " & Factura.nro_factura
                End If
            ElseIf orden_linea_id > 0 Then
                ' The order number is reached through the order line's own Orden, so reading it
                ' loads both the line and its order.
                Return "Por Orden Nro: " & Orden_linea.Orden.nro_orden
            ElseIf remito_id > 0 Then
                ' A remito with a positive entidad_origen_id came from an outside entity and is
                ' labelled external; every other remito gets the plain label.
                If Remito.entidad_origen_id > 0 Then
                    Return "Por Remito Externo Nro: " & Remito.num_remito
                Else
                    Return "Por Remito Nro: " & Remito.num_remito
                End If
            ElseIf prefactura_id > 0 Then
                Return "Por Pre " & Prefactura.v_PrefijoNro
            Else
                ' All four link ids are zero or below, so no document backs this movement.
                Return "Interno"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same idea as v_Motivo, but it appends the counterpart in parentheses. The precedence
    ''' differs: prefactura is checked before the order line and the remito here. A row carrying
    ''' both prefactura_id and orden_linea_id therefore takes its v_Motivo text from the order and
    ''' its text here from the pre-invoice.
    ''' </summary>
    Public ReadOnly Property v_MotivoMasEntidad() As String
        Get
            If factura_id > 0 Then
                ' v_PrefijoTipoNro on the invoice supplies the kind and the number; the
                ' counterpart name comes from the invoice's Entidad.
                Return "Por " & Factura.v_PrefijoTipoNro & " (" & Factura.Entidad.ApeyNom & ")"
            ElseIf prefactura_id > 0 Then
                Return "Por Pre " & Prefactura.v_PrefijoNro & " (" & Prefactura.Cliente.ApeyNom & ")"
            ElseIf orden_linea_id > 0 Then
                Return "Por Orden Nro: " & Orden_linea.Orden.nro_orden & " (" & Orden_linea.Orden.Cliente.ApeyNom & ")"
            ElseIf remito_id > 0 Then
                If Remito.entidad_origen_id > 0 Then
                    ' For an external remito the counterpart is the entity it came from.
                    Return "Por Remito Ext. Nro: " & Remito.num_remito & " (" & Remito.EntidadOrigen.ApeyNom & ")"
                ElseIf Remito.entidad_destino_id > 0 Then
                    ' For a remito sent to an entity, the razon_social of its only linked provider
                    ' is shown. With zero providers or several, the entity's own ApeyNom is used.
                    If Remito.EntidadDestino.lst_Proveedor.Count = 1 Then
                        Return "Por Remito Nro: " & Remito.num_remito & " (" & Remito.EntidadDestino.lst_Proveedor.First.razon_social & ")"
                    Else
                        Return "Por Remito Nro: " & Remito.num_remito & " (" & Remito.EntidadDestino.ApeyNom & ")"
                    End If
                ElseIf Remito.sucursal_origen_id = Remito.sucursal_destino_id Then
                    Return "Por Remito Nro: " & Remito.num_remito & " (Sucursal " & Remito.Sucursal_origen.nombre & " - Dep. " & Remito.v_PrimerDepositoOrigen & " a Dep. " & Remito.v_PrimerDepositoDestino & ")"
                Else
                    Return "Por Remito Nro: " & Remito.num_remito & " (" & Remito.Sucursal_origen.nombre & " a " & Remito.Sucursal_destino.nombre & ")"
                End If
            Else
                Return "Interno"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the trimmed observation of the linked document, checking factura, prefactura, order
    ''' and remito in that order, or empty text when no link is set. Each branch passes the table
    ''' and column name so that a schema without that column yields empty text. The related document
    ''' is still loaded either way, because the value argument is evaluated before the call.
    ''' </summary>
    Public ReadOnly Property vObservacionComprobante() As String
        Get
            If factura_id > 0 Then
                ' The invoice column is checked as observacion while the other tables use
                ' observaciones; the name passed must match the table's column, ignoring case.
                Return ObservacionSiExisteColumna("factura", "observacion", Factura.observacion)
            ElseIf prefactura_id > 0 Then
                Return ObservacionSiExisteColumna("prefactura", "observaciones", Prefactura.observaciones)
            ElseIf orden_linea_id > 0 Then
                Return ObservacionSiExisteColumna("orden", "observaciones", Orden_linea.Orden.observaciones)
            ElseIf remito_id > 0 Then
                Return ObservacionSiExisteColumna("remito", "observaciones", Remito.observaciones)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Guards an observation value against the cached schema. The column is looked up in
    ''' dbTABLAS.lstColumnas for the table, comparing names without regard to case, so
    ''' "Observaciones" matches "observaciones". A missing column and a null value both give empty
    ''' text; any other value has surrounding whitespace trimmed, so " nota " becomes "nota".
    ''' </summary>
    Public Shared Function ObservacionSiExisteColumna(tabla As String, columna As String, valor As String) As String
        If dbTABLAS.lstColumnas(tabla).Exists(Function(x) x.COLUMN_NAME.ToLower = columna.ToLower) Then
            If IsNothing(valor) Then
                Return ""
            Else
                Return valor.Trim
            End If
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' efecto is the field the rest of this class compares against INGRESO and EGRESO to tell the
    ''' direction of a movement.
    ''' </summary>
    Public ReadOnly Property v_EstadoEfecto() As String
        Get
            Return Movimiento_estado.efecto
        End Get
    End Property

    ''' <summary>
    ''' Goes through the lazy Deposito property, so an unknown deposito_id yields the name of an
    ''' empty deposito rather than an error.
    ''' </summary>
    Public ReadOnly Property v_Deposito() As String
        Get
            Return Deposito.nombre
        End Get
    End Property

    ''' <summary>
    ''' Adds the company and branch text of the deposit's sector after a " - " separator.
    ''' </summary>
    Public ReadOnly Property vDepositoSucursal() As String
        Get
            Return Deposito.nombre & " - " & Deposito.Sector.v_EmpresaSucursal
        End Get
    End Property

    ''' <summary>
    ''' Reading this resolves Usuario, which falls back to an empty usuario, so this property does
    ''' not return text from a missing user object.
    ''' </summary>
    Public ReadOnly Property v_Usuario() As String
        Get
            Return Usuario.vAyN
        End Get
    End Property
    ''' <summary>
    ''' The first read loads the stock unit from the database on the session connection; later reads
    ''' reuse it.
    ''' </summary>
    Public ReadOnly Property v_ProdStk() As String
        Get
            Return Producto_stk.cod_bar & " - " & Producto_stk.DescMarc
        End Get
    End Property

    ''' <summary>
    ''' Joins the state name and its effect with a bare hyphen, unlike the " - " used by
    ''' vDepositoSucursal.
    ''' </summary>
    Public ReadOnly Property vEstadoNombre() As String
        Get
            Return Movimiento_estado.nombre & "-" & Movimiento_estado.efecto
        End Get
    End Property

    Public ReadOnly Property vEstado() As String
        Get
            Return Movimiento_estado.nombre
        End Get
    End Property

    ''' <summary>
    ''' Branch name of the movement's deposit, worked out entirely from the cached lists without a
    ''' query.
    ''' </summary>
    Public ReadOnly Property v_Sucursal() As String
        Get
            ' Walks from deposit to sector to branch through the ClsEnumerados lists. The join on
            ' lst_Sucursal only keeps sectors whose sucursal_id exists in that cache, but the name
            ' itself is read from the sector's Sucursal property. First throws when deposito_id is
            ' 0 or not in the cache, so this property needs a movement with a known deposit.
            Return (From d In ClsEnumerados.Instancia.lst_Deposito
                   Join s In ClsEnumerados.Instancia.lst_Sector On d.sector_id Equals s.id
                   Join suc In ClsEnumerados.Instancia.lst_Sucursal On s.sucursal_id Equals suc.id
                   Where d.id = deposito_id
                   Select s.Sucursal.nombre).ToList.First
        End Get
    End Property

    ''' <summary>
    ''' Truncates fechahora to the minute by rebuilding it from its parts with the seconds set to 00
    ''' and parsing it back; for example, 14:37:52 becomes 14:37:00, and any milliseconds are
    ''' dropped too. The parsed Date is converted to String on return, so the final text follows the
    ''' current culture's date format.
    ''' </summary>
    Public ReadOnly Property v_fechahora_agr() As String
        Get
            Return Date.Parse(fechahora.Year & "-" & fechahora.Month & "-" & fechahora.Day & " " & fechahora.Hour & ":" & fechahora.Minute & ":" & "00")
        End Get
    End Property

    ''' <summary>
    ''' Delegates the sign shown for the movement's direction to the state object.
    ''' </summary>
    Public ReadOnly Property vEfectoSimbolo() As String
        Get
            Return Movimiento_estado.vEfectoSimbolo
        End Get
    End Property

    ''' <summary>
    ''' Plain in-memory value with no effect on the database.
    ''' </summary>
    Public Property npCantidad() As Integer
        Get
            Return _npCantidad
        End Get
        Set(value As Integer)
            _npCantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the allowed values of the estado enum column straight from information_schema instead
    ''' of keeping a fixed list.
    ''' </summary>
    Public Shared Function EnumEstado() As List(Of String)
        Using CMD As New MySqlCommand
            Dim valores As New List(Of String)
            'Obtenemos los valores que hay en la BD del enum extrayendolos del (DDL) de la tabla.
            CMD.CommandText = "SELECT SUBSTRING(COLUMN_TYPE,5) as Estado
 FROM information_schema.COLUMNS
 WHERE TABLE_NAME='movimiento' AND COLUMN_NAME='estado' AND TABLE_SCHEMA=?db"
            CMD.Connection = ClsVariablesSesion.Instancia.getConn
            CMD.Parameters.AddWithValue("db", ClsVariablesSesion.Db)
            Dim SDA As New MySqlDataAdapter(CMD)
            Dim DT As New DataTable
            SDA.Fill(DT)
            ' Only a result with exactly one row is parsed; no matching column gives an empty
            ' list.
            If DT.Rows.Count = 1 Then
                Dim FilaEstado As String = ""
                If DT.Rows(0)("Estado") IsNot DBNull.Value Then
                    FilaEstado = DT.Rows(0)("Estado")
                Else
                    'Es Null, no hay valores para este enum
                    FilaEstado = ""
                End If
                ' Stripping every parenthesis and single quote and then splitting on commas turns
                ' ('A','B') into A and B. The stripping applies to the whole text, so a quote,
                ' comma or parenthesis inside an enum value would change the result. When
                ' COLUMN_TYPE was NULL, splitting the empty text yields one empty string, so the
                ' list then holds a single empty entry rather than none.
                FilaEstado = FilaEstado.Replace("(", "")
                FilaEstado = FilaEstado.Replace(")", "")
                FilaEstado = FilaEstado.Replace("'", "")
                FilaEstado.Split(",")
                For Each valor As String In FilaEstado.Split(",")
                    valores.Add(valor)
                Next
            End If
            Return valores
        End Using
    End Function

    ''' <summary>
    ''' Says where the unit came from, taking the first link that is set: remito, then factura, then
    ''' order line, then prefactura.
    ''' </summary>
    Public ReadOnly Property vOrigen() As String
        Get
            If remito_id > 0 Then
                ' The remito works out its own origin text.
                Return Remito.v_OrigenDelRemito
            ElseIf factura_id > 0 Then
                ' Only stock write-offs (the invoice's branch) and purchases (the invoice's
                ' entity) have an origin. Any other invoice type falls out of the If and reaches
                ' the final empty return.
                If Factura.vEsBajaStock Then
                    Return Factura.Sucursal.v_EmpresaSucursal
                ElseIf Factura.vEsCompra Then
                    Return Factura.vEntidadApeYNom
                End If
            ElseIf orden_linea_id > 0 Then
                ' Order-line movements have an origin only when they bring stock in: the line's
                ' provider when it names one, otherwise the order's client.
                If Movimiento_estado.efecto = "INGRESO" Then
                    If Orden_linea.proveedor_id > 0 Then
                        Return Orden_linea.Proveedor.razon_social
                    Else
                        Return Orden_linea.Orden.Cliente.ApeyNom
                    End If
                End If
            ElseIf prefactura_id > 0 AndAlso 1 = 1 Then
                ' A movement tied to a prefactura reports the pre-invoice's company and branch as
                ' its origin.
                Return Prefactura.Sucursal.v_EmpresaSucursal
            Else
            End If
            ' Reached whenever no branch above returned a value, so callers get empty text rather
            ' than Nothing.
            Return "" 'error
        End Get
    End Property

    ''' <summary>
    ''' Mirror of vOrigen for where the unit went. Sales go to the invoice's entity, restocks go to
    ''' the invoice's branch, and order-line movements have a destination only when efecto is
    ''' EGRESO. A movement linked only to a prefactura, or one that matches no branch, returns empty
    ''' text.
    ''' </summary>
    Public ReadOnly Property vDestino() As String
        Get
            If remito_id > 0 Then
                Return Remito.v_DestinoDelRemito
            ElseIf factura_id > 0 Then
                If Factura.vEsVenta Then
                    Return Factura.vEntidadApeYNom
                ElseIf Factura.vEsReingresoStock Then
                    Return Factura.Sucursal.v_EmpresaSucursal
                End If
            ElseIf orden_linea_id > 0 Then
                If Movimiento_estado.efecto = "EGRESO" Then
                    If Orden_linea.proveedor_id > 0 Then
                        Return Orden_linea.Proveedor.razon_social
                    Else
                        Return Orden_linea.Orden.Cliente.ApeyNom
                    End If
                End If
            ElseIf prefactura_id > 0 AndAlso 1 = 0 Then

            Else
            End If
            Return "" 'error
        End Get
    End Property

    ''' <summary>
    ''' Moves this movement's stored timestamp forward by one second. Queries in this class pick the
    ''' newest movement with ORDER BY fechahora DESC LIMIT 1, so bumping a row makes it sort after
    ''' another movement stamped in the same second.
    ''' </summary>
    Public Function IncrementarSegundos(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using CMD As New MySqlCommand
            ' The connection is opened here when closed and is never closed again, so it stays
            ' with the caller. The same holds in every write method below.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Without a caller transaction this method starts, commits and rolls back its own.
            ' With one, it only enlists the command, and committing is left to the caller. The
            ' same holds in every write method below.
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            CMD.Transaction = mTran
            CMD.Connection = _Conexion
            Try
                ' Only the database row moves forward. The in-memory fechahora keeps its old value
                ' until the object is reloaded, for example with FillBymovimiento.
                CMD.CommandText = "UPDATE movimiento SET fechahora=DATE_ADD(fechahora,INTERVAL 1 second) WHERE id=?id"
                CMD.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    mTran.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    mTran.Rollback()
                End If
                ' Callers receive a plain Exception carrying only the original message, after any
                ' rollback of a transaction this method started.
                Throw New Exception(myex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Returns movements of a whole-day range with their product, state and location joined. Every
    ''' optional filter left at 0 or False is skipped.
    ''' </summary>
    Public Shared Function FillMovimientosByFechasSucursal(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional sucursal_id As Integer = 0, Optional producto_id As Integer = 0, Optional deposito_id As Integer = 0, Optional grupo_dep_id As Integer = 0, Optional todaLaEmpresa As Boolean = False, Optional producto_stk_id As Integer = 0) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                ' DATE() on both sides compares whole days, inclusive at both ends: passing the
                ' same day as desde and hasta returns every movement of that day, whatever times
                ' are passed. Deposit, sector and branch are LEFT JOINed, but the branch and
                ' deposit filters below compare their columns, so using any of them drops rows
                ' that have no deposit.
                .CommandText = "SELECT " & CAMPOS & "
 FROM producto p
 JOIN producto_stk ps ON p.id = ps.producto_id
 JOIN movimiento m ON ps.id = m.producto_stk_id
 JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 LEFT JOIN deposito d ON m.deposito_id = d.id
 LEFT JOIN sector s ON d.sector_id = s.id
 LEFT JOIN sucursal su ON s.sucursal_id = su.id
 WHERE DATE(m.fechahora) BETWEEN DATE(?desde) and DATE(?hasta)"
                ' Each optional filter adds its AND clause and its parameter together. The order
                ' of AddWithValue calls does not matter, because parameters are matched by name
                ' when the command runs.
                If sucursal_id > 0 Then .CommandText &= " AND su.id = ?sucursal_id " : .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                If deposito_id > 0 Then .CommandText &= " AND d.id = ?deposito_id " : .Parameters.AddWithValue("?deposito_id", deposito_id)
                If grupo_dep_id > 0 Then .CommandText &= " AND d.id IN (SELECT deposito_id FROM grupo_dep_deposito WHERE grupo_dep_id=?grupo_dep_id AND activo)" : .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                ' todaLaEmpresa inserts the session company's branch id list (StringIdsSucursales)
                ' into the text instead of binding it. Combined with sucursal_id, both conditions
                ' must hold.
                If todaLaEmpresa Then .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") "
                .Connection = _Conexion
                If producto_id > 0 Then .Parameters.AddWithValue("?producto_id", producto_id) : .CommandText = .CommandText & " AND p.id = ?producto_id "
                ' producto_stk_id narrows the result to a single stock unit of the product.
                If producto_stk_id > 0 Then .Parameters.AddWithValue("?producto_stk_id", producto_stk_id) : .CommandText = .CommandText & " AND ps.id = ?producto_stk_id "
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                ' Rows become objects through CargarLista in the order the server returns them,
                ' since no ORDER BY is added.
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Counts how many stock units of one product are sitting in a branch during a time window.
    ''' </summary>
    Public Shared Function CantDisponibleByFechasSucursal(ByRef _Conexion As MySqlConnection, fecha_desde As Date, fecha_hasta As Date, sucursal_id As Integer, producto_id As Integer) As Integer
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                ' Counts stock units of the product whose newest movement overall (latest
                ' fechahora, picked by the correlated subquery) is an INGRESO into a deposit of
                ' the given branch, flagged propio, and falls inside the window. Example: three
                ' units whose newest movements are INGRESO, INGRESO and EGRESO, all in range, give
                ' 2.
                .CommandText = " SELECT count(ps.producto_id) as cantidad
 FROM producto_stk ps 
 JOIN producto p ON p.id = ps.producto_id
 JOIN movimiento m ON ps.id = m.producto_stk_id
 JOIN movimiento_estado me ON me.id = m.movimiento_estado_id and m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id WHERE me.efecto ='INGRESO' "
                .CommandText &= "  AND su.id = ?sucursal_id "
                .CommandText &= "AND p.id = ?producto_id "
                .CommandText &= " AND m.propio = ?propio"
                ' Unlike the DATE() filters elsewhere, this compares full timestamps, so a
                ' fecha_hasta at midnight leaves out movements later that same day.
                .CommandText &= " AND ?fecha1 <= m.fechahora AND m.fechahora <= ?fecha2 "
                .Parameters.AddWithValue("propio", True)
                ' Grouping by producto_id while p.id is fixed to one value leaves at most one row.
                .CommandText &= " GROUP BY producto_id "
                .Connection = _Conexion
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Parameters.AddWithValue("?fecha1", fecha_desde)
                .Parameters.AddWithValue("?fecha2", fecha_hasta)
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                ' No row (no unit qualifies) or a NULL count returns 0. Otherwise the count value
                ' is converted to Integer on return.
                If DT.Rows.Count > 0 Then
                    If DT.Rows(0)("cantidad") IsNot DBNull.Value Then Return DT.Rows(0)("cantidad") Else Return 0
                Else
                    Return 0
                End If
            End With
        End Using
    End Function

    Public Shared Function FillListByParameters(Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional usuario_id As Integer = 0, Optional deposito_id As Integer = 0, Optional motivo As String = "", Optional estado As String = "", Optional todosLosDepositosDeLaSuc As String = "", Optional producto_id As Integer = 0, Optional producto_stk_id As Integer = 0) As List(Of movimiento)
        'NOTA: esta funcion se corresponde con una version anterior del menuStock que actualiza los movimientos en el listview. C A D U C A
        'NOTA: tambien existe el menu "Movimientos Ingresos/Egresos de stock" que aun esta utilizando esta funcion.

        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                ' Builds the query from whichever optional filters are set. Default arguments
                ' (Nothing dates, 0 ids, empty strings) leave a filter out, and WHERE 1=1 lets
                ' every later filter start with AND.
                .CommandText = " SELECT " & CAMPOS & " FROM movimiento m 
"
                ' The producto_stk join is added only for a product filter. The product condition
                ' sits in its ON clause, so the inner join alone drops movements of other
                ' products.
                If producto_id > 0 Then
                    .CommandText &= " JOIN producto_stk ps ON ps.id=m.producto_stk_id AND ps.producto_id=?producto_id
"
                    .Parameters.AddWithValue("?producto_id", producto_id)
                End If

                .CommandText &= " WHERE 1=1 "
                ' Only desde decides whether the date range is applied, and hasta is used as
                ' given: with desde set and hasta left at Nothing, the upper bound is the default
                ' Date. Both bounds pass through FuncUtiles.FechaHoraDesdeInicio and
                ' FechaHoraHastaFin before binding.
                If desde <> Nothing Then
                    .CommandText &= " AND fechahora BETWEEN ?desde AND ?hasta "
                    .Parameters.AddWithValue("?desde", modFunciones.FuncUtiles.FechaHoraDesdeInicio(desde))
                    .Parameters.AddWithValue("?hasta", modFunciones.FuncUtiles.FechaHoraHastaFin(hasta))
                End If

                If usuario_id > 0 Then .CommandText &= " AND usuario_id = ?usuario_id " : .Parameters.AddWithValue("?usuario_id", usuario_id)
                If deposito_id > 0 Then .CommandText &= "  AND deposito_id = ?deposito_id " : .Parameters.AddWithValue("?deposito_id", deposito_id)
                ' motivo is compared in upper case, so "remito" and "Remito" both work. Any other
                ' non-empty text selects movements with none of the three document ids.
                If motivo.Length > 0 Then
                    If motivo.ToUpper = "FACTURA" Then
                        'en lugar de: LEFT JOIN factura f ON m.factura_id=f.id  WHERE f.id is not null
                        .CommandText &= " AND factura_id > 0 "
                    ElseIf motivo.ToUpper = "ORDEN TRABAJO" Then
                        'en lugar de: LEFT JOIN orden o ON m.orden_id=o.id  WHERE o.id is not null
                        .CommandText &= " AND orden_id > 0 "
                    ElseIf motivo.ToUpper = "REMITO" Then
                        'en lugar de: LEFT JOIN remito r ON m.remito_id=r.id  WHERE r.id is not null
                        .CommandText &= "  AND remito_id > 0 "
                    Else
                        'asignaciones o reubicaciones manuales
                        .CommandText &= "  AND factura_id IS NULL AND orden_id IS NULL AND remito_id IS NULL"
                    End If

                End If
                ' estado is matched against the stored estado column text, not against
                ' movimiento_estado_id.
                If estado.Length > 0 Then .CommandText &= "  AND m.estado = ?estado " : .Parameters.AddWithValue("?estado", estado)
                If todosLosDepositosDeLaSuc.Length > 0 Then .CommandText &= "  AND deposito_id IN (" & String.Join(",", todosLosDepositosDeLaSuc.Split(","c).Select(Function(x) CLng(x.Trim))) & ")"
                If producto_stk_id > 0 Then .CommandText &= " AND m.producto_stk_id=?producto_stk_id
" : .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                ' GROUP BY m.id keeps one row per movement, and the result is ordered oldest
                ' first.
                .CommandText &= "
 GROUP BY m.id ORDER BY m.fechahora"
                ' Runs on the session connection rather than a connection passed in.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Every movement of one order line, in the order the server returns them.
    ''' </summary>
    Public Shared Function FillListByOrdenLinea(_Conexion As MySqlConnection, ordenLineaId As Integer) As List(Of movimiento)
        'se utiliza en el stock por productos, la lista que se asigna a historialMoovimientos, entonces FillListByOrdenLinea
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
            With CMD
                .CommandText &= "WHERE orden_linea_id = ?ordenLineaId"
                .Parameters.AddWithValue("?ordenLineaId", ordenLineaId)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Movements of the given products, optionally limited to some deposits and to a start time.
    ''' </summary>
    Public Shared Function FillListByProductoAndDepositosIds(ByRef _Conexion As MySqlConnection, lstProductoIds As List(Of Integer), lstDepositos As List(Of Integer), fechaDesde As Date) As List(Of movimiento)
        'NOTA: esta funcion trae todos los movimientos de un producto en los depositos elegidos. Se utiliza en Reporte stk por productos
        'NOTA2: esta funcon originalmente traia todos los movimientos sin lista de depositos, y se usa en factura
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & "
 FROM producto p
 JOIN producto_stk ps ON p.id = ps.producto_id
 JOIN movimiento m ON ps.id = m.producto_stk_id
 JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
" ' se agrego la posibilidad de utilizarla para factura, por las dudas, en orden no veo como puede afectar.

                .CommandText &= " WHERE 1=1 "
                ' A Nothing or empty list skips its filter, so passing neither list returns every
                ' movement from fechaDesde on. The ids are Integers joined with commas, so {5,8}
                ' gives IN (5,8).
                If Not lstProductoIds Is Nothing AndAlso lstProductoIds.Any Then
                    Dim ids0 As String = String.Join(",", lstProductoIds)
                    .CommandText &= String.Format(" AND ps.producto_id IN ({0})", ids0)
                End If

                If Not lstDepositos Is Nothing AndAlso lstDepositos.Any Then
                    Dim depositos As String = String.Join(",", lstDepositos)
                    .CommandText &= String.Format(" AND m.deposito_id IN ({0})", depositos)
                End If

                ' The default Date (CDate(Nothing)) means no lower bound. Otherwise the bound is
                ' sent as text in yyyy-MM-dd HH:mm:ss form and is inclusive through >=.
                If fechaDesde <> CDate(Nothing) Then
                    .CommandText &= " AND m.fechahora >= ?desde"
                    .Parameters.AddWithValue("?desde", fechaDesde.ToString("yyyy-MM-dd HH:mm:ss"))
                End If
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Inserts using the fechahora already held in the object, whereas Insert lets the server stamp
    ''' NOW(). Only the columns named in the statement are written, so prefactura_id and propio get
    ''' whatever the table supplies. The object is not reloaded afterwards; only id is set.
    ''' </summary>
    Public Function InsertConFecha(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using CMD As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            CMD.Transaction = mTran
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "INSERT INTO movimiento (fechahora,estado,producto_stk_id,deposito_id,usuario_id,factura_id,orden_linea_id,remito_id,movimiento_estado_id) VALUES (?fechahora,?estado,?producto_stk_id,?deposito_id,?usuario_id,?factura_id,?orden_linea_id,?remito_id,?movimiento_estado_id)"
                Param = CMD.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Param.Value = fechahora
                Param = CMD.Parameters.Add("?estado", MySqlDbType.Enum, 0)
                ' Empty estado text is stored as NULL.
                If estado = "" Then Param.Value = DBNull.Value Else Param.Value = estado
                Param = CMD.Parameters.Add("?producto_stk_id", MySqlDbType.UInt32, 10)
                Param.Value = producto_stk_id
                Param = CMD.Parameters.Add("?deposito_id", MySqlDbType.UInt24, 5)
                Param.Value = deposito_id
                Param = CMD.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                Param.Value = usuario_id
                Param = CMD.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                ' For an Integer, = Nothing means = 0, so zero link ids are stored as NULL rather
                ' than as a reference to row 0.
                If factura_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = factura_id
                Param = CMD.Parameters.Add("?orden_linea_id", MySqlDbType.Int32, 11)
                If orden_linea_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = orden_linea_id
                Param = CMD.Parameters.Add("?remito_id", MySqlDbType.Int32, 11)
                If remito_id = Nothing Then Param.Value = DBNull.Value Else Param.Value = remito_id
                Param = CMD.Parameters.Add("?movimiento_estado_id", MySqlDbType.Int32, 11)
                Param.Value = movimiento_estado_id

                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    mTran.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    mTran.Rollback()
                End If
                Throw New Exception(myex.Message)
            End Try
            ' LastInsertedId is read from the same command after it ran, giving the key the server
            ' generated for this row.
            id = CMD.LastInsertedId
            Return CMD.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Finds internal relocations: movements that bring a unit into a deposit right after it sat
    ''' somewhere else without a remito or invoice. Each result reports the deposit the unit left.
    ''' </summary>
    Public Shared Function FillEgresosPorReubicacion(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional sucursal_id As Integer = 0, Optional producto_id As Integer = 0, Optional deposito_id As Integer = 0, Optional grupo_dep_id As Integer = 0, Optional todaLaEmpresa As Boolean = False) As List(Of movimiento)
        'version modificada de FillMovimientosByFechasSucursal

        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                ' CAMPOS is rewritten so deposito_id comes from ultM, the movement just before m
                ' for the same unit, so each object carries the deposit the unit left rather than
                ' the one it entered. This depends on CAMPOS containing the exact text
                ' m.deposito_id.
                .CommandText = "SELECT " & CAMPOS.Replace("m.deposito_id", "ultM.deposito_id as deposito_id") & "
 FROM producto p
 JOIN producto_stk ps ON p.id = ps.producto_id
 JOIN movimiento m ON ps.id = m.producto_stk_id
 JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN movimiento ultM ON ultM.id=(SELECT id FROM movimiento WHERE producto_stk_id=m.producto_stk_id AND fechahora<m.fechahora ORDER BY fechahora DESC LIMIT 1)
 JOIN movimiento_estado ultME on ultME.id=ultM.movimiento_estado_id
 LEFT JOIN deposito d ON ultM.deposito_id = d.id
 LEFT JOIN sector s ON d.sector_id = s.id
 LEFT JOIN sucursal su ON s.sucursal_id = su.id
 WHERE DATE(m.fechahora) BETWEEN DATE(?desde) and DATE(?hasta) AND me.efecto='INGRESO' AND ultME.efecto<>'EGRESO'"
                ' The previous movement must not be an EGRESO and must carry no remito or invoice.
                ' Example: a unit in deposit 4 gets an INGRESO into deposit 9 with no document;
                ' the deposit-9 movement is returned with deposito_id 4. The branch and deposit
                ' filters below therefore apply to the deposit left behind.
                .CommandText &= " AND IFNULL(ultM.remito_id,0)=0 and IFNULL(ultM.factura_id,0)=0"

                If sucursal_id > 0 Then .CommandText &= " AND su.id = ?sucursal_id " : .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                If deposito_id > 0 Then .CommandText &= " AND d.id = ?deposito_id " : .Parameters.AddWithValue("?deposito_id", deposito_id)
                If grupo_dep_id > 0 Then .CommandText &= " AND d.id IN (SELECT deposito_id FROM grupo_dep_deposito WHERE grupo_dep_id=?grupo_dep_id AND activo)" : .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                If todaLaEmpresa Then .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") "
                .Connection = _Conexion
                If producto_id > 0 Then .Parameters.AddWithValue("?producto_id", producto_id) : .CommandText = .CommandText & " AND p.id = ?producto_id "
                ' As in FillMovimientosByFechasSucursal, the range compares whole days through
                ' DATE().
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty list returns an empty result without querying. Ids are joined into an inline IN
    ''' list, so {3,4} gives IN(3,4) once Remove drops the trailing comma.
    ''' </summary>
    Public Shared Function FillListByProductoStkIds(ProductoStkIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            If ProductoStkIds.Count > 0 Then
                Dim Ids As String = ""
                For Each ProductoStk_id In ProductoStkIds
                    Ids &= ProductoStk_id & ","
                Next
                Ids = Ids.Remove(Ids.Length - 1)
                CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
                With CMD
                    .CommandText &= "WHERE producto_stk_id IN(" & Ids & ") " & vbNewLine
                    .Connection = _Conexion
                    Dim SDA As New MySqlDataAdapter(CMD)
                    Dim DT As New DataTable
                    SDA.Fill(DT)
                    CargarLista(DT, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByProductoStkIds but keyed by remito and always run on the session
    ''' connection.
    ''' </summary>
    Public Shared Function FillListByRremitoIds(RemitoIds As List(Of Integer)) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            If RemitoIds.Count > 0 Then
                Dim Ids As String = ""
                For Each Remito_id As Integer In RemitoIds
                    Ids &= Remito_id & ","
                Next
                Ids = Ids.Remove(Ids.Length - 1)
                CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
                With CMD
                    .CommandText &= "WHERE remito_id IN(" & Ids & ") " & vbNewLine
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim SDA As New MySqlDataAdapter(CMD)
                    Dim DT As New DataTable
                    SDA.Fill(DT)
                    CargarLista(DT, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Shared Function FillListUltimosByProductoStkIds(ProductoStkIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        'Retorna el ultimo movimiento de cada producto_stk
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            If ProductoStkIds.Count > 0 Then
                Dim Ids As String = ""
                For Each ProductoStk_id In ProductoStkIds
                    Ids &= ProductoStk_id & ","
                Next
                Ids = Ids.Remove(Ids.Length - 1)
                CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
                ' The correlated subquery picks, for each unit, the movement with the newest
                ' fechahora, so at most one row per requested unit comes back. When two movements
                ' share a timestamp, the query does not fix which one is returned;
                ' IncrementarSegundos can separate them.
                With CMD
                    'MUY MUY IMPORTANTE: MODIFIQUE ESTA CONSULTA PARA QUE NO USE FILTROS SOBRE CAMPOS DE TABLAS DE ENLACE
                    .CommandText &= "WHERE m.producto_stk_id IN (" & Ids & ") " & vbNewLine &
                        " AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=m.producto_stk_id ORDER BY fechahora DESC LIMIT 1)"

                    .Connection = _Conexion
                    Dim SDA As New MySqlDataAdapter(CMD)
                    Dim DT As New DataTable
                    SDA.Fill(DT)
                    CargarLista(DT, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Movements of several order lines at once. An empty list returns an empty result without
    ''' querying.
    ''' </summary>
    Public Shared Function FillListByOrdenLineaIds(OrdenLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            If OrdenLineaIds.Count > 0 Then
                Dim Ids As String = ""
                If OrdenLineaIds IsNot Nothing Then
                    For Each Movimiento_id In OrdenLineaIds
                        Ids &= Movimiento_id & ","
                    Next
                    Ids = Ids.Remove(Ids.Length - 1)
                End If
                CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
                With CMD
                    .CommandText &= "WHERE orden_linea_id IN (" & Ids & ") "
                    .Connection = _Conexion
                    Dim SDA As New MySqlDataAdapter(CMD)
                    Dim DT As New DataTable
                    SDA.Fill(DT)
                    CargarLista(DT, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' All movements whose movimiento_estado_id equals the given id.
    ''' </summary>
    Public Shared Function FillListByMovEstado(ModEstadoID As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
            With CMD
                .CommandText &= "WHERE movimiento_estado_id=?movestadoID" & vbNewLine
                .Parameters.AddWithValue("?movestadoID", ModEstadoID)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Cache for vMovimientoAnterior. It can be preset through the setter to skip the query.
    ''' </summary>
    Private _vMovimientoAnterior As movimiento
    Public Property vMovimientoAnterior() As movimiento
        Get
            ' The lazy load puts an empty movimiento in the cache before querying. If no earlier
            ' movement exists, that empty object (id 0) stays cached and later reads do not query
            ' again. Only a strictly earlier fechahora counts, so a movement in the same second is
            ' not treated as the previous one.
            If _vMovimientoAnterior Is Nothing Then
                _vMovimientoAnterior = New movimiento
                Using CMD As New MySqlCommand
                    CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
                    With CMD
                        'si esto va ordenado por fecha entonces no è necesario id<>movimiento_anterior_id
                        .CommandText &= "WHERE producto_stk_id=?producto_stk_id and fechahora<?fechahora ORDER BY fechahora DESC LIMIT 1" & vbNewLine

                        .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                        .Parameters.AddWithValue("?fechahora", fechahora)
                        ' Uses the session connection, not the connection the instance was loaded
                        ' with.
                        .Connection = ClsVariablesSesion.Instancia.getConn
                        Dim SDA As New MySqlDataAdapter(CMD)
                        Dim DT As New DataTable
                        SDA.Fill(DT)
                        If DT.Rows.Count > 0 Then
                            CargarFila(DT.Rows(0), _vMovimientoAnterior)
                        End If
                    End With
                End Using
            End If

            Return _vMovimientoAnterior
        End Get
        Set(value As movimiento)
            _vMovimientoAnterior = value
        End Set
    End Property


    ''' <summary>
    ''' Lists stock units registered as FORNITURA in orden_producto_stk, returning each unit's
    ''' newest movement so its current place and state can be read.
    ''' </summary>
    Public Shared Function FillListOrdenFornituras(ByRef _Conexion As MySqlConnection, Optional entregadas? As Boolean = Nothing, Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional sucursal_id As Integer = 0) As List(Of movimiento)
        'valores de entregadas: Nothing, true, false
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM movimiento m
 JOIN orden_producto_stk ops ON ops.producto_stk_id=m.producto_stk_id AND ops.tipo='FORNITURA'
 JOIN movimiento_estado me ON me.id=m.movimiento_estado_id
 JOIN deposito d ON d.id=m.deposito_id
 JOIN sector s ON s.id=d.sector_id
"
                ' The correlated subquery keeps only the newest movement of each unit, so the
                ' delivered or pending test below looks at where the unit is now.
                .CommandText &= " WHERE m.id=(SELECT ultM.id FROM movimiento ultM WHERE ultM.producto_stk_id=m.producto_stk_id ORDER BY ultM.fechahora DESC LIMIT 1)"
                ' entregadas is nullable. With Nothing, both comparisons yield Nothing, which If
                ' treats as false, so no state filter is added. True keeps units whose last
                ' movement is an EGRESO; False keeps the rest.
                If entregadas = True Then
                    .CommandText &= " AND me.efecto='EGRESO'"
                ElseIf entregadas = False Then
                    .CommandText &= " AND me.efecto<>'EGRESO'"
                End If
                ' The range applies only when both dates are set, and it compares whole days
                ' through DATE() and .Date.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= " AND DATE(m.fechahora) BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If

                ' A branch id of 0 limits the result to the session company's branches, inserted
                ' into the text as an id list.
                If sucursal_id > 0 Then
                    .CommandText &= " AND s.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText &= " AND s.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
"
                End If
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Movements in the given state that belong to an order line whose order lists the same unit as
    ''' FORNITURA. GROUP BY m.id returns each movement once even when several orden_producto_stk
    ''' rows match.
    ''' </summary>
    Public Shared Function FillListByMovFornituras(ModEstadoID As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
            CMD.CommandText &= "JOIN orden_linea ol ON ol.id=m.orden_linea_id" & vbNewLine
            CMD.CommandText &= "JOIN orden_producto_stk ops ON ops.orden_id=ol.orden_id AND ops.producto_stk_id=m.producto_stk_id" & vbNewLine
            With CMD
                .CommandText &= "WHERE m.movimiento_estado_id=?movestadoID AND not ISNULL(orden_linea_id) AND ops.tipo='FORNITURA'" & vbNewLine
                .CommandText &= "GROUP BY m.id" & vbNewLine
                .Parameters.AddWithValue("?movestadoID", ModEstadoID)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Newest movement of one stock unit, or Nothing when the unit has none. Runs on the session
    ''' connection.
    ''' </summary>
    Public Shared Function FillLastMovimientoByProducto_stk(producto_stk_id As Integer) As movimiento
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            CMD.CommandText = "SELECT " & CAMPOS & " FROM movimiento m" & vbNewLine
            With CMD
                .CommandText &= "WHERE producto_stk_id = ?producto_stk_id ORDER BY m.fechahora DESC limit 1"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            If Lista.Count > 0 Then
                Return Lista.First
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Finds order-line movements after which the unit next appears in a deposit of a different
    ''' branch.
    ''' </summary>
    Public Shared Function FillByMovimientosOTSucDiferentes(ByRef _Conexion As MySqlConnection, sucId As Integer, Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM movimiento m
"
                ' m2 is the movement right after m for the same unit (smallest later fechahora).
                ' Because the joins are inner, a movement with no later one is left out.
                .CommandText &= " JOIN movimiento m2 on m2.producto_stk_id=m.producto_stk_id and m2.id=(SELECT id FROM movimiento WHERE producto_stk_id=m.producto_stk_id and fechahora>m.fechahora ORDER BY fechahora ASC LIMIT 1)"
                .CommandText &= " JOIN movimiento_estado me on me.id=m.movimiento_estado_id"
                .CommandText &= " JOIN movimiento_estado me2 on me2.id=m2.movimiento_estado_id"
                .CommandText &= " JOIN deposito d on d.id=m.deposito_id"
                .CommandText &= " JOIN deposito d2 on d2.id=m2.deposito_id"
                .CommandText &= " JOIN sector s on s.id=d.sector_id"
                .CommandText &= " JOIN sector s2 on s2.id=d2.sector_id"
                ' Keeps order-line movements whose next movement lands in another branch, and
                ' sucId filters on the branch of m, not of m2. Example: an order-line movement in
                ' branch 1 followed by a movement into a branch 2 deposit is returned when sucId
                ' is 0 or 1.
                .CommandText &= " WHERE NOT ISNULL(m.orden_linea_id) and s.sucursal_id<>s2.sucursal_id"
                If sucId > 0 Then
                    .CommandText &= " AND s.sucursal_id=?sucId"
                    .Parameters.AddWithValue("?sucId", sucId)
                End If
                ' Both nullable dates must be set for the range to apply; the bounds go through
                ' the same FuncUtiles helpers as FillListByParameters.
                If desde IsNot Nothing AndAlso hasta IsNot Nothing Then
                    .CommandText &= " AND DATE(m.fechahora) BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("?desde", modFunciones.FuncUtiles.FechaHoraDesdeInicio(desde.Value))
                    .Parameters.AddWithValue("?hasta", modFunciones.FuncUtiles.FechaHoraHastaFin(hasta.Value))
                End If
                .CommandText &= " ORDER BY m.fechahora ASC"
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Key of the row; set by Insert, InsertConFecha and InsertUpdate after the write.
    ''' </summary>
    Public Property id As Integer
    Public Property fechahora As Date

    ''' <summary>
    ''' estado is derived. Reading it returns the state's nombre from Movimiento_estado, and the
    ''' setter discards any value. Insert, Update and InsertUpdate bind estado from this getter, so
    ''' the estado column is written with the name of the state that movimiento_estado_id points to.
    ''' </summary>
    Public Property estado As String
        Get
            Return Movimiento_estado.nombre
        End Get
        <Obsolete("Esta propiedad debe ser ReadOnly. La que se utiliza es Movimiento_estado")>
        Set(value As String)
        End Set
    End Property

    Public Property producto_stk_id As Integer
    Public Property deposito_id As Integer
    Public Property usuario_id As Integer
    ''' <summary>
    ''' For factura_id, orden_linea_id, prefactura_id and remito_id, 0 means no link. The display
    ''' properties test for values above zero, and the write methods store 0 as NULL.
    ''' </summary>
    Public Property factura_id As Integer
    Public Property orden_linea_id As Integer
    Public Property prefactura_id As Integer
    Public Property movimiento_estado_id As Integer
    Public Property remito_id As Integer
    ''' <summary>
    ''' The constructor sets this to True; CantDisponibleByFechasSucursal counts only units whose
    ''' movement has propio set.
    ''' </summary>
    Public Property propio As Boolean
    Public Property EstadoFila As Char

    Private _Deposito As deposito
    ''' <summary>
    ''' Looked up only in the cached deposit list, never in the database. An id of 0, or one missing
    ''' from the cache, leaves an empty deposito cached, and later changes to deposito_id are not
    ''' picked up until this property is set again.
    ''' </summary>
    Public Property Deposito As deposito
        Get
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                If deposito_id > 0 Then
                    Dim dep As deposito = ClsEnumerados.Instancia.lst_Deposito.Find(Function(d) d.id = deposito_id)
                    If dep IsNot Nothing Then
                        _Deposito = dep
                    End If
                End If
            End If
            Return _Deposito
        End Get
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property

    Private _Producto_stk As producto_stk
    ''' <summary>
    ''' Reads the backing field of the producto_stk_id auto-property and fills a new producto_stk
    ''' from the database on the session connection. Like every lazy property here, the result stays
    ''' cached even if the id changes later.
    ''' </summary>
    Public Property Producto_stk As producto_stk
        Get
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk
                If _producto_stk_id > 0 Then
                    _Producto_stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto_stk
        End Get
        Set(value As producto_stk)
            _Producto_stk = value
        End Set
    End Property

    Private _Usuario As usuario
    ''' <summary>
    ''' Resolved from the cached user list. A missing id or an unknown user falls back to an empty
    ''' usuario, so this getter never returns Nothing.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    _Usuario = ClsEnumerados.Instancia.lst_Usuario.Where(Function(u) u.id = usuario_id).FirstOrDefault
                    If _Usuario Is Nothing Then
                        _Usuario = New usuario
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Factura As factura
    ''' <summary>
    ''' Loaded from the database on first access when factura_id is positive; otherwise an empty
    ''' factura is kept, so the display properties can read its fields without a null check.
    ''' </summary>
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If _factura_id > 0 Then
                    _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    Private _Orden_linea As orden_linea
    ''' <summary>
    ''' Same lazy pattern as Factura, loading the order line on the session connection.
    ''' </summary>
    Public Property Orden_linea As orden_linea
        Get
            If _Orden_linea Is Nothing Then
                _Orden_linea = New orden_linea
                If orden_linea_id > 0 Then
                    _Orden_linea.FillByOrden_linea(orden_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden_linea
        End Get
        Set(value As orden_linea)
            _Orden_linea = value
        End Set
    End Property

    Private _Remito As remito
    ''' <summary>
    ''' Same lazy pattern, loading the remito through its backing id field on the session
    ''' connection.
    ''' </summary>
    Public Property Remito As remito
        Get
            If _Remito Is Nothing Then
                _Remito = New remito
                If remito_id > 0 Then
                    _Remito.FillByremito(_remito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Remito
        End Get
        Set(value As remito)
            _Remito = value
        End Set
    End Property

    Private _Prefactura As prefactura
    ''' <summary>
    ''' Same lazy pattern for the pre-invoice.
    ''' </summary>
    Public Property Prefactura As prefactura
        Get
            If _Prefactura Is Nothing Then
                _Prefactura = New prefactura
                If prefactura_id > 0 Then
                    _Prefactura.FillByprefactura(prefactura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Prefactura
        End Get
        Set(value As prefactura)
            _Prefactura = value
        End Set
    End Property

    Private _Movimiento_estado As movimiento_estado
    ''' <summary>
    ''' Resolved from the cached state list. First throws when movimiento_estado_id is positive but
    ''' missing from that list; an id of 0 gives an empty state, whose nombre and efecto the display
    ''' properties then use.
    ''' </summary>
    Public Property Movimiento_estado As movimiento_estado
        Get
            If _Movimiento_estado Is Nothing Then
                _Movimiento_estado = New movimiento_estado
                If movimiento_estado_id > 0 Then
                    _Movimiento_estado = (From m In ClsEnumerados.Instancia.lst_Movimiento_Estado
                                          Where m.id = movimiento_estado_id
                                          Select m).First
                End If
            End If
            Return _Movimiento_estado
        End Get
        Set(value As movimiento_estado)
            _Movimiento_estado = value
        End Set
    End Property

    ''' <summary>
    ''' Table name shared by every query, by the schema lookups in dbTABLAS and by the write
    ''' statements.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "movimiento"
        End Get
    End Property

    ''' <summary>
    ''' The first letter of the table name, m, used as the table alias in FROM. It must match the
    ''' alias CAMPOS puts in front of its columns, which the other queries here also rely on.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property

    ''' <summary>
    ''' Cached schema columns of the table; the write methods check each column here before binding
    ''' its parameter.
    ''' </summary>
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Column names filtered by key flags. Insert and Update pass False to get non-key columns,
    ''' Update passes True for its WHERE columns, and InsertUpdate passes nothing to get all
    ''' columns.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' Select list for the table from dbTABLAS, written against the m alias so it can be combined
    ''' with the joins used throughout this class.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' dbTABLAS.Nuevo sets up the instance for the table before propio is given its default of
    ''' True.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
        propio = True
    End Sub

    ''' <summary>
    ''' Every movement in the table, with no filter or ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The single-column Fill methods from here down share one shape: select CAMPOS from the table,
    ''' bind one id and map the rows with CargarLista. None of them adds an ORDER BY.
    ''' </summary>
    Public Shared Function FillListByDeposito(deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' All movements of one stock unit, in the order the server returns them, for a full history.
    ''' </summary>
    Public Shared Function FillListByProducto_stk(producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Movements produced by one invoice.
    ''' </summary>
    Public Shared Function FillListByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Movements produced by one remito, run on the given connection.
    ''' </summary>
    Public Shared Function FillListByRemito(remito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE remito_id = ?remito_id"
                .Parameters.AddWithValue("?remito_id", remito_id)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Movements tied to one pre-invoice.
    ''' </summary>
    Public Shared Function FillListByPrefactura(prefactura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE prefactura_id = ?prefactura_id"
                .Parameters.AddWithValue("?prefactura_id", prefactura_id)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Movements registered by one user.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of movimiento)
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new movimiento per row and never clears Lista first, so calling it twice with
    ''' the same list accumulates rows. An empty table leaves the list as it was.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of movimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New movimiento
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Column-to-property mapping is delegated to dbTABLAS for this table.
    ''' </summary>
    Protected Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As movimiento)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Reloads this instance from the row with the given id. When no row matches, the fields keep
    ''' their current values, and any navigation objects already cached stay as they were either
    ''' way.
    ''' </summary>
    Public Sub FillBymovimiento(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using CMD As New MySqlCommand
            With CMD
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim SDA As New MySqlDataAdapter(CMD)
                Dim DT As New DataTable
                SDA.Fill(DT)
                If DT.Rows.Count > 0 Then
                    CargarFila(DT.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copying of the column fields into a fresh instance is delegated to dbTABLAS.
    ''' </summary>
    Public Function Clone() As movimiento
        Dim O As New movimiento
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function

    ''' <summary>
    ''' Inserts the row with the server's current time, then reloads the object so it matches what
    ''' was stored.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using CMD As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            CMD.Transaction = mTran
            CMD.Connection = _Conexion
            Try
                ' The column and placeholder lists come from the cached schema's non-key columns,
                ' so a column added to the table appears in the statement automatically but also
                ' needs its parameter bound below.
                CMD.CommandText = "INSERT INTO " & tabla & " (" & String.Join(",", misColumnas(False)) & ") VALUES (" & String.Join(",", misColumnas(False).Select(Function(x) "?" & x)) & ")"
                ' Replacing the placeholder with NOW() lets the server stamp the time; the
                ' ?fechahora parameter added below is no longer referenced. The replacement works
                ' on text, so any placeholder starting with ?fechahora would change too.
                CMD.CommandText = CMD.CommandText.Replace("?fechahora", "NOW()")
                ' Each parameter is bound only when its column exists in the cached schema,
                ' matching the columns misColumnas put into the statement.
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "fechahora") Then
                    Param = CMD.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    Param.Value = fechahora
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "estado") Then
                    Param = CMD.Parameters.Add("?estado", MySqlDbType.Enum, 0)
                    ' Empty estado text is written as NULL.
                    If estado = "" Then Param.Value = DBNull.Value Else Param.Value = estado
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "producto_stk_id") Then
                    Param = CMD.Parameters.Add("?producto_stk_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "deposito_id") Then
                    Param = CMD.Parameters.Add("?deposito_id", MySqlDbType.UInt24, 5)
                    Param.Value = deposito_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "usuario_id") Then
                    Param = CMD.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    Param.Value = usuario_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "factura_id") Then
                    Param = CMD.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    ' Zero link ids are written as NULL.
                    If factura_id = 0 Then Param.Value = DBNull.Value Else Param.Value = factura_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "orden_linea_id") Then
                    Param = CMD.Parameters.Add("?orden_linea_id", MySqlDbType.UInt32, 10)
                    If orden_linea_id = 0 Then Param.Value = DBNull.Value Else Param.Value = orden_linea_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "remito_id") Then
                    Param = CMD.Parameters.Add("?remito_id", MySqlDbType.UInt32, 10)
                    If remito_id = 0 Then Param.Value = DBNull.Value Else Param.Value = remito_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "prefactura_id") Then
                    Param = CMD.Parameters.Add("?prefactura_id", MySqlDbType.UInt32, 10)
                    If prefactura_id = 0 Then Param.Value = DBNull.Value Else Param.Value = prefactura_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "movimiento_estado_id") Then
                    Param = CMD.Parameters.Add("?movimiento_estado_id", MySqlDbType.UInt24, 6)
                    Param.Value = movimiento_estado_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "propio") Then
                    Param = CMD.Parameters.Add("?propio", MySqlDbType.Bit, 1)
                    Param.Value = propio
                End If
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    mTran.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    mTran.Rollback()
                End If
                Throw New Exception(myex.Message)
            End Try
            ' After the write, the row is read back through FillBymovimiento so fechahora holds
            ' the server's NOW() value and any column defaults show up in the object.
            id = CMD.LastInsertedId
            FillBymovimiento(id, _Conexion)
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every non-key column of the row with this object's current values.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using CMD As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            CMD.Transaction = mTran
            CMD.Connection = _Conexion
            Try
                ' SET covers every non-key column, and WHERE matches the key column(s), bound from
                ' id. Every column is overwritten, so fields left at their defaults in the object
                ' replace the stored values.
                CMD.CommandText = "UPDATE " & tabla & " SET " & String.Join(",", misColumnas(False).Select(Function(x) x & "=?" & x)) & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x))
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "id") Then
                    Param = CMD.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Param.Value = id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "fechahora") Then
                    Param = CMD.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    Param.Value = fechahora
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "estado") Then
                    Param = CMD.Parameters.Add("?estado", MySqlDbType.Enum, 0)
                    If estado = "" Then Param.Value = DBNull.Value Else Param.Value = estado
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "producto_stk_id") Then
                    Param = CMD.Parameters.Add("?producto_stk_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "deposito_id") Then
                    Param = CMD.Parameters.Add("?deposito_id", MySqlDbType.UInt24, 5)
                    Param.Value = deposito_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "usuario_id") Then
                    Param = CMD.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    Param.Value = usuario_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "factura_id") Then
                    Param = CMD.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    If factura_id = 0 Then Param.Value = DBNull.Value Else Param.Value = factura_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "orden_linea_id") Then
                    Param = CMD.Parameters.Add("?orden_linea_id", MySqlDbType.UInt32, 10)
                    If orden_linea_id = 0 Then Param.Value = DBNull.Value Else Param.Value = orden_linea_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "remito_id") Then
                    Param = CMD.Parameters.Add("?remito_id", MySqlDbType.UInt32, 10)
                    If remito_id = 0 Then Param.Value = DBNull.Value Else Param.Value = remito_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "prefactura_id") Then
                    Param = CMD.Parameters.Add("?prefactura_id", MySqlDbType.UInt32, 10)
                    If prefactura_id = 0 Then Param.Value = DBNull.Value Else Param.Value = prefactura_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "movimiento_estado_id") Then
                    Param = CMD.Parameters.Add("?movimiento_estado_id", MySqlDbType.UInt24, 6)
                    Param.Value = movimiento_estado_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "propio") Then
                    Param = CMD.Parameters.Add("?propio", MySqlDbType.Bit, 1)
                    Param.Value = propio
                End If
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    mTran.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    mTran.Rollback()
                End If
                Throw New Exception(myex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts a new row or updates the existing one in a single statement, depending on whether
    ''' the key already exists.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim mTran As MySqlTransaction
        Using CMD As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                mTran = _Conexion.BeginTransaction
            Else
                mTran = _tran
            End If
            CMD.Transaction = mTran
            CMD.Connection = _Conexion
            Try
                ' The column list includes the key. With id 0 the key is sent as NULL so the table
                ' assigns a new one; with an existing id, ON DUPLICATE KEY UPDATE rewrites all
                ' non-key columns of that row.
                CMD.CommandText = "INSERT INTO " & tabla & " (" & String.Join(",", misColumnas()) & ") VALUES (" & String.Join(",", misColumnas().Select(Function(x) "?" & x)) & ")"
                CMD.CommandText &= " ON DUPLICATE KEY UPDATE " & String.Join(",", misColumnas(False).Select(Function(x) x & "=?" & x))
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "id") Then
                    Param = CMD.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If id = 0 Then Param.Value = DBNull.Value Else Param.Value = id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "fechahora") Then
                    Param = CMD.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    Param.Value = fechahora
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "estado") Then
                    Param = CMD.Parameters.Add("?estado", MySqlDbType.Enum, 0)
                    If estado = "" Then Param.Value = DBNull.Value Else Param.Value = estado
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "producto_stk_id") Then
                    Param = CMD.Parameters.Add("?producto_stk_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "deposito_id") Then
                    Param = CMD.Parameters.Add("?deposito_id", MySqlDbType.UInt24, 5)
                    Param.Value = deposito_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "usuario_id") Then
                    Param = CMD.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    Param.Value = usuario_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "factura_id") Then
                    Param = CMD.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    If factura_id = 0 Then Param.Value = DBNull.Value Else Param.Value = factura_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "orden_linea_id") Then
                    Param = CMD.Parameters.Add("?orden_linea_id", MySqlDbType.UInt32, 10)
                    If orden_linea_id = 0 Then Param.Value = DBNull.Value Else Param.Value = orden_linea_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "remito_id") Then
                    Param = CMD.Parameters.Add("?remito_id", MySqlDbType.UInt32, 10)
                    If remito_id = 0 Then Param.Value = DBNull.Value Else Param.Value = remito_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "prefactura_id") Then
                    Param = CMD.Parameters.Add("?prefactura_id", MySqlDbType.UInt32, 10)
                    If prefactura_id = 0 Then Param.Value = DBNull.Value Else Param.Value = prefactura_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "movimiento_estado_id") Then
                    Param = CMD.Parameters.Add("?movimiento_estado_id", MySqlDbType.UInt24, 6)
                    Param.Value = movimiento_estado_id
                End If
                If lstColumnas.Exists(Function(x) x.COLUMN_NAME = "propio") Then
                    Param = CMD.Parameters.Add("?propio", MySqlDbType.Bit, 1)
                    Param.Value = propio
                End If
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    mTran.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    mTran.Rollback()
                End If
                Throw New Exception(myex.Message)
            End Try
            ' id is replaced only when LastInsertedId is positive, so the current id is kept
            ' otherwise. The value returned is LastInsertedId as reported, not necessarily id.
            If CMD.LastInsertedId > 0 Then
                id = CMD.LastInsertedId
            End If
            Return CMD.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletion is handed to dbTABLAS with the same connection and optional transaction arguments
    ''' as the other write methods.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
