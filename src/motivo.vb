Imports MySql.Data.MySqlClient

''' <summary>
''' Reason given on a communication line; pertenece tells whom it concerns.
''' </summary>
Public Class motivo
    Public Property id As Integer
    Public Property descripcion As String
    Public Property pertenece As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "motivo"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' Unlike the tables that ask dbTABLAS for their prefix, this one takes the first
            ' letter of the table name, "m", and FillList puts it after the table name as the
            ' query's alias.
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of motivo)
        ' There is no WHERE, so every motivo is read; the command is disposed once Leer has built
        ' the list.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of motivo)
        Return dbTABLAS.Leer(Of motivo)(tabla, cmd)
    End Function

End Class
