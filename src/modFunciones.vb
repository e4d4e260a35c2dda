Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

' The program's own helpers, outside the root namespace: files reach them as modFunciones
' (Imports modFunciones, modFunciones.FuncUtiles.X, FuncUtiles.X).
Namespace Global.modFunciones

    Public Module FuncUtiles

        ''' <summary>A key and its text, as in a list bound to a control.</summary>
        Public Class datoCadena
            Public Property id As String
            Public Property valor As String
            Public Sub New()
            End Sub
            Public Sub New(id As String, valor As String)
                Me.id = id
                Me.valor = valor
            End Sub
        End Class

        ''' <summary>A numeric key and its text.</summary>
        Public Class datoEntero
            Public Property id As Integer
            Public Property valor As String
        End Class

        ''' <summary>
        ''' The value padded to the width with the character, on the left (or on the right when
        ''' izquierda is False). A longer value is left as it is.
        ''' </summary>
        Public Function CerosAIzq(valor As String, largo As Integer, Optional caracter As String = "0", Optional izquierda As Boolean = True) As String
            Dim c = If(String.IsNullOrEmpty(caracter), "0"c, caracter(0))
            If valor Is Nothing Then valor = ""
            Return If(izquierda, valor.PadLeft(largo, c), valor.PadRight(largo, c))
        End Function

        ''' <summary>The first moment of the day: 00:00:00.</summary>
        Public Function FechaHoraDesdeInicio(fecha As Date) As Date
            Return fecha.Date
        End Function

        ''' <summary>The last second of the day: 23:59:59.</summary>
        Public Function FechaHoraHastaFin(fecha As Date) As Date
            Return fecha.Date.AddDays(1).AddSeconds(-1)
        End Function

        ''' <summary>The date that stands for "no date".</summary>
        Public Function cDefaultDateTime() As Date
            Return New Date(1900, 1, 1)
        End Function

        ''' <summary>The items joined by commas, for an IN (...) list: {3, 7} gives "3,7".</summary>
        Public Function ListaToString(Of T)(lista As IEnumerable(Of T)) As String
            Return String.Join(",", lista.Select(Function(i) Convert.ToString(i, CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>The MD5 of the text's UTF-8 bytes, in lower-case hexadecimal (as MySQL's MD5()).</summary>
        Public Function generarMD5(texto As String) As String
            Using md5 As MD5 = MD5.Create()
                Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(texto)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>
        ''' The amount, with two decimals, in a code a customer can't read at a glance: each digit
        ''' moved three places on (0 gives 3, 8 gives 1). 12.34 gives "45.67".
        ''' </summary>
        Public Function codJulioCesar(valor As Decimal) As String
            Return String.Concat(valor.ToString("0.00", CultureInfo.InvariantCulture).Select(
                                 Function(ch) If(Char.IsDigit(ch), ChrW(AscW("0"c) + (AscW(ch) - AscW("0"c) + 3) Mod 10), ch)))
        End Function

        ''' <summary>A number of hours as days and hours: 50 gives "2 días 2 horas", 5 gives "5 horas".</summary>
        Public Function FechasAmigables(horas As Integer, sufijo As String) As String
            Dim dias = horas \ 24
            Dim resto = horas Mod 24
            Dim partes As New List(Of String)
            If dias <> 0 Then partes.Add(dias & If(Math.Abs(dias) = 1, " día", " días"))
            If resto <> 0 OrElse dias = 0 Then partes.Add(resto & If(Math.Abs(resto) = 1, " hora", " horas"))
            Return String.Join(" ", partes) & sufijo
        End Function

        ''' <summary>True when the text has the form of a mail address (name@domain.tld).</summary>
        Public Function ValidateEmail(email As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(email) AndAlso Regex.IsMatch(email.Trim, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
        End Function

        ''' <summary>
        ''' Writes the text to carpeta\nombre+extension, in UTF-8 when no encoding is given. elegir,
        ''' filtro and abrir are not used: no dialog is shown and the file is not opened.
        ''' </summary>
        Public Sub CrearArchivoTxt(elegir As Boolean, filtro As String, carpeta As String, contenido As String, nombre As String, extension As String, codificacion As Encoding, abrir As Boolean)
            File.WriteAllText(Path.Combine(carpeta, nombre & extension), contenido, If(codificacion, Encoding.UTF8))
        End Sub

    End Module

    Public Module dbAtributos

        ''' <summary>
        ''' Marks a property as a column of its table, for the table layer. esLimpiarEspacios: the
        ''' text is written without leading and trailing spaces.
        ''' </summary>
        <AttributeUsage(AttributeTargets.Property)>
        Public Class dbCampo
            Inherits Attribute
            Public Property esPrimary As Boolean
            Public Property esAutoIncrement As Boolean
            Public Property esRequerido As Boolean
            Public Property esLimpiarEspacios As Boolean
            Public Property esNotNull As Boolean = True
        End Class

    End Module

End Namespace
