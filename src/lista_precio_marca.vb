' Maps rows of the lista_precio_marca table to objects holding a price list id, a marca id, a
' rubro id and a percentage, and sends all SQL work through the shared dbTABLAS helper keyed by
' the table name. Reads build a SELECT from the helper's column list with a one-letter alias, fill
' a DataTable through a MySqlDataAdapter, and turn each row into an object via CargarLista and
' CargarFila. Writes pass the whole instance plus an optional transaction to dbTABLAS, and Insert
' and InsertUpdate copy the returned key back into id. Each read method returns an empty list or
' leaves the object untouched when the table is not in the known table list.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Public Class lista_precio_marca
    Private _id As Integer
    Private _lista_precio_id As Integer
    Private _marca_id As Integer
    Private _rubro_id As Integer
    Private _porcentaje As Decimal
    ''' <summary>
    ''' Single-character row state; nothing in this class reads or sets it except through its
    ''' property.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property lista_precio_id As Integer
        Get
            Return _lista_precio_id
        End Get
        Set(value As Integer)
            _lista_precio_id = value
        End Set
    End Property
    Public Property marca_id() As Integer
        Get
            Return _marca_id
        End Get
        Set(value As Integer)
            _marca_id = value
        End Set
    End Property
    Public Property rubro_id() As Integer
        Get
            Return _rubro_id
        End Get
        Set(value As Integer)
            _rubro_id = value
        End Set
    End Property
    Public Property porcentaje() As Decimal
        Get
            Return _porcentaje
        End Get
        Set(value As Decimal)
            _porcentaje = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Table name passed to every dbTABLAS call and compared in ExisteTabla; it is already
    ''' lowercase, which that comparison relies on.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "lista_precio_marca"
        End Get
    End Property
    ''' <summary>
    ''' The alias is the first character of the table name, so "lista_precio_marca" gives "l" and
    ''' the queries read FROM lista_precio_marca l.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Both filters are optional nullable flags passed straight to dbTABLAS;
    ''' FillBylista_precio_marca calls this with esPrimary True to get the key columns for its WHERE
    ''' clause.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Each known table name is lowercased before comparing, so a stored name like
    ''' "Lista_Precio_Marca" still matches; all three read methods check this first.
    ''' </summary>
    Public Shared ReadOnly Property ExisteTabla() As Boolean
        Get
            Return ClsEnumerados.Instancia.lstTables.Exists(Function(x) x.name.ToLower = tabla)
        End Get
    End Property

    Public Sub New()
        ' Hands the fresh instance and the table name to dbTABLAS so the shared helper prepares it
        ' for this table.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As lista_precio_marca
        Dim oRet As New lista_precio_marca
        ' oRet is a separate new instance that dbTABLAS.Clone fills from this one.
        dbTABLAS.Clone(Me, tabla, oRet)
        Return oRet
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of lista_precio_marca)
        Dim lista As New List(Of lista_precio_marca)
        ' When the table is not known, an empty list is returned without touching the connection.
        If Not ExisteTabla Then
            Return lista
        Else
            Using x As New MySqlCommand
                With x
                    ' No WHERE clause, so every row of the table is returned; DataAdapter.Fill
                    ' opens the connection itself if it is closed and restores that state
                    ' afterwards.
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(x)
                    Dim dt As New Data.DataTable
                    da.Fill(dt)
                    CargarLista(dt, lista)
                End With
            End Using
        End If

        Return lista
    End Function

    '<TAG_FILL_LIST>
    Public Shared Function FillListByLista_precio(ByVal lista_precio_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of lista_precio_marca)
        Dim lista As New List(Of lista_precio_marca)
        If Not ExisteTabla Then
            Return lista
        Else
            Using x As New MySqlCommand
                With x
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                    ' Only rows of the given price list are kept, with the id bound as a parameter
                    ' rather than concatenated into the SQL.
                    .CommandText &= "WHERE lista_precio_id = ?lista_precio_id"
                    .Parameters.AddWithValue("?lista_precio_id", lista_precio_id)
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(x)
                    Dim dt As New Data.DataTable
                    da.Fill(dt)
                    CargarLista(dt, lista)
                End With
            End Using
        End If
        Return lista
    End Function
    '</TAG_FILL_LIST>

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of lista_precio_marca))
        'Cargo el objeto
        If Dt.Rows.Count > 0 Then
            ' Rows are appended in DataTable order to the list passed in, so existing entries are
            ' kept and an empty table adds nothing.
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New lista_precio_marca
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As lista_precio_marca)
        ' Copying column values into the object is left entirely to dbTABLAS, keyed by table name.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Carga este objeto cuando le pasamos su PK
    ''' </summary>
    Public Sub FillBylista_precio_marca(ByVal id As Int32, ByRef _Conexion As MySqlConnection)
        If Not ExisteTabla Then
            Exit Sub
        End If

        Using x As New MySqlCommand
            With x
                'SELECT
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(c) c & "=?" & c).ToArray())
                .Connection = _Conexion
                ' The WHERE clause is built from the primary-key columns as column=?column, and
                ' only ?id is bound here, so the key column is expected to be id.
                .Parameters.AddWithValue("?id", id)
                Dim da As New MySqlDataAdapter(x)
                Dim dt As New Data.DataTable
                da.Fill(dt)
                ' With no matching row the object keeps the values it already had; when several
                ' rows come back only the first is used.
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' The key returned by dbTABLAS.Insert overwrites id and is also the return value.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Insert = Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Update = dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim resultado As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' A result of zero or less leaves id unchanged, so an object with id 15 and a result of 0
        ' still returns 15.
        If resultado > 0 Then
            Me.id = resultado
        End If
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' The result is whatever dbTABLAS.Delete reports for this instance and table.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

End Class
