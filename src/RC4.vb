''' <summary>
''' RC4 stream cipher with a fixed key, used to keep stored passwords scrambled. It is symmetric:
''' the same call scrambles a clear password and unscrambles a scrambled one.
''' </summary>
Public Class RC4
    Private Const Key As String = "Syvoza.DataInterface"

    Public Function UnScramble(ByVal text As String, ByVal length As Integer) As String
        Dim s(255) As Integer
        Dim i As Integer, j As Integer, t As Integer
        For i = 0 To 255
            s(i) = i
        Next
        j = 0
        For i = 0 To 255
            j = (j + s(i) + AscW(Key(i Mod Key.Length))) And 255
            t = s(i) : s(i) = s(j) : s(j) = t
        Next

        Dim result As New System.Text.StringBuilder(length)
        i = 0 : j = 0
        For n As Integer = 0 To length - 1
            i = (i + 1) And 255
            j = (j + s(i)) And 255
            t = s(i) : s(i) = s(j) : s(j) = t
            result.Append(ChrW(AscW(text(n)) Xor s((s(i) + s(j)) And 255)))
        Next
        Return result.ToString()
    End Function
End Class
