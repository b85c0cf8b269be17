''' <summary>
''' Loads the export files under Data, which the build copies beside the test assembly.
''' </summary>
Friend Module TestData
    Public Function PathOf(fileName As String) As String
        Return Path.Combine(AppContext.BaseDirectory, "Data", fileName)
    End Function

    Public Function Load(fileName As String) As FhxDocument
        Return FhxLoader.Load(PathOf(fileName))
    End Function

    Public Function Find(document As FhxDocument, identifier As String) As FhxObject
        Return document.Objects.Single(Function(o) o.Identifier = identifier)
    End Function
End Module
