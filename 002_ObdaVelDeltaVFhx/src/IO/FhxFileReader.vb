Imports System.IO
Imports System.Text

Namespace IO
Public NotInheritable Class FhxFileReader

    Private Sub New()
    End Sub

    Public Shared Function ReadLines(filePath As String) As String()
        Try
            ' A byte-order mark picks the encoding; without one the reader decodes as UTF-8 and throws
            ' on bytes that are not UTF-8.
            Using reader As New StreamReader(filePath, New UTF8Encoding(False, True), True)
                Return SplitToLines(NormalizeFhxText(reader.ReadToEnd()))
            End Using
        Catch
            ' Fall back to explicit encoding detection for broken BOM cases.
        End Try

        ' Code page 1252 is not built into .NET 8, so GetEncoding(1252) throws without this
        ' registration.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        Dim encodings As Encoding() = {
            New UTF8Encoding(False, True),
            Encoding.GetEncoding(1252),
            Encoding.Unicode
        }
        Dim bytes = File.ReadAllBytes(filePath)

        ' Candidates are tried in order; the first one whose decoding does not throw wins. Windows-1252
        ' decodes any byte, so UTF-16 LE after it is not reached.
        For Each candidateEncoding In encodings
            Try
                Return SplitToLines(NormalizeFhxText(candidateEncoding.GetString(bytes)))
            Catch
            End Try
        Next

        Throw New InvalidDataException("Unable to decode file with UTF BOM, UTF-8, UTF-16 LE, or Windows-1252.")
    End Function

    Private Shared Function SplitToLines(text As String) As String()
        ' Lone CR and CRLF both become LF, so each line ending yields exactly one entry.
        text = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Return text.Split({vbLf}, StringSplitOptions.None)
    End Function

    Private Shared Function NormalizeFhxText(text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return text
        End If

        ' A wrapped quoted value ends in quote, newline, tab, quote; removing those rejoins it,
        ' e.g. "ab"+CRLF+TAB+"cd" becomes "abcd".
        text = text.Replace("""" & vbCrLf & vbTab & """", String.Empty)
        text = text.Replace("""" & vbLf & vbTab & """", String.Empty)
        Return text
    End Function

End Class
End Namespace
