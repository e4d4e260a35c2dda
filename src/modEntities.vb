' Two entity classes map rows of the MySQL tables log_acceso and
' ordencompra_linea_comprobante_linea to objects. Each class hands column discovery, construction
' defaults, row loading, cloning and persistence to shared helpers (get_lstColumnas,
' get_misColumnas, get_CAMPOS, Nuevo, dbTABLAS), keyed by the table name its private tabla
' property returns. Reads run from a FillList method, through a MySqlDataAdapter that fills a
' DataTable, to CargarLista, which builds one object per row, and then to CargarFila, which hands
' each row to dbTABLAS.CargarFila. The link class also loads its related ordencompra_linea,
' factura_linea and remito_linea objects lazily, on first access, through the session singleton's
' connection.
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Public Class log_acceso
    Public Const FORMULARIO = "FORMULARIO"
    Public Const AUTORIZACION = "AUTORIZACION"
    Public Const PARAMETRO = "PARAMETRO"

    Private _fechahora As DateTime
    Public Property fechahora() As DateTime
        Get
            Return Me._fechahora
        End Get
        Set(ByVal Value As DateTime)
            Me._fechahora = Value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo() As String
        Get
            Return Me._tipo
        End Get
        Set(ByVal Value As String)
            Me._tipo = Value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return Me._nombre
        End Get
        Set(ByVal Value As String)
            Me._nombre = Value
        End Set
    End Property

    Private _origen As String
    Public Property origen() As String
        Get
            Return Me._origen
        End Get
        Set(ByVal Value As String)
            Me._origen = Value
        End Set
    End Property

    Private _nombre_bd As String
    Public Property nombre_bd() As String
        Get
            Return Me._nombre_bd
        End Get
        Set(ByVal Value As String)
            Me._nombre_bd = Value
        End Set
    End Property


    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property


    ''' <summary>
    ''' Every shared helper call in this class is keyed by this string, so changing it redirects
    ''' column lookup, CAMPOS, row loading and persistence all at once.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "log_acceso"
        End Get
    End Property

    ''' <summary>
    ''' The first character of the table name becomes the SQL alias, so "log_acceso" yields "l" and
    ''' FillList reads "SELECT ... FROM log_acceso l".
    ''' </summary>
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return get_lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Both filters are nullable Booleans that default to Nothing and are passed on unchanged,
    ''' together with SoloCamposEntidad:=True, so the filtering rules belong to get_misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return get_misColumnas(tabla, esPrimary:=esPrimary, esAutoIncrement:=esAutoIncrement, SoloCamposEntidad:=True)
        End Get
    End Property

    ''' <summary>
    ''' This select list is spliced straight into every SELECT built here, so it has to name the
    ''' columns that dbTABLAS.CargarFila later reads from each DataRow.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property


    ''' <summary>
    ''' Every instance passes through Nuevo with this table name before any row data is loaded into
    ''' it, including the instances created by CargarLista and Clone.
    ''' </summary>
    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The copy is built with New, so it first receives Nuevo's defaults, and dbTABLAS.Clone then
    ''' copies values from Me into T for this table.
    ''' </summary>
    Public Function Clone() As log_acceso
        Dim T As New log_acceso
        dbTABLAS.Clone(Me, tabla, T)
        Return T
    End Function


    ''' <summary>
    ''' There is no WHERE clause, so the whole table is read; an empty table gives an empty list,
    ''' never Nothing. MySqlDataAdapter.Fill opens a closed connection and closes it again
    ''' afterwards, and it leaves an already open connection open.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of log_acceso)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of log_acceso)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Rows are appended to the list the caller passes in; nothing is cleared first, so calling
    ''' this again on the same list accumulates objects.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of log_acceso))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New log_acceso
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As log_acceso)
        Call dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Whatever dbTABLAS.Insert returns is discarded and 0 is always returned, because this class
    ''' has no id property to store a generated key in.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Call dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return 0
    End Function

    ''' <summary>
    ''' The Boolean from the shared helper is passed back unchanged; this class adds no checks of
    ''' its own.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' As with Insert, the helper's result is ignored and 0 is always returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Call dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return 0
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Function LoguearFormularioAutorizacionParametro(tipo As String, Optional frm As Form = Nothing, Optional nombre As String = "")
        Return ""
    End Function

