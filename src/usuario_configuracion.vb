' Loads and saves one configuration record per user and form in the usuario_configuracion MySQL
' table, with free-form settings packed into a single comma-separated text field.
' GetPorUsuarioForm fills an instance from the first matching row, or returns an unsaved one
' holding only the user id and form name. GetValor and SetValor then read and rewrite the packed
' settings through LeerPares, and Insert or Update persist the object through dbTABLAS. Column
' lists, row loading and initial values all come from dbTABLAS, keyed on the table name.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data

''' <summary>
''' Entidad configuración por usuario y formulario.
''' - Campo base: adicionales (texto largo "clave=valor,clave2=valor2")
''' </summary>

Public Class usuario_configuracion


#Region "Mis campos"
    Private _id As Int32
    Property id() As Int32
        Set(ByVal Value As Int32)
            _id = Value
        End Set
        Get
            Return _id
        End Get
    End Property

    Private _nombre_form As String
    Property nombre_form() As String
        Set(ByVal Value As String)
            _nombre_form = Value
        End Set
        Get
            Return _nombre_form
        End Get
    End Property

    Private _adicionales As String
    Property adicionales() As String
        Set(ByVal Value As String)
            _adicionales = Value
        End Set
        Get
            Return _adicionales
        End Get
    End Property

    Private _usuario_id As Int32
    Property usuario_id() As Int32
        Set(ByVal Value As Int32)
            _usuario_id = Value
        End Set
        Get
            Return _usuario_id
        End Get
    End Property

    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
        Get
            Return _EstadoFila
        End Get
    End Property
#End Region

#Region "Parametros obligatorios para DBTablas"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "usuario_configuracion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The table name's first letter serves as the SQL alias in the query below, giving "u"
            ' here.
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Nullable(Of Boolean) = Nothing, Optional esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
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
        ' Runs before any object initializer, so values set in a With block afterwards replace
        ' whatever Nuevo assigned.
        modEntities.dbTABLAS.Nuevo(Me, tabla)
    End Sub

#End Region

#Region "Getters"

    ''' <summary>
    ''' Obtiene (o crea en memoria) la configuración de un usuario para un formulario dado.
    ''' No inserta automáticamente: devuelve objeto cargado o vacío.
    ''' </summary>
    Public Shared Function GetPorUsuarioForm(usuarioId As Int32, nombreForm As String,
                                             ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) _
                                             As usuario_configuracion
        ' If no row matches, this object is returned with the id left by Nuevo, and the caller
        ' must choose Insert rather than Update.
        Dim cfg As New usuario_configuracion With {
            .usuario_id = usuarioId,
            .nombre_form = nombreForm
        }

        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            With Comm
                ' Only the constant table name and alias are concatenated, while user values go
                ' through parameters. ORDER BY id LIMIT 1 picks the lowest id when several rows
                ' share a user and form.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo &
                               " WHERE " & prefijo & ".usuario_id=?usuario_id" &
                               " AND " & prefijo & ".nombre_form=?nombre_form" &
                               " ORDER BY " & prefijo & ".id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("?usuario_id", usuarioId)
                .Parameters.AddWithValue("?nombre_form", nombreForm)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim dt As New DataTable
                ' The adapter opens the connection if it is closed and closes it again afterwards,
                ' and leaves an already open connection open.
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ' Overwrites the fields from the row, including id, which a later Update
                    ' relies on.
                    dbTABLAS.CargarFila(cfg, tabla, dt.Rows(0))
                End If
            End With
        End Using

        Return cfg
    End Function

    ''' <summary>
    ''' Devuelve el valor de una clave dentro del campo adicionales.
    ''' Formato: "clave=valor,clave2=valor2"
    ''' </summary>
    Public Function GetValor(clave As String) As String
        Dim pares = LeerPares()
        For Each par In pares
            ' Keys match case-insensitively and the first match wins. With adicionales
            ' "Ancho=300", GetValor("ancho") returns "300", and an absent key returns an empty
            ' string.
            If par.Key.Equals(clave, StringComparison.OrdinalIgnoreCase) Then
                Return par.Value
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Establece (o elimina si valor está vacío) una clave dentro del campo adicionales.
    ''' </summary>
    Public Sub SetValor(clave As String, valor As String)
        Dim pares As List(Of KeyValuePair(Of String, String)) =
            LeerPares().Where(Function(x) Not x.Key.Equals(clave, StringComparison.OrdinalIgnoreCase)).ToList()
        If Not String.IsNullOrWhiteSpace(valor) Then
            pares.Add(New KeyValuePair(Of String, String)(clave, valor))
        End If
        ' Only the in-memory field changes, so Update or Insert is needed to store it.
        adicionales = String.Join(",", pares.Select(Function(x) x.Key & "=" & x.Value))
    End Sub

    Private Function LeerPares() As List(Of KeyValuePair(Of String, String))
        Dim lista As New List(Of KeyValuePair(Of String, String))
        If String.IsNullOrWhiteSpace(adicionales) Then Return lista
        For Each seg In adicionales.Split(","c)
            Dim idx = seg.IndexOf("="c)
            ' Segments with no "=" or starting with "=" are skipped. The value keeps everything
            ' after the first "=", so "k=a=b" yields key "k" and value "a=b", both trimmed.
            If idx > 0 Then
                lista.Add(New KeyValuePair(Of String, String)(seg.Substring(0, idx).Trim(), seg.Substring(idx + 1).Trim()))
            End If
        Next
        Return lista
    End Function

#End Region

#Region "Métodos de asignacion"
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        ' Storing the returned key lets a later Update on this instance target the new row.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
#End Region

End Class
