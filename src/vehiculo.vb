Imports MySql.Data.MySqlClient

''' <summary>
''' A vehicle, the customer's or the company's own as pertenece says ("CLIENTE" or "PROPIO").
''' </summary>
Public Class vehiculo
    ''' <summary>
    ''' Key that FillByvehiculo matches with ?id and that FillListByIds puts in its IN list.
    ''' </summary>
    Public Property id As Integer
    Public Property chapa As String
    Public Property marca As String
    Public Property modelo As String
    Public Property pertenece As String
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Table name used in every query here, passed to dbTABLAS and cut down to build the alias.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "vehiculo"
        End Get
    End Property
    ''' <summary>
    ''' First letter of the table name ("v"). It is the alias in each FROM clause and the qualifier
    ''' FillListBy adds to a filter column, so the two must keep agreeing.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Each instance, including those built row by row in CargarLista, is set up by dbTABLAS.Nuevo
    ''' with this table's name.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of vehiculo)
        ' An empty column name makes FillListBy send no filter, so every row comes back.
        Return FillListBy("", Nothing, _Conexion)
    End Function

    ''' <summary>
    ''' Every row, or the rows whose column equals valor when a column is named.
    ''' </summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of vehiculo)
        ' Only the column name becomes SQL text; the value always travels as ?valor, and that
        ' parameter is sent even when the filter is empty. For example, "pertenece" gives the
        ' filter "v.pertenece=?valor".
        Return dbTABLAS.Listar(Of vehiculo)(tabla, If(columna = "", "", prefijo & "." & columna & "=?valor"), _Conexion, New MySqlParameter("?valor", valor))
    End Function

    ''' <summary>
    ''' Appends one new vehiculo per DataRow, in the DataTable's row order; it never clears Lista
    ''' first.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of vehiculo))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New vehiculo
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As vehiculo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' With no row of that id this object keeps its values.
    ''' </summary>
    Public Sub FillByvehiculo(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' With the alias the text reads "SELECT <CAMPOS> FROM vehiculo v WHERE v.id=?id".
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
                .Parameters.AddWithValue("?id", id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' When several rows come back only the first is copied into Me.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Unlike FillListByIds, the connection comes first here and the value second.
    ''' </summary>
    Public Shared Function FillListByPertenece(ByRef _Conexion As MySqlConnection, pertenece As String) As List(Of vehiculo)
        Return FillListBy("pertenece", pertenece, _Conexion)
    End Function

    ''' <summary>
    ''' The vehicles whose id is in the list; an empty list gives an empty list.
    ''' </summary>
    Public Shared Function FillListByIds(lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of vehiculo)
        Dim lst As New List(Of vehiculo)
        ' The early return keeps the query from ever holding "IN ()", which MySQL rejects.
        If lstIds.Count = 0 Then Return lst
        Using cmd As New MySqlCommand
            With cmd
                ' Each id gets its own placeholder. For {4, 9} this builds "v.id IN (?id0,?id1)".
                ' A repeated id adds a placeholder but still matches its row once, and the result
                ' follows the database's row order, not the list's.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id IN (" & String.Join(",", lstIds.Select(Function(x, n) "?id" & n)) & ")"
                ' Parameter names are built with the same index as the placeholders above, so ?idN
                ' carries lstIds(N).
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

    Public ReadOnly Property v_Descripcion As String
        Get
            ' Trim drops the joining space when one part is empty: marca "Ford" with an empty
            ' modelo gives "Ford", not "Ford ".
            Return (marca & " " & modelo).Trim
        End Get
    End Property
    Public ReadOnly Property vChapaMarcaModelo As String
        Get
            ' Builds on v_Descripcion. Chapa "AB123", marca "Ford" and modelo "Ka" give "AB123
            ' Ford Ka"; with no chapa it is just the description.
            Return (chapa & " " & v_Descripcion).Trim
        End Get
    End Property

End Class
