Imports System.Globalization
Imports System.Reflection
Imports modFunciones

''' <summary>
''' The extra values of an entity, held as "nombre=valor,nombre2=valor2" in the entity's adicionales
''' column (the format the database function sfGetAdicional reads); several values under one name
''' are joined by "|". Names match case aside. An entity with no adicionales member keeps the text
''' here, in memory only.
''' </summary>
Public Class adicional
    Private ReadOnly _duenio As Object
    Private ReadOnly _miembro As MemberInfo
    Private _texto As String = ""

    Public Sub New(duenio As Object)
        _duenio = duenio
        _miembro = duenio.GetType.GetMember("adicionales", MemberTypes.Property Or MemberTypes.Field,
                                            BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).FirstOrDefault()
    End Sub

    Private Property Texto As String
        Get
            Dim t As Object = _texto
            If TypeOf _miembro Is PropertyInfo Then t = DirectCast(_miembro, PropertyInfo).GetValue(_duenio, Nothing)
            If TypeOf _miembro Is FieldInfo Then t = DirectCast(_miembro, FieldInfo).GetValue(_duenio)
            Return If(t, "").ToString
        End Get
        Set(value As String)
            If TypeOf _miembro Is PropertyInfo Then
                DirectCast(_miembro, PropertyInfo).SetValue(_duenio, value, Nothing)
            ElseIf TypeOf _miembro Is FieldInfo Then
                DirectCast(_miembro, FieldInfo).SetValue(_duenio, value)
            Else
                _texto = value
            End If
        End Set
    End Property

    ''' <summary>Every name and its value (the values of a name still joined by "|"), in stored order.</summary>
    Public ReadOnly Property lstAdicionales As List(Of datoCadena)
        Get
            Dim lista As New List(Of datoCadena)
            For Each seg In Texto.Split(","c)
                Dim i = seg.IndexOf("="c)
                If i > 0 Then lista.Add(New datoCadena(seg.Substring(0, i).Trim, seg.Substring(i + 1).Trim))
            Next
            Return lista
        End Get
    End Property

    Public Function vLstNombresAdicionales() As List(Of String)
        Return lstAdicionales.Select(Function(d) d.id).ToList()
    End Function

    ''' <summary>The value under the name; "" when there is none.</summary>
    Public Function getAdicional(nombreAdicional As String) As String
        Dim d = lstAdicionales.FirstOrDefault(Function(a) String.Equals(a.id, nombreAdicional, StringComparison.OrdinalIgnoreCase))
        Return If(d Is Nothing, "", d.valor)
    End Function

    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return getAdicional(nombreAdicional).Split("|"c).Where(Function(v) v <> "").ToList()
    End Function

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return getAdicionales(nombreAdicional).Contains(unValor)
    End Function

    ''' <summary>Replaces the value under the name; an empty value removes the name.</summary>
    Public Sub setAdicional(nombreAdicional As String, valor As String)
        Dim lista = lstAdicionales.Where(Function(a) Not String.Equals(a.id, nombreAdicional, StringComparison.OrdinalIgnoreCase)).ToList()
        If Not String.IsNullOrWhiteSpace(valor) Then lista.Add(New datoCadena(nombreAdicional, valor.Trim))
        Texto = String.Join(",", lista.Select(Function(a) a.id & "=" & a.valor))
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores() As String)
        setAdicional(nombreAdicional, String.Join("|", valores))
    End Sub
    ''' <summary>An amount is stored with "." as decimal mark, whatever the culture.</summary>
    Public Sub setAdicional(nombreAdicional As String, valor As Decimal)
        setAdicional(nombreAdicional, valor.ToString(CultureInfo.InvariantCulture))
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores() As Decimal)
        setAdicional(nombreAdicional, valores.Select(Function(v) v.ToString(CultureInfo.InvariantCulture)).ToArray())
    End Sub
End Class
