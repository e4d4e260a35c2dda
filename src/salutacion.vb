Imports MySql.Data.MySqlClient

''' <summary>
''' Greeting template (mail or message) of a category: asunto and mensaje hold [variables] that
''' ReemplazarVariables fills from a greeting line.
''' </summary>
Public Class salutacion
    Public Property id As Integer
    Public Property nombre As String
    Public Property asunto As String
    Public Property mensaje As String
    Public Property salutacion_categoria_id As Integer
    Public Property fecha_alta As Date
    Public Property usuario_id As Integer
    Public Property plantilla As Boolean
    Public Property activa As Boolean
    Public Property baja As Boolean
    Public Property adicionales As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "salutacion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' This gives "s". FillListByFilter writes its conditions with a literal "s." prefix,
            ' so they match the alias only while the table name begins with s.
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

    Public Sub FillBysalutacion(id As Integer, ByRef _Conexion As MySqlConnection)
        ' Only the first returned row is loaded; with no row, this object keeps its current
        ' values.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id", _Conexion)
            cmd.Parameters.AddWithValue("?id", id)
            Dim Dt As New DataTable
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(Dt)
            End Using
            If Dt.Rows.Count > 0 Then dbTABLAS.CargarFila(Me, tabla, Dt.Rows(0))
        End Using
    End Sub

    ''' <summary>
    ''' This is built during field initialization with this instance, so getAdicional works as soon
    ''' as the object exists.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Private _Salutacion_categoria As salutacion_categoria
    Public Property Salutacion_categoria As salutacion_categoria
        Get
            ' The category is looked up once in the shared list by salutacion_categoria_id and
            ' then cached. A later change to salutacion_categoria_id does not refresh it, but
            ' setting the property to Nothing makes the next read look it up again.
            If _Salutacion_categoria Is Nothing Then
                _Salutacion_categoria = ClsEnumerados.Instancia.lst_Salutacion_categoria.Find(Function(x) x.id = salutacion_categoria_id)
                ' With no match, an empty category is kept, so callers never receive Nothing.
                If _Salutacion_categoria Is Nothing Then _Salutacion_categoria = New salutacion_categoria
            End If
            Return _Salutacion_categoria
        End Get
        Set(value As salutacion_categoria)
            _Salutacion_categoria = value
        End Set
    End Property

    ''' <summary>
    ''' True when the template goes only to the addresses that allow its category.
    ''' </summary>
    Public ReadOnly Property vControlarPermisos As Boolean
        Get
            ' This is True only when the adicional value is exactly the string "1"; any other
            ' value gives False.
            Return "1" = getAdicional("controlar_permisos")
        End Get
    End Property

    ''' <summary>
    ''' Each [variable] of the line's category found in texto is replaced by the value of the
    ''' line's property of the same entry.
    ''' </summary>
    Public Shared Function ReemplazarVariables(texto As String, linea As salutacion_linea) As String
        ' Both Nothing and empty input give "" rather than Nothing.
        If String.IsNullOrEmpty(texto) Then Return ""
        For Each v In linea.lstVariablesCategoria
            Dim marca = "[" & v.valor & "]"
            ' The value is read by late binding from the property of linea whose name is v.id. For
            ' example, a variable with valor "cliente" and id "nombre" turns every "[cliente]"
            ' into the text of linea.nombre. Convert.ToString gives "" for Nothing, and a v.id
            ' that names no property of linea makes the call throw.
            If texto.Contains(marca) Then texto = texto.Replace(marca, Convert.ToString(CallByName(linea, v.id, CallType.Get)))
        Next
        Return texto
    End Function

    ''' <summary>
    ''' Templates made between desde and hasta; a category of 0, ids or nombre left empty, and
    ''' usuario_id 0 do not filter.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, salutacion_categoria_id As Integer, lstIds As List(Of Integer), nombre As String,
                                            incluirBajas As Boolean, soloPlantillas As Boolean, soloActivas As Boolean, usuario_id As Integer, ordenarPorNombre As Boolean) As List(Of salutacion)
        Using cmd As New MySqlCommand
            cmd.Connection = _Conexion
            ' BETWEEN includes both desde and hasta. Every later filter is appended to this base
            ' condition as an AND clause.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE s.fecha_alta BETWEEN ?desde AND ?hasta"
            cmd.Parameters.AddWithValue("?desde", desde)
            cmd.Parameters.AddWithValue("?hasta", hasta)
            If salutacion_categoria_id > 0 Then
                cmd.CommandText &= " AND s.salutacion_categoria_id=?salutacion_categoria_id"
                cmd.Parameters.AddWithValue("?salutacion_categoria_id", salutacion_categoria_id)
            End If
            If lstIds IsNot Nothing AndAlso lstIds.Count > 0 Then
                ' Each id gets its own placeholder: lstIds {7, 9} gives "s.id IN (?id0,?id1)",
                ' with 7 bound to ?id0 and 9 to ?id1. A Nothing or empty list adds no filter.
                cmd.CommandText &= " AND s.id IN (" & String.Join(",", lstIds.Select(Function(x, i) "?id" & i)) & ")"
                For i = 0 To lstIds.Count - 1
                    cmd.Parameters.AddWithValue("?id" & i, lstIds(i))
                Next
            End If
            ' In Visual Basic a Nothing nombre compares equal to "", so it adds no filter.
            ' Otherwise the % on both sides matches nombre anywhere in the column.
            If nombre <> "" Then
                cmd.CommandText &= " AND s.nombre LIKE ?nombre"
                cmd.Parameters.AddWithValue("?nombre", "%" & nombre & "%")
            End If
            ' Here False narrows the result to rows with baja 0, while the next two flags narrow
            ' only when True.
            If Not incluirBajas Then cmd.CommandText &= " AND s.baja=0"
            If soloPlantillas Then cmd.CommandText &= " AND s.plantilla=1"
            If soloActivas Then cmd.CommandText &= " AND s.activa=1"
            If usuario_id > 0 Then
                cmd.CommandText &= " AND s.usuario_id=?usuario_id"
                cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            End If
            ' ORDER BY must follow every WHERE condition, so it is appended last.
            cmd.CommandText &= If(ordenarPorNombre, " ORDER BY s.nombre", " ORDER BY s.id")
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of salutacion)
        Return dbTABLAS.Leer(Of salutacion)(tabla, cmd)
    End Function

End Class
