Imports MySql.Data.MySqlClient

''' <summary>
''' One date on which a holiday (feriado) falls.
''' </summary>
Public Class feriado_linea
    Public Property id As Integer
    Public Property feriado_id As Integer
    Public Property fecha As Date

    Private Shared ReadOnly Property tabla As String
        Get
            Return "feriado_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the table name's first character, so "feriado_linea" gives "f" and
            ' queries read FROM feriado_linea f.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Each new instance is passed, with its table name, to dbTABLAS.Nuevo.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillListByFeriado(feriado_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of feriado_linea)
        ' Only rows of the given holiday are read, earliest fecha first; feriado_id goes in as a
        ' parameter rather than into the SQL text.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".feriado_id=?feriado_id ORDER BY " & prefijo & ".fecha", _Conexion)
            cmd.Parameters.AddWithValue("?feriado_id", feriado_id)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of feriado_linea)
        ' Reading and mapping the rows is left to dbTABLAS.Leer, keyed by the table name.
        Return dbTABLAS.Leer(Of feriado_linea)(tabla, cmd)
    End Function

End Class
