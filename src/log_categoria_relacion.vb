' Maps rows of the log_categoria_relacion table to objects with an id and the text columns
' pertenece, tipo and adicionales, with reads and writes delegated to dbTABLAS by table name.
' Reads build a SELECT over the helper's column list and alias, fill a DataTable and convert rows
' through CargarLista and CargarFila. Write methods pass the instance and an optional transaction
' to dbTABLAS, and Insert and InsertUpdate copy the returned key into id. A private adicional
' helper, created with this instance before dbTABLAS.Nuevo runs, answers the getAdicional,
' setAdicional, hasAdicional and getAdicionales calls.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Public Class log_categoria_relacion
    Private _id As Integer
    ''' <summary>
    ''' Backs the pertenece property despite the differing field name.
    ''' </summary>
    Private _pertence As String
    Private _tipo As String
    Private _adicionales As String
    ''' <summary>
    ''' Held privately and only reachable through the adicional methods at the end of the class.
    ''' </summary>
    Private _adicional As adicional

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property pertenece As String
        Get
            Return _pertence
        End Get
        Set(ByVal value As String)
            _pertence = value
        End Set
    End Property
    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property

    Private Shared ReadOnly Property table As String
        Get
            Return "log_categoria_relacion"
        End Get
    End Property
    ''' <summary>
    ''' The alias comes from dbTABLAS.prefijo rather than being derived from the table name here.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(table)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(table)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(table, esPrimary, esAutoIncrement)
        End Get
    End Property
    ''' <summary>
    ''' Protected here, so callers outside the class and its subclasses cannot read the column list.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(table)
        End Get
    End Property


    Public Sub New()
        ' The helper is built first, so it already exists when dbTABLAS.Nuevo receives this
        ' instance.
        _adicional = New adicional(Me)
        dbTABLAS.Nuevo(Me, table)
    End Sub


    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of log_categoria_relacion)
        ' The query runs directly, with no table-existence check, and returns every row; lista is
        ' returned from inside the Using block, which still disposes the command.
        Using x As New MySqlCommand
            Dim lista As New List(Of log_categoria_relacion)
            With x
                .CommandText = "SELECT " & CAMPOS & " FROM " & table & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(x)
                Dim dt As New Data.DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of log_categoria_relacion))
        'Cargo el objeto
        If Dt.Rows.Count > 0 Then
            ' Rows are appended in DataTable order to the caller's list; an empty table adds
            ' nothing.
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New log_categoria_relacion
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As log_categoria_relacion)
        dbTABLAS.CargarFila(O, table, Fila)
    End Sub

    Public Sub FillBylog_categoria_relacion(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using x As New MySqlCommand
            With x
                'SELECT
                .CommandText = "SELECT " & CAMPOS & " FROM " & table & " " & prefijo & vbNewLine & " WHERE id=?id"
                .Connection = _Conexion
                ' The filter is on id only, bound as a parameter.
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(x)
                Dim dt As New Data.DataTable
                da.Fill(dt)
                ' With no matching row the object keeps its current values; only the first row is
                ' ever loaded.
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    Public Function Clone() As log_categoria_relacion
        Dim oRet As New log_categoria_relacion
        dbTABLAS.Clone(Me, table, oRet)
        Return oRet
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' The key returned by dbTABLAS.Insert overwrites id and is returned.
        Me.id = dbTABLAS.Insert(Me, table, _Conexion, _tran)
        Insert = Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Update = dbTABLAS.Update(Me, table, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim resultado As Integer = dbTABLAS.InsertUpdate(Me, table, _Conexion, _tran)
        ' A result of zero or less keeps the previous id, which is what gets returned.
        If resultado > 0 Then
            Me.id = resultado
        End If
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, table, _Conexion, _tran)
    End Function

    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    ''' <summary>
    ''' Overload storing several values under one name, handed as an array to the helper.
    ''' </summary>
    Public Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    ''' <summary>
    ''' Reports whether the named entry holds unValor, as decided by the adicional helper.
    ''' </summary>
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function

End Class
