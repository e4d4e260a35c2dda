Imports MySql.Data.MySqlClient

''' <summary>
''' Membership of a customer (entidad_id) in a customer category.
''' </summary>
Public Class cliente_cliente_cat
    Public Property entidad_id As Integer
    Public Property cliente_categoria_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "cliente_cliente_cat"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the first letter of the table name, "c", so the query in
            ' FillListByClientes reads "FROM cliente_cliente_cat c WHERE c.entidad_id IN (...)".
            Return tabla.Substring(0, 1)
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

    ''' <summary>
    ''' Builds one new object per DataRow and appends it, so the list keeps the row order of the
    ''' table, and items already in Lista stay in front.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_cliente_cat))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New cliente_cliente_cat
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_cliente_cat)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Private _Cliente_categoria As cliente_categoria
    ''' <summary>
    ''' The category is fetched once, on first read, through the session connection and then cached.
    ''' A later change to cliente_categoria_id does not reload it, and an id of 0 or less gives an
    ''' empty cliente_categoria without a query. Assigning a value replaces the cached one.
    ''' </summary>
    Public Property Cliente_categoria As cliente_categoria
        Get
            If _Cliente_categoria Is Nothing Then
                _Cliente_categoria = New cliente_categoria
                If cliente_categoria_id > 0 Then _Cliente_categoria.FillBycliente_categoria(cliente_categoria_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente_categoria
        End Get
        Set(value As cliente_categoria)
            _Cliente_categoria = value
        End Set
    End Property

    ''' <summary>
    ''' The categories of every customer in the list, in one query; an empty list gives an empty list.
    ''' </summary>
    Public Shared Function FillListByClientes(lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of cliente_cliente_cat)
        Dim lst As New List(Of cliente_cliente_cat)
        ' Leaving before the command is built keeps an empty "IN ()" list out of the SQL.
        If lstIds.Count = 0 Then Return lst
        Using cmd As New MySqlCommand
            With cmd
                ' There is one placeholder per id, named by its index: for ids {5, 9} the list
                ' becomes "?id0,?id1", and the next line binds 5 and 9 to those names, so the
                ' values never enter the SQL text.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".entidad_id IN (" & String.Join(",", lstIds.Select(Function(x, n) "?id" & n)) & ")"
                For n = 0 To lstIds.Count - 1 : .Parameters.AddWithValue("?id" & n, lstIds(n)) : Next
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
        End Using
        Return lst
    End Function

End Class
