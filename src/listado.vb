' Maps rows of the "listado" table to objects and runs the SQL text each row stores. Column
' metadata, row loading, cloning and insert/update/delete are handed to dbTABLAS, keyed by the
' table name. The read methods build a SELECT from CAMPOS and a one-letter alias, fill a
' DataTable, and turn each row into an object through CargarLista and CargarFila. The column and
' parameter lists are loaded on first use from the shared ClsEnumerados.Instancia lists, filtered
' by id. EjecutarConsulta takes the loaded sentencia, applies the values and conditions from
' lstListadoParametro, and returns the result as a DataTable.
Imports MySql.Data.MySqlClient

Public Class listado
#Region "Campos"
    Private _id As Int32
    Private _nombre As String
    Private _nombre_alias As String
    Private _descripcion As String
    ''' <summary>
    ''' Raw SQL text that EjecutarConsulta runs after it substitutes the parameters, so any
    ''' parameter names and condition identifiers must appear in it literally.
    ''' </summary>
    Private _sentencia As String
    Private _adicionales As String
    Private _EstadoFila As Char
#End Region

#Region "Propiedades"
    Public Property id As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property

    Public Property nombre As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property

    Public Property nombre_alias As String
        Get
            Return _nombre_alias
        End Get
        Set(value As String)
            _nombre_alias = value
        End Set
    End Property

    Public Property descripcion As String
        Get
            Return _descripcion
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property

    Public Property sentencia As String
        Get
            Return _sentencia
        End Get
        Set(value As String)
            _sentencia = value
        End Set
    End Property

    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(value As String)
            _adicionales = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _lstListadoColumna As List(Of listado_columna)
    Public Property lstListadoColumna As List(Of listado_columna)
        Get
            ' Loaded once, then cached. Later changes to id do not reload the list, and when id is
            ' not positive an empty list is cached. For example, with id 7 it holds the shared
            ' entries whose listado_id is 7.
            If _lstListadoColumna Is Nothing Then
                _lstListadoColumna = New List(Of listado_columna)
                If id > 0 Then
                    _lstListadoColumna = ClsEnumerados.Instancia.lstListadoColumna.FindAll(Function(x) x.listado_id = id)
                End If
            End If
            Return _lstListadoColumna
        End Get
        Set(value As List(Of listado_columna))
            _lstListadoColumna = value
        End Set
    End Property

    Private _lstListadoParametro As List(Of listado_parametro)
    Public Property lstListadoParametro As List(Of listado_parametro)
        Get
            ' Same lazy load as the column list. EjecutarConsulta walks this list, so the id must
            ' be set before the first read.
            If _lstListadoParametro Is Nothing Then
                _lstListadoParametro = New List(Of listado_parametro)
                If id > 0 Then
                    _lstListadoParametro = ClsEnumerados.Instancia.lstListadoParametro.FindAll(Function(x) x.listado_id = id)
                End If
            End If
            Return _lstListadoParametro
        End Get
        Set(value As List(Of listado_parametro))
            _lstListadoParametro = value
        End Set
    End Property
#End Region

#Region "Constructores"
    'Constructor
    Sub New()
        ' Every new instance, including the ones built while loading rows or cloning, is first
        ' initialised by dbTABLAS.Nuevo for this table.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As listado
        Dim w As New listado
        ' The copy is built with New, so it passes through Nuevo before dbTABLAS.Clone fills it
        ' from this instance.
        dbTABLAS.Clone(Me, tabla, w)
        Return w
    End Function

#End Region

