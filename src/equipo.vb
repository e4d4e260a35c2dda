Imports MySql.Data.MySqlClient

''' <summary>
''' A piece of equipment (air conditioner and the like) that customers have through cliente_equipo;
''' equipo_estado records its readings.
''' </summary>
Public Class equipo
    Public Property id As Integer
    Public Property codigo As String
    Public Property marca As String
    Public Property modelo As String
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "equipo"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the first letter of the table name, and FillByequipo's SELECT depends
            ' on it.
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

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As equipo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' With no row of that id this object keeps its values.
    ''' </summary>
    Public Sub FillByequipo(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
                .Parameters.AddWithValue("?id", id)
                .Connection = _Conexion
                ' Fill opens a closed connection for the read and closes it again, while an open
                ' one is left open.
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' Only the first row is loaded; with no match the object keeps its values.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    Private _lstEquipoEstado As List(Of equipo_estado)
    Public Property lstEquipoEstado As List(Of equipo_estado)
        Get
            If _lstEquipoEstado Is Nothing Then
                _lstEquipoEstado = New List(Of equipo_estado)
                ' With id 0, no query runs, and the empty list is cached as the result.
                If id > 0 Then _lstEquipoEstado = equipo_estado.FillListByEquipo(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstEquipoEstado
        End Get
        Set(value As List(Of equipo_estado))
            _lstEquipoEstado = value
        End Set
    End Property

    ''' <summary>
    ''' The customer of the link to this equipment that has no baja; an empty cliente when none.
    ''' </summary>
    Public ReadOnly Property ClienteActivo As cliente
        Get
            ' The links are queried on every read. Find returns the first link not marked as
            ' dropped, in list order.
            Dim vinculo As cliente_equipo = cliente_equipo.FillListByEquipo(id, ClsVariablesSesion.Instancia.getConn).Find(Function(x) Not x.vDadoDeBaja)
            If vinculo Is Nothing Then Return New cliente
            Return vinculo.Cliente
        End Get
    End Property

    Public ReadOnly Property vCodigoMarcaModelo As String
        Get
            ' Trim only strips the outer spaces. Codigo "", marca "LG" and modelo "X1" give "LG
            ' X1", but an empty marca leaves two spaces in the middle.
            Return (codigo & " " & marca & " " & modelo).Trim
        End Get
    End Property

End Class
