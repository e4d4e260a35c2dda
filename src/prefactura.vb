Imports MySql.Data.MySqlClient

''' <summary>
''' A pre-invoice: the draft of an invoice (factura_id once invoiced), numbered nro_prefijo-nro, that a
''' customer communication (comunicacion_linea_id) may have raised. usuario_id and fechahora record who made
''' it; usuario_modificacion_id and fechahora_modificacion who changed it last.
''' </summary>
Public Class prefactura
    Public Property id As Integer
    Public Property nro_prefijo As Integer
    Public Property nro As Integer
    Public Property fechahora As Date
    Public Property usuario_id As Integer
    Public Property fechahora_modificacion As Date
    Public Property usuario_modificacion_id As Integer
    Public Property cliente_id As Integer
    Public Property sucursal_id As Integer
    Public Property factura_id As Integer
    Public Property comunicacion_linea_id As Integer
    Public Property observaciones As String
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "prefactura"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is "p", the first letter of the table name.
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

    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prefactura)
        ' Every pre-invoice tied to that invoice. With factura_id 0 it matches the rows that store
        ' 0, but not rows where the column is NULL.
        Return FillListBy("factura_id", factura_id, _Conexion)
    End Function

    Public Shared Function FillListByComunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prefactura)
        ' Every pre-invoice raised by that communication line; the same 0 and NULL rule applies as
        ' for factura_id.
        Return FillListBy("comunicacion_linea_id", comunicacion_linea_id, _Conexion)
    End Function

    ''' <summary>The rows whose column equals valor.</summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of prefactura)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of prefactura)
            With cmd
                ' columna is spliced into the SQL text, so only a column name belongs there;
                ' vbCrLf only breaks the line before WHERE.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE " & prefijo & "." & columna & "=?valor"
                .Parameters.AddWithValue("?valor", valor)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' Each row becomes a prefactura in the order the query returned them; with no rows
                ' the list stays empty.
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prefactura))
        For Each Fila As DataRow In Dt.Rows
            ' A new object for each row, so the list items share no state.
            Dim O As New prefactura
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prefactura)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' With no row of that id this object keeps its values.
    ''' </summary>
    Public Sub FillByprefactura(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListBy("id", id, _Conexion)
        ' The first match is copied into this object; with no match its values stay.
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Private _Cliente As cliente
    Public Property Cliente As cliente
        Get
            ' Loaded once and cached. With cliente_id 0 an empty cliente is cached. The setter
            ' lets a caller supply one and skip the query.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If cliente_id > 0 Then _Cliente.FillBycliente(cliente_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    Private _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                ' Looked up in the in-memory lst_Sucursal with no query. If no branch has that id,
                ' the empty sucursal made above is kept.
                Dim s As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                If s IsNot Nothing Then _Sucursal = s
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' The number as 0001-00000012.
    ''' </summary>
    Public ReadOnly Property v_PrefijoNro As String
        Get
            ' Example: nro_prefijo 1 and nro 12 give "0001-00000012". Longer numbers are not cut:
            ' a prefix of 12345 prints in full.
            Return nro_prefijo.ToString("0000") & "-" & nro.ToString("00000000")
        End Get
    End Property

    Private Shared Function UsuarioFecha(usuario_id As Integer, fecha As Date) As String
        ' The user comes from the in-memory lst_Usuario. With an unknown id, or id 0, the result
        ' is "" whatever the date.
        Dim u As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
        If u Is Nothing Then Return ""
        ' The user's ApeyNom, then the date as day/month/year and 24-hour hours:minutes.
        Return u.ApeyNom & " " & fecha.ToString("dd/MM/yyyy HH:mm")
    End Function
    Public ReadOnly Property vUsuarioFechaRegistra As String
        Get
            ' Who made the pre-invoice and when, taken from usuario_id and fechahora.
            Return UsuarioFecha(usuario_id, fechahora)
        End Get
    End Property
    ''' <summary>
    ''' Who changed the pre-invoice last and when; "" while it has not been changed.
    ''' </summary>
    Public ReadOnly Property vModificacionesUsuarioFecha As String
        Get
            Return UsuarioFecha(usuario_modificacion_id, fechahora_modificacion)
        End Get
    End Property

End Class
