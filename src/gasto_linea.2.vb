' Maps rows of the gasto_linea table, joined with their parent gasto row, onto gasto_linea objects
' that also carry the parent's columns through inheritance. Every read follows one path: a query
' built on the shared CAMPOS column list fills a DataTable, CargarLista creates one object per
' row, and CargarFila copies the columns, replacing NULLs with 0, empty text, False or the
' 1900-01-01 date. The write methods do the reverse and send those same defaults back as NULL.
' They either run inside a transaction the caller passes in or open and finish their own. Related
' objects are loaded lazily and cached on first access, and read-only properties derive display
' text and amounts with and without VAT from the loaded values.
Imports MySql.Data.MySqlClient
''' <summary>
''' A line item of a gasto. It inherits gasto so the joined parent columns land on the same object,
''' while the Gasto property below holds a separately loaded parent instance.
''' </summary>
Public Class gasto_linea
    Inherits gasto
#Region "Subtotales"
    Private _subtotal As Decimal
    ''' <summary>
    ''' Picks the label by priority. A positive gasto_tipo_id wins and yields the expense type's
    ''' description. Otherwise a positive impuesto_id yields the tax name, and with both ids zero
    ''' the result is an empty string. Reading either relation triggers its lazy lookup.
    ''' </summary>
    Public ReadOnly Property v_Tipo As String
        Get
            If Me.gasto_tipo_id > 0 Then
                Return Me.Gasto_tipo.descripcion
            ElseIf Me.impuesto_id > 0 Then
                Return Me.Impuesto.nombre
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' True when iva is above zero, so a line with iva 0 counts as having no VAT; the Boolean is
    ''' handed back through the String return type.
    ''' </summary>
    Public ReadOnly Property v_tieneIva As String
        Get
            Return If(Me.iva > 0, True, False)
        End Get
    End Property
    ''' <summary>
    ''' Uses the same priority as v_Tipo, but for a tax it reads the impuesto's v_nombre rather than
    ''' nombre. When both ids are zero, cuenta is never assigned, so the result is Nothing instead
    ''' of an empty string.
    ''' </summary>
    Public ReadOnly Property v_descripcion_cuenta As String
        Get
            Dim cuenta As String
            If Me.gasto_tipo_id > 0 Then
                cuenta = Me.Gasto_tipo.descripcion
            ElseIf Me.impuesto_id > 0 Then
                cuenta = Me.Impuesto.v_nombre
            End If
            Return cuenta
        End Get
    End Property
    ''' <summary>
    ''' Goes through the lazy Sucursal property, so a zero or unknown sucursal_id gives the name of
    ''' a blank sucursal object.
    ''' </summary>
    Public ReadOnly Property sucursal_nombre As String
        Get
            Return Me.Sucursal.nombre
        End Get
    End Property

    ''' <summary>
    ''' Unlike v_Tipo, this ignores impuesto_id and returns an empty string whenever no expense type
    ''' is set.
    ''' </summary>
    Public ReadOnly Property v_tipo_gasto As String
        Get
            If gasto_tipo_id > 0 Then
                Return Me.Gasto_tipo.descripcion
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_iva As Decimal
        Get
            Return Me.iva
        End Get
    End Property
    ''' <summary>
    ''' VAT amount for one unit in the line's currency, computed from the net amount. Example:
    ''' importe 121 and iva 21 give a net of 100, so the VAT is 100 × 21 / 100 = 21; iva 0 gives 0.
    ''' The result is not multiplied by cantidad.
    ''' </summary>
    Public ReadOnly Property v_ivaValor As Decimal
        Get
            Return (vImporteSinIva * iva) / 100
        End Get
    End Property
    ''' <summary>
    ''' Read through the lazy Moneda property, so a zero or unknown moneda_id yields the blank
    ''' moneda's symbol.
    ''' </summary>
    Public ReadOnly Property v_simbolo As String
        Get
            Return Me.Moneda.simbolo
        End Get
    End Property
    Public ReadOnly Property v_moneda As String
        Get
            Return Me.Moneda.SimbNom
        End Get
    End Property
    ''' <summary>
    ''' The 1900-01-01 date marks "no due date"; the constructor sets it and CargarFila uses it for
    ''' NULL, so it shows here as an empty string. Any other date is turned into text with the
    ''' default date formatting.
    ''' </summary>
    Public ReadOnly Property v_vto As String
        Get
            If Me.vto = Date.Parse("1900-01-01 00:00:00") Then
                Return ""
            Else
                Return vto
            End If
        End Get
    End Property
