''' <summary>
''' Parses a two-object text into a tree of blocks and checks each node's comparison identifier, its
''' top-level flag, line span and parent link.
''' </summary>
Public Class FhxNodeParserTests

    <Fact>
    Public Sub Parse_BuildsTheBlockTree()
        Dim roots = FhxNodeParser.Parse({
            "MODULE_CLASS NAME=""MY_MC""",
            " user=""ALICE"" time=1/* ""16-Dec-2025 10:00:00"" */",
            "{",
            "  FUNCTION_BLOCK NAME=""FB1"" DEFINITION=""MY_FB""",
            "  {",
            "    RECTANGLE= { X=10 Y=20 H=30 W=40 }",
            "  }",
            "  ATTRIBUTE",
            "  {",
            "    NAME=""ATTR1""",
            "  }",
            "  STEP_TRANSITION_CONNECTION STEP=""S1"" TRANSITION=""T1""",
            "  {",
            "  }",
            "}",
            "MODULE TAG=""FIC-101""",
            "{",
            "}"
        })

        Assert.Equal({"MODULE_CLASS:MY_MC", "MODULE:FIC-101"}, roots.Select(Function(n) n.ComparisonIdentifier))
        Assert.Equal({True, False}, roots.Select(Function(n) n.IsTopLevelObject))
        Assert.Equal((1, 15), (roots(0).StartLine, roots(0).EndLine))

        Dim children = roots(0).Children
        ' ATTRIBUTE has no name on its header, so ATTR1 comes from the NAME line inside its
        ' braces, and the connection is named STEP->TRANSITION.
        Assert.Equal({"FUNCTION_BLOCK:FB1", "ATTRIBUTE:ATTR1", "STEP_TRANSITION_CONNECTION:S1->T1"}, children.Select(Function(n) n.ComparisonIdentifier))
        Assert.False(children(0).IsTopLevelObject)
        Assert.Empty(children(0).Children)
        Assert.Same(roots(0), children(2).Parent)
    End Sub

End Class
