' Maps rows of the recibo_caracteristica MySQL table to objects and back. The static FillList
' functions build a SELECT from the shared column list CAMPOS and fill a DataTable. CargarLista
' then turns each row into a new object through CargarFila, which replaces DBNull with the same
' defaults the constructor sets. Instance methods either reload one row by id or pass the object
' and the table name to the dbTABLAS helpers for insert, update, upsert and delete. Related
' caracteristica, usuario and recibo objects are resolved lazily from the id fields on first read
' and then cached, so set the ids before reading those properties.
Option Strict On
Option Explicit On
Imports MySql.Data.MySqlClient
Imports modFunciones


Public Class recibo_caracteristica
#Region "Propiedades"
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Private _inicio As Date
    Public Property inicio() As Date
        Get
            Return _inicio
        End Get
        Set(ByVal Value As Date)
            _inicio = Value
        End Set
    End Property
    Private _fin As Date
    Public Property fin() As Date
        Get
            Return _fin
        End Get
        Set(ByVal Value As Date)
            _fin = Value
        End Set
    End Property
    Private _observacion_inicio As String
    Public Property observacion_inicio() As String
        Get
            Return _observacion_inicio
        End Get
        Set(ByVal Value As String)
            _observacion_inicio = Value
        End Set
    End Property
    Private _observacion_fin As String
    Public Property observacion_fin() As String
        Get
            Return _observacion_fin
        End Get
        Set(ByVal Value As String)
            _observacion_fin = Value
        End Set
    End Property
    Private _baja As Boolean
    Public Property baja() As Boolean
        Get
            Return _baja
        End Get
        Set(ByVal Value As Boolean)
            _baja = Value
        End Set
    End Property
    Private _caracteristica_id As Integer
    Public Property caracteristica_id() As Integer
        Get
            Return _caracteristica_id
        End Get
        Set(ByVal Value As Integer)
            _caracteristica_id = Value
        End Set
    End Property
    Private _recibo_id As Integer
    Public Property recibo_id() As Integer
        Get
            Return _recibo_id
        End Get
        Set(ByVal Value As Integer)
            _recibo_id = Value
        End Set
    End Property
    Private _usuario_inicio_id As Integer
    Public Property usuario_inicio_id() As Integer
        Get
            Return _usuario_inicio_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_inicio_id = Value
        End Set
    End Property
    Private _usuario_fin_id As Integer
    Public Property usuario_fin_id() As Integer
        Get
            Return _usuario_fin_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_fin_id = Value
        End Set
    End Property
    ''' <summary>
    ''' A Char field with no default in the constructor, so it holds Chr(0) until something sets it;
    ''' CargarFila never touches it, while Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    Private _Caracteristica As caracteristica
    Public Property Caracteristica() As caracteristica
        Get
            ' The result is cached even when the lookup fails: a new empty caracteristica is
            ' stored, so changing caracteristica_id afterwards has no effect until this property
            ' is set to Nothing.
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If caracteristica_id > 0 Then
                    ' Looks in the in-memory list held by ClsEnumerados.Instancia, not the
                    ' database, so an id missing from that list gives back the empty object.
                    Dim unaCaracteristica As caracteristica = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(x) x.id = caracteristica_id)
                    If unaCaracteristica IsNot Nothing Then
                        _Caracteristica = unaCaracteristica
                    End If
                End If
            End If
            Return _Caracteristica
        End Get
        Set(ByVal Value As caracteristica)
            _Caracteristica = Value
        End Set
    End Property
    Private _UsuarioInicio As usuario
    Public Property UsuarioInicio() As usuario
        Get
            ' Same lazy, cached pattern as Caracteristica, resolved from usuario_inicio_id against
            ' lst_Usuario; a zero or unknown id leaves a new empty usuario in the cache.
            If _UsuarioInicio Is Nothing Then
                _UsuarioInicio = New usuario
                If usuario_inicio_id > 0 Then
                    Dim usuario As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_inicio_id)
                    If usuario IsNot Nothing Then
                        _UsuarioInicio = usuario
                    End If
                End If
            End If
            Return _UsuarioInicio
        End Get
        Set(ByVal Value As usuario)
            _UsuarioInicio = Value
        End Set
    End Property
    Private _Recibo As recibo
    Public Property Recibo() As recibo
        Get
            ' Unlike the other related objects, the receipt is read from the database on first
            ' access, using the session connection from ClsVariablesSesion rather than a cached
            ' list.
            If _Recibo Is Nothing Then
                _Recibo = New recibo
                If _recibo_id > 0 Then
                    _Recibo.FillByrecibo(_recibo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Recibo
        End Get
        Set(ByVal Value As recibo)
            _Recibo = Value
        End Set
    End Property
    Private _UsuarioFin As usuario
    Public Property UsuarioFin() As usuario
        Get
            ' Mirrors UsuarioInicio but keyed on usuario_fin_id, with its own cache, so the two
            ' users are resolved independently.
            If _UsuarioFin Is Nothing Then
                _UsuarioFin = New usuario
                If usuario_fin_id > 0 Then
                    Dim usuario As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_fin_id)
                    If usuario IsNot Nothing Then
                        _UsuarioFin = usuario
                    End If
                End If
            End If
            Return _UsuarioFin
        End Get
        Set(ByVal Value As usuario)
            _UsuarioFin = Value
        End Set
    End Property

    ''' <summary>
    ''' The table name used in every dbTABLAS call and column lookup here; taking its first
    ''' character gives "r", the same alias the SELECT statements use.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "recibo_caracteristica"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Nullable(Of Boolean) = Nothing, Optional ByVal esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The column list spliced into every SELECT in this class. CargarFila indexes the row by
    ''' column name, so each column it reads must appear in this list, or the DataRow lookup throws.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Created in the constructor with a reference back to this object; all the getAdicional,
    ''' setAdicional and hasAdicional members forward to it.
    ''' </summary>
    Private _adicional As adicional
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Dates start at 1900-01-01 00:00:00, the same value CargarFila writes for a NULL date, so
    ''' that value stands for "no date" instead of Nothing.
    ''' </summary>
    Public Sub New()
        _adicional = New adicional(Me)
        id = 0
        inicio = CDate("1900-01-01 00:00:00")
        fin = CDate("1900-01-01 00:00:00")
        observacion_inicio = ""
        observacion_fin = ""
        baja = False
        caracteristica_id = 0
        recibo_id = 0
        usuario_inicio_id = 0
        usuario_fin_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The clone gets its own adicional from the
    ''' constructor and resolves its related objects lazily from the copied ids, so cached
    ''' Caracteristica, usuario and Recibo objects are not shared.
    ''' </summary>
    Public Function Clone() As recibo_caracteristica
        Clone = New recibo_caracteristica
        Clone.id = id
        Clone.inicio = inicio
        Clone.fin = fin
        Clone.observacion_inicio = observacion_inicio
        Clone.observacion_fin = observacion_fin
        Clone.baja = baja
        Clone.caracteristica_id = caracteristica_id
        Clone.recibo_id = recibo_id
        Clone.usuario_inicio_id = usuario_inicio_id
        Clone.usuario_fin_id = usuario_fin_id
        Clone.EstadoFila = EstadoFila
    End Function
