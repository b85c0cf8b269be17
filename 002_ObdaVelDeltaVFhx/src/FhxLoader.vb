Imports ObdaVel.DeltaV.Fhx.IO

Public NotInheritable Class FhxLoader

    ''' <summary>
    ''' The private constructor stops instances being created, so callers use the shared Load
    ''' function.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Load(filePath As String) As Model.FhxDocument
        Dim lines = FhxFileReader.ReadLines(filePath)
        Dim parser As New FhxParser()
        Dim document = parser.Parse(filePath, lines)

        ' Objects keep the path of their source file.
        For Each obj In document.Objects
            ' Replaces whatever path the parser set, so each object reports the exact path passed
            ' to Load.
            obj.SourceFilePath = filePath
        Next

        Return document
    End Function

End Class