#End Region
#Region "Property"
    ''' <summary>
    ''' Unit amount converted through the Cotizar method of the line's moneda; the conversion rule
    ''' lives in moneda, and a blank moneda is used when moneda_id is zero or unknown.
    ''' </summary>
    Public ReadOnly Property ImportePeso As Decimal
        Get
            Return Moneda.Cotizar(importe)
        End Get
    End Property
    ''' <summary>
    ''' Converts the unit amount first and then multiplies by cantidad, so the whole subtotal uses a
    ''' single conversion of importe.
    ''' </summary>
    Public ReadOnly Property vSubtotalPeso As Decimal
        Get
            Return ImportePeso * cantidad
        End Get
    End Property
    ''' <summary>
    ''' Subtotal in the line's own currency with VAT still included. Example: importe 12.50 and
    ''' cantidad 4 give 50.00.
    ''' </summary>
    Public ReadOnly Property vSubtotal As Decimal
        Get
            Return importe * cantidad
        End Get
    End Property

    ''' <summary>
    ''' Joins the symbol, a space and importe in its default text form, which follows the current
    ''' culture's number formatting.
    ''' </summary>
    Public ReadOnly Property vSimboloImporte As String
        Get
            Return Me.v_simbolo & " " & Me.importe
        End Get
    End Property
    ''' <summary>
    ''' Treats importe as VAT-inclusive, with iva as a percentage, so the net is importe × 100 /
    ''' (100 + iva). Example: importe 121 and iva 21 give 12100 / 121 = 100. With iva 0 the amount
    ''' is returned unchanged.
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
#End Region
#Region "List"
    ''' <summary>
    ''' Returns the lines of every gasto whose proceso_id is in the list. The unqualified proceso_id
    ''' refers to the gasto table, since gasto_linea has no such column in its field list. An empty
    ''' list returns an empty list without touching the database.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer),
     ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim ListProcesos As New List(Of gasto_linea)

            ' This guard is required. With no ids the string would stay empty, Remove(-1) would
            ' throw, and "IN ()" would not be valid SQL.
            If ProcesoIDs.Count > 0 Then
                With _cmd
                    ' Builds the IN list by concatenation: {3, 7} becomes "3,7," and the trailing
                    ' comma is then removed to give "3,7". Only Integer values go in, so the text
                    ' holds digits, minus signs and commas. Repeated ids are kept and match the
                    ' same rows.
                    Dim ids As String = ""
                    For Each i In ProcesoIDs
                        ids &= i & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl 
JOIN gasto g ON g.id=gl.gasto_id  WHERE proceso_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(_cmd)
                    Dim Tabla As New DataTable
                    da.Fill(Tabla)
                    CargarLista(Tabla, ListProcesos)
                End With
            End If

            Return ListProcesos
        End Using
    End Function
    ''' <summary>
    ''' Uses the same approach as FillListByProcesoIds but filters on the line's own gasto_id. Lines
    ''' of several gastos come back in one list, in whatever order MySQL returns them.
    ''' </summary>
    Public Shared Function FillListByGastoIds(GastoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim ListProcesos As New List(Of gasto_linea)

            If GastoIDs.Count > 0 Then
                With _cmd
                    Dim ids As String = ""
                    For Each i In GastoIDs
                        ids &= i & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl 
 JOIN gasto g ON g.id=gl.gasto_id  WHERE gl.gasto_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(_cmd)
                    Dim Tabla As New DataTable
                    da.Fill(Tabla)
                    CargarLista(Tabla, ListProcesos)
                End With
            End If

            Return ListProcesos
        End Using
    End Function
    ''' <summary>
    ''' Filters by the gasto's proveedor_id and groups by gl.descripcion, returning at most Limite
    ''' lines, one per distinct description. The grouped query has no aggregates, so the other
    ''' columns of each result come from one row of its group. With no ORDER BY, the query does not
    ''' fix which descriptions fall under the limit.
    ''' </summary>
    Public Shared Function FillListAgrupadoBySucursal(ProveedorID As Integer, Limite As Integer,
                                                        ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_linea)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
"
                .CommandText &= "JOIN gasto g ON g.id=gl.gasto_id
"
                .CommandText &= "WHERE proveedor_id=?proveedor_id
"
                .CommandText &= "GROUP BY gl.descripcion
"
                .CommandText &= "LIMIT ?limite
"
                .Parameters.AddWithValue("?proveedor_id", ProveedorID)
                .Parameters.AddWithValue("?limite", Limite)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns lines of gastos that are not annulled whose vto falls between desde and hasta, with
    ''' both ends inclusive and compared by date only. sucursal_id and conciliado narrow the result
    ''' further when given.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date,
                                            Optional sucursal_id As Integer = 0,
                                           Optional conciliado As Boolean? = Nothing) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_linea)
            With _cmd
                ' ISNULL(g.anulado) keeps only gastos whose anulado column is NULL, so a stored 0
                ' is left out as well as 1. Lines with a NULL vto never match, because DATE(NULL)
                ' BETWEEN ... yields NULL.
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id
 WHERE ISNULL(g.anulado) AND DATE(gl.vto) BETWEEN ?desde AND ?hasta