#End Region
#Region "Select Generados"
    ''' <summary>
    ''' Returns every row with no filter, or an empty list when the table is empty. The caller owns
    ''' the connection: MySqlDataAdapter.Fill opens it if it is closed and restores that state
    ''' afterwards, while Using disposes only the command.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of recibo_caracteristica)
        Using Cmd As New MySqlCommand
            Dim DbAdapter As MySqlDataAdapter
            Dim Dt As DataTable
            Dim Lista As New List(Of recibo_caracteristica)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r"
            Cmd.Connection = _Conexion
            DbAdapter = New MySqlDataAdapter(Cmd)
            Dt = New DataTable
            DbAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            FillList = Lista
        End Using
    End Function
    ''' <summary>
    ''' In SQL, a 0 argument matches rows stored as 0 but not rows stored as NULL, even though
    ''' CargarFila turns both into 0.
    ''' </summary>
    Public Shared Function FillListByUsuarioFin(ByVal usuario_fin_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of recibo_caracteristica)
        Using Cmd As New MySqlCommand
            Dim DbAdapter As MySqlDataAdapter
            Dim Dt As DataTable
            Dim Lista As New List(Of recibo_caracteristica)
            ' The WHERE clause is added on a new line after the alias, giving "... r" followed by
            ' "WHERE usuario_fin_id = ?usuario_fin_id".
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r" & vbCrLf
            Cmd.CommandText += "WHERE usuario_fin_id = ?usuario_fin_id"
            Cmd.Parameters.AddWithValue("?usuario_fin_id", usuario_fin_id)
            Cmd.Connection = _Conexion
            DbAdapter = New MySqlDataAdapter(Cmd)
            Dt = New DataTable
            DbAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            FillListByUsuarioFin = Lista
        End Using
    End Function
    ''' <summary>
    ''' Loads all characteristic rows that belong to one receipt, by exact match on recibo_id.
    ''' </summary>
    Public Shared Function fillListrecibo(ByVal recibo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of recibo_caracteristica)
        Using Cmd As New MySqlCommand
            Dim DbAdapter As MySqlDataAdapter
            Dim Dt As DataTable
            Dim Lista As New List(Of recibo_caracteristica)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r" & vbCrLf
            Cmd.CommandText += "WHERE recibo_id = ?recibo_id"
            Cmd.Parameters.AddWithValue("?recibo_id", recibo_id)
            Cmd.Connection = _Conexion
            DbAdapter = New MySqlDataAdapter(Cmd)
            Dt = New DataTable
            DbAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            fillListrecibo = Lista
        End Using
    End Function
    ''' <summary>
    ''' Same query shape as FillListByUsuarioFin, filtering on the user who started the entry.
    ''' </summary>
    Public Shared Function FillListByUsuarioInicio(ByVal usuario_inicio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of recibo_caracteristica)
        Using Cmd As New MySqlCommand
            Dim DbAdapter As MySqlDataAdapter
            Dim Dt As DataTable
            Dim Lista As New List(Of recibo_caracteristica)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r" & vbCrLf
            Cmd.CommandText += "WHERE usuario_inicio_id = ?usuario_inicio_id"
            Cmd.Parameters.AddWithValue("?usuario_inicio_id", usuario_inicio_id)
            Cmd.Connection = _Conexion
            DbAdapter = New MySqlDataAdapter(Cmd)
            Dt = New DataTable
            DbAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            FillListByUsuarioInicio = Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list the caller passes in and never clears it, so entries already there are
    ''' kept; the row count check only skips the loop on an empty table.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of recibo_caracteristica))
        Dim Fila As DataRow
        Dim Obj As recibo_caracteristica
        If Dt.Rows.Count > 0 Then
            For Each Fila In Dt.Rows
                Obj = New recibo_caracteristica
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the object column by column, mapping each DBNull to the constructor default. It leaves
    ''' EstadoFila and any cached related objects alone, so reloading an existing instance keeps
    ''' whatever Caracteristica, usuarios or Recibo it had already resolved.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As recibo_caracteristica)
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        ' The date goes through its string form and Date.Parse, so formatting and parsing both
        ' depend on the current culture settings.
        If Fila("inicio") IsNot DBNull.Value Then O.inicio = Date.Parse(Fila("inicio").ToString) Else O.inicio = CDate("1900-01-01 00:00:00")
        If Fila("fin") IsNot DBNull.Value Then O.fin = Date.Parse(Fila("fin").ToString) Else O.fin = CDate("1900-01-01 00:00:00")
        If Fila("observacion_inicio") IsNot DBNull.Value Then O.observacion_inicio = CStr(Fila("observacion_inicio")) Else O.observacion_inicio = ""
        If Fila("observacion_fin") IsNot DBNull.Value Then O.observacion_fin = CStr(Fila("observacion_fin")) Else O.observacion_fin = ""
        ' CBool maps a numeric 0 to False and any other number to True.
        If Fila("baja") IsNot DBNull.Value Then O.baja = CBool(Fila("baja")) Else O.baja = False
        If Fila("caracteristica_id") IsNot DBNull.Value Then O.caracteristica_id = CInt(Fila("caracteristica_id")) Else O.caracteristica_id = 0
        If Fila("recibo_id") IsNot DBNull.Value Then O.recibo_id = CInt(Fila("recibo_id")) Else O.recibo_id = 0
        If Fila("usuario_inicio_id") IsNot DBNull.Value Then O.usuario_inicio_id = CInt(Fila("usuario_inicio_id")) Else O.usuario_inicio_id = 0
        If Fila("usuario_fin_id") IsNot DBNull.Value Then O.usuario_fin_id = CInt(Fila("usuario_fin_id")) Else O.usuario_fin_id = 0
    End Sub
    ''' <summary>
    ''' Loads into this same instance. If no row has the id, nothing is assigned and the object
    ''' keeps its current values without an error.
    ''' </summary>
    Public Sub FillByrecibo_caracteristica(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Dim DbAdapter As MySqlDataAdapter
            Dim Dt As DataTable
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            DbAdapter = New MySqlDataAdapter(Cmd)
            Dt = New DataTable
            DbAdapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

#End Region
#Region "Insert Update Delete Generados"
    ''' <summary>
    ''' The key returned by the helper is written back to id, so the object and the caller both hold
    ''' the new key after the insert.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' id is overwritten only when the helper returns a positive value; otherwise the old id is
    ''' returned. For example, an object with id 7 and a result of 0 returns 7.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim resultado As Integer
        resultado = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If resultado > 0 Then
            id = resultado
        End If
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region
    ''' <summary>
    ''' Named extra values are kept in the adicional object, not in the table columns, so the Insert
    ''' and Update methods shown here do not pass them along.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' Counts an entry as finished once a closing user id is set; the fin date is not checked.
    ''' </summary>
    Public ReadOnly Property vFinalizada As Boolean
        Get
            Return usuario_fin_id > 0
        End Get
    End Property

    ''' <summary>
    ''' Filters on recibo_id for a whole set of receipts at once. An empty list returns an empty
    ''' result without running any query.
    ''' </summary>
    Public Shared Function FillListByreciboIds(ByVal RecRCIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of recibo_caracteristica)
        Using Cmd As New MySqlCommand
            Dim DbAdapter As MySqlDataAdapter
            Dim Dt As DataTable
            Dim Lista As New List(Of recibo_caracteristica)
            If RecRCIds.Count > 0 Then
                Dim idstring As String
                With Cmd
                    ' idstring starts as Nothing, which VB concatenation treats as empty; for
                    ' example, ids 3 and 8 build "3,8,".
                    For Each item In RecRCIds
                        idstring += CStr(item) & ","
                    Next
                    ' Drops the trailing comma, which turns "3,8," into "3,8" for the IN clause.
                    ' The count check above ensures there is at least one comma to remove.
                    idstring = idstring.Remove(idstring.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r" & vbCrLf
                    .CommandText += " WHERE recibo_id IN (" & idstring & ")"
                    .Connection = _Conexion
                End With
                DbAdapter = New MySqlDataAdapter(Cmd)
                Dt = New DataTable
                DbAdapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End If
            FillListByreciboIds = Lista
        End Using
    End Function

End Class
