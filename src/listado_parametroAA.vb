' Maps listado_parametro to the table of the same name and hands column handling, row loading and
' writes to dbTABLAS, passing the table name each time. The select functions build SQL from
' CAMPOS, the table name and a one-letter alias, fill a DataTable through MySqlDataAdapter and
' turn each row into an object with CargarFila. Insert and InsertUpdate copy the key returned by
' dbTABLAS back into id. Extra settings such as visibility, ordering and an alternate default are
' read and written by name through an adicional helper bound to this instance. Condition-derived
' values come from lstListadoCondicion and skip rows whose EstadoFila is D.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports Newtonsoft
Imports Newtonsoft.Json

Partial Public Class listado_parametro

#Region "Comandos DataBase"

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "listado_parametro"
        End Get
    End Property

    ''' <summary>
    ''' First letter of the table name, placed after the table in each FROM clause, so
    ''' "listado_parametro" gives "l".
    ''' </summary>
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' FillBylistado_parametro passes True for esPrimary to get the primary-key column names used
    ''' in its WHERE clause.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Nullable(Of Boolean) = Nothing, Optional esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' _adicional is already created by its field initializer before dbTABLAS.Nuevo runs with this
    ''' table name.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    'Se clona el Objeto
    Public Function Clone() As listado_parametro
        ' The copy is a freshly constructed instance, so it gets its own adicional helper bound to
        ' itself rather than to the source.
        Dim Obj = New listado_parametro
        dbTABLAS.Clone(Me, tabla, Obj)
        Return Obj
    End Function


#Region "Select"

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of listado_parametro)
        Dim Lista = New List(Of listado_parametro)

        Using Comm As New MySqlCommand
            With Comm
                ' There is no WHERE clause, so every row of the table is returned. An empty table
                ' yields an empty list, not Nothing.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion

                Dim Da = New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
        End Using

        Return Lista
    End Function

    Public Shared Function FillListByListado(listado_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of listado_parametro)
        Dim Lista = New List(Of listado_parametro)

        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The listado_id is bound as a command parameter rather than concatenated into the
                ' SQL text.
                .CommandText &= "WHERE listado_id = ?listado_id"
                .Parameters.AddWithValue("?listado_id", listado_id)
                .Connection = _Conexion
                Dim Da = New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
        End Using

        Return Lista
    End Function

    ''' <summary>
    ''' Appends to the list passed in, one new object per row in table order. The Count check only
    ''' skips the loop.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of listado_parametro))
        If (Dt.Rows.Count > 0) Then
            For Each oFila As DataRow In Dt.Rows
                Dim Obj As New listado_parametro()
                CargarFila(oFila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As listado_parametro)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBylistado_parametro(id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                ' Each primary-key column appears as col=?col, joined by commas. Only ?id is bound
                ' below, so this works when the primary key is the single id column.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)

                Dim Da = New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' Only the first returned row is loaded into this instance. When no row matches,
                ' the object keeps its current values.
                If (Dt.Rows.Count > 0) Then
                    CargarFila(Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region "Insert"

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Whatever dbTABLAS.Insert returns becomes the new id, including a zero or negative
        ' result.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

#End Region

#Region "Update"

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

#End Region

#Region "InsertUpdate"

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim res = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. For example, a call on id 15 that returns 0 keeps
        ' and returns 15.
        If res > 0 Then
            id = res
        End If
        Return id
    End Function

#End Region

#Region "Delete"

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

#Region "Funciones Adicionales do VB"

    Private _vValor As Object
    Public Property vValor() As Object
        Get
            Return _vValor
        End Get
        Set(value As Object)
            _vValor = value
        End Set
    End Property

    ''' <summary>
    ''' Bound to this instance when it is created, so each getAdicional or setAdicional call works
    ''' on this parameter's own extras.
    ''' </summary>
    Private _adicional As adicional = New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales
    End Function

#End Region

#Region "Propias Dataware"

    Shared ReadOnly Property vNombreAdicDefectoOtro() As String
        Get
            Return "defecto_otro"
        End Get
    End Property

    Shared ReadOnly Property vNombreAdicVisible() As String
        Get
            Return "visible"
        End Get
    End Property

    Shared ReadOnly Property vNombreAdicOrden() As String
        Get
            Return "orden"
        End Get
    End Property

    ReadOnly Property vDefectoOtroAdic() As String
        Get
            Return getAdicional(vNombreAdicDefectoOtro)
        End Get
    End Property

    Property vVisibleAdic() As Boolean
        Get
            ' Only the exact text "1" counts as visible. A missing value or any other text reads
            ' as False, and the setter writes "1" or "0".
            Return "1" = getAdicional(vNombreAdicVisible)
        End Get
        Set(value As Boolean)
            setAdicional(vNombreAdicVisible, IIf(value, "1", "0"))
        End Set
    End Property

    Property vOrdenAdic() As Integer
        Get
            Dim os = getAdicional(vNombreAdicOrden)
            ' Non-numeric or missing text gives 0. Numeric text is converted implicitly to Integer
            ' on return.
            If IsNumeric(os) Then
                Return os
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdicOrden, CStr(value))
        End Set
    End Property

    ReadOnly Property vObligatorio() As Boolean
        Get
            ' True when no live condition exists. Conditions with EstadoFila D are ignored, so a
            ' parameter with no conditions, or only deleted ones, reads as True.
            Return Not lstListadoCondicion.Exists(Function(x) x.EstadoFila <> "D")
        End Get
    End Property

    Public ReadOnly Property vCondiciones() As String
        Get
            Dim separador As String = " | "
            ' Joins live conditions as "identificador = condicion" separated by " | "; for
            ' example, two conditions give "A = x | A1 = y". With no live conditions the result is
            ' an empty string.
            Return String.Join(separador, lstListadoCondicion.FindAll(Function(x) x.EstadoFila <> "D").Select(Function(x) x.identificador & " = " & x.condicion))
        End Get

    End Property

    ''' <summary>
    ''' The suffix starts at the number of live conditions and skips any suffix a live condition
    ''' already uses. For a base "X", successive new conditions get
    ''' "X", "X1", "X2". Deleted conditions are not counted.
    ''' </summary>
    Public Function NuevoIdentificadorCondicion() As String
        Dim idt As String = listado_condicion.getIdentificador(nombre)
        Dim lst = lstListadoCondicion.FindAll(Function(x) x.EstadoFila <> "D").ToList
        If lst.Count > 0 Then
            ' Counting starts at the number of live conditions. For example, live X and X1 give n
            ' = 2, and X2 is returned if free, otherwise n moves on to 3.
            Dim n As Integer = lst.Count
            While lst.Exists(Function(x) x.identificador = idt & n)
                n += 1
            End While
            Return idt & n
        End If

        Return idt
    End Function
#End Region

End Class
