' Holds one air-equipment record as plain properties that round-trip through Newtonsoft JSON. The
' string constructor hands non-blank input to FromJson, which deserializes into a temporary
' instance and copies each writable public property onto this one by reflection. FromJson swallows
' any exception, so properties not yet copied keep their earlier values. getJson serializes the
' current instance.
Imports System.Reflection
Imports Newtonsoft.Json

Public Class npJsonEquipoAire
    Public Property nroSerie As String = ""
    Public Property sector As String = ""
    Public Property consumo As String = ""
    Public Property rango As String = ""
    Public Property presionInicial As Decimal
    Public Property presionFinal As Decimal
    Public Property estadoEquipo As String = ""
    Public Property observaciones As String = ""

    Public Sub New()
    End Sub
    Public Sub New(json As String)
        If Not String.IsNullOrWhiteSpace(json) Then
            Me.FromJson(json)
        End If
    End Sub

    Public Sub FromJson(json As String)
        Try
            Dim objeto As npJsonEquipoAire = JsonConvert.DeserializeObject(Of npJsonEquipoAire)(json)
            For Each prop As PropertyInfo In GetType(npJsonEquipoAire).GetProperties
                If prop.CanWrite Then
                    prop.SetValue(Me, prop.GetValue(objeto))
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Function getJson() As String
        Try
            Dim Json = JsonConvert.SerializeObject(Me)
            Return Json
        Catch ex As Exception
            ' A serialization failure yields an empty string rather than an exception, so callers
            ' must treat "" as failure.
            Return ""
        End Try
    End Function

End Class
