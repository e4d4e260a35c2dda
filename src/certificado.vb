Imports MySql.Data.MySqlClient

''' <summary>
''' Certificate that the system keeps on file.
''' </summary>
Public Class certificado
    Public Property id As Integer
    Public Property nombre As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "certificado"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the table name's first letter, "c" for "certificado".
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of certificado)
        ' Every certificate, unfiltered and unordered; the Using disposes the command after Leer
        ' has built the list.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of certificado)
        Return dbTABLAS.Leer(Of certificado)(tabla, cmd)
    End Function

End Class
