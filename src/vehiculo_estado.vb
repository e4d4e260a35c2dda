Imports MySql.Data.MySqlClient

''' <summary>
''' A recorded state of a vehicle, that greetings (salutacion_linea) can refer to.
''' </summary>
Public Class vehiculo_estado
    Public Property id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Names the table in the SELECT and in the calls to dbTABLAS.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "vehiculo_estado"
        End Get
    End Property
    ''' <summary>
    ''' First letter of the table name ("v"), used as the alias that the WHERE clause qualifies id
    ''' with.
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
    ''' Set up through dbTABLAS.Nuevo with this table's name, like the other entity classes.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As vehiculo_estado)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' With no row of that id this object keeps its values.
    ''' </summary>
    Public Sub FillByvehiculo_estado(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' The text reads "SELECT <CAMPOS> FROM vehiculo_estado v WHERE v.id=?id", with the
                ' id sent as a parameter.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
                .Parameters.AddWithValue("?id", id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' Only the first matching row is copied into Me.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

End Class
