''' <summary>
''' MD5 digest of a string, as used by AddOnMD5 in modKey1.
''' </summary>
Public Class clsMD5

    ''' <summary>
    ''' Returns the digest of the string's bytes in the system ANSI code page as 32 lower-case hex
    ''' digits, for example "900150983cd24fb0d6963f7d28e17f72" for "abc".
    ''' </summary>
    Public Function CalculateMD5(ByVal sText As String) As String
        Dim oMD5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Dim bHash() As Byte
        Dim sResult As New System.Text.StringBuilder(32)

        If sText Is Nothing Then sText = ""
        bHash = oMD5.ComputeHash(System.Text.Encoding.Default.GetBytes(sText))
        For Each b As Byte In bHash
            sResult.Append(b.ToString("x2"))
        Next
        oMD5.Dispose()

        CalculateMD5 = sResult.ToString

    End Function

End Class
