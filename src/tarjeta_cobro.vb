Imports MySql.Data.MySqlClient

''' <summary>
''' Collection plan of a card: instalments and how the collection date is worked out. tipo is one of
''' ClsEnumerados.lst_Tarjeta_Cuota_Tipo, read by pago_tarjeta.FechadeCobro.
''' </summary>
Public Class tarjeta_cobro

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "tarjeta_cobro"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo rather than from the name's first letter.
            ' Every query here uses it both after the table name and before ".id".
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Campos"
    Public Property id As Integer
    Public Property tarjeta_id As Integer
    Public Property plan As String
    Public Property cuota As Integer
    Public Property tipo As String
    Public Property pago_dias As Integer
    Public Property dia_cierre As Integer
    Public Property dia_cobro As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Relaciones"
    Private _Tarjeta As tarjeta
    Public Property Tarjeta As tarjeta
        Get
            ' The card is created and filled once, then cached. With tarjeta_id 0 or less no query
            ' runs and an empty tarjeta is kept, and FillBytarjeta leaves it empty when no row
            ' matches, so Tarjeta never returns Nothing. The load uses the session connection, not
            ' the one passed to FillList.
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                If tarjeta_id > 0 Then
                    _Tarjeta.FillBytarjeta(tarjeta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta
        End Get
        Set(value As tarjeta)
            _Tarjeta = value
        End Set
    End Property
#End Region

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cobro)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_cobro)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            ' Fill opens the connection itself if it is closed and closes it again afterward, so
            ' the caller may pass a closed connection.
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_cobro))
        ' Rows become objects in the order the query returns them; with no ORDER BY, that order is
        ' not fixed.
        For Each Fila As DataRow In Dt.Rows
            ' Each object runs its constructor, and with it dbTABLAS.Nuevo, before CargarFila
            ' writes the row's values over it.
            Dim O As New tarjeta_cobro
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_cobro)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBytarjeta_cobro(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When no row matches, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first row is loaded.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
