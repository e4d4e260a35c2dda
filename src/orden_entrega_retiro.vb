' Represents rows of the orden_entrega_retiro table, with auto-implemented properties for its
' columns and lazily resolved Deposito and Usuario objects. Column lists, the table prefix, row
' loading, cloning and all writes are delegated to dbTABLAS, keyed by the name in tabla. The
' shared FillList methods build a SELECT from CAMPOS and prefijo, fill a DataTable and pass it to
' CargarLista, which creates one object per row through CargarFila. Insert and InsertUpdate write
' the key returned by dbTABLAS back into id.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class orden_entrega_retiro
    ''' <summary>
    ''' An empty id list returns an empty list without querying, and a Nothing list throws on Count.
    ''' Otherwise the ids are joined as text into the IN clause. For example, {3, 7} gives WHERE id
    ''' IN (3,7). Because they are Integers, only digits and minus signs reach the SQL.
    ''' </summary>
    Public Shared Function FillListByIds(lstOrdenEntregaRetiroIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_entrega_retiro)
            If lstOrdenEntregaRetiroIDs.Count > 0 Then
                With Comando
                    Dim Ids As String = String.Join(",", lstOrdenEntregaRetiroIDs.Select(Function(x) x.ToString))
                    ' prefijo follows the table name, in the position of a table alias.
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_entrega_retiro  " & prefijo &
                        vbNewLine & " WHERE id IN (" & Ids & ")"
                    .Connection = _Conexion

                End With
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End If
            Return Lista
        End Using
    End Function

    Public Property id() As Integer
    Public Property retira() As String
    Public Property fecha_retiro() As Date
    Public Property observacion() As String
    Public Property usuario_id() As Integer
    ''' <summary>
    ''' The Deposito and Usuario getters read deposito_id and usuario_id through their implicit
    ''' backing fields, _deposito_id and _usuario_id.
    ''' </summary>
    Public Property deposito_id As Integer

    Public Property EstadoFila As Char


    Private _Deposito As deposito

    Private _Usuario As usuario


    ''' <summary>
    ''' An id of 0, or one missing from the cached list, yields an empty deposito, which stays
    ''' cached.
    ''' </summary>
    Public Property Deposito() As deposito
        Get
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                If _deposito_id > 0 Then
                    ' The two-argument If returns the deposito found by Find, or the empty one
                    ' created just above when Find gives Nothing.
                    _Deposito = If(ClsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = _deposito_id), _Deposito)

                End If
            End If
            Return _Deposito
        End Get
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property

    ''' <summary>
    ''' Same rules as Deposito: an unknown usuario_id keeps the empty usuario.
    ''' </summary>
    Public Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    _Usuario = If(ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id), _Usuario)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property


    Private _lstOrdenEntregaRetiroLinea As List(Of orden_entrega_retiro_linea)

    ''' <summary>
    ''' Never returns Nothing: an empty list is created on first read, or after Nothing has been
    ''' assigned. Nothing in this class loads the lines.
    ''' </summary>
    Public Property lstOrdenEntregaRetiroLinea() As List(Of orden_entrega_retiro_linea)
        Get
            If _lstOrdenEntregaRetiroLinea Is Nothing Then
                _lstOrdenEntregaRetiroLinea = New List(Of orden_entrega_retiro_linea)
            End If
            Return _lstOrdenEntregaRetiroLinea
        End Get
        Set(ByVal value As List(Of orden_entrega_retiro_linea))
            _lstOrdenEntregaRetiroLinea = value
        End Set
    End Property
#Region "Constructor y Metodos Generador"
    ''' <summary>
    ''' Every dbTABLAS call below is keyed by this name, so it must match the database table.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_entrega_retiro"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Initialization of the fields is handed to dbTABLAS.nuevo for this table.
    ''' </summary>
    Public Sub New()
        dbTABLAS.nuevo(Me, tabla)
    End Sub
    Public Function Clone() As orden_entrega_retiro
        Dim _Campos As New orden_entrega_retiro
        dbTABLAS.Clone(Me, tabla, _Campos)
        Return _Campos
    End Function
    ''' <summary>
    ''' No WHERE clause is added, so every row is loaded; an empty table yields an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_entrega_retiro)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The vbNewLine keeps the appended WHERE apart from the prefix, and deposito_id is bound as a
    ''' parameter.
    ''' </summary>
    Public Shared Function FillListByDeposito(ByVal deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_entrega_retiro)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion

            End With
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_entrega_retiro)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion

            End With
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Lista is filled in place, one new object per row, in DataTable order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_entrega_retiro))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Temp As New orden_entrega_retiro
                CargarFila(Fila, Temp)
                Lista.Add(Temp)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The column-to-property mapping, including any NULL handling, is left entirely to
    ''' dbTABLAS.CargarFila.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_entrega_retiro)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Matches on the Id argument; if no row is found, the instance keeps its current values.
    ''' </summary>
    Public Sub FillByorden_entrega_retiro(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
                .CommandText &= " WHERE Id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
            End With
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Stores the key returned by dbTABLAS.Insert in id and returns it, so the caller and the
    ''' object hold the same value.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Only a positive result replaces id; otherwise the current id is returned unchanged. For
    ''' example, r = 0 with id 12 returns 12.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim r As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If r > 0 Then
            Me.id = r
        End If
        Return Me.id
    End Function
    ''' <summary>
    ''' As with Update, the dbTABLAS result is passed straight through and id is left untouched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    ' Metodos Autogenerador (NO Modificar manualmente)
#End Region
End Class
