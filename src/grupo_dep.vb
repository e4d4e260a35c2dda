Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A group of depots of a branch (grupo_dep_deposito lists its depots and categories).
''' </summary>
Public Class grupo_dep
    Public Property id As Integer
    Public Property descripcion As String
    Public Property pertenece As String
    Public Property sucursal_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "grupo_dep"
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
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As grupo_dep
        Dim O As New grupo_dep
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of grupo_dep)
        Dim Lista As New List(Of grupo_dep)
        CargarLista(Consultar("", _Conexion), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Using cmd As New MySqlCommand
            Dim Dt As New DataTable
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                If filtro <> "" Then .CommandText &= " WHERE " & filtro
                .Parameters.AddRange(parametros)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                da.Fill(Dt)
            End With
            Return Dt
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of grupo_dep))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New grupo_dep
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As grupo_dep)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBygrupo_dep(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim Dt As DataTable = Consultar("id=?id", _Conexion, New MySqlParameter("?id", Id))
        If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
    End Sub
    Public Shared Function FillListBySucursal(ByRef _Conexion As MySqlConnection, ByVal sucursal_id As Integer) As List(Of grupo_dep)
        Dim Lista As New List(Of grupo_dep)
        CargarLista(Consultar("sucursal_id=?sucursal_id", _Conexion, New MySqlParameter("?sucursal_id", sucursal_id)), Lista)
        Return Lista
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then id = nuevoId
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
