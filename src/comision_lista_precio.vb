Imports MySql.Data.MySqlClient

''' <summary>
''' Link row between a commission and a price list.
''' </summary>
Public Class comision_lista_precio
    Public Property comision_id As Integer
    Public Property lista_precio_id As Integer
    Public Property EstadoFila As Char

    Private _Lista_precio As lista_precio
    ''' <summary>
    ''' Looked up once in the cached price lists; an unknown id gives an empty lista_precio.
    ''' </summary>
    Public Property Lista_precio As lista_precio
        Get
            ' The price list comes from the cached list in ClsEnumerados, not from a query. The
            ' cached instance itself is kept, so editing it through this property changes the
            ' shared copy. With a lista_precio_id of 0 or less, the new empty lista_precio stays
            ' without any lookup.
            If _Lista_precio Is Nothing Then
                _Lista_precio = New lista_precio
                If lista_precio_id > 0 Then
                    Dim oLista As lista_precio = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(x) x.id = lista_precio_id)
                    If oLista IsNot Nothing Then _Lista_precio = oLista
                End If
            End If
            Return _Lista_precio
        End Get
        Set(value As lista_precio)
            ' Assigning Nothing makes the next read repeat the lookup.
            _Lista_precio = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision_lista_precio"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Loads the whole table with no filter, so the links of every commission come back together.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_lista_precio)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision_lista_precio)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            ' Returning inside Using disposes the command only after the list is complete.
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_lista_precio))
        ' Rows become objects in table order; Lista is appended to, not cleared.
        For Each Fila As DataRow In Dt.Rows
            Dim O As New comision_lista_precio
            dbTABLAS.CargarFila(O, tabla, Fila)
            Lista.Add(O)
        Next
    End Sub
End Class
