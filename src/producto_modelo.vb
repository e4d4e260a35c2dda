' Maps rows of the producto_modelo table, each linking a producto_id to a modelo_id, to objects,
' delegating column lists, row mapping, defaults, cloning and writes to the shared dbTABLAS
' helpers by passing the table name. The shared FillList methods build a SELECT from CAMPOS with
' the alias prefijo, run it on the session connection and pass the DataTable to CargarLista, which
' maps each row through dbTABLAS.CargarFila. Producto and Modelo resolve their related objects
' lazily on first read and keep them.
Imports MySql.Data.MySqlClient

Public Class producto_modelo
    ' TABLE `producto_modelo` 
    Private _producto_id As Integer
    Private _modelo_id As Integer
    Private _EstadoFila As Char
    Private _Producto As producto
    Private _Modelo As modelo

    ''' <summary>
    ''' Reading this or v_ModeloNombre triggers the Modelo lookup; for a zero or unknown modelo_id
    ''' both return whatever an empty modelo holds.
    ''' </summary>
    Public ReadOnly Property v_ModeloDescripcion() As String
        Get
            Return Modelo.descripcion
        End Get
    End Property
    Public ReadOnly Property v_ModeloNombre() As String
        Get
            Return Modelo.nombre
        End Get
    End Property
    Public Property producto_id() As Integer
        Get
            producto_id = _producto_id
        End Get
        Set(ByVal Value As Integer)
            _producto_id = Value
        End Set
    End Property

    Public Property modelo_id() As Integer
        Get
            modelo_id = _modelo_id
        End Get
        Set(ByVal Value As Integer)
            _modelo_id = Value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            EstadoFila = _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' Loaded from the database through the session connection on first read, and only when
    ''' producto_id is positive; afterwards the cached object is returned even if producto_id
    ''' changes, until the property is set again.
    ''' </summary>
    Public Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If Me.producto_id > 0 Then
                    Me._Producto.FillByproducto(Me.producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property
    ''' <summary>
    ''' Taken from the cached model list in ClsEnumerados rather than the database; with modelo_id
    ''' 0, or an id the list does not contain, the empty modelo created above is kept.
    ''' </summary>
    Public Property Modelo() As modelo
        Get
            If _Modelo Is Nothing Then
                _Modelo = New modelo
                If Me.modelo_id > 0 Then
                    Dim mod1 As modelo = ClsEnumerados.Instancia.lstModelo.Find(Function(x) x.id = modelo_id)
                    If Not mod1 Is Nothing Then
                        _Modelo = mod1
                    End If
                End If
            End If
            Return _Modelo
        End Get
        Set(ByVal value As modelo)
            _Modelo = value
        End Set
    End Property

    ''' <summary>
    ''' Table name passed to every dbTABLAS call, which is how the class finds its columns.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            tabla = "producto_modelo"
        End Get
    End Property

    ''' <summary>
    ''' Alias used in the SELECTs, the first letter of tabla, so "producto_modelo" gives "p" and
    ''' queries read FROM producto_modelo p.
    ''' </summary>
    Private Shared ReadOnly Property prefijo() As String
        Get
            prefijo = tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            lstColumnas = dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Passes both optional filters through to dbTABLAS.misColumnas unchanged, as Nothing when a
    ''' filter is omitted.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Nullable(Of Boolean) = Nothing, Optional ByVal esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            misColumnas = dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            CAMPOS = dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Initial field values come from dbTABLAS.Nuevo for this table, not from assignments here.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As producto_modelo
        Dim clon As New producto_modelo
        dbTABLAS.Clone(Me, tabla, clon)
        Clone = clon
    End Function

    ''' <summary>
    ''' With limit 0 or less the whole table is returned; a positive limit such as 50 appends "
    ''' LIMIT 50", so at most 50 rows are loaded. Unlike the writes, the reads use the session
    ''' connection instead of a parameter.
    ''' </summary>
    Public Shared Function FillList(Optional ByVal limit As Integer = 0) As List(Of producto_modelo)
        Using com As New MySqlCommand
            Dim lst As New List(Of producto_modelo)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                If limit > 0 Then
                    .CommandText &= " LIMIT " & limit
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            FillList = lst
        End Using
    End Function
    ''' <summary>
    ''' Rows for one producto, with the id bound as a parameter; no match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Integer) As List(Of producto_modelo)
        Using com As New MySqlCommand
            Dim lst As New List(Of producto_modelo)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            FillListByProducto = lst
        End Using
    End Function
    ''' <summary>
    ''' Same pattern as FillListByProducto, filtered on the model instead.
    ''' </summary>
    Public Shared Function FillListByModelo(ByVal modelo_id As Integer) As List(Of producto_modelo)
        Using com As New MySqlCommand
            Dim lst As New List(Of producto_modelo)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText &= "WHERE modelo_id = ?modelo_id"
                .Parameters.AddWithValue("?modelo_id", modelo_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            FillListByModelo = lst
        End Using
    End Function
    ''' <summary>
    ''' Appends to the caller's list one object per row, in DataTable order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_modelo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New producto_modelo
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_modelo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The row is chosen by this instance's current producto_id and modelo_id, which must be set
    ''' first; if no row matches, the fields are left as they were.
    ''' </summary>
    Public Sub FillByproducto_modelo(ByVal Id As Integer)
        Using com As New MySqlCommand
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
                .CommandText &= "WHERE producto_id=?producto_id AND modelo_id=?modelo_id"
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("producto_id", producto_id)
                .Parameters.AddWithValue("modelo_id", modelo_id)
                Dim da As New MySqlDataAdapter(com)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Each write hands this object, the table name, the connection and the optional transaction to
    ''' the matching dbTABLAS method and returns its result unchanged.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Return dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Return dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
