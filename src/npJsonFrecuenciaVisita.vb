' Carries a list of weekday visit schedules, each with a type string and a user id, and
' round-trips it through Newtonsoft JSON. FromJson deserializes into a temporary instance and
' copies writable public properties onto this one by reflection, swallowing any exception.
Imports System.Reflection
Imports Newtonsoft.Json

Public Class npJsonFrecuenciaVisita
    <JsonIgnore>
    Public Const TIPO_REPARTIDOR = "REPARTIDOR"
    <JsonIgnore>
    Public Const TIPO_PREVENTISTA = "PREVENTISTA"
    ''' <summary>
    ''' Backing field for lstFrecuenciaVisitas; it may hold Nothing, but the getter replaces that
    ''' with an empty list.
    ''' </summary>
    Private _lstFrecuenciaVisitas As List(Of FrecuenciaVisitas)

    Public Sub New()
    End Sub
    Public Sub New(json As String)
        If Not String.IsNullOrWhiteSpace(json) Then
            Me.FromJson(json)
        End If
    End Sub

    Public Sub FromJson(json As String)
        Try
            Dim objeto As npJsonFrecuenciaVisita = JsonConvert.DeserializeObject(Of npJsonFrecuenciaVisita)(json)
            For Each prop As PropertyInfo In GetType(npJsonFrecuenciaVisita).GetProperties
                If prop.CanWrite Then
                    ' The only writable public property is lstFrecuenciaVisitas, so this assigns
                    ' the list deserialized into the temporary instance to this one.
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
            Return ""
        End Try
    End Function

    Public Property lstFrecuenciaVisitas As List(Of FrecuenciaVisitas)
        Get
            ' Created on first read, so callers and the serializer never see Nothing. A Nothing
            ' assigned through the setter is replaced on the next read, so such an instance
            ' serializes its list as [].
            If _lstFrecuenciaVisitas Is Nothing Then _lstFrecuenciaVisitas = New List(Of FrecuenciaVisitas)
            Return _lstFrecuenciaVisitas
        End Get
        Set(value As List(Of FrecuenciaVisitas))
            _lstFrecuenciaVisitas = value
        End Set
    End Property

    Public Class FrecuenciaVisitas
        Public Property tipo As String
        Public Property lunes As Boolean
        Public Property martes As Boolean
        Public Property miercoles As Boolean
        Public Property jueves As Boolean
        Public Property viernes As Boolean
        Public Property sabado As Boolean
        ''' <summary>
        ''' Starts at 0 when the JSON supplies no value.
        ''' </summary>
        Public Property usuario_id As Integer = 0
    End Class
End Class
