' Represents one line of an expense, read joined with its parent gasto header so that the header
' fields inherited from gasto come filled in. The shared FillList methods build a SELECT from
' CAMPOS joined to gasto, fill a DataTable and pass it to CargarLista, which uses CargarFila to
' turn each row into a new object. CargarFila replaces NULLs with 0, "" or the 1900-01-01 date,
' and Insert, Update and InsertUpdate turn those values back into NULL. Related objects load
' lazily on first read, from the session-wide lists in ClsEnumerados or through the session
' connection. Write methods either join a caller's transaction or run and finish their own.
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Public Class gasto_linea
    Inherits gasto
    Private _subtotal As Decimal
    ''' <summary>
    ''' Backing fields for the lazy related-object properties below. Each stays Nothing until its
    ''' property is first read, and then holds that object for the life of this instance.
    ''' </summary>
    Private _Gasto As gasto
    Private _Sucursal As sucursal
    Private _Gasto_tipo As gasto_tipo
    Private _Moneda As moneda
    Private _Impuesto As impuesto
    Private _LibroDiario As libro_diario
    ''' <summary>
    ''' When both ids are set, the expense type wins over the tax. For example, gasto_tipo_id=3 with
    ''' impuesto_id=2 returns the type's descripcion. When neither id is positive, the result is an
    ''' empty string. Reading it can trigger the lazy lookup in Gasto_tipo or Impuesto.
    ''' </summary>
    Public ReadOnly Property v_Tipo As String
        Get
            If gasto_tipo_id > 0 Then
                Return Gasto_tipo.descripcion
            ElseIf impuesto_id > 0 Then
                Return Impuesto.nombre
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Tells whether the line carries a positive IVA rate. A zero or negative rate counts as no
    ''' IVA.
    ''' </summary>
    Public ReadOnly Property v_tieneIva As String
        Get
            If iva > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same precedence as v_Tipo, but for taxes it takes Impuesto.v_nombre instead of
    ''' Impuesto.nombre.
    ''' </summary>
    Public ReadOnly Property v_descripcion_cuenta As String
        Get
            If gasto_tipo_id > 0 Then
                Return Gasto_tipo.descripcion
            ElseIf impuesto_id > 0 Then
                Return Impuesto.v_nombre
            End If
        End Get
    End Property
    Public ReadOnly Property sucursal_nombre As String
        Get
            ' Reading this triggers the lazy branch lookup. When no branch matches sucursal_id,
            ' the name comes from the blank sucursal that the getter created.
            Return Sucursal.nombre
        End Get
    End Property
    Public ReadOnly Property v_tipo_gasto As String
        Get
            ' Unlike v_Tipo, this ignores impuesto_id, so tax lines get an empty string.
            If gasto_tipo_id > 0 Then
                Return Gasto_tipo.descripcion
            Else
                Return ""

            End If
        End Get
    End Property
    Public ReadOnly Property v_iva As Decimal
        Get
            Return iva
        End Get
    End Property
    ''' <summary>
    ''' Computes the IVA portion from the net amount, not from importe. For example, importe 121
    ''' with iva 21 gives a net of 100 and a result of 100 * 21 / 100 = 21.
    ''' </summary>
    Public ReadOnly Property v_ivaValor As Decimal
        Get
            Return (vImporteSinIva * iva) / 100
        End Get
    End Property
    ''' <summary>
    ''' Both currency properties go through the lazy Moneda getter. With moneda_id 0 they read from
    ''' a blank moneda.
    ''' </summary>
    Public ReadOnly Property v_simbolo As String
        Get
            Return Moneda.simbolo
        End Get
    End Property
    Public ReadOnly Property v_moneda As String
        Get
            Return Moneda.SimbNom
        End Get
    End Property
    Public ReadOnly Property v_vto As String
        Get
            ' 1900-01-01 is the "no due date" value that the constructor and CargarFila assign,
            ' and it shows as an empty string. Any other date is converted to text by implicit
            ' conversion using the current culture.
            If vto = Date.Parse("1900-01-01 00:00:00") Then
                Return ""
            Else
                Return vto
            End If
        End Get
    End Property
    ''' <summary>
    ''' An empty ID list returns an empty list without touching the database. The IDs are joined
    ''' into a comma list for the IN clause, so [4, 7] becomes "4,7". The filter is on proceso_id,
    ''' which CAMPOS reads from the gasto header, so every line of each matching expense is
    ''' returned.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _Cmd As New MySqlCommand
            Dim _Data As New List(Of gasto_linea)
            If ProcesoIDs.Count > 0 Then
                With _Cmd
                    Dim strIDs As String = ""
                    For Each ProcesoID In ProcesoIDs
                        strIDs &= ProcesoID & ","
                    Next
                    ' Drops the trailing comma left by the loop. This step is only reached when at
                    ' least one ID was appended, so the string has at least two characters.
                    strIDs = strIDs.Remove(strIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl 
JOIN gasto g ON g.id=gl.gasto_id  WHERE proceso_id IN (" & strIDs & ")"
                    .Connection = _Conexion
                    Dim _Da As New MySqlDataAdapter(_Cmd)
                    Dim Dt As New DataTable
                    _Da.Fill(Dt)
                    CargarLista(Dt, _Data)
                End With
            End If
            Return _Data
        End Using
    End Function
    ''' <summary>
    ''' Works like FillListByProcesoIds but filters on the line's own gasto_id, returning all lines
    ''' of the given expenses. An empty list again skips the query.
    ''' </summary>
    Public Shared Function FillListByGastoIds(GastoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _Cmd As New MySqlCommand
            Dim _Data As New List(Of gasto_linea)
            If GastoIDs.Count > 0 Then
                With _Cmd
                    Dim strIDs As String = ""
                    For Each GastoID In GastoIDs
                        strIDs &= GastoID & ","
                    Next
                    strIDs = strIDs.Remove(strIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl 
 JOIN gasto g ON g.id=gl.gasto_id  WHERE gl.gasto_id IN (" & strIDs & ")"
                    .Connection = _Conexion
                    Dim _Da As New MySqlDataAdapter(_Cmd)
                    Dim Dt As New DataTable
                    _Da.Fill(Dt)
                    CargarLista(Dt, _Data)
                End With
            End If
            Return _Data
        End Using
    End Function
    ''' <summary>
    ''' Returns one line per branch (gl.sucursal_id) of the supplier's expenses, capped at Limite rows.
    ''' </summary>
    Public Shared Function FillListAgrupadoBySucursal(ProveedorID As Integer, Limite As Integer, ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        ' Both the supplier and the row limit are bound as parameters. Any columns not grouped are
        ' taken from whichever line MySQL picks for each branch, because the query sets no order.
        Using _Cmd As New MySqlCommand
            Dim _Data As New List(Of gasto_linea)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
"
                .CommandText &= "JOIN gasto g ON g.id=gl.gasto_id
"
                .CommandText &= "WHERE proveedor_id=?proveedor_id
"
                .CommandText &= "GROUP BY gl.sucursal_id
"
                .CommandText &= "LIMIT ?limite
"
                .Parameters.AddWithValue("?proveedor_id", ProveedorID)
                .Parameters.AddWithValue("?limite", Limite)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, _Data)
            End With
            Return _Data
        End Using
    End Function
    ''' <summary>
    ''' Returns lines of non-annulled expenses (g.anulado is NULL) whose due date falls in the
    ''' inclusive range from desde to hasta, comparing dates only. A sucursal_id of 0 means every
    ''' branch of the session's company. A conciliado of Nothing means reconciled and unreconciled
    ''' alike.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection,
                                          desde As Date,
                                          hasta As Date,
                                          Optional sucursal_id As Integer = 0,
                                          Optional conciliado As Boolean? = Nothing) As List(Of gasto_linea)
        Using _Cmd As New MySqlCommand
            Dim _Data As New List(Of gasto_linea)
            With _Cmd
                ' DATE(gl.vto) removes the time of day on the database side, so lines due at any
                ' hour of the last day still match. Lines with a NULL vto never match BETWEEN.
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id
 WHERE ISNULL(g.anulado) AND DATE(gl.vto) BETWEEN ?desde AND ?hasta
"
                If sucursal_id <> 0 Then
                    .CommandText &= " AND gl.sucursal_id=?sucursal_id
"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    ' The branch list comes from the session's company as ready-made text. It is
                    ' placed into the SQL as is, so the session must be set up before this runs.
                    .CommandText &= " AND gl.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
"
                End If

                If conciliado IsNot Nothing Then
                    .CommandText &= " AND g.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If

                ' The .Date calls drop any time part from the arguments, so a hasta value that
                ' carries an afternoon time still covers the whole of that day.
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                CargarLista(Dt, _Data)
            End With
            Return _Data
        End Using
    End Function
    ''' <summary>
    ''' These Overloads declarations give the line its own id, descripcion, amounts and keys,
    ''' alongside the members inherited from gasto. CargarFila fills both sets, while Clone and the
    ''' write methods use only these line fields.
    ''' </summary>
    Public Overloads Property id As Integer
    Public Overloads Property gasto_id As Integer
    Public Overloads Property cantidad As Integer
    Public Overloads Property descripcion As String
    Public Overloads Property importe As Decimal
    Public Overloads Property iva As Decimal
    Public Overloads Property sucursal_id As Integer
    Public Overloads Property gasto_tipo_id As Integer
    Public Overloads Property impuesto_id As Integer
    Public Overloads Property moneda_id As Integer
    Public Overloads Property vto As Date
    Public Overloads Property libro_diario_id As Integer
    ''' <summary>
    ''' Not read from or written to the database here. Clone is the only method in this class that
    ''' copies it.
    ''' </summary>
    Public Overloads Property EstadoFila As Char
    ''' <summary>
    ''' Loads the parent expense through the session connection, not through the connection used to
    ''' load this line. With gasto_id 0, the getter returns and keeps an empty gasto. Once cached,
    ''' the value does not follow later changes to gasto_id unless the setter replaces it.
    ''' </summary>
    Public Overloads Property Gasto As gasto
        Get
            If _Gasto Is Nothing Then
                _Gasto = New gasto
                If _gasto_id > 0 Then
                    _Gasto.FillBygasto(_gasto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Gasto
        End Get
        Set(value As gasto)
            _Gasto = value
        End Set
    End Property
    ''' <summary>
    ''' Looks the branch up in the cached session list instead of the database. When nothing
    ''' matches, the blank sucursal created first is kept and cached, so later reads do not search
    ''' again.
    ''' </summary>
    Public Overloads Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim Resultado As IEnumerable(Of sucursal) = ClsEnumerados.Instancia.lst_Sucursal.Where(Function(s) s.id = sucursal_id)
                    If Resultado.Count > 0 Then
                        _Sucursal = Resultado.First
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    ''' <summary>
    ''' Searches lst_Gasto_tipoTodos, the full type list, so a line still resolves its type if that
    ''' type is absent from narrower lists. Misses keep a blank gasto_tipo, and the result is cached
    ''' as with Sucursal.
    ''' </summary>
    Public Overloads Property Gasto_tipo As gasto_tipo
        Get
            If _Gasto_tipo Is Nothing Then
                _Gasto_tipo = New gasto_tipo
                If gasto_tipo_id > 0 Then
                    Dim Resultado As IEnumerable(Of gasto_tipo) = ClsEnumerados.Instancia.lst_Gasto_tipoTodos.Where(Function(gt) gt.id = gasto_tipo_id)
                    If Resultado.Count > 0 Then
                        _Gasto_tipo = Resultado.First
                    End If
                End If
            End If
            Return _Gasto_tipo
        End Get
        Set(value As gasto_tipo)
            _Gasto_tipo = value
        End Set
    End Property
    ''' <summary>
    ''' Currency lookup from the session list. ImportePeso, v_simbolo and v_moneda depend on it, and
    ''' a miss leaves a blank moneda cached.
    ''' </summary>
    Public Overloads Property Moneda As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                If _moneda_id > 0 Then
                    Dim Resultado As IEnumerable(Of moneda) = ClsEnumerados.Instancia.lst_Moneda.Where(Function(mo) mo.id = moneda_id)
                    If Resultado.Count > 0 Then
                        _Moneda = Resultado.First
                    End If
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    ''' <summary>
    ''' Tax lookup from the session list. It feeds v_Tipo and v_descripcion_cuenta when the line has
    ''' no expense type.
    ''' </summary>
    Public Overloads Property Impuesto As impuesto
        Get
            If _Impuesto Is Nothing Then
                _Impuesto = New impuesto
                If impuesto_id > 0 Then
                    Dim Resultado As IEnumerable(Of impuesto) = ClsEnumerados.Instancia.lst_impuesto.Where(Function(im) im.id = impuesto_id)
                    If Resultado.Count > 0 Then
                        _Impuesto = Resultado.First
                    End If
                End If
            End If
            Return _Impuesto
        End Get
        Set(value As impuesto)
            _Impuesto = value
        End Set
    End Property
    ''' <summary>
    ''' Journal entry, read from the database through the session connection only when
    ''' libro_diario_id is positive. Otherwise a blank libro_diario is cached.
    ''' </summary>
    Public Overloads Property LibroDiario As libro_diario
        Get
            If _LibroDiario Is Nothing Then
                _LibroDiario = New libro_diario
                If libro_diario_id > 0 Then
                    _LibroDiario.FillBylibro_diario(libro_diario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _LibroDiario
        End Get
        Set(value As libro_diario)
            _LibroDiario = value
        End Set
    End Property
    ''' <summary>
    ''' This column list is shared by every SELECT in the class. CargarFila looks up values by
    ''' column name, so any column added here also needs a mapping there. gl.descripcion and
    ''' g.descripcion are both listed under the same base name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "gl.id,gl.gasto_id,gl.cantidad,gl.descripcion,gl.importe,gl.iva,gl.sucursal_id,gl.gasto_tipo_id,gl.impuesto_id,gl.moneda_id,gl.vto,gl.libro_diario_id,g.descripcion,g.fecha,g.tipo,g.comprobante,g.anulado,g.vencimiento,g.recordatorio,g.conciliado,g.proveedor_id,g.proceso_id"
        End Get
    End Property
    ''' <summary>
    ''' Sets the empty values (0, "" and 1900-01-01) that the write methods send as NULL and that
    ''' CargarFila uses for NULL columns. This keeps new and loaded objects consistent.
    ''' </summary>
    Public Sub New()
        id = 0
        gasto_id = 0
        descripcion = ""
        importe = 0.00
        iva = 0.00
        sucursal_id = 0
        gasto_tipo_id = 0
        impuesto_id = 0
        moneda_id = 0
        cantidad = 0
        ' The string is converted to Date implicitly. It is the same value that v_vto and the
        ' write methods compare against.
        vto = "1900-01-01 00:00:00"
        libro_diario_id = 0
    End Sub
    Public ReadOnly Property ImportePeso As Decimal
        Get
            ' Converts importe using the Cotizar method of the line's currency, so the result
            ' depends on the lazily loaded Moneda. It holds a single unit, not the line total.
            Return Moneda.Cotizar(importe)
        End Get
    End Property
    Public ReadOnly Property vSubtotalPeso As Decimal
        Get
            ' Multiplies the converted unit amount by the quantity. For example, an ImportePeso of
            ' 50 with cantidad 3 gives 150. A cantidad of 0 always gives 0.
            Return ImportePeso * cantidad
        End Get
    End Property
    Public ReadOnly Property vSubtotal As Decimal
        Get
            ' Same product as vSubtotalPeso, but in the line's own currency.
            Return importe * cantidad
        End Get
    End Property
    Public ReadOnly Property vSimboloImporte As String
        Get
            Return v_simbolo & " " & importe
        End Get
    End Property
    ''' <summary>
    ''' Treats importe as including IVA and removes it. For example, importe 121 with iva 21 gives
    ''' 12100 / 121 = 100. A rate of 0 returns importe unchanged.
    ''' </summary>
    Public ReadOnly Property vImporteSinIva As Decimal
        Get
            If iva = 0 Then
                Return importe
            Else
                Return (importe * 100) / (100 + iva)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns every line of every expense, with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using Cmd As New MySqlCommand
            Dim Data As New List(Of gasto_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl " &
                "JOIN gasto g ON g.id=gl.gasto_id 
"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Data)
            End With
            Return Data
        End Using
    End Function
    ''' <summary>
    ''' Returns the lines of one expense. If that expense has no lines, the result is an empty list.
    ''' </summary>
    Public Shared Function FillListByGasto(gasto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using Cmd As New MySqlCommand
            Dim Data As New List(Of gasto_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE gl.gasto_id = ?gasto_id"
                .Parameters.AddWithValue("?gasto_id", gasto_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Data)
            End With
            Return Data
        End Using
    End Function
    ''' <summary>
    ''' Returns all lines, across expenses, that are booked to one branch.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using Cmd As New MySqlCommand
            Dim Data As New List(Of gasto_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Data)
            End With
            Return Data
        End Using
    End Function
    ''' <summary>
    ''' Returns all lines that use one expense type. Tax lines with a NULL gasto_tipo_id never match
    ''' a positive ID.
    ''' </summary>
    Public Shared Function FillListByGasto_tipo(gasto_tipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using Cmd As New MySqlCommand
            Dim Data As New List(Of gasto_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE gasto_tipo_id = ?gasto_tipo_id"
                .Parameters.AddWithValue("?gasto_tipo_id", gasto_tipo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Data)
            End With
            Return Data
        End Using
    End Function
    ''' <summary>
    ''' Returns all lines that use one currency.
    ''' </summary>
    Public Shared Function FillListByMoneda(moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using Cmd As New MySqlCommand
            Dim Data As New List(Of gasto_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE moneda_id = ?moneda_id"
                .Parameters.AddWithValue("?moneda_id", moneda_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Data)
            End With
            Return Data
        End Using
    End Function
    ''' <summary>
    ''' Adds the results to the caller's list without clearing it first, so existing items stay. An
    ''' empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of gasto_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New gasto_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Maps one joined row onto O, replacing each NULL with the same value the constructor uses.
    ''' Columns from the gasto header go into the inherited fields. The remaining assignments rely
    ''' on implicit conversion from the provider's column types.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gasto_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("gasto_id") IsNot DBNull.Value Then
            O.gasto_id = Fila("gasto_id")
        Else
            O.gasto_id = 0
        End If
        If Fila("cantidad") IsNot DBNull.Value Then
            O.cantidad = Fila("cantidad")
        Else
            O.cantidad = 0
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0.00
        End If
        If Fila("iva") IsNot DBNull.Value Then
            O.iva = Fila("iva")
        Else
            O.iva = 0.00
        End If
        If Fila("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = Fila("sucursal_id")
        Else
            O.sucursal_id = 0
        End If
        If Fila("gasto_tipo_id") IsNot DBNull.Value Then
            O.gasto_tipo_id = Fila("gasto_tipo_id")
        Else
            O.gasto_tipo_id = 0
        End If
        If Fila("impuesto_id") IsNot DBNull.Value Then
            O.impuesto_id = Fila("impuesto_id")
        Else
            O.impuesto_id = 0
        End If
        If Fila("moneda_id") IsNot DBNull.Value Then
            O.moneda_id = Fila("moneda_id")
        Else
            O.moneda_id = 0
        End If
        If Fila("vto") IsNot DBNull.Value Then
            ' Dates go through ToString and Date.Parse, so the conversion follows the current
            ' culture's format for both the output and the parse.
            O.vto = Date.Parse(Fila("vto").ToString)
        Else
            O.vto = "1900-01-01 00:00:00"
        End If
        If Fila("libro_diario_id") IsNot DBNull.Value Then
            O.libro_diario_id = Fila("libro_diario_id")
        Else
            O.libro_diario_id = 0
        End If

        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If

        ' From here on, the fields come from the joined gasto header and fill members inherited
        ' from gasto. A line loaded this way carries its expense's date, supplier, process and
        ' reconciliation state.
        If Fila("fecha") IsNot DBNull.Value Then
            O.fecha = Date.Parse(Fila("fecha").ToString)
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If
        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If
        If Fila("comprobante") IsNot DBNull.Value Then
            O.comprobante = Fila("comprobante")
        Else
            O.comprobante = ""
        End If
        If Fila("anulado") IsNot DBNull.Value Then
            O.anulado = Fila("anulado")
        Else
            O.anulado = 0
        End If
        If Fila("vencimiento") IsNot DBNull.Value Then
            O.vencimiento = Date.Parse(Fila("vencimiento").ToString)
        Else
            O.vencimiento = "1900-01-01 00:00:00"
        End If
        If Fila("recordatorio") IsNot DBNull.Value Then
            O.recordatorio = Fila("recordatorio")
        Else
            O.recordatorio = 0
        End If
        If Fila("conciliado") IsNot DBNull.Value Then
            O.conciliado = Fila("conciliado")
        Else
            O.conciliado = False
        End If
        If Fila("proveedor_id") IsNot DBNull.Value Then
            O.proveedor_id = Fila("proveedor_id")
        Else
            O.proveedor_id = 0
        End If
        If Fila("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = Fila("proceso_id")
        Else
            O.proceso_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads into this instance. Both the line id and its gasto_id must match. When no row is
    ''' found, the object keeps its current values and the call raises no error.
    ''' </summary>
    Public Overloads Sub FillBygasto_linea(LineaId As Integer, GastoID As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl 
JOIN gasto g ON g.id=gl.gasto_id 
WHERE gl.id=?id AND gl.gasto_id=?gasto_id"
            Cmd.Connection = _Conexion
            With Cmd
                .Parameters.AddWithValue("?id", LineaId)
                .Parameters.AddWithValue("?gasto_id", GastoID)
                Dim _Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                _Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the line's own fields and EstadoFila. The inherited header fields and the cached
    ''' related objects are not copied, so the copy reloads them lazily from its IDs when first
    ''' read.
    ''' </summary>
    Public Shadows Function Clone() As gasto_linea
        Dim NuevaCopia As New gasto_linea
        NuevaCopia.id = id
        NuevaCopia.gasto_id = gasto_id
        NuevaCopia.cantidad = cantidad
        NuevaCopia.descripcion = descripcion
        NuevaCopia.importe = importe
        NuevaCopia.iva = iva
        NuevaCopia.sucursal_id = sucursal_id
        NuevaCopia.gasto_tipo_id = gasto_tipo_id
        NuevaCopia.impuesto_id = impuesto_id
        NuevaCopia.moneda_id = moneda_id
        NuevaCopia.vto = vto
        NuevaCopia.libro_diario_id = libro_diario_id
        NuevaCopia.EstadoFila = EstadoFila
        Return NuevaCopia
    End Function
    ''' <summary>
    ''' Opens the connection if it is closed and leaves it open afterwards. Without a caller
    ''' transaction, it starts its own and commits or rolls it back here. With one, committing and
    ''' rolling back are left to the caller. Returns the new id but does not write it back into id.
    ''' </summary>
    Public Shadows Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _MySqlParameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "INSERT INTO gasto_linea (gasto_id,cantidad,descripcion,importe,iva,sucursal_id,gasto_tipo_id,impuesto_id,moneda_id,vto,libro_diario_id) VALUES (?gasto_id,?cantidad,?descripcion,?importe,?iva,?sucursal_id,?gasto_tipo_id,?impuesto_id,?moneda_id,?vto,?libro_diario_id)"
                    _MySqlParameter = .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                    _MySqlParameter.Value = gasto_id
                    _MySqlParameter = .Parameters.Add("?cantidad", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = cantidad
                    _MySqlParameter = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    ' Empty text and zero IDs are sent as NULL. CargarFila maps them back to ""
                    ' and 0 on load, so a save followed by a load gives back the same object
                    ' values. cantidad, importe, iva, sucursal_id and moneda_id are always sent as
                    ' they are.
                    If descripcion = "" Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = descripcion
                    End If
                    _MySqlParameter = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    _MySqlParameter.Value = importe
                    _MySqlParameter = .Parameters.Add("?iva", MySqlDbType.Decimal, 7)
                    _MySqlParameter.Value = iva
                    _MySqlParameter = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = sucursal_id
                    _MySqlParameter = .Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                    If gasto_tipo_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = gasto_tipo_id
                    End If
                    _MySqlParameter = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    If impuesto_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = impuesto_id
                    End If
                    _MySqlParameter = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = moneda_id
                    _MySqlParameter = .Parameters.Add("?vto", MySqlDbType.Date, 0)
                    ' The 1900-01-01 date means no due date and is stored as NULL.
                    ' FillListByFilter's date range therefore never returns such lines.
                    If vto = Date.Parse("1900-01-01 00:00:00") Then
                        _MySqlParameter.Value = DBNull.Value

                    Else
                        _MySqlParameter.Value = vto

                    End If
                    _MySqlParameter = .Parameters.Add("?libro_diario_id", MySqlDbType.UInt24, 5)
                    If libro_diario_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = libro_diario_id
                    End If
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Only the message is rethrown, as a plain Exception. Callers lose the original
                ' exception type, and the rollback has already run when this method owns the
                ' transaction.
                Throw New Exception(ex.Message)
            End Try
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Finds the row by both id and gasto_id. A line therefore cannot be moved to another expense
    ''' through this method. Returns True whenever no error is raised, even if no row matched.
    ''' </summary>
    Public Shadows Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _MySqlParameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "UPDATE gasto_linea SET cantidad=?cantidad,descripcion=?descripcion,importe=?importe,iva=?iva,sucursal_id=?sucursal_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id,moneda_id=?moneda_id,vto=?vto,libro_diario_id=?libro_diario_id WHERE id=?id AND gasto_id=?gasto_id"
                    _MySqlParameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    _MySqlParameter.Value = id
                    _MySqlParameter = .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                    _MySqlParameter.Value = gasto_id
                    _MySqlParameter = .Parameters.Add("?cantidad", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = cantidad
                    _MySqlParameter = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If descripcion = "" Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = descripcion
                    End If
                    _MySqlParameter = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    _MySqlParameter.Value = importe
                    _MySqlParameter = .Parameters.Add("?iva", MySqlDbType.Decimal, 7)
                    _MySqlParameter.Value = iva
                    _MySqlParameter = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = sucursal_id
                    _MySqlParameter = .Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                    If gasto_tipo_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = gasto_tipo_id
                    End If
                    _MySqlParameter = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    If impuesto_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = impuesto_id
                    End If
                    _MySqlParameter = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = moneda_id
                    _MySqlParameter = .Parameters.Add("?vto", MySqlDbType.Date, 0)
                    If vto = Date.Parse("1900-01-01 00:00:00") Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = vto
                    End If
                    _MySqlParameter = .Parameters.Add("?libro_diario_id", MySqlDbType.UInt24, 5)
                    If libro_diario_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = libro_diario_id
                    End If
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Sends NULL for an id of 0, so the row goes in as a new line. For an existing key, the ON
    ''' DUPLICATE KEY clause overwrites every field except id and gasto_id. The transaction handling
    ''' matches Insert.
    ''' </summary>
    Public Shadows Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _MySqlParameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "INSERT INTO gasto_linea (id,gasto_id,cantidad,descripcion,importe,iva,sucursal_id,gasto_tipo_id,impuesto_id,moneda_id,vto,libro_diario_id) VALUES (?id,?gasto_id,?cantidad,?descripcion,?importe,?iva,?sucursal_id,?gasto_tipo_id,?impuesto_id,?moneda_id,?vto,?libro_diario_id)
 ON DUPLICATE KEY UPDATE cantidad=?cantidad,descripcion=?descripcion,importe=?importe,iva=?iva,sucursal_id=?sucursal_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id,moneda_id=?moneda_id,vto=?vto,libro_diario_id=?libro_diario_id"
                    _MySqlParameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = id
                    End If
                    _MySqlParameter = .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                    _MySqlParameter.Value = gasto_id
                    _MySqlParameter = .Parameters.Add("?cantidad", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = cantidad
                    _MySqlParameter = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If descripcion = "" Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = descripcion
                    End If
                    _MySqlParameter = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    _MySqlParameter.Value = importe
                    _MySqlParameter = .Parameters.Add("?iva", MySqlDbType.Decimal, 7)
                    _MySqlParameter.Value = iva
                    _MySqlParameter = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = sucursal_id
                    _MySqlParameter = .Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                    If gasto_tipo_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = gasto_tipo_id
                    End If
                    _MySqlParameter = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    If impuesto_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = impuesto_id
                    End If
                    _MySqlParameter = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    _MySqlParameter.Value = moneda_id
                    _MySqlParameter = .Parameters.Add("?vto", MySqlDbType.Date, 0)
                    If vto = Date.Parse("1900-01-01 00:00:00") Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = vto
                    End If
                    _MySqlParameter = .Parameters.Add("?libro_diario_id", MySqlDbType.UInt24, 5)
                    If libro_diario_id = 0 Then
                        _MySqlParameter.Value = DBNull.Value
                    Else
                        _MySqlParameter.Value = libro_diario_id
                    End If
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive generated id replaces id. When the call reports no new id, the id
            ' this object already had is kept.
            If cmd.LastInsertedId > 0 Then
                id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row only when both id and gasto_id match. Returns True whenever no error is
    ''' raised, whether or not a row was removed. The transaction handling matches Insert.
    ''' </summary>
    Public Shadows Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _MySqlParameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "DELETE FROM gasto_linea WHERE id=?id AND gasto_id=?gasto_id"
                    .Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                    .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10).Value = gasto_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