End Class

''' <summary>
''' Row entity holding the ids of an ordencompra_linea, a factura_linea and a remito_linea together
''' with a cantidad, plus lazily loaded navigation properties for each of the three.
''' </summary>
Public Class ordencompra_linea_comprobante_linea
    ''' <summary>
    ''' Primary key; Insert and a positive InsertUpdate result write to it, and
    ''' FillByordencompra_linea_comprobante_linea binds its parameter under this name.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _ordencompra_linea_id As Integer
    Public Property ordencompra_linea_id() As Integer
        Get
            Return Me._ordencompra_linea_id
        End Get
        Set(ByVal Value As Integer)
            Me._ordencompra_linea_id = Value
        End Set
    End Property

    Private _factura_linea_id As Integer
    Public Property factura_linea_id() As Integer
        Get
            Return Me._factura_linea_id
        End Get
        Set(ByVal Value As Integer)
            Me._factura_linea_id = Value
        End Set
    End Property

    Private _remito_linea_id As Integer
    Public Property remito_linea_id() As Integer
        Get
            Return Me._remito_linea_id
        End Get
        Set(ByVal Value As Integer)
            Me._remito_linea_id = Value
        End Set
    End Property

    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return Me._cantidad
        End Get
        Set(ByVal Value As Decimal)
            Me._cantidad = Value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' Cache for the lazy getter below; while it is Nothing, the next read triggers a load.
    ''' </summary>
    Private _Ordencompra_linea As ordencompra_linea

    ''' <summary>
    ''' The first read creates an empty ordencompra_linea and fills it from the session connection
    ''' only when ordencompra_linea_id &gt; 0, so an id of 0 returns an empty object, not Nothing.
    ''' After that the cached object is returned even if ordencompra_linea_id changes; setting the
    ''' property to Nothing forces a reload on the next read.
    ''' </summary>
    Public Property Ordencompra_linea() As ordencompra_linea
        Get
            If Me._Ordencompra_linea Is Nothing Then
                Me._Ordencompra_linea = New ordencompra_linea
                If Me.ordencompra_linea_id > 0 Then
                    With ClsVariablesSesion.Instancia()
                        Me._Ordencompra_linea.FillByordencompra_linea(Me.ordencompra_linea_id, .getConn)
                    End With
                End If
            End If
            Return Me._Ordencompra_linea
        End Get
        Set(ByVal Value As ordencompra_linea)
            Me._Ordencompra_linea = Value
        End Set
    End Property

    Private _Factura_linea As factura_linea

    ''' <summary>
    ''' Same lazy pattern as Ordencompra_linea: created on first read, loaded only when
    ''' factura_linea_id &gt; 0, then cached regardless of later id changes.
    ''' </summary>
    Public Property Factura_linea() As factura_linea
        Get
            If Me._Factura_linea Is Nothing Then
                Me._Factura_linea = New factura_linea
                If Me.factura_linea_id > 0 Then
                    With ClsVariablesSesion.Instancia()
                        Me._Factura_linea.FillByfactura_linea(Me.factura_linea_id, .getConn)
                    End With
                End If
            End If
            Return Me._Factura_linea
        End Get
        Set(ByVal Value As factura_linea)
            Me._Factura_linea = Value
        End Set
    End Property

    Private _Remito_linea As remito_linea

    ''' <summary>
    ''' Same lazy pattern again, keyed on remito_linea_id, using the connection returned by the
    ''' session singleton at the moment of first access.
    ''' </summary>
    Public Property Remito_linea() As remito_linea
        Get
            If Me._Remito_linea Is Nothing Then
                Me._Remito_linea = New remito_linea
                If Me.remito_linea_id > 0 Then
                    With ClsVariablesSesion.Instancia()
                        Me._Remito_linea.FillByremito_linea(Me.remito_linea_id, .getConn)
                    End With
                End If
            End If
            Return Me._Remito_linea
        End Get
        Set(ByVal Value As remito_linea)
            Me._Remito_linea = Value
        End Set
    End Property


    Private Shared ReadOnly Property tabla() As String
        Get
            Return "ordencompra_linea_comprobante_linea"
        End Get
    End Property

    ''' <summary>
    ''' For this table the alias is "o", the same letter that FillList and the FillListBy methods
    ''' write out literally.
    ''' </summary>
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return get_lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return get_misColumnas(tabla, esPrimary:=esPrimary, esAutoIncrement:=esAutoIncrement, SoloCamposEntidad:=True)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property


    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As ordencompra_linea_comprobante_linea
        Dim T As New ordencompra_linea_comprobante_linea
        dbTABLAS.Clone(Me, tabla, T)
        Return T
    End Function


    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea_comprobante_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of ordencompra_linea_comprobante_linea)
            With cmd
                ' The table name and alias are written out here instead of coming from tabla and
                ' prefijo; the resulting text is the same.
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra_linea_comprobante_linea o"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' The filter value is bound as a MySQL parameter, and the "?" prefix matches the placeholder
    ''' in the WHERE text. No matches give an empty list.
    ''' </summary>
    Public Shared Function FillListByOrdencompra_linea(ordencompra_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea_comprobante_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of ordencompra_linea_comprobante_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra_linea_comprobante_linea o" & vbCrLf
                .CommandText &= "WHERE ordencompra_linea_id = ?ordencompra_linea_id"
                .Parameters.AddWithValue("?ordencompra_linea_id", ordencompra_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Same shape as FillListByOrdencompra_linea, filtering on factura_linea_id.
    ''' </summary>
    Public Shared Function FillListByFactura_linea(factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea_comprobante_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of ordencompra_linea_comprobante_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra_linea_comprobante_linea o" & vbCrLf
                .CommandText &= "WHERE factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Same shape again, filtering on remito_linea_id.
    ''' </summary>
    Public Shared Function FillListByRemito_linea(remito_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea_comprobante_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of ordencompra_linea_comprobante_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra_linea_comprobante_linea o" & vbCrLf
                .CommandText &= "WHERE remito_linea_id = ?remito_linea_id"
                .Parameters.AddWithValue("?remito_linea_id", remito_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ordencompra_linea_comprobante_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New ordencompra_linea_comprobante_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ordencompra_linea_comprobante_linea)
        Call dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads this instance in place from the first matching row; when no row matches, Me keeps its
    ''' current values. The WHERE text comes from the primary-key columns, and with id as the only
    ''' primary column it becomes "WHERE id=?id". The single parameter is added under the name id.
    ''' </summary>
    Public Sub FillByordencompra_linea_comprobante_linea(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(esPrimary:=True).Select(Function(x) x & "=?" & x).ToArray())
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The value returned by dbTABLAS.Insert is stored as the new id and returned, so callers can
    ''' use the object's key right after inserting.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id is overwritten only when the helper returns a positive value. For example, an object with
    ''' id 15 and a result of 0 keeps 15 and returns 15.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Resultado = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Resultado > 0 Then
            Me.id = Resultado
        End If
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function


    ''' <summary>
    ''' Reads every link row whose ordencompra_linea_id is in the given list, using a single query.
    ''' The ids are Integers joined into literal text, so [3, 7, 9] becomes "o.ordencompra_linea_id
    ''' IN (3,7,9)"; repeated ids only repeat inside the IN list.
    ''' </summary>
    Public Shared Function FillListByOrdencompraLineaIds(ordencompraLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of ordencompra_linea_comprobante_linea)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of ordencompra_linea_comprobante_linea)
            ' An empty list skips the query and returns an empty result, since "IN ()" would not
            ' be valid SQL.
            If ordencompraLineaIds.Count > 0 Then
                With cmd
                    Dim idsStr = String.Join(",", ordencompraLineaIds.Select(Function(x) x.ToString()))
                    .CommandText = "SELECT " & CAMPOS & " FROM ordencompra_linea_comprobante_linea " & prefijo & vbCrLf
                    ' The column is qualified with the alias "o" from prefijo, which matches the
                    ' alias written after the table name in the line above.
                    .CommandText &= " WHERE " & prefijo & ".ordencompra_linea_id IN (" & idsStr & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function

End Class
