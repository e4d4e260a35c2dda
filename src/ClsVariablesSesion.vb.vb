' Converts between plain strings and SecureString. ConvertToString copies the secure contents into
' unmanaged memory and builds a managed string from that buffer, then zeroes and frees the buffer
' in Finally. ConvertToSecureString appends each character in turn and seals the result as
' read-only.
Imports System.Security

Partial Public Class ClsVariablesSesion

#Region "Secure String"

    Public Shared Function ConvertToString(ByVal value As SecureString) As String
        Dim valuePtr As IntPtr = IntPtr.Zero
        Try
            valuePtr = System.Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(value)
            Return System.Runtime.InteropServices.Marshal.PtrToStringUni(valuePtr)
        Finally
            System.Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(valuePtr)
        End Try
    End Function

    Public Shared Function ConvertToSecureString(ByVal value As String) As SecureString
        Dim str As New SecureString()
        Dim chrs As Char() = value.ToCharArray()
        For Each ch As Char In chrs
            str.AppendChar(ch)
        Next
        str.MakeReadOnly()
        Return str
    End Function

#End Region

End Class
