' Builds a tree of nested brace blocks from text lines and returns the outermost nodes in source
' order. Parse walks the lines once, keeping a stack of open nodes. A line matching the header
' pattern becomes a pending node, which is attached under the stack top and pushed when an
' unquoted opening brace arrives. Further opening braces push synthetic "(BLOCK)" nodes, and
' closing braces pop nodes and record their 1-based end lines. TryCreateNode derives each node's
' type and identifier, and the brace helpers skip braces inside double quotes.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports ObdaVel.DeltaV.Fhx.Model

Public NotInheritable Class FhxNodeParser

    ''' <summary>
    ''' The header pattern is case-sensitive, so a line is a header only if its first non-blank
    ''' character is an uppercase letter; lines such as user=... or lone braces never create nodes.
    ''' </summary>
    Private Shared ReadOnly HeaderRegex As New Regex("^\s*(?<type>[A-Z][A-Z0-9_]*)\b(?<attributes>.*)$", RegexOptions.Compiled)
    Private Shared ReadOnly NameRegex As New Regex("\bNAME\s*=\s*""(?<value>[^""]*)""", RegexOptions.Compiled)
    Private Shared ReadOnly TagRegex As New Regex("\bTAG\s*=\s*""(?<value>[^""]*)""", RegexOptions.Compiled)
    ''' <summary>
    ''' The Direct patterns must match a whole line holding only NAME="..." or TAG="...", while
    ''' NameRegex and TagRegex find the assignment anywhere in a header's attributes.
    ''' </summary>
    Private Shared ReadOnly DirectNameRegex As New Regex("^\s*NAME\s*=\s*""(?<value>[^""]*)""\s*$", RegexOptions.Compiled)
    Private Shared ReadOnly DirectTagRegex As New Regex("^\s*TAG\s*=\s*""(?<value>[^""]*)""\s*$", RegexOptions.Compiled)
    Private Shared ReadOnly StepRegex As New Regex("\bSTEP\s*=\s*""(?<value>[^""]*)""", RegexOptions.Compiled)
    Private Shared ReadOnly TransitionRegex As New Regex("\bTRANSITION\s*=\s*""(?<value>[^""]*)""", RegexOptions.Compiled)

    Private Sub New()
    End Sub

    Public Shared Function Parse(lines As IReadOnlyList(Of String)) As List(Of FhxNode)
        Dim roots As New List(Of FhxNode)()
        ' The stack runs from the outermost to the innermost open node; headerTopLevel is a header
        ' waiting for its opening brace, which may sit on the same line or arrive after user= or
        ' lone "{" lines.
        Dim stack As New Stack(Of FhxNode)()
        Dim headerTopLevel As FhxNode = Nothing

        For index = 0 To lines.Count - 1
            Dim line = lines(index)
            Dim trimmedLine = line.Trim()
            If trimmedLine.Length = 0 Then
                Continue For
            End If

            ' A node with a blank identifier takes it from a later standalone NAME line, or else
            ' from a TAG line. Because this runs before brace handling, it names the innermost
            ' open node, which can be a synthetic block.
            If stack.Count > 0 AndAlso String.IsNullOrWhiteSpace(stack.Peek().Identifier) Then
                Dim directNameMatch = DirectNameRegex.Match(line)

                If directNameMatch.Success Then
                    stack.Peek().Identifier = directNameMatch.Groups("value").Value
                Else
                    Dim directTagMatch = DirectTagRegex.Match(line)

                    If directTagMatch.Success Then
                        stack.Peek().Identifier = directTagMatch.Groups("value").Value
                    End If
                End If
            End If

            Dim createdNode = TryCreateNode(line, index + 1)

            ' A pending header survives only "user=" lines, which mark it as top level, and lone
            ' "{" lines; any other line drops it, so a header followed by attribute lines never
            ' enters the tree.
            If createdNode IsNot Nothing Then
                headerTopLevel = createdNode
            ElseIf headerTopLevel IsNot Nothing AndAlso trimmedLine.StartsWith("user=", StringComparison.OrdinalIgnoreCase) Then
                headerTopLevel.IsTopLevelObject = True
            ElseIf trimmedLine <> "{" Then
                headerTopLevel = Nothing
            End If

            ' A line with "=" before its first unquoted "{" counts as a braced value: none of its
            ' braces are counted, and any pending header is dropped. The "=" search does not skip
            ' quoted text.
            If IsAssignmentWithBracedValue(line) Then
                headerTopLevel = Nothing
                Continue For
            End If

            Dim openCount = CountBraceOutsideQuotes(line, "{"c)

            ' The first opening brace consumes the pending header, and each further one pushes an
            ' empty "(BLOCK)" node; a pending header followed by "{ {" gives the header node with
            ' one open block child.
            If openCount > 0 AndAlso headerTopLevel IsNot Nothing Then
                Dim node = headerTopLevel

                If stack.Count > 0 Then
                    node.Parent = stack.Peek()
                    stack.Peek().Children.Add(node)
                Else
                    roots.Add(node)
                End If

                stack.Push(node)
                headerTopLevel = Nothing
                openCount -= 1
            End If

            For i = 1 To openCount
                Dim blockNode As New FhxNode() With {
                    .NodeType = "(BLOCK)",
                    .HeaderLine = String.Empty,
                    .StartLine = index + 1
                }

                If stack.Count > 0 Then
                    blockNode.Parent = stack.Peek()
                    stack.Peek().Children.Add(blockNode)
                Else
                    roots.Add(blockNode)
                End If

                stack.Push(blockNode)
            Next

            ' Closes are counted after opens, so "{ }" on one line opens and closes a node there;
            ' closes beyond the open nodes are ignored.
            Dim closeCount = CountBraceOutsideQuotes(line, "}"c)

            For i = 1 To closeCount
                If stack.Count = 0 Then
                    Exit For
                End If

                stack.Pop().EndLine = index + 1
            Next
        Next

        ' Nodes still open at the end take the last line number as their end line.
        While stack.Count > 0
            stack.Pop().EndLine = lines.Count
        End While

        Return roots
    End Function

    Private Shared Function TryCreateNode(line As String, lineNumber As Integer) As FhxNode
        Dim match = HeaderRegex.Match(line)
        If Not match.Success Then
            Return Nothing
        End If

        Dim nodeType = match.Groups("type").Value
        Dim attributes = match.Groups("attributes").Value
        ' A type token followed by "=" is an assignment such as NAME = "x", not a header.
        If attributes.TrimStart().StartsWith("="c) Then
            Return Nothing
        End If

        Dim identifier As String = Nothing
        Dim nameMatch = NameRegex.Match(attributes)

        If nameMatch.Success Then
            identifier = nameMatch.Groups("value").Value
        Else
            Dim tagMatch = TagRegex.Match(attributes)

            If tagMatch.Success Then
                identifier = tagMatch.Groups("value").Value
            End If
        End If

        ' Connection headers without a non-blank NAME or TAG take step->transition, so STEP="S1"
        ' TRANSITION="T1" gives "S1->T1"; if either one is missing, the identifier stays blank.
        If String.IsNullOrWhiteSpace(identifier) AndAlso (String.Equals(nodeType, "STEP_TRANSITION_CONNECTION", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(nodeType, "TRANSITION_STEP_CONNECTION", StringComparison.OrdinalIgnoreCase)) Then
            Dim stepMatch = StepRegex.Match(attributes)
            Dim transitionMatch = TransitionRegex.Match(attributes)

            If stepMatch.Success AndAlso transitionMatch.Success Then
                identifier = stepMatch.Groups("value").Value & "->" & transitionMatch.Groups("value").Value
            End If
        End If

        Return New FhxNode() With {
            .NodeType = nodeType,
            .Identifier = identifier,
            .HeaderLine = line,
            .StartLine = lineNumber
        }
    End Function

    ''' <summary>
    ''' Each double quote toggles the quoted state, so in DESC="a{b" { only the last brace counts,
    ''' giving 1.
    ''' </summary>
    Private Shared Function CountBraceOutsideQuotes(text As String, brace As Char) As Integer
        Dim count = 0
        Dim inQuotes = False

        For Each ch In text
            If ch = """"c Then
                inQuotes = Not inQuotes
            ElseIf Not inQuotes AndAlso ch = brace Then
                count += 1
            End If
        Next

        Return count
    End Function

    Private Shared Function IsAssignmentWithBracedValue(line As String) As Boolean
        If String.IsNullOrWhiteSpace(line) Then
            Return False
        End If

        Dim equalsIndex = line.IndexOf("="c)

        If equalsIndex <= 0 Then
            Return False
        End If

        Dim braceIndex = FindBraceOutsideQuotes(line, "{"c)

        If braceIndex < 0 Then
            Return False
        End If

        Return equalsIndex < braceIndex
    End Function

    Private Shared Function FindBraceOutsideQuotes(text As String, brace As Char) As Integer
        Dim inQuotes = False

        For index = 0 To text.Length - 1
            Dim ch = text(index)

            If ch = """"c Then
                inQuotes = Not inQuotes
            ElseIf Not inQuotes AndAlso ch = brace Then
                Return index
            End If
        Next

        Return -1
    End Function

End Class