#Region "Metodos"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "listado"
        End Get
    End Property

    Private Shared ReadOnly Property prefijo As String
        Get
            ' The first letter of the table name, "l", is used as the table alias, giving "FROM
            ' listado l" in every SELECT here.
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Retornar un array con las columnas de la tabla
    ''' </summary>
    ''' <param name="esPrimary">Retornar las columnas que son primary key</param>
    ''' <param name="esAutoIncrement">Retornar las columnas que son auto increment</param>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            ' The final True is passed on each time; callers use misColumnas(True) to get only the
            ' primary key columns.
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of listado)
        Using cmd As New MySqlCommand
            Dim l As New List(Of listado)
            With cmd
                ' There is no WHERE clause, so every row of the table is loaded.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, l)
            End With
            Return l
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of listado))
        ' An empty result leaves the list empty instead of returning Nothing.
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim fila As New listado
                CargarFila(row, fila)
                Lista.Add(fila)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As listado)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBylistado(ByVal id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' The WHERE clause joins each primary key column as "col=?col". Only ?id is bound
                ' below, which matches the placeholder when the key column is id.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " &
                        String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' Only the first matching row is copied. If no row matches, this instance keeps
                ' the values it already had.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Crear un nuevo registro
    ''' </summary>
    ''' <returns>Retornar el Id del nuevo registro</returns>
    Public Function Insert(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' The new id is stored on the object so that later Update calls and the lazy lists use it.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Inserta un nuevo registro o Actualiza el existente
    ''' </summary>
    ''' <returns>Retornar el Id (nuevo o sin cambio)</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                                 Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim liId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. Otherwise the current id is kept and returned, for
        ' example 12 stays 12 when an existing row is updated.
        If liId > 0 Then id = liId
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#Region "Listados"
#Region "Por Llave(s)"
    Public Shared Function FillListByNombre(ByVal nombre As String, ByRef _Conexion As MySqlConnection) As List(Of listado)
        Using cmd As New MySqlCommand
            Dim l As New List(Of listado)
            With cmd
                ' Filters by exact name through a bound parameter, so several rows can come back.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                        " WHERE nombre=?nombre"
                .Parameters.AddWithValue("?nombre", nombre)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, l)
            End With
            Return l
        End Using
    End Function

#End Region
#End Region

    Public Shared Function EjecutarConsulta(ByVal _listado As listado, ByRef _Conexion As MySqlConnection) As DataTable
        Try
            Using cmd As New MySqlCommand
                With cmd
                    .CommandText = _listado.sentencia & vbCrLf
                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dr As New DataTable

                    'Reemplazar parámetros
                    For Each p In _listado.lstListadoParametro
                        ' A parameter that has a value first has every one of its condition
                        ' identifiers replaced by the condition text, so the value placeholders
                        ' inside those conditions exist before the value is applied.
                        If p.vValor IsNot Nothing Then
                            For Each c In p.lstListadoCondicion
                                .CommandText = .CommandText.Replace(c.identificador, c.condicion)
                            Next

                            ' Integer lists are written straight into the SQL as a comma list, for
                            ' example {3, 5} replaces the parameter name with "3,5", for use
                            ' inside IN (...).
                            If p.vValor.GetType = GetType(List(Of Integer)) Then
                                Dim src As String = String.Join(",", CType(p.vValor, List(Of Integer)))
                                .CommandText = .CommandText.Replace(p.nombre, src)
                            ElseIf p.vValor.GetType = GetType(List(Of Object)) Then
                                ' Each item is turned into a string, escaped and quoted, so {"a",
                                ' "b"} becomes 'a','b'.
                                Dim src As String = String.Join(",", CType(p.vValor, List(Of Object)).Select(Function(x) $"'{MySqlHelper.EscapeString(Convert.ToString(x))}'"))
                                .CommandText = .CommandText.Replace(p.nombre, src)
                            ElseIf p.tipo = "NUMERO" AndAlso IsNumeric(p.vValor) Then
                                .Parameters.AddWithValue("?" & p.nombre, CDec(p.vValor))
                            Else
                                .Parameters.AddWithValue("?" & p.nombre, p.vValor)
                            End If
                        Else
                            ' With no value, the optional conditions are removed by replacing
                            ' their identifiers with an empty string, which drops that filter. A
                            ' parameter with no value and no conditions is required, so it raises
                            ' an error.
                            If p.lstListadoCondicion.Count > 0 Then
                                For Each c In p.lstListadoCondicion
                                    .CommandText = .CommandText.Replace(c.identificador, "")
                                Next
                            Else
                                Throw New Exception("No se indicó el valor del parámetro " & p.nombre)
                            End If
                        End If
                    Next

                    ' The fill runs only after every parameter has been handled, because each pass
                    ' can still change CommandText.
                    da.Fill(Dr)
                    Return Dr
                End With
            End Using
        Catch ex As Exception
            ' Any failure, including a missing parameter value, is rethrown with a general
            ' message. Only the original message text is kept, not the original exception.
            Throw New Exception("No se pudo ejecutar el reporte. Consulte con el Administrador del Sistema." & vbCrLf & vbCrLf &
                                "Detalle:" & vbCrLf &
                                ex.Message)
        End Try
    End Function

#End Region
End Class
