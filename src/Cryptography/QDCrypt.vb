Namespace Cryptography
    ''' <summary>
    ''' The password cipher of the LF's INI file. Each printable character (space to "~") is shifted
    ''' back within that range by the character at the same place in a built-in key, chosen by key
    ''' number; other characters stay as they are. It works on the text as it stands, so any string
    ''' decrypts.
    ''' </summary>
    Public Class QDCrypt

        Private Shared ReadOnly BuiltInKeys() As String = {"q7Rv!x2L", "Hd9#pWm4", "Ts3kB8&eZ", "n5Yc@1uJf"}

        Public Function DecryptPassword(ByVal keyNo As Byte, ByVal value As String) As String
            Dim key As String = BuiltInKeys(keyNo Mod BuiltInKeys.Length)
            Dim result As New System.Text.StringBuilder(value.Length)
            For i As Integer = 0 To value.Length - 1
                Dim c As Integer = AscW(value(i))
                If c >= 32 AndAlso c <= 126 Then
                    c = (c - 32 - AscW(key(i Mod key.Length)) Mod 95 + 95) Mod 95 + 32
                End If
                result.Append(ChrW(c))
            Next
            Return result.ToString()
        End Function

    End Class
End Namespace