"
                ' A sucursal_id of 0 means every branch of the session's company. The session's id
                ' string is pasted into the IN list as-is, so it must be a comma-separated list
                ' holding at least one number.
                If sucursal_id <> 0 Then
                    .CommandText &= " AND gl.sucursal_id=?sucursal_id
"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .CommandText &= " AND gl.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
"
                End If
                ' Nothing leaves reconciliation unfiltered; True or False keeps only gastos with
                ' that value.
                If conciliado IsNot Nothing Then
                    .CommandText &= " AND g.conciliado=?conciliado"
                    .Parameters.AddWithValue("?conciliado", conciliado)
                End If
                ' .Date drops the time of day, so a bound passed with a time still covers the
                ' whole day when compared with DATE(gl.vto).
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function

#End Region
#Region "Atributos"
    '##########################################################################################################
    ''''' Lista de campos de la tabla:  gasto_linea
    '##########################################################################################################
    ''''' <Campo>    id
    ''''' <Tipo>     int(10) unsigned
    ''''' <Ext>      
    ''''' <Key>      PRI
    ''''' <Default>  
    ''''' <Extra>    auto_increment
    Public Property id As Integer
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    gasto_id
    ''''' <Tipo>     int(10) unsigned
    ''''' <Ext>      
    ''''' <Key>      PRI
    ''''' <Default>  
    ''''' <Extra>    
    Public Property gasto_id As Integer
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    cantidad
    ''''' <Tipo>     smallint(5) unsigned
    ''''' <Ext>      
    ''''' <Key>      
    ''''' <Default>  
    ''''' <Extra>    
    Public Property cantidad As Integer
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    descripcion
    ''''' <Tipo>     varchar(100)
    ''''' <Ext>      utf8mb4 utf8mb4_0900_ai_ci
    ''''' <Key>      
    ''''' <Default>  
    ''''' <Extra>    
    Public Property descripcion As String
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    importe
    ''''' <Tipo>     decimal(9,2) unsigned
    ''''' <Ext>      
    ''''' <Key>      
    ''''' <Default>  
    ''''' <Extra>    
    Public Property importe As Decimal
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    iva
    ''''' <Tipo>     decimal(6,2) unsigned
    ''''' <Ext>      
    ''''' <Key>      
    ''''' <Default>  
    ''''' <Extra>    
    Public Property iva As Decimal
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    sucursal_id
    ''''' <Tipo>     smallint(5) unsigned
    ''''' <Ext>      
    ''''' <Key>      
    ''''' <Default>  
    ''''' <Extra>    
    Public Property sucursal_id As Integer
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    gasto_tipo_id
    ''''' <Tipo>     int(10) unsigned
    ''''' <Ext>      
    ''''' <Key>      
    ''''' <Default>  
    ''''' <Extra>    
    Public Property gasto_tipo_id As Integer
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    impuesto_id
    ''''' <Tipo>     smallint(5) unsigned
    ''''' <Ext>      
    ''''' <Key>      MUL
    ''''' <Default>  
    ''''' <Extra>    
    Public Property impuesto_id As Integer
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    moneda_id
    ''''' <Tipo>     smallint(5) unsigned
    ''''' <Ext>      
    ''''' <Key>      MUL
    ''''' <Default>  
    ''''' <Extra>    
    Public Property moneda_id As Integer
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    vto
    ''''' <Tipo>     date
    ''''' <Ext>      
    ''''' <Key>      
    ''''' <Default>  
    ''''' <Extra>    
    Public Property vto As Date
    '''''---------------------------------------------------------------------------------------------------
    ''''' <Campo>    libro_diario_id
    ''''' <Tipo>     smallint(5) unsigned
    ''''' <Ext>      
    ''''' <Key>      MUL
    ''''' <Default>  
    ''''' <Extra>    
    Public Property libro_diario_id As Integer

    ''' <summary>
    ''' Row-state flag kept only in memory. No query here reads or writes it, and Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
