' Reads column metadata from MySQL's information_schema.COLUMNS and turns each result row into a
' dbCOLUMNS object. FillList builds its query from the shared CAMPOS list, fills a DataTable
' through a MySqlDataAdapter and passes it to CargarLista. CargarLista calls CargarFila once per
' row, and CargarFila copies each field, turning database NULLs into "" or 0. FillByCOLUMNS also
' uses CargarFila, but loads the first matching row into the current instance. getDefaultValue
' maps a .NET type to its placeholder value, and Clone copies the instance's values into a new
' object.
Imports MySql.Data.MySqlClient

Public Class dbCOLUMNS
    Public Property TABLE_CATALOG As String = ""
    Public Property TABLE_SCHEMA As String = ""
    Public Property TABLE_NAME As String = ""
    Public Property COLUMN_NAME As String = ""
    Public Property ORDINAL_POSITION As Integer = 0
    Public Property COLUMN_DEFAULT As String = ""
    Public Property IS_NULLABLE As String = ""
    Public Property DATA_TYPE As String = ""
    Public Property CHARACTER_MAXIMUM_LENGTH As ULong = 0
    Public Property CHARACTER_OCTET_LENGTH As ULong = 0
    Public Property NUMERIC_PRECISION As Integer = 0
    Public Property NUMERIC_SCALE As Integer = 0
    Public Property CHARACTER_SET_NAME As String = ""
    Public Property COLLATION_NAME As String = ""
    Public Property COLUMN_TYPE As String = ""
    Public Property COLUMN_KEY As String = ""
    Public Property EXTRA As String = ""
    Public Property PRIVILEGES As String = ""
    Public Property COLUMN_COMMENT As String = ""

    ''' <summary>
    ''' No loader in this class sets this property, so it keeps the Char default until a caller
    ''' assigns it. Clone carries it over.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Both queries use this list with the alias C, so they return exactly the column names
    ''' CargarFila reads. A new property needs its name here, a block in CargarFila and a line in
    ''' Clone, or it will stay at its initial value.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "C.TABLE_CATALOG,C.TABLE_SCHEMA,C.TABLE_NAME,C.COLUMN_NAME,C.ORDINAL_POSITION," &
                "C.COLUMN_DEFAULT,C.IS_NULLABLE,C.DATA_TYPE,C.CHARACTER_MAXIMUM_LENGTH,C.CHARACTER_OCTET_LENGTH," &
                "C.NUMERIC_PRECISION,C.NUMERIC_SCALE,C.CHARACTER_SET_NAME,C.COLLATION_NAME,C.COLUMN_TYPE," &
                "C.COLUMN_KEY,C.EXTRA,C.PRIVILEGES,C.COLUMN_COMMENT"
        End Get
    End Property
    ''' <summary>
    ''' The value that stands for "no value" in a property of the given type: 1900-01-01 for a date,
    ''' "" for text, 0 for a number, Nothing for a nullable or other reference type. dbTABLAS gives it
    ''' to a NULL column on load and writes it back as NULL where the column allows NULL.
    ''' </summary>
    Public Shared Function getDefaultValue(tipo As Type) As Object
        ' Dates are checked before the general value-type branch, because Activator would
        ' otherwise return Date.MinValue instead of 1900-01-01.
        If tipo Is GetType(Date) Then Return New Date(1900, 1, 1)
        If tipo Is GetType(String) Then Return ""
        ' A non-nullable value type gets its zero instance: Integer gives 0 and Boolean gives
        ' False. A Nullable(Of Integer) fails the GetUnderlyingType test and falls through to
        ' Nothing.
        If tipo.IsValueType AndAlso Nullable.GetUnderlyingType(tipo) Is Nothing Then Return Activator.CreateInstance(tipo)
        Return Nothing
    End Function
    ''' <summary>
    ''' Every property is a String or a value type, so this field-by-field copy gives a clone that
    ''' shares nothing changeable with the source.
    ''' </summary>
    Public Function Clone() As dbCOLUMNS
        Dim clon As New dbCOLUMNS
        clon.TABLE_CATALOG = Me.TABLE_CATALOG
        clon.TABLE_SCHEMA = Me.TABLE_SCHEMA
        clon.TABLE_NAME = Me.TABLE_NAME
        clon.COLUMN_NAME = Me.COLUMN_NAME
        clon.ORDINAL_POSITION = Me.ORDINAL_POSITION
        clon.COLUMN_DEFAULT = Me.COLUMN_DEFAULT
        clon.IS_NULLABLE = Me.IS_NULLABLE
        clon.DATA_TYPE = Me.DATA_TYPE
        clon.CHARACTER_MAXIMUM_LENGTH = Me.CHARACTER_MAXIMUM_LENGTH
        clon.CHARACTER_OCTET_LENGTH = Me.CHARACTER_OCTET_LENGTH
        clon.NUMERIC_PRECISION = Me.NUMERIC_PRECISION
        clon.NUMERIC_SCALE = Me.NUMERIC_SCALE
        clon.CHARACTER_SET_NAME = Me.CHARACTER_SET_NAME
        clon.COLLATION_NAME = Me.COLLATION_NAME
        clon.COLUMN_TYPE = Me.COLUMN_TYPE
        clon.COLUMN_KEY = Me.COLUMN_KEY
        clon.EXTRA = Me.EXTRA
        clon.PRIVILEGES = Me.PRIVILEGES
        clon.COLUMN_COMMENT = Me.COLUMN_COMMENT
        clon.EstadoFila = Me.EstadoFila
        Return clon
    End Function
    ''' <summary>
    ''' The connection is passed ByRef but never reassigned here. An empty result gives an empty
    ''' list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection, Optional baseDatos As String = Nothing) As List(Of dbCOLUMNS)
        Using objComando As New MySqlCommand
            Dim Lista As New List(Of dbCOLUMNS)
            ' The query has no ORDER BY, so rows arrive in the server's order. Callers that need
            ' column order should sort on ORDINAL_POSITION.
            objComando.CommandText = "SELECT " & CAMPOS & " FROM information_schema.COLUMNS C WHERE TABLE_SCHEMA=?baseDatos"
            ' Only the database given, else the current session database, is listed. Surrounding
            ' spaces in its name are dropped before matching.
            objComando.Parameters.AddWithValue("?baseDatos", If(baseDatos, ClsVariablesSesion.Db).Trim)
            objComando.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(objComando)
            Dim dt As New DataTable
            ' DbDataAdapter.Fill opens a closed connection and closes it again afterwards. A
            ' connection that is already open is left open.
            adapter.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Objects are appended to the list the caller passes in. An empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of dbCOLUMNS))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim Objeto As New dbCOLUMNS
                CargarFila(row, Objeto)
                Lista.Add(Objeto)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL value becomes "" for text or 0 for numbers. Other values are assigned through VB's
    ''' implicit conversion from the boxed field. For example, information_schema reports NULL
    ''' NUMERIC_PRECISION for a text column, which loads as 0, and NULL COLUMN_DEFAULT, which loads
    ''' as "", the same as an empty-string default. Any exception is swallowed. A failing conversion
    ''' therefore leaves that field and all later fields at their earlier values, and the partly
    ''' filled object is still returned or added to the list.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As dbCOLUMNS)
        Try
            If Fila("TABLE_CATALOG") IsNot DBNull.Value Then
                O.TABLE_CATALOG = Fila("TABLE_CATALOG")
            Else : O.TABLE_CATALOG = ""
            End If
            If Fila("TABLE_SCHEMA") IsNot DBNull.Value Then
                O.TABLE_SCHEMA = Fila("TABLE_SCHEMA")
            Else : O.TABLE_SCHEMA = ""
            End If
            If Fila("TABLE_NAME") IsNot DBNull.Value Then
                O.TABLE_NAME = Fila("TABLE_NAME")
            Else : O.TABLE_NAME = ""
            End If
            If Fila("COLUMN_NAME") IsNot DBNull.Value Then
                O.COLUMN_NAME = Fila("COLUMN_NAME")
            Else : O.COLUMN_NAME = ""
            End If
            If Fila("ORDINAL_POSITION") IsNot DBNull.Value Then
                O.ORDINAL_POSITION = Fila("ORDINAL_POSITION")
            Else : O.ORDINAL_POSITION = 0
            End If
            If Fila("COLUMN_DEFAULT") IsNot DBNull.Value Then
                O.COLUMN_DEFAULT = Fila("COLUMN_DEFAULT")
            Else : O.COLUMN_DEFAULT = ""
            End If
            If Fila("IS_NULLABLE") IsNot DBNull.Value Then
                O.IS_NULLABLE = Fila("IS_NULLABLE")
            Else : O.IS_NULLABLE = ""
            End If
            If Fila("DATA_TYPE") IsNot DBNull.Value Then
                O.DATA_TYPE = Fila("DATA_TYPE")
            Else : O.DATA_TYPE = ""
            End If
            ' The ULong type holds lengths beyond Integer range, such as those reported for the
            ' largest text types. An Integer property would throw on such a value, and the Catch
            ' below would hide that.
            If Fila("CHARACTER_MAXIMUM_LENGTH") IsNot DBNull.Value Then
                O.CHARACTER_MAXIMUM_LENGTH = Fila("CHARACTER_MAXIMUM_LENGTH")
            Else : O.CHARACTER_MAXIMUM_LENGTH = 0
            End If
            If Fila("CHARACTER_OCTET_LENGTH") IsNot DBNull.Value Then
                O.CHARACTER_OCTET_LENGTH = Fila("CHARACTER_OCTET_LENGTH")
            Else : O.CHARACTER_OCTET_LENGTH = 0
            End If
            If Fila("NUMERIC_PRECISION") IsNot DBNull.Value Then
                O.NUMERIC_PRECISION = Fila("NUMERIC_PRECISION")
            Else : O.NUMERIC_PRECISION = 0
            End If
            If Fila("NUMERIC_SCALE") IsNot DBNull.Value Then
                O.NUMERIC_SCALE = Fila("NUMERIC_SCALE")
            Else : O.NUMERIC_SCALE = 0
            End If
            If Fila("CHARACTER_SET_NAME") IsNot DBNull.Value Then
                O.CHARACTER_SET_NAME = Fila("CHARACTER_SET_NAME")
            Else : O.CHARACTER_SET_NAME = ""
            End If
            If Fila("COLLATION_NAME") IsNot DBNull.Value Then
                O.COLLATION_NAME = Fila("COLLATION_NAME")
            Else : O.COLLATION_NAME = ""
            End If
            If Fila("COLUMN_TYPE") IsNot DBNull.Value Then
                O.COLUMN_TYPE = Fila("COLUMN_TYPE")
            Else : O.COLUMN_TYPE = ""
            End If
            If Fila("COLUMN_KEY") IsNot DBNull.Value Then
                O.COLUMN_KEY = Fila("COLUMN_KEY")
            Else : O.COLUMN_KEY = ""
            End If
            If Fila("EXTRA") IsNot DBNull.Value Then
                O.EXTRA = Fila("EXTRA")
            Else : O.EXTRA = ""
            End If
            If Fila("PRIVILEGES") IsNot DBNull.Value Then
                O.PRIVILEGES = Fila("PRIVILEGES")
            Else : O.PRIVILEGES = ""
            End If
            If Fila("COLUMN_COMMENT") IsNot DBNull.Value Then
                O.COLUMN_COMMENT = Fila("COLUMN_COMMENT")
            Else : O.COLUMN_COMMENT = ""
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Queries a table named COLUMNS without a schema prefix, so MySQL resolves it in the
    ''' connection's current database. The row is selected by IDPRI.
    ''' </summary>
    Public Sub FillByCOLUMNS(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using objComando As New MySqlCommand
            objComando.CommandText = "SELECT " & CAMPOS & " FROM COLUMNS C WHERE IDPRI=?IDPRI"
            objComando.Connection = _Conexion
            objComando.Parameters.AddWithValue("?IDPRI", Id)
            Dim adapter As New MySqlDataAdapter(objComando)
            Dim dt As New DataTable
            adapter.Fill(dt)
            ' When no row matches, this instance keeps its current values. When several rows
            ' match, only the first is loaded.
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
End Class
