''' <summary>
''' Exports chosen objects and checks that each one's source lines are written unchanged, each
''' followed by a blank line, with the objects it refers to placed before it. The second test mixes
''' objects from two documents and expects the same reference ordering.
''' </summary>
Public Class FhxExporterTests

    <Fact>
    Public Sub Export_WritesPickedObjectsVerbatimWithReferencedObjectsFirst()
        Dim library = TestData.Load("library.fhx")
        Dim outputPath = Path.GetTempFileName()
        Try
            Dim picked = {"FIC-101", "MY_MC", "MY_FB"}.Select(Function(name) TestData.Find(library, name)).ToList()
            FhxExporter.Export(library, picked, outputPath)

            ' Picked as FIC-101, MY_MC, MY_FB but expected as MY_FB, MY_MC, FIC-101, because
            ' FIC-101 refers to MY_MC and MY_MC refers to MY_FB.
            Dim expected = {"MY_FB", "MY_MC", "FIC-101"}.SelectMany(Function(name) ObjectLines(library, TestData.Find(library, name)))
            Assert.Equal(expected, File.ReadAllLines(outputPath))
        Finally
            File.Delete(outputPath)
        End Try

        ' An empty selection throws, and no file is created at the path deleted above.
        Assert.Throws(Of InvalidOperationException)(Sub() FhxExporter.Export(library, New List(Of FhxObject)(), outputPath))
        Assert.False(File.Exists(outputPath))
    End Sub

    <Fact>
    Public Sub Export_MergesDocumentsAndOrdersReferencesAcrossThem()
        Dim baseline = TestData.Load("library.fhx")
        Dim current = TestData.Load("library_v2.fhx")
        Dim outputPath = Path.GetTempFileName()
        Try
            FhxExporter.Export({
                New FhxExportItem With {.Document = baseline, .FhxObject = TestData.Find(baseline, "MY_MC"), .DocumentOrder = 0},
                New FhxExportItem With {.Document = current, .FhxObject = TestData.Find(current, "MY_FB"), .DocumentOrder = 1}
            }, outputPath)

            Dim expected = ObjectLines(current, TestData.Find(current, "MY_FB")).Concat(ObjectLines(baseline, TestData.Find(baseline, "MY_MC")))
            Assert.Equal(expected, File.ReadAllLines(outputPath))
        Finally
            File.Delete(outputPath)
        End Try
    End Sub

    Private Shared Function ObjectLines(document As FhxDocument, obj As FhxObject) As IEnumerable(Of String)
        ' The span includes EndLine, so StartLine 0 and EndLine 10 give 11 lines, then one blank
        ' separator.
        Return document.SourceLines.Skip(obj.StartLine).Take(obj.EndLine - obj.StartLine + 1).Append(String.Empty)
    End Function

End Class