#End Region
#Region "Relaciones"
    Private _Gasto As gasto
    ''' <summary>
    ''' Loads the parent gasto on first read, using the session connection and the _gasto_id backing
    ''' field, and caches it. With gasto_id 0 an empty gasto is cached. Changing gasto_id later does
    ''' not reload it; only assigning the property replaces it. This instance is separate from the
    ''' gasto fields this object inherits.
    ''' </summary>
    Public Property Gasto As gasto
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
    Private _Sucursal As sucursal
    ''' <summary>
    ''' Looks the branch up in the shared ClsEnumerados list instead of the database and caches that
    ''' list's own instance, so changes made to it are seen by every holder. A zero id, or one
    ''' missing from the list, leaves a new empty sucursal cached. Later changes to sucursal_id do
    ''' not refresh it.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If Me.sucursal_id > 0 Then
                    Dim o = From s In ClsEnumerados.Instancia.lst_Sucursal Where s.id = Me.sucursal_id
                    If o.Count > 0 Then
                        _Sucursal = o.First
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Private _Gasto_tipo As gasto_tipo
    ''' <summary>
    ''' Uses the same lookup and caching pattern as Sucursal, searching lst_Gasto_tipoTodos. v_Tipo,
    ''' v_descripcion_cuenta and v_tipo_gasto read it.
    ''' </summary>
    Public Property Gasto_tipo As gasto_tipo
        Get
            If _Gasto_tipo Is Nothing Then
                _Gasto_tipo = New gasto_tipo
                If Me.gasto_tipo_id > 0 Then
                    Dim o = From gt In ClsEnumerados.Instancia.lst_Gasto_tipoTodos Where gt.id = Me.gasto_tipo_id
                    If o.Count > 0 Then
                        _Gasto_tipo = o.First
                    End If
                End If
            End If
            Return _Gasto_tipo
        End Get
        Set(value As gasto_tipo)
            _Gasto_tipo = value
        End Set
    End Property
    Private _Impuesto As impuesto
    ''' <summary>
    ''' Uses the same pattern, searching lst_impuesto. The label properties above read it only when
    ''' gasto_tipo_id is zero.
    ''' </summary>
    Public Property Impuesto As impuesto
        Get
            If _Impuesto Is Nothing Then
                _Impuesto = New impuesto
                If Me.impuesto_id > 0 Then
                    Dim o = From im In ClsEnumerados.Instancia.lst_impuesto Where im.id = Me.impuesto_id
                    If o.Count > 0 Then
                        _Impuesto = o.First
                    End If
                End If
            End If
            Return _Impuesto
        End Get
        Set(value As impuesto)
            _Impuesto = value
        End Set
    End Property
    Private _Moneda As moneda
    ''' <summary>
    ''' Uses the same pattern against lst_Moneda. ImportePeso, v_simbolo and v_moneda all depend on
    ''' it, so a zero or unknown moneda_id gives them a blank moneda.
    ''' </summary>
    Public Property Moneda As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                If _moneda_id > 0 Then
                    Dim o = From mo In ClsEnumerados.Instancia.lst_Moneda Where mo.id = moneda_id
                    If o.Count > 0 Then
                        _Moneda = o.First
                    End If
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    Private _LibroDiario As libro_diario
    ''' <summary>
    ''' Loads from the database with the session connection, like Gasto. The result is cached,
    ''' including the empty object used when libro_diario_id is 0.
    ''' </summary>
    Public Property LibroDiario As libro_diario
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
#End Region
#Region "Metodos"

    ''' <summary>
    ''' Column list shared by every SELECT here, so each query must alias gasto_linea as gl and join
    ''' gasto as g. The first twelve columns belong to the line and the last ten to the parent
    ''' gasto. CargarFila reads them by name, so renaming or dropping a column here means changing
    ''' CargarFila too.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        '''''---------------------------------------------------------------------------------------------------
        ''''' <Campo>    descripcion
        ''''' <Tipo>     varchar(100)
        ''''' <Ext>      utf8mb4 utf8mb4_0900_ai_ci
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    fecha
        ''''' <Tipo>     date
        ''''' <Ext.>     
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    tipo
        ''''' <Tipo>     varchar(2)
        ''''' <Ext.>     utf8mb4 utf8mb4_0900_ai_ci
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    comprobante
        ''''' <Tipo>     varchar(15)
        ''''' <Ext.>     utf8mb4 utf8mb4_0900_ai_ci
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    anulado
        ''''' <Tipo>     tinyint(1) unsigned
        ''''' <Ext.>     
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    vencimiento
        ''''' <Tipo>     date
        ''''' <Ext.>     
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    recordatorio
        ''''' <Tipo>     tinyint(1) unsigned
        ''''' <Ext.>     
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    conciliado
        ''''' <Tipo>     tinyint(1)
        ''''' <Ext.>     
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    proveedor_id
        ''''' <Tipo>     int(10) unsigned
        ''''' <Ext.>     
        ''''' <Key>      
        ''''' <Default>  
        ''''' <Extra>    
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''' <Tabla>    gasto
        ''''' <Campo>    proceso_id
        ''''' <Tipo>     int(10) unsigned
        ''''' <Ext.>     
        ''''' <Key>      MUL
        ''''' <Default>  
        ''''' <Extra>    
        Get
            Return "gl.id,gl.gasto_id,gl.cantidad,gl.descripcion,gl.importe,gl.iva,gl.sucursal_id,gl.gasto_tipo_id,gl.impuesto_id,gl.moneda_id,gl.vto,gl.libro_diario_id,g.descripcion,g.fecha,g.tipo,g.comprobante,g.anulado,g.vencimiento,g.recordatorio,g.conciliado,g.proveedor_id,g.proceso_id"
        End Get
    End Property

    ''' <summary>
    ''' Sets the same defaults CargarFila uses for NULL columns, so a new line and a loaded line
    ''' with empty columns look alike. The date string becomes the 1900-01-01 marker, which the
    ''' write methods turn back into NULL. The inherited gasto fields are not set here.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.gasto_id = 0
        Me.descripcion = ""
        Me.importe = 0
        Me.iva = 0
        Me.sucursal_id = 0
        Me.gasto_tipo_id = 0
        Me.impuesto_id = 0
        Me.moneda_id = 0
        Me.cantidad = 0
        Me.vto = "1900-01-01 00:00:00"
        Me.libro_diario_id = 0
    End Sub
    ''' <summary>
    ''' Returns every line with its gasto, unfiltered and unordered. Because of the inner JOIN, a
    ''' line whose gasto row is missing never appears, here or in any other read in this class.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        '' Lista todas las filas de la tabla y devuelve la lista.FillList

        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_linea)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl JOIN gasto g ON g.id=gl.gasto_id 
"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Lines of one gasto; a gasto with no lines gives an empty list.
    ''' </summary>
    Public Shared Function FillListByGasto(gasto_id As Integer,
     ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_linea)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE gl.gasto_id = ?gasto_id"
                .Parameters.AddWithValue("?gasto_id", gasto_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same query shape as FillListByGasto, filtering on the branch column instead.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer,
     ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_linea)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same query shape, filtering on the expense type column. Lines stored with a NULL type, which
    ''' is how a zero id is saved, are not matched by any id.
    ''' </summary>
    Public Shared Function FillListByGasto_tipo(gasto_tipo_id As Integer,
     ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_linea)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE gasto_tipo_id = ?gasto_tipo_id"
                .Parameters.AddWithValue("?gasto_tipo_id", gasto_tipo_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same query shape, filtering on the currency column.
    ''' </summary>
    Public Shared Function FillListByMoneda(moneda_id As Integer,
     ByRef _Conexion As MySqlConnection) As List(Of gasto_linea)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of gasto_linea)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl
JOIN gasto g ON g.id=gl.gasto_id 
"
                .CommandText &= "WHERE moneda_id = ?moneda_id"
                .Parameters.AddWithValue("?moneda_id", moneda_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row, in table order, to the list it is given. The list is not
    ''' cleared first, so earlier items would remain; every caller here passes a fresh list. An
    ''' empty table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of gasto_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim oT As New gasto_linea
                CargarFila(Fila, oT)
                Lista.Add(oT)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Copies each named column into O, replacing DBNull with the constructor's defaults. Numeric
    ''' values convert implicitly from the provider's types into Integer or Decimal. Dates go
    ''' through ToString and Date.Parse, and both use the current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As gasto_linea)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
        If Fila.Item("gasto_id") IsNot DBNull.Value Then
            O.gasto_id = Fila.Item("gasto_id")
        Else
            O.gasto_id = 0
        End If
        If Fila.Item("cantidad") IsNot DBNull.Value Then
            O.cantidad = Fila.Item("cantidad")
        Else
            O.cantidad = 0
        End If
        If Fila.Item("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila.Item("descripcion")
        Else
            O.descripcion = ""
        End If
        If Fila.Item("importe") IsNot DBNull.Value Then
            O.importe = Fila.Item("importe")
        Else
            O.importe = 0
        End If
        If Fila.Item("iva") IsNot DBNull.Value Then
            O.iva = Fila.Item("iva")
        Else
            O.iva = 0
        End If
        If Fila.Item("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = Fila.Item("sucursal_id")
        Else
            O.sucursal_id = 0
        End If
        If Fila.Item("gasto_tipo_id") IsNot DBNull.Value Then
            O.gasto_tipo_id = Fila.Item("gasto_tipo_id")
        Else
            O.gasto_tipo_id = 0
        End If
        If Fila.Item("impuesto_id") IsNot DBNull.Value Then
            O.impuesto_id = Fila.Item("impuesto_id")
        Else
            O.impuesto_id = 0
        End If
        If Fila.Item("moneda_id") IsNot DBNull.Value Then
            O.moneda_id = Fila.Item("moneda_id")
        Else
            O.moneda_id = 0
        End If
        ' A NULL vto becomes the 1900-01-01 marker, which v_vto shows as empty and the write
        ' methods store as NULL again.
        If Fila.Item("vto") IsNot DBNull.Value Then
            O.vto = Date.Parse(Fila.Item("vto").ToString)
        Else
            O.vto = "1900-01-01 00:00:00"
        End If
        If Fila.Item("libro_diario_id") IsNot DBNull.Value Then
            O.libro_diario_id = Fila.Item("libro_diario_id")
        Else
            O.libro_diario_id = 0
        End If
        If Fila.Item("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila.Item("descripcion")
        Else
            O.descripcion = ""
        End If
        ' From here on the columns come from the joined gasto row and fill the fields inherited
        ' from gasto.
        If Fila.Item("fecha") IsNot DBNull.Value Then
            O.fecha = Date.Parse(Fila.Item("fecha").ToString)
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If
        If Fila.Item("tipo") IsNot DBNull.Value Then
            O.tipo = Fila.Item("tipo")
        Else
            O.tipo = ""
        End If
        If Fila.Item("comprobante") IsNot DBNull.Value Then
            O.comprobante = Fila.Item("comprobante")
        Else
            O.comprobante = ""
        End If
        ' When these columns are NULL, anulado and recordatorio default to 0 and conciliado to
        ' False. FillListByFilter's anulado test runs in SQL on the raw column, not on these
        ' defaults.
        If Fila.Item("anulado") IsNot DBNull.Value Then
            O.anulado = Fila.Item("anulado")
        Else
            O.anulado = 0
        End If
        If Fila.Item("vencimiento") IsNot DBNull.Value Then
            O.vencimiento = Date.Parse(Fila.Item("vencimiento").ToString)
        Else
            O.vencimiento = "1900-01-01 00:00:00"
        End If
        If Fila.Item("recordatorio") IsNot DBNull.Value Then
            O.recordatorio = Fila.Item("recordatorio")
        Else
            O.recordatorio = 0
        End If
        If Fila.Item("conciliado") IsNot DBNull.Value Then
            O.conciliado = Fila.Item("conciliado")
        Else
            O.conciliado = False
        End If
        If Fila.Item("proveedor_id") IsNot DBNull.Value Then
            O.proveedor_id = Fila.Item("proveedor_id")
        Else
            O.proveedor_id = 0
        End If
        If Fila.Item("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = Fila.Item("proceso_id")
        Else
            O.proceso_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Reloads this instance in place by the composite key of line id and gasto id. If no row
    ''' matches, every field stays as it was and no error is raised. Relations cached earlier are
    ''' not cleared, so they may still reflect the previous ids.
    ''' </summary>
    Public Sub FillBygasto_linea(LineaId As Integer, GastoID As Integer,
     ByRef _Conexion As MySqlConnection)
        Using _cmd As New MySqlCommand
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM gasto_linea gl 
JOIN gasto g ON g.id=gl.gasto_id 
WHERE gl.id=?id AND gl.gasto_id=?gasto_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", LineaId)
                .Parameters.AddWithValue("?gasto_id", GastoID)
                Dim da As New MySqlDataAdapter(_cmd)
                Dim Tabla As New DataTable
                da.Fill(Tabla)
                If Tabla.Rows.Count > 0 Then
                    CargarFila(Tabla.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the line's own columns and EstadoFila. Inherited gasto fields such as fecha,
    ''' tipo or proveedor_id stay at their defaults in the clone, and cached related objects are not
    ''' carried over, so the clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As gasto_linea
        Clone = New gasto_linea
        With Clone
            .id = Me.id
            .gasto_id = Me.gasto_id
            .cantidad = Me.cantidad
            .descripcion = Me.descripcion
            .importe = Me.importe
            .iva = Me.iva
            .sucursal_id = Me.sucursal_id
            .gasto_tipo_id = Me.gasto_tipo_id
            .impuesto_id = Me.impuesto_id
            .moneda_id = Me.moneda_id
            .vto = Me.vto
            .libro_diario_id = Me.libro_diario_id
            .EstadoFila = Me.EstadoFila

        End With
    End Function
#End Region
#Region "Transaccion"
    ''' <summary>
    ''' Adds the line and returns the auto-increment id reported by LastInsertedId. Unlike
    ''' InsertUpdate, it does not store that id in Me.id. A closed connection is opened here and
    ''' left open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection,
           Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        '''' Inserta un nuevo registro en la base de datos y devuelve su Id.

        Dim paramMysql As New MySqlParameter
        Using _cmd As New MySqlCommand
            With _cmd
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If
                ' Transaction ownership: with no _tran, a new transaction is started here and
                ' committed or rolled back here. When one is passed, this method only runs the
                ' command inside it, and the caller must commit or roll it back.
                Dim aTrans As MySqlTransaction
                If _tran Is Nothing Then
                    aTrans = _Conexion.BeginTransaction
                Else
                    aTrans = _tran
                End If

                .Transaction = aTrans
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO gasto_linea (gasto_id,cantidad,descripcion,importe,iva,sucursal_id,gasto_tipo_id,impuesto_id,moneda_id,vto,libro_diario_id) VALUES (?gasto_id,?cantidad,?descripcion,?importe,?iva,?sucursal_id,?gasto_tipo_id,?impuesto_id,?moneda_id,?vto,?libro_diario_id)"
                    paramMysql = .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                    paramMysql.Value = gasto_id
                    paramMysql = .Parameters.Add("?cantidad", MySqlDbType.UInt24, 5)
                    paramMysql.Value = cantidad
                    paramMysql = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    ' Empty strings and zero ids for optional references are stored as NULL, the
                    ' reverse of CargarFila's defaults. gasto_id, sucursal_id and moneda_id have
                    ' no such mapping, so a 0 there is written as 0.
                    If descripcion = "" Then paramMysql.Value = DBNull.Value Else paramMysql.Value = descripcion
                    paramMysql = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    paramMysql.Value = importe
                    paramMysql = .Parameters.Add("?iva", MySqlDbType.Decimal, 7)
                    paramMysql.Value = iva
                    paramMysql = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    paramMysql.Value = sucursal_id
                    paramMysql = .Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                    If gasto_tipo_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = gasto_tipo_id
                    paramMysql = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    If impuesto_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = impuesto_id
                    paramMysql = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    paramMysql.Value = moneda_id
                    paramMysql = .Parameters.Add("?vto", MySqlDbType.Date, 0)
                    ' The 1900-01-01 marker maps back to NULL, so a line without a due date is
                    ' stored without one.
                    If vto = Date.Parse("1900-01-01 00:00:00") Then paramMysql.Value = DBNull.Value Else paramMysql.Value = vto
                    paramMysql = .Parameters.Add("?libro_diario_id", MySqlDbType.UInt24, 5)
                    If libro_diario_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = libro_diario_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        aTrans.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        aTrans.Rollback()
                    End If
                    ' Only the message is carried over, so callers receive a plain Exception
                    ' rather than the original exception type and stack trace.
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the commit. LastInsertedId is a Long and is narrowed to Integer by
                ' the return type.
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Rewrites every column except the key and returns True whenever no exception occurs,
    ''' including when no row matched id and gasto_id. gasto_id is only used to find the row and is
    ''' never changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection,
           Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        '''' Actualiza un registro en la base de datos.

        Dim paramMysql As New MySqlParameter
        Using _cmd As New MySqlCommand
            With _cmd
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If
                Dim aTrans As MySqlTransaction
                If _tran Is Nothing Then
                    aTrans = _Conexion.BeginTransaction
                Else
                    aTrans = _tran
                End If

                .Transaction = aTrans
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE gasto_linea SET cantidad=?cantidad,descripcion=?descripcion,importe=?importe,iva=?iva,sucursal_id=?sucursal_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id,moneda_id=?moneda_id,vto=?vto,libro_diario_id=?libro_diario_id WHERE id=?id AND gasto_id=?gasto_id"
                    paramMysql = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    paramMysql.Value = id
                    paramMysql = .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                    paramMysql.Value = gasto_id
                    paramMysql = .Parameters.Add("?cantidad", MySqlDbType.UInt24, 5)
                    paramMysql.Value = cantidad
                    paramMysql = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If descripcion = "" Then paramMysql.Value = DBNull.Value Else paramMysql.Value = descripcion
                    paramMysql = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    paramMysql.Value = importe
                    paramMysql = .Parameters.Add("?iva", MySqlDbType.Decimal, 7)
                    paramMysql.Value = iva
                    paramMysql = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    paramMysql.Value = sucursal_id
                    paramMysql = .Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                    If gasto_tipo_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = gasto_tipo_id
                    paramMysql = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    If impuesto_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = impuesto_id
                    paramMysql = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    paramMysql.Value = moneda_id
                    paramMysql = .Parameters.Add("?vto", MySqlDbType.Date, 0)
                    If vto = Date.Parse("1900-01-01 00:00:00") Then paramMysql.Value = DBNull.Value Else paramMysql.Value = vto
                    paramMysql = .Parameters.Add("?libro_diario_id", MySqlDbType.UInt24, 5)
                    If libro_diario_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = libro_diario_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        aTrans.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        aTrans.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Upserts by key. An id of 0 is sent as NULL, so MySQL assigns a new auto-increment id. A
    ''' non-zero id that collides with an existing key updates that row's other columns instead; the
    ''' field notes list id and gasto_id as the primary key. gasto_id itself is not in the update
    ''' list.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
           Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        '''' Inserta o actual si la clave existe

        Dim paramMysql As New MySqlParameter
        Using _cmd As New MySqlCommand
            With _cmd
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If
                Dim aTrans As MySqlTransaction
                If _tran Is Nothing Then
                    aTrans = _Conexion.BeginTransaction
                Else
                    aTrans = _tran
                End If

                .Transaction = aTrans
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO gasto_linea (id,gasto_id,cantidad,descripcion,importe,iva,sucursal_id,gasto_tipo_id,impuesto_id,moneda_id,vto,libro_diario_id) VALUES (?id,?gasto_id,?cantidad,?descripcion,?importe,?iva,?sucursal_id,?gasto_tipo_id,?impuesto_id,?moneda_id,?vto,?libro_diario_id)
 ON DUPLICATE KEY UPDATE cantidad=?cantidad,descripcion=?descripcion,importe=?importe,iva=?iva,sucursal_id=?sucursal_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id,moneda_id=?moneda_id,vto=?vto,libro_diario_id=?libro_diario_id"
                    paramMysql = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = id
                    paramMysql = .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                    paramMysql.Value = gasto_id
                    paramMysql = .Parameters.Add("?cantidad", MySqlDbType.UInt24, 5)
                    paramMysql.Value = cantidad
                    paramMysql = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                    If descripcion = "" Then paramMysql.Value = DBNull.Value Else paramMysql.Value = descripcion
                    paramMysql = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    paramMysql.Value = importe
                    paramMysql = .Parameters.Add("?iva", MySqlDbType.Decimal, 7)
                    paramMysql.Value = iva
                    paramMysql = .Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                    paramMysql.Value = sucursal_id
                    paramMysql = .Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
                    If gasto_tipo_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = gasto_tipo_id
                    paramMysql = .Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
                    If impuesto_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = impuesto_id
                    paramMysql = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    paramMysql.Value = moneda_id
                    paramMysql = .Parameters.Add("?vto", MySqlDbType.Date, 0)
                    If vto = Date.Parse("1900-01-01 00:00:00") Then paramMysql.Value = DBNull.Value Else paramMysql.Value = vto
                    paramMysql = .Parameters.Add("?libro_diario_id", MySqlDbType.UInt24, 5)
                    If libro_diario_id = 0 Then paramMysql.Value = DBNull.Value Else paramMysql.Value = libro_diario_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        aTrans.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        aTrans.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' Only a positive LastInsertedId is copied into Me.id, so a report of zero leaves
                ' the current id in place.
                If .LastInsertedId > 0 Then
                    Me.id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id and gasto_id and returns True even when nothing matched. The fields and cached
    ''' relations on this object are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection,
           Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        '''' Elimina un registro de la base de datos.

        Dim paramMysql As New MySqlParameter
        Using _cmd As New MySqlCommand
            With _cmd
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If
                Dim aTrans As MySqlTransaction
                If _tran Is Nothing Then
                    aTrans = _Conexion.BeginTransaction
                Else
                    aTrans = _tran
                End If

                .Transaction = aTrans
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM gasto_linea WHERE id=?id AND gasto_id=?gasto_id"
                    paramMysql = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    paramMysql.Value = id
                    paramMysql = .Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                    paramMysql.Value = gasto_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        aTrans.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        aTrans.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
#End Region

End Class
