''' <summary>
''' Checks that ReadLines chooses the decoding from the bytes: UTF-16 when a byte order mark is
''' present, single-byte text when there is none.
''' </summary>
Public Class FhxFileReaderTests

    <Fact>
    Public Sub ReadLines_DecodesUtf16WithByteOrderMarkAndJoinsWrappedQuotedValues()
        Dim filePath = Path.GetTempFileName()
        Try
            ' The value closes on the first line and reopens after a tab on the second, and the
            ' joined line keeps neither those quotes nor the tab.
            File.WriteAllText(filePath, "DESCRIPTION=""first half""" & vbCrLf & vbTab & """ second half""" & vbCrLf & "END", New Text.UnicodeEncoding(False, True))

            Assert.Equal({"DESCRIPTION=""first half second half""", "END"}, FhxFileReader.ReadLines(filePath))
        Finally
            File.Delete(filePath)
        End Try
    End Sub

    <Fact>
    Public Sub ReadLines_DecodesWindows1252WithoutByteOrderMark()
        Dim filePath = Path.GetTempFileName()
        Try
            File.WriteAllBytes(filePath, Text.Encoding.Latin1.GetBytes("DESCRIPTION=""Température""" & vbCrLf & "END"))

            Assert.Equal({"DESCRIPTION=""Température""", "END"}, FhxFileReader.ReadLines(filePath))
        Finally
            File.Delete(filePath)
        End Try
    End Sub

End Class
