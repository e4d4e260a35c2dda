''' <summary>
''' Maps rows of the promocion_categoria table to objects: FillList and FillBypromocion_categoria
''' run a SELECT built from CAMPOS, tabla and prefijo, and CargarFila copies each row into an
''' instance through dbTABLAS. Insert and InsertUpdate write the key that comes back into id, while
''' Update and Delete pass straight through. Named extra values are read and written through a
''' modEntities.adicional helper tied to the instance, and vBaja reports whether fecha_baja differs
''' from its column default.
''' </summary>
Public Class promocion_categoria

    Public Property id As Integer
    Private _descripcion As String
    Public Property descripcion As String
        Get
            ' Trimmed on every read, while the setter stores the text as given, so surrounding
            ' spaces remain in the field itself.
            Return _descripcion.Trim
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property

    Public Property fecha_baja As DateTime
    Public Property id_web As Integer
    Public Property adicionales As String
    Public Property EstadoFila As Char

#Region "Base"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "promocion_categoria"
        End Get
    End Property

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

    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    Sub New()
        Call dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As promocion_categoria
        Dim clon As New promocion_categoria
        dbTABLAS.Clone(Me, tabla, clon)
        Return clon
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of promocion_categoria)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of promocion_categoria)

            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Public here, so other code can turn a DataTable it filled itself into promocion_categoria
    ''' objects.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of promocion_categoria))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New promocion_categoria
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Protected Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As promocion_categoria)
        Call dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The id argument shadows the property of the same name; Me changes only if a row comes back,
    ''' through CargarFila.
    ''' </summary>
    Public Sub FillBypromocion_categoria(id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' LIMIT 1 means at most one row reaches the check below, even if the id were not
                ' unique.
                .CommandText &= " WHERE id=?id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", id)
                Dim adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                adapter.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Unlike Update, this stores the value returned by dbTABLAS.Insert in id before returning
        ' it.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim oDt As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' id is overwritten only by a positive result: a return of 57 sets id to 57, while 0 keeps
        ' whatever id held before.
        If oDt > 0 Then
            id = oDt
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#Region "Adicionales"

    ''' <summary>
    ''' Field initialiser, so the helper is built with a reference to this instance before the
    ''' constructor body calls dbTABLAS.Nuevo.
    ''' </summary>
    Private _adicional As New modEntities.adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        ' All the Adicionales members forward unchanged to the helper, so their behaviour on
        ' unknown names or empty values is the helper's.
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function
    Public Sub setAdicional(nombreAdicional As String, valor As String)
        Call _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores As String())
        Call _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function
#End Region

    Public ReadOnly Property vBaja As Boolean
        Get
            ' True whenever fecha_baja holds anything other than the default that dbCOLUMNS gives
            ' for DateTime; a row left at that default reads as not dropped.
            Return fecha_baja <> dbCOLUMNS.getDefaultValue(fecha_baja.GetType)
        End Get
    End Property

End Class
