Imports MySql.Data.MySqlClient
Partial Public Class propiedad_producto_stk

    Private Shared ReadOnly Property tabla As String
        Get
            Return "propiedad_producto_stk"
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
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

#Region "Metodos Generador"

    Public Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of propiedad_producto_stk)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of propiedad_producto_stk)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Overloads Shared Function FillListByPropiedad(PropiedadID As Integer, ByRef _Conexion As MySqlConnection) As List(Of propiedad_producto_stk)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of propiedad_producto_stk)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE p.propiedad_id=?propiedad_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?propiedad_id", PropiedadID)

                Dim Da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Overloads Shared Function FillListByProdStk(Producto_stkId As Integer, ByRef _Conexion As MySqlConnection) As List(Of propiedad_producto_stk)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of propiedad_producto_stk)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE p.producto_stk_id=?producto_stk_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?producto_stk_id", Producto_stkId)
                Dim Da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of propiedad_producto_stk))
        If Not Dt.Rows.Count > 0 Then Exit Sub
        For Each dr As DataRow In Dt.Rows
            Dim pe As New propiedad_producto_stk
            CargarFila(dr, pe)
            Lista.Add(pe)
        Next
    End Sub

    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.propiedad_producto_stk)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBypropiedad_producto_stk(productoStkId As Integer, propiedadId As Integer, fechaHora As Date, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE p.producto_stk_id=?productoStkId AND p.propiedad_id=?propiedadId AND p.fecha_hora=?fechaHora"
                .Connection = _Conexion
                .Parameters.AddWithValue("?productoStkId", productoStkId)
                .Parameters.AddWithValue("?propiedadId", propiedadId)
                .Parameters.AddWithValue("?fechaHora", fechaHora)
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    Public Function Clone() As propiedad_producto_stk
        Dim pe As New propiedad_producto_stk
        dbTABLAS.Clone(Me, tabla, pe)
        Return pe
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return producto_stk_id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return producto_stk_id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region


End Class
