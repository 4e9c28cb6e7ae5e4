' Stand-in for the FarsiLibrary package, which no registry here serves: only the member that the
' price list calls.
Namespace Utils
    Public Class toFarsi

        ''' <summary>
        ''' Turns the digits 0-9 of the string into Persian digits (U+06F0 to U+06F9) and leaves
        ''' every other character as it is.
        ''' </summary>
        Public Shared Function Convert(ByVal str As String) As String
            Dim chars As Char() = str.ToCharArray()
            For k As Integer = 0 To chars.Length - 1
                If chars(k) >= "0"c AndAlso chars(k) <= "9"c Then chars(k) = ChrW(AscW(chars(k)) - AscW("0"c) + &H6F0)
            Next
            Return New String(chars)
        End Function

    End Class
End Namespace
