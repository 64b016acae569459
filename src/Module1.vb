''' <summary>
''' Holds the updater's shared helpers: random strings drawn from a character set, timestamped lines
''' appended to Update.log beside the executable, the UI culture taken from a registry value or else
''' the current UI culture, and AES decryption in Crypto. ErrorToLog routes exceptions through
''' WriteToLog, and ReadTranslation depends on GetCurrLanguage, so a stored registry language
''' overrides the system one.
''' </summary>
Module Module1
    Friend strings As List(Of String)
    Friend FilesUploaded As Integer = 0
    Friend CharsToLogin0 As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
    Dim RandomGen As New Random

    Friend Function GetRandomString(ByVal Length As Integer, ByVal Chars As String) As String
        Dim sb As New System.Text.StringBuilder(Length)
        For i = 1 To Length
            ' Next(n) returns 0 to n-1, so each character is a uniform pick; a Length below 1
            ' gives an empty string, and an empty Chars throws.
            sb.Append(Chars(RandomGen.Next(Chars.Length)))
        Next
        Return sb.ToString
    End Function

    Friend Sub ErrorToLog(ByVal ex As Exception, Optional ByVal Info As String = "")
        WriteToLog(ex.ToString & " " & Info)
    End Sub

    Friend Sub WriteToLog(ByVal Text As String)
        ' Write failures are swallowed so that logging never raises into its caller.
        Try
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\Update.log", Now & " " & Text & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    Friend Function GetCurrLanguage() As String
        ' GetValue returns Nothing when the key is absent and "" when only the value is absent, so
        ' both cases fall back to the current UI culture.
        Dim Language As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\EldaTor", "Language", "")
        If String.IsNullOrEmpty(Language) Then Language = Globalization.CultureInfo.CurrentUICulture.Name
        Return Language
    End Function

    Friend Sub ReadTranslation(ByVal Form As Form)
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(GetCurrLanguage())
    End Sub
End Module

Public Class Crypto
    Friend Shared ReadOnly Key() As Byte = System.Text.Encoding.ASCII.GetBytes("EldaTor.Update.K")
    Friend Shared ReadOnly IV() As Byte = System.Text.Encoding.ASCII.GetBytes("EldaTor.Update.V")

    Public Function Decrypt(ByVal Text As String) As String
        Dim Buff(Text.Length - 1) As Byte
        For i = 0 To Text.Length - 1
            ' Each character stands for one ciphertext byte.
            Buff(i) = Asc(Text(i))
        Next
        Using Aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            ' Both ASCII strings are 16 bytes, giving AES-128 in the default CBC mode with PKCS7
            ' padding; input that is not a whole number of blocks, or has bad padding, throws.
            Return System.Text.Encoding.UTF8.GetString(Aes.CreateDecryptor(Key, IV).TransformFinalBlock(Buff, 0, Buff.Length))
        End Using
    End Function
End Class
