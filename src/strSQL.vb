''' <summary>
''' Pieces of SQL text that the queries are built with. ENTER ends a line of the command, so a
''' clause appended after a table alias cannot run into it.
''' </summary>
Public Module strSQL
    Public Const ENTER As String = vbCrLf
End Module
