Imports System.Security.Cryptography
Imports System.Text

Namespace TELVIRIX
Module modCommon

#Region "MD5"

    ''' <summary>
    ''' Returns the MD5 digest of the UTF-8 bytes as lowercase hex, always 32 characters for the
    ''' 16-byte hash.
    ''' </summary>
    Public Function GetMd5Hash(input As String) As String

        Dim md5Hasher = MD5.Create()

        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte() = md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        For i As Integer = 0 To data.Length - 1
            ' "x2" pads each byte to two digits, so 0x0A becomes "0a" rather than "a".
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return sBuilder.ToString()

    End Function

    Public Function VerifyMd5Hash(input As String, hash As String) As Boolean

        ' Hash the input.
        Dim hashOfInput As String = GetMd5Hash(input)

        ' Create a StringComparer an compare the hashes.
        Dim comparer = StringComparer.OrdinalIgnoreCase

        ' Case is ignored so an uppercase hex hash still matches the lowercase output above.
        If comparer.Compare(hashOfInput, hash) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

    Public Function ReverseString(Value As String) As String

        Dim sb As New StringBuilder
        ' Reverses char by char, so "abc" gives "cba" and an empty string gives an empty string.
        For i As Integer = Value.Length - 1 To 0 Step -1
            sb.Append(Value.Chars(i))
        Next
        Return sb.ToString

    End Function
End Module
End Namespace
