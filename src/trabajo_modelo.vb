' Maps rows of the trabajo_modelo table, each linking a trabajo_precio record to a modelo record
' through a two-column key. Column lists, row loading, cloning and the insert, update and delete
' statements are handed to dbTABLAS, keyed by the table name. The shared Fill methods run SELECT
' queries on the session connection and turn every returned row into a new instance through
' CargarLista and CargarFila. The Trabajo and Modelo properties load their linked objects lazily
' on first read, from the database and from an in-memory list respectively.
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class trabajo_modelo
    ''' <summary>
    ''' Together with _modelo_id this forms the key that FillBytrabajo_modelo filters on, so both
    ''' must be set before loading a single row.
    ''' </summary>
    Private _trabajo_precio_id As Integer    'PK
    Private _modelo_id As Integer    'PK
    Private _EstadoFila As Char

    Private _Trabajo As trabajo_precio
    Private _Modelo As modelo

    Public Property trabajo_precio_id() As Integer
        Get
            Return _trabajo_precio_id
        End Get
        Set(ByVal value As Integer)
            _trabajo_precio_id = value
        End Set
    End Property

    Public Property modelo_id() As Integer
        Get
            Return _modelo_id
        End Get
        Set(ByVal value As Integer)
            _modelo_id = value
        End Set
    End Property
    ''' <summary>
    ''' CAMPO TEMPORAL
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Never returns Nothing: on first read it creates an empty trabajo_precio and fills it from
    ''' the database only when trabajo_precio_id is above zero. The result is cached, so changing
    ''' trabajo_precio_id afterwards does not reload it unless the property is first set to Nothing.
    ''' </summary>
    Public Property Trabajo() As trabajo_precio
        Get
            If _Trabajo Is Nothing Then
                _Trabajo = New trabajo_precio
                If trabajo_precio_id > 0 Then
                    _Trabajo.FillBytrabajo_precio(trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Trabajo
        End Get
        Set(ByVal value As trabajo_precio)
            _Trabajo = value
        End Set
    End Property
    ''' <summary>
    ''' Resolves the model from the shared list in ClsEnumerados, not from the database. If
    ''' modelo_id is zero or not found in that list, a blank modelo is cached and returned instead
    ''' of Nothing.
    ''' </summary>
    Public Property Modelo() As modelo
        Get
            If _Modelo Is Nothing Then
                _Modelo = New modelo
                If modelo_id > 0 Then
                    Dim temp As modelo
                    temp = ClsEnumerados.Instancia.lstModelo.Find(Function(x) x.id = modelo_id)
                    If Not temp Is Nothing Then
                        _Modelo = temp
                    End If
                End If
            End If
            Return _Modelo
        End Get
        Set(ByVal value As modelo)
            _Modelo = value
        End Set
    End Property


    Private Shared ReadOnly Property tabla As String
        Get
            Return "trabajo_modelo"
        End Get
    End Property
    ''' <summary>
    ''' Returns the first letter of the table name, "t", which the SELECT statements use as the
    ''' table alias.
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
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' dbTABLAS.Nuevo runs for every instance, including each one built per row in CargarLista
    ''' before its values are loaded.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As trabajo_modelo
        Dim clon As New trabajo_modelo
        dbTABLAS.Clone(Me, tabla, clon)
        Return clon
    End Function
    ''' <summary>
    ''' A limit of zero or less returns every row. For example, limit 5 appends " LIMIT 5" to the
    ''' query.
    ''' </summary>
    Public Shared Function FillList(Optional ByVal limit As Integer = 0) As List(Of trabajo_modelo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of trabajo_modelo)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                If limit > 0 Then
                    .CommandText &= " LIMIT " & limit
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Returns one trabajo_modelo per link row for the given trabajo_precio_id, or an empty list
    ''' when none match.
    ''' </summary>
    Public Shared Function FillListByTrabajo(ByVal trabajo_precio_id As Integer) As List(Of trabajo_modelo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of trabajo_modelo)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE trabajo_precio_id = ?trabajo_precio_id"
                .Parameters.AddWithValue("?trabajo_precio_id", trabajo_precio_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Runs the same query as FillListByModelo but returns only the trabajo_precio_id of each
    ''' matching row. The modelo_id argument is read and not assigned.
    ''' </summary>
    Public Shared Function FillListTrabajos(ByRef modelo_id As Integer) As List(Of Integer)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of trabajo_modelo)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE modelo_id = ?modelo_id"
                .Parameters.AddWithValue("?modelo_id", modelo_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista.Select(Function(x) x.trabajo_precio_id).ToList()
        End Using
    End Function
    Public Shared Function FillListByModelo(ByVal modelo_id As Integer) As List(Of trabajo_modelo)
        Using Comando As New MySqlCommand
            Dim lista As New List(Of trabajo_modelo)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE modelo_id = ?modelo_id"
                .Parameters.AddWithValue("?modelo_id", modelo_id)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' An empty table leaves Lista unchanged, so callers get an empty list rather than Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of trabajo_modelo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New trabajo_modelo
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As trabajo_modelo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The WHERE clause takes its values from this instance's trabajo_precio_id and modelo_id
    ''' properties, so both must be set before the call. Only the first matching row is loaded. When
    ''' no row matches, the object keeps its current values.
    ''' </summary>
    Public Sub FillBytrabajo_modelo(ByVal Id As Integer)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE trabajo_precio_id=?trabajo_precio_id AND modelo_id=?modelo_id"
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("trabajo_precio_id", trabajo_precio_id)
                .Parameters.AddWithValue("modelo_id", modelo_id)
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The caller supplies the connection and an optional transaction, so several records can be
    ''' written inside one transaction.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Return dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' InsertUpdate returns an Integer from dbTABLAS, and Update and Delete return a Boolean.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Return dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Reading this may trigger the lazy lookup in Modelo. When the model is not found, it returns
    ''' the description of the blank modelo created there.
    ''' </summary>
    Public ReadOnly Property v_ModeloDescripcion As String
        Get
            Return Modelo.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Like v_ModeloDescripcion, this goes through the Modelo property, so an unknown modelo_id
    ''' yields the name of a blank modelo, not an error.
    ''' </summary>
    Public ReadOnly Property v_ModeloNombre As String
        Get
            Return Modelo.nombre
        End Get
    End Property

End Class
