' Bundles a list of ranges and a list of general equipment states, filled either from the given
' lists or from JSON.
Imports Newtonsoft.Json

Public Class npJsonListasEquiposAire
    Public Property lstRango As List(Of npJsonRango)
    Public Property lstEstadoGeneralEquipo As List(Of npJsonEstadoGeneralEquipo)

    Public Sub New()

    End Sub
    Public Sub New(lstRango As List(Of npJsonRango), lstEstadoGeneralEquipo As List(Of npJsonEstadoGeneralEquipo))
        Me.lstRango = lstRango
        Me.lstEstadoGeneralEquipo = lstEstadoGeneralEquipo
    End Sub
    Public Sub New(json As String)
        If Not String.IsNullOrWhiteSpace(json) Then
            Me.FromJson(json)
        End If
    End Sub
    Public Sub FromJson(json As String)
        Try
            ' The JSON is parsed twice, once per list. A list absent from the JSON becomes
            ' Nothing. If the first parse throws, both lists keep their previous values.
            Me.lstRango = JsonConvert.DeserializeObject(Of npJsonListasEquiposAire)(json).lstRango
            Me.lstEstadoGeneralEquipo = JsonConvert.DeserializeObject(Of npJsonListasEquiposAire)(json).lstEstadoGeneralEquipo
        Catch ex As Exception

        End Try
    End Sub
End Class
