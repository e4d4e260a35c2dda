''' <summary>
''' Maps rows of the orden_entrega_retiro table and hands almost all column handling to dbTABLAS,
''' keyed by the name returned from tabla. The static queries build SELECT text from CAMPOS and
''' prefijo, both obtained from dbTABLAS, then fill a DataTable. CargarLista creates one instance
''' per row through dbTABLAS.CargarFila. Construction, cloning, insert, update, upsert and delete
''' are likewise passed to dbTABLAS with the instance and the table name. Deposito and Usuario
''' resolve their ids lazily against lists in ClsEnumerados.Instancia.
''' </summary>
Public Class orden_entrega_retiro

#Region "VISTAS"


#End Region

#Region "CAMPOS"
    Private _id As Int32
    Private _retira As String
    Private _fecha_retiro As DateTime
    Private _observacion As String
    Private _usuario_id As Int32
    Private _deposito_id As Int32
    Private _EstadoFila As Char

#End Region

#Region "FOREIGN KEY"
    ''' <summary>
    ''' Caches for Deposito and Usuario; Nothing means the lookup has not run yet.
    ''' </summary>
    Private _Deposito As deposito
    Private _Usuario As usuario
#End Region

#Region "PROPIEDADES"
    ''' <summary>
    ''' The ids are joined into the SQL text rather than bound as parameters; for example, {4, 9}
    ''' produces "WHERE id IN (4,9)". prefijo sits where SQL expects a table alias.
    ''' </summary>
    Public Shared Function FillListByIds(lstOrdenEntregaRetiroIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of orden_entrega_retiro)
            ' The guard matters because an empty list would produce "IN ()", which MySQL rejects;
            ' with no ids the method returns an empty list without querying.
            If lstOrdenEntregaRetiroIDs.Count > 0 Then


                With comm
                    Dim Ids As String = String.Join(",", lstOrdenEntregaRetiroIDs.Select(Function(x) x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_entrega_retiro  " & prefijo & vbCrLf &
                                   " WHERE id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal Value As Int32)
            _id = Value
        End Set
    End Property
    Public Property retira() As String
        Get
            Return _retira
        End Get
        Set(ByVal Value As String)
            _retira = Value
        End Set
    End Property
    Public Property fecha_retiro() As DateTime
        Get
            Return _fecha_retiro
        End Get
        Set(ByVal Value As DateTime)
            _fecha_retiro = Value
        End Set
    End Property
    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(ByVal Value As String)
            _observacion = Value
        End Set
    End Property
    Public Property usuario_id() As Int32
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Int32)
            _usuario_id = Value
        End Set
    End Property
    Public Property deposito_id() As Int32
        Get
            Return _deposito_id
        End Get
        Set(ByVal Value As Int32)
            _deposito_id = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

#End Region

#Region "FOREIGN PROPERTYS"
    Public Property Deposito() As deposito
        Get
            ' The lookup runs once and the result is cached, so changing deposito_id later does
            ' not refresh it unless the property is first set to Nothing.
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                ' If the id is not in lst_Deposito, the empty deposito is kept.
                If _deposito_id > 0 Then _Deposito = If(ClsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = _deposito_id), _Deposito)
            End If
            Return _Deposito
        End Get
        Set(ByVal value As deposito)
            _Deposito = value
        End Set
    End Property
    ''' <summary>
    ''' Same rules as Deposito: a blank usuario for usuario_id 0 or less, or when the id is not in
    ''' lst_Usuario.
    ''' </summary>
    Public Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then _Usuario = If(ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id), _Usuario)
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property
#End Region

#Region "FOREIGN LISTs"
    ''' <summary>
    ''' Starts as Nothing and is not filled by any query in this class.
    ''' </summary>
    Private _lstOrdenEntregaRetiroLinea As List(Of orden_entrega_retiro_linea)

    Public Property lstOrdenEntregaRetiroLinea As List(Of orden_entrega_retiro_linea)
        Get
            ' Created on first get so callers can Add without checking for Nothing. Setting the
            ' property to Nothing makes the next get return a fresh empty list.
            If _lstOrdenEntregaRetiroLinea Is Nothing Then
                _lstOrdenEntregaRetiroLinea = New List(Of orden_entrega_retiro_linea)
            End If
            Return _lstOrdenEntregaRetiroLinea
        End Get
        Set(ByVal value As List(Of orden_entrega_retiro_linea))
            _lstOrdenEntregaRetiroLinea = value
        End Set
    End Property

#End Region

#Region "METODOS"
    ''' <summary>
    ''' The key passed to every dbTABLAS call. Changing it changes which table definition prefijo,
    ''' CAMPOS and the insert, update and delete helpers use.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_entrega_retiro"
        End Get
    End Property
    ''' <summary>
    ''' Computed by dbTABLAS on every access, as are lstColumnas, misColumnas and CAMPOS; this class
    ''' keeps no copy of them.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As orden_entrega_retiro
        Dim Nuevo = New orden_entrega_retiro
        dbTABLAS.Clone(Me, tabla, Nuevo)
        Return Nuevo
    End Function
    ''' <summary>
    ''' Loads every row with no filter and returns an empty list, not Nothing, when the table is
    ''' empty.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of orden_entrega_retiro)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & ""
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Rows whose deposito_id equals the argument, which is bound as a parameter.
    ''' </summary>
    Public Shared Function FillListByDeposito(deposito_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of orden_entrega_retiro)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "" & vbCrLf
                .CommandText &= "WHERE deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Rows whose usuario_id equals the argument, which is bound as a parameter.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_entrega_retiro)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of orden_entrega_retiro)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "" & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given. The Count check only skips the loop, so an empty table
    ''' leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_entrega_retiro))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim NewOrden_entrega_retiro As New orden_entrega_retiro
                CargarFila(Fila, NewOrden_entrega_retiro)
                Lista.Add(NewOrden_entrega_retiro)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_entrega_retiro)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Fills this instance from the row with the given id. When no row is found the instance keeps
    ''' its current values.
    ''' </summary>
    Public Sub FillByorden_entrega_retiro(Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm = New MySql.Data.MySqlClient.MySqlCommand()
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "" & vbCrLf
                .CommandText &= " WHERE Id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The key returned by dbTABLAS.Insert is stored in id before returning, so the instance
    ''' carries its new id afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    ''' <summary>
    ''' The optional _tran is passed straight to dbTABLAS, which decides how the transaction is
    ''' used.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Only a positive result replaces id. For example, a result of 0 with id 15 returns 15, while
    ''' a result of 42 sets id to 42 and returns 42.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim nuevoId = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then id = nuevoId
        Return id
    End Function

    ''' <summary>
    ''' Same delegation as Update: the row to remove is chosen by dbTABLAS from this instance and
    ''' the table name.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

End Class
