' Holds one row of the comision_comision_condicion table: a comision_id and a
' comision_condicion_id together with an orden. Shared FillList methods build a SELECT from the
' column list that dbTABLAS supplies, fill a DataTable, and turn each row into an instance through
' CargarLista and CargarFila. Instance methods either load one object or pass it to dbTABLAS to
' insert, update or delete. The Comision_condicion and Comision properties resolve their ids
' lazily against the cached lists in ClsEnumerados.Instancia, so those lists must be filled before
' either property is read.
Imports MySql.Data.MySqlClient

Public Class comision_comision_condicion

    Public Property comision_condicion_id As Int32
    Public Property comision_id As Int32
    Public Property orden As Int32

    Public Property EstadoFila As Char

    Private _comision_condicion As comision_condicion
    Public Property Comision_condicion As comision_condicion
        Get
            ' The lookup runs once. A blank comision_condicion is created first, so the getter
            ' never returns Nothing. It is replaced by the cached entry only when
            ' comision_condicion_id is positive and a match exists. Later changes to
            ' comision_condicion_id do not refresh the cached object; assign Nothing through the
            ' setter to force a new lookup.
            If _comision_condicion Is Nothing Then
                _comision_condicion = New comision_condicion
                If comision_condicion_id > 0 Then
                    Dim enc As comision_condicion = ClsEnumerados.Instancia.lstCondicion.Find(
                            Function(x) x.id = comision_condicion_id)
                    If Not enc Is Nothing Then _comision_condicion = enc
                End If
            End If
            Return _comision_condicion
        End Get
        Set(ByVal value As comision_condicion)
            _comision_condicion = value
        End Set
    End Property
    Private _Comision As comision
    Public Property Comision As comision
        Get
            ' Follows the same lazy pattern over lstComision. When comision_id is 0 or has no
            ' match, the caller gets an empty comision, not Nothing.
            If _Comision Is Nothing Then
                _Comision = New comision
                If comision_id > 0 Then
                    Dim enc As comision = ClsEnumerados.Instancia.lstComision.Find(
                            Function(x) x.id = comision_id)
                    If Not enc Is Nothing Then _Comision = enc
                End If
            End If
            Return _Comision
        End Get
        Set(ByVal value As comision)
            _Comision = value
        End Set
    End Property

#Region "Campos Tabla y Columnas"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision_comision_condicion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' This is the first letter of the table name, so the alias is "c" and FillList runs
            ' SELECT ... FROM comision_comision_condicion c.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            lstColumnas = dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    ''' <summary>
    ''' The column list is fetched from dbTABLAS.CAMPOS on each read, and every SELECT in this class
    ''' starts with it.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            CAMPOS = dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Every instance, including each one built per row by CargarLista, is passed with its table
    ''' name to dbTABLAS.Nuevo.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Creates a new instance, which goes through New, then hands source, table name and target to
    ''' dbTABLAS.Clone.
    ''' </summary>
    Public Function Clone() As comision_comision_condicion
        Clone = New comision_comision_condicion
        dbTABLAS.Clone(Me, tabla, Clone)
    End Function
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_comision_condicion)
        Using command As MySqlCommand = New MySqlCommand()
            FillList = New List(Of comision_comision_condicion)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                Dim Dt As DataTable = New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, FillList)
            End With
        End Using
    End Function
    ''' <summary>
    ''' All FillList variants share this loop. Each DataRow becomes a new instance filled by
    ''' CargarFila and is appended in the order the table returned it. With zero rows, the list
    ''' stays empty but not Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_comision_condicion))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As New comision_comision_condicion
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_comision_condicion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Matches on this instance's current comision_condicion_id and comision_id, so both must be
    ''' set before the call. Only the first returned row is loaded. With no match, the object keeps
    ''' the values it already had.
    ''' </summary>
    Public Sub FillBycomision_comision_condicion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using command As MySqlCommand = New MySqlCommand()
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM comision_comision_condicion c" &
                    " WHERE comision_condicion_id=?comision_condicion_id AND comision_id=?comision_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?comision_condicion_id", comision_condicion_id)
                .Parameters.AddWithValue("?comision_id", comision_id)
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                Dim Dt As DataTable = New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Filters on the argument, not on any instance, and returns every link row for one
    ''' comision_condicion. No match gives an empty list.
    ''' </summary>
    Shared Function FillListByComision_condicion(ByVal comision_condicion_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of comision_comision_condicion)
        Using command As MySqlCommand = New MySqlCommand()
            FillListByComision_condicion = New List(Of comision_comision_condicion)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM comision_comision_condicion c" & vbCrLf
                .CommandText += "WHERE comision_condicion_id=?comision_condicion_id"
                .Parameters.AddWithValue("?comision_condicion_id", comision_condicion_id)
                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                Dim Dt As DataTable = New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, FillListByComision_condicion)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Works like FillListByComision_condicion but is keyed on comision_id, returning all link rows
    ''' for one comision.
    ''' </summary>
    Shared Function FillListByComision(ByVal comision_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of comision_comision_condicion)
        Using command As MySqlCommand = New MySqlCommand()
            FillListByComision = New List(Of comision_comision_condicion)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM comision_comision_condicion c" & vbCrLf
                .CommandText += "WHERE comision_id=?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                Dim Dt As DataTable = New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, FillListByComision)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Writes the row through dbTABLAS.Insert, inside _tran when one is passed. The method returns
    ''' 0 in every case, so callers read the ids from the object itself.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return 0
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' The choice between insert and update is left to dbTABLAS.InsertUpdate. As with Insert, the
    ''' caller always receives 0.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim ret As Int32 = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return 0
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
