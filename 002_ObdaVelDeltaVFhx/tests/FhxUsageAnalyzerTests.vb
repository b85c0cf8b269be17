''' <summary>
''' Runs usage analysis over several exports and checks, per object, which objects refer to it,
''' whether it is a removal candidate, and which file is used when an object appears in two exports.
''' </summary>
Public Class FhxUsageAnalyzerTests

    <Fact>
    Public Sub Analyze_ReportsUsedAndUnusedCandidatesWithTheirUsers()
        Dim results = FhxUsageAnalyzer.Analyze({TestData.Load("library.fhx"), TestData.Load("recipes.fhx")})
        ' Users nested in a module class show as class / block name, while top-level users show by
        ' their own name.
        Dim usersOf = Function(identifier As String) results.Single(Function(r) r.FhxObject.Identifier = identifier).ReferencedBy.Select(Function(u) u.DisplayName)

        Assert.Equal({"MY_MC / FB1"}, usersOf("MY_FB"))
        Assert.Equal({"MY_MC / CALC1"}, usersOf("__0A1B2C3D_4E5F6071__"))
        Assert.Equal({"FIC-101"}, usersOf("MY_MC"))
        Assert.Equal({"OP_HEAT"}, usersOf("PH_HEAT"))
        Assert.Equal({"PROC_MAKE"}, usersOf("UP_HEAT"))

        Dim unused = results.Single(Function(r) r.FhxObject.Identifier = "OLD_FB")
        Assert.True(unused.IsCandidate)
        Assert.Equal("Unused", unused.Status)
        Assert.False(results.Single(Function(r) r.FhxObject.Identifier = "PROC_MAKE").IsCandidate)
        Assert.False(results.Single(Function(r) r.FhxObject.Identifier = "FIC-101").IsCandidate)
    End Sub

    <Fact>
    Public Sub Analyze_KeepsTheNewerRevisionOfAnObjectFoundInTwoDocuments()
        Dim results = FhxUsageAnalyzer.Analyze({TestData.Load("library.fhx"), TestData.Load("library_v2.fhx")})

        ' MY_FB is in both exports and the result comes from library_v2.fhx, while OLD_FB, found
        ' only in the first, keeps library.fhx.
        Assert.Equal("library_v2.fhx", results.Single(Function(r) r.FhxObject.Identifier = "MY_FB").SourceFile)
        Assert.Equal("library.fhx", results.Single(Function(r) r.FhxObject.Identifier = "OLD_FB").SourceFile)
    End Sub

End Class
