Imports System.IO
Imports System.Text

''' <summary>
''' Text and byte helpers shared by the jobs: Base64 in UTF-8, whole-file text and byte joins.
''' </summary>
Public Class Decoder

    Public Shared Function ConvertStringToBase64(ByVal content As String) As String
        If content Is Nothing Then Return String.Empty
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(content))
    End Function

    Public Shared Function ConvertBase64ToString(ByVal content As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(content))
    End Function

    Public Shared Sub SaveStringToFile(ByVal fileName As String, ByVal content As String)
        File.WriteAllText(fileName, content, Encoding.UTF8)
    End Sub

    Public Shared Function ReadStringFromFile(ByVal fileName As String) As String
        Return File.ReadAllText(fileName, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' The second array follows the first, e.g. a block followed by its MD5.
    ''' </summary>
    Public Shared Function ConcatenateTwoBytesArray(ByVal first() As Byte, ByVal second() As Byte) As Byte()
        Dim result(first.Length + second.Length - 1) As Byte
        Buffer.BlockCopy(first, 0, result, 0, first.Length)
        Buffer.BlockCopy(second, 0, result, first.Length, second.Length)
        Return result
    End Function

End Class
