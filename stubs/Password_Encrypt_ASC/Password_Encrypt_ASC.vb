' Stand-in for the maker's password library (Password_Encrypt_ASC.dll), which can't be had here.
' Its own scheme: the stored text is each character's ASCII code in three digits, so
' "065098099049050051" is "Abc123".

Public Class Password_Encrypt_ASC

    ''' <summary>
    ''' Turns a stored password into the one the user types. Throws on text it can't read.
    ''' </summary>
    Public Function get_password_ASC(ByVal stored As String) As String
        If stored.Length Mod 3 <> 0 Then
            Throw New FormatException("The stored password is not in groups of three digits.")
        End If
        Dim result As New System.Text.StringBuilder(stored.Length \ 3)
        For i As Integer = 0 To stored.Length - 1 Step 3
            result.Append(ChrW(Integer.Parse(stored.Substring(i, 3), Globalization.NumberStyles.None)))
        Next
        Return result.ToString()
    End Function

End Class
