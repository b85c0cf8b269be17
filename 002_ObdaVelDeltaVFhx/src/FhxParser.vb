' Turns the lines of an FHX export into an FhxDocument whose objects carry header fields, revision
' metadata, a line span and references. Parse takes a line as an object header only when it is an
' upper-case type plus KEY=value pairs and the next line starts with user=. ParseObjectHeader
' reads both of those lines. FindBlockEndIndex then sets EndLine by brace matching, and only after
' that can ParseReferences scan StartLine through EndLine and the EXPRESSION strings. Nested
' headed blocks become objects of their own, yet their lines also lie inside every enclosing span,
' so their references are recorded on the enclosing objects too.
Imports System.Globalization
Imports System.Text.RegularExpressions

Imports ObdaVel.DeltaV.Fhx.Model

''' <summary>
''' Parses FHX documents into the structured FHX model.
''' </summary>
Public Class FhxParser
    ''' <summary>
    ''' The whole line must be one upper-case word followed only by KEY=value pairs, quoted or bare.
    ''' For example, MODULE_CLASS NAME="X" CATEGORY="Y" matches, while a line with a lower-case word
    ''' or a separate trailing brace does not.
    ''' </summary>
    Private Const SectionStartRegex As String = "^[A-Z0-9_]+(?:\s+[A-Z0-9_]+=(?:""[^""]*""|[^""\s]+))*\s*$"
    Private Shared ReadOnly _rxHeader As New Regex(SectionStartRegex, RegexOptions.Compiled)

    ' capture just the object type from the line start
    Private Shared ReadOnly _rxType As New Regex("^([A-Z0-9_]+)\b", RegexOptions.Compiled)
    ''' <summary>
    ''' NAME, TAG and DBID need a non-empty quoted value. The leading word boundary stops UI_NAME=
    ''' from being read as NAME=, because the underscore is a word character.
    ''' </summary>
    Private Shared ReadOnly _rxName As New Regex("\bNAME=""([^""]+)""", RegexOptions.Compiled)
    Private Shared ReadOnly _rxTag As New Regex("\bTAG=""([^""]+)""", RegexOptions.Compiled)
    Private Shared ReadOnly _rxDbId As New Regex("\bDBID=""([^""]+)""", RegexOptions.Compiled)
    ''' <summary>
    ''' Unlike NAME, these two accept an empty quoted value, so CATEGORY="" still counts as found.
    ''' </summary>
    Private Shared ReadOnly _rxCategory As New Regex("\bCATEGORY=""([^""]*)""", RegexOptions.Compiled)
    Private Shared ReadOnly _rxPlantArea As New Regex("\bPLANT_AREA=""([^""]*)""", RegexOptions.Compiled)
    Private Shared ReadOnly _rxUserTime As New Regex("^\s*user=""([^""]+)""\s+time=(\d+)/\*\s*""([^""]+)""\s*\*/", RegexOptions.Compiled)
    Private Shared ReadOnly _rxFuncDefRef As New Regex("^\s*FUNCTION_BLOCK\b.*\bDEFINITION\s*=\s*""([^""]+)""", RegexOptions.Compiled)
    ''' <summary>
    ''' These three are case-insensitive and allow blanks around the equals sign, so one
    ''' FUNCTION_BLOCK line yields both its NAME and its DEFINITION wherever they sit on it.
    ''' </summary>
    Private Shared ReadOnly _rxFunctionBlockHeader As New Regex("^\s*FUNCTION_BLOCK\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _rxFunctionBlockName As New Regex("\bNAME\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _rxFunctionBlockDefinition As New Regex("\bDEFINITION\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Patterns anchored at line start need their keyword as the first non-blank token, so the same
    ''' keyword later in a line is not taken as a reference.
    ''' </summary>
    Private Shared ReadOnly _rxModuleRef As New Regex("^\s*MODULE_BLOCK\b.*\bMODULE\s*=\s*""([^""]+)""", RegexOptions.Compiled)
    Private Shared ReadOnly _rxRecipeStepDefRef As New Regex("^\s*STEP\b.*\bDEFINITION\s*=\s*""([^""]+)""", RegexOptions.Compiled)
    Private Shared ReadOnly _rxModuleClassRef As New Regex("\bMODULE_CLASS\s*=\s*""([^""]+)""", RegexOptions.Compiled)
    ''' <summary>
    ''' Group 2 holds a quoted value, possibly empty, and group 3 a bare run of non-blank
    ''' characters; callers take whichever group matched.
    ''' </summary>
    Private Shared ReadOnly _rxHeaderAttribute As New Regex("\b([A-Z0-9_]+)\s*=\s*(?:""([^""]*)""|([^\s]+))", RegexOptions.Compiled)
    Private Shared ReadOnly _rxAlarmPriorityRef As New Regex("^\s*PRIORITY_NAME\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _rxAlarmTypeRef As New Regex("^\s*ATYP\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' SET must be the line's first key, so a COMMAND_SET line does not match here and is caught by
    ''' the next pattern instead.
    ''' </summary>
    Private Shared ReadOnly _rxNamedSetRef As New Regex("^\s*SET\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _rxCommandSetRef As New Regex("^\s*COMMAND_SET\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' The match is lazy and single-line, so the capture runs across line breaks up to the next
    ''' double quote and a multi-line expression in the joined block comes back whole.
    ''' </summary>
    Private Shared ReadOnly _rxExpression As New Regex("\bEXPRESSION\s*=\s*""(?<expr>.*?)""", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ''' <summary>
    ''' Strips (* ... *) comments, even across lines, so set names inside them are ignored.
    ''' </summary>
    Private Shared ReadOnly _rxExpressionBlockComment As New Regex("\(\*.*?\*\)", RegexOptions.Singleline)
    ''' <summary>
    ''' Multiline makes ^ and $ work per line, so each line starting with REM is blanked to its end.
    ''' </summary>
    Private Shared ReadOnly _rxExpressionRemComment As New Regex("^\s*REM\b.*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    ''' <summary>
    ''' Captures the set part of a single-quoted SET:VALUE pair, so 'MYSET:OPEN' yields MYSET.
    ''' The set starts with no blank, so the gap between 'PARAM' := 'MYSET:OPEN' is not taken for a pair.
    ''' </summary>
    Private Shared ReadOnly _rxExpressionNamedSetRef As New Regex("'(?<set>[^':\s][^':\r\n]*):[^'\r\n]+'", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Requires whitespace between PHASE and CLASS and no blanks around its equals sign.
    ''' </summary>
    Private Shared ReadOnly _rxPhaseClassRef As New Regex("^\s*PHASE\s+CLASS=""([^""]+)""", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _rxEquipmentUnitClassRef As New Regex("^\s*EQUIPMENT_UNIT_CLASS\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Parses the specified FHX document.
    ''' </summary>
    Public Function Parse(filePath As String, lines As String()) As FhxDocument
        ' SourceLines keeps the caller's array, and every StartLine and EndLine is an index into
        ' it.
        Dim doc As New FhxDocument With {.FilePath = filePath, .SourceLines = lines}

        ' The loop stops one short of the end because a header needs a following user line; an
        ' array of fewer than two lines yields a document with no objects.
        For i As Integer = 0 To lines.Length - 2
            Dim line = lines(i)
            ' The line is trimmed so that an indented revision line still passes the ordinal user=
            ' test.
            Dim nextLine = lines(i + 1).TrimStart()
            ' START OF BLOCK MUST match:
            If _rxHeader.IsMatch(line) AndAlso nextLine.StartsWith("user=", StringComparison.Ordinal) Then
                Dim obj = ParseObjectHeader(lines, i, line, nextLine)
                If obj IsNot Nothing Then
                    ' EndLine must be set here, before ParseReferences, which reads lines
                    ' StartLine through EndLine.
                    obj.EndLine = FindBlockEndIndex(lines, i)

                    ParseReferences(lines, obj)

                    ' Objects are added in header order, so an outer object comes before the
                    ' objects nested in it.
                    doc.Objects.Add(obj)
                End If
            End If

        Next
        Return doc
    End Function

    ' returns an object or Nothing if we should skip it
    Private Function ParseObjectHeader(lines As String(),
                               startIndex As Integer,
                               line As String,
                               userLine As String) As FhxObject

        ' first just get the object type
        Dim mType = _rxType.Match(line)
        If Not mType.Success Then Return Nothing

        Dim obj As New FhxObject()
        obj.ObjectType = mType.Groups(1).Value
        obj.StartLine = startIndex
        obj.HeaderLine = line.TrimEnd()
        ' Every KEY=value pair on the header line is stored in HeaderAttributes under its
        ' upper-case key, with any surrounding quotes removed.
        For Each attrMatch As Match In _rxHeaderAttribute.Matches(line)
            Dim key As String = attrMatch.Groups(1).Value
            Dim value As String = If(attrMatch.Groups(2).Success,
                                     attrMatch.Groups(2).Value,
                                     attrMatch.Groups(3).Value)

            obj.HeaderAttributes(key) = value
        Next

        ' — optional attributes —
        Dim m As Match
        m = _rxName.Match(line)
        If m.Success Then obj.Name = m.Groups(1).Value
        m = _rxTag.Match(line)
        If m.Success Then obj.Tag = m.Groups(1).Value
        m = _rxDbId.Match(line)
        If m.Success Then obj.DbId = m.Groups(1).Value

        m = _rxCategory.Match(line)
        If m.Success Then obj.Category = m.Groups(1).Value
        m = _rxPlantArea.Match(line)
        If m.Success Then obj.PlantArea = m.Groups(1).Value


        ' When the header lacks CATEGORY or it is blank, up to seven following lines are searched,
        ' skipping the header and user lines. For a header at index 10 that means indices 12 to
        ' 18, clipped at the last line. A miss leaves Category as Nothing.
        If String.IsNullOrWhiteSpace(obj.Category) Then
            obj.Category = FindAttrInLookahead(lines, startIndex + 2, 6, "CATEGORY")
        End If

        ' — revision meta —
        Dim muser = _rxUserTime.Match(userLine)
        ' If the revision line does not fit the pattern, UserId, RevisionTime and ModifiedDate
        ' keep their defaults.
        If muser.Success Then
            obj.UserId = muser.Groups(1).Value
            Dim rev As Long
            ' A digit run too large for Long fails TryParse and leaves RevisionTime unset.
            If Long.TryParse(muser.Groups(2).Value, rev) Then obj.RevisionTime = rev
            Dim dt As Date
            ' The quoted text must be day-month-year with an English month abbreviation, because
            ' the format is exact and the culture invariant. Anything else leaves ModifiedDate
            ' unset.
            If Date.TryParseExact(muser.Groups(3).Value,
                              "dd-MMM-yyyy HH:mm:ss",
                              CultureInfo.InvariantCulture,
                              DateTimeStyles.None,
                              dt) Then
                obj.ModifiedDate = dt
            End If
        End If

        ' ——— try to attach a reference on this very line ———
        If obj.ObjectType = "MODULE_INSTANCE" Then
            ' try MODULE_CLASS="…"
            Dim mm = _rxModuleClassRef.Match(line)
            ' Only MODULE_INSTANCE objects get a module-class reference from their own header;
            ' ParseReferences later adds the ones found on MODULE_BLOCK lines.
            If mm.Success Then
                obj.References.Add(New FhxReference With {
        .ReferenceType = FhxReferenceType.ModuleClass,
        .Target = mm.Groups(1).Value
    })
            End If

        End If


        ' The unit class comes from a bare CLASS key collected by the attribute loop above.
        If obj.ObjectType = "BATCH_EQUIPMENT_UNIT_MODULE" Then
            Dim unitModuleClass As String = Nothing
            If obj.HeaderAttributes.TryGetValue("CLASS", unitModuleClass) AndAlso
               Not String.IsNullOrWhiteSpace(unitModuleClass) Then
                obj.References.Add(New FhxReference With {
            .ReferenceType = FhxReferenceType.UnitModuleClass,
            .Target = unitModuleClass
        })
            End If
        End If

        ' This runs last because it reads the Tag, Name, DbId and HeaderAttributes set above.
        obj.Identifier = DetermineIdentifier(obj)
        Return obj
    End Function


    ''' <summary>
    ''' Picks the display key. ALARM_ANNUNCIATION prefers a non-blank UI_NAME and MODULE and
    ''' MODULE_INSTANCE prefer TAG; every type then falls back to NAME, TAG and DBID in that order.
    ''' For a MODULE with TAG="FIC101" and NAME="LOOP1" the result is FIC101, while for other types
    ''' it is LOOP1. An object with none of these gets "(unnamed)", so identifiers need not be
    ''' unique.
    ''' </summary>
    Private Function DetermineIdentifier(obj As FhxObject) As String
        Select Case obj.ObjectType

            Case "ALARM_ANNUNCIATION"
                Dim uiName As String = Nothing
                If obj.HeaderAttributes.TryGetValue("UI_NAME", uiName) AndAlso
                   Not String.IsNullOrWhiteSpace(uiName) Then
                    Return uiName
                End If

            Case "MODULE", "MODULE_INSTANCE"
                ' For these object types, prefer TAG then NAME
                If Not String.IsNullOrWhiteSpace(obj.Tag) Then Return obj.Tag

        End Select

        ' fallback: NAME, then TAG, then DBID
        If Not String.IsNullOrWhiteSpace(obj.Name) Then Return obj.Name
        If Not String.IsNullOrWhiteSpace(obj.Tag) Then Return obj.Tag
        If Not String.IsNullOrWhiteSpace(obj.DbId) Then Return obj.DbId
        Return "(unnamed)"
    End Function

    ''' <summary>
    ''' Each line of the block is tested against every pattern independently, so one line can add
    ''' several references and a repeated line adds repeats; nothing here removes duplicates.
    ''' </summary>
    Private Sub ParseReferences(lines As String(), obj As FhxObject)
        ' scan every line in the block for references
        For ln = obj.StartLine To obj.EndLine
            Dim L = lines(ln)

            ' The case-insensitive header path finds NAME and DEFINITION anywhere on the line and
            ' records NAME as ReferenceName.
            If _rxFunctionBlockHeader.IsMatch(L) Then
                Dim nameMatch = _rxFunctionBlockName.Match(L)
                Dim definitionMatch = _rxFunctionBlockDefinition.Match(L)
                ' A FUNCTION_BLOCK line without DEFINITION adds nothing; one without NAME still
                ' adds a reference, with ReferenceName left as Nothing.
                If definitionMatch.Success Then
                    Dim referenceName As String = Nothing
                    If nameMatch.Success Then
                        referenceName = nameMatch.Groups(1).Value
                    End If

                    obj.References.Add(New FhxReference With {
                    .ReferenceType = FhxReferenceType.FunctionBlockDefinition,
                    .Target = definitionMatch.Groups(1).Value,
                    .ReferenceName = referenceName
                })
                End If
            Else
                Dim m = _rxFuncDefRef.Match(L)
                If m.Success Then
                    obj.References.Add(New FhxReference With {
                    .ReferenceType = FhxReferenceType.FunctionBlockDefinition,
                    .Target = m.Groups(1).Value
                })
                End If
            End If

            Dim mm = _rxModuleRef.Match(L)
            If mm.Success Then
                obj.References.Add(New FhxReference With {
    .ReferenceType = FhxReferenceType.ModuleClass,
    .Target = mm.Groups(1).Value
})
            End If

            Dim pm = _rxPhaseClassRef.Match(L)
            If pm.Success Then
                obj.References.Add(New FhxReference With {
.ReferenceType = FhxReferenceType.PhaseClass,
.Target = pm.Groups(1).Value
})
            End If

            ' Recipe step definitions and EQUIPMENT_UNIT_CLASS links are collected only inside
            ' BATCH_RECIPE objects; every other pattern applies to all object types.
            If obj.ObjectType = "BATCH_RECIPE" Then
                Dim rs = _rxRecipeStepDefRef.Match(L)
                If rs.Success Then
                    obj.References.Add(New FhxReference With {
                    .ReferenceType = FhxReferenceType.RecipeStepDefinition,
                    .Target = rs.Groups(1).Value
                })
                End If

                Dim eu = _rxEquipmentUnitClassRef.Match(L)
                If eu.Success Then
                    obj.References.Add(New FhxReference With {
    .ReferenceType = FhxReferenceType.UnitModuleClass,
    .Target = eu.Groups(1).Value
})
                End If
            End If
            Dim ap = _rxAlarmPriorityRef.Match(L)
            If ap.Success Then
                obj.References.Add(New FhxReference With {
                .ReferenceType = FhxReferenceType.AlarmPriority,
                .Target = ap.Groups(1).Value
            })
            End If

            Dim at = _rxAlarmTypeRef.Match(L)
            If at.Success Then
                obj.References.Add(New FhxReference With {
                .ReferenceType = FhxReferenceType.AlarmType,
                .Target = at.Groups(1).Value
            })
            End If
            Dim nsn = _rxNamedSetRef.Match(L)
            If nsn.Success Then
                obj.References.Add(New FhxReference With {
                .ReferenceType = FhxReferenceType.NamedSet,
                .Target = nsn.Groups(1).Value
            })
            End If
            ' COMMAND_SET values are recorded as NamedSet just like SET values, so both resolve
            ' against ENUMERATION_SET objects.
            Dim csn = _rxCommandSetRef.Match(L)
            If csn.Success Then
                obj.References.Add(New FhxReference With {
                .ReferenceType = FhxReferenceType.NamedSet,
                .Target = csn.Groups(1).Value
            })
            End If
        Next

        ' This runs after the line scan and adds NamedSet references found in EXPRESSION text,
        ' which the per-line patterns cannot see.
        ParseExpressionNamedSetReferences(lines, obj)
    End Sub

    ''' <summary>
    ''' Counts braces from the header line onward and returns the index of the line where depth
    ''' first returns to zero after an opening brace. Quote state carries across lines, so braces
    ''' inside a quoted string, even a multi-line one, are ignored. Take a header at 10 with its
    ''' brace on 11, a nested pair on 13 and the closing brace on 20: the result is 20. With no
    ''' opening brace, or braces that never balance, the header index is returned and the block is
    ''' just that line.
    ''' </summary>
    Private Function FindBlockEndIndex(lines As String(), headerIndex As Integer) As Integer
        Dim depth As Integer = 0
        Dim seenOpenBrace As Boolean = False
        Dim inString As Boolean = False

        ' Scan forward from the header line
        For idx As Integer = headerIndex To lines.Length - 1
            Dim text = lines(idx)

            For Each ch In text
                ' Toggle “we’re inside quotes” whenever we hit a double-quote
                If ch = """"c Then
                    inString = Not inString
                    Continue For
                End If

                ' Only count braces when NOT inside a quoted string
                If Not inString Then
                    If ch = "{"c Then
                        depth += 1
                        seenOpenBrace = True
                    ElseIf ch = "}"c Then
                        depth -= 1
                        ' Once we close the very first “{ ... }” in the header/object, we’re done
                        If seenOpenBrace AndAlso depth = 0 Then
                            Return idx
                        End If
                    End If
                End If
            Next
        Next

        ' Fallback: if something went wrong and we never balance out, treat the header line as the block end.
        Return headerIndex
    End Function

    ''' <summary>
    ''' Builds a KEY="value" pattern with the key escaped and returns the first value found,
    ''' possibly empty, in lines startIdx through startIdx+maxAhead. If startIdx lies past the last
    ''' line, the loop does not run and Nothing is returned.
    ''' </summary>
    Private Function FindAttrInLookahead(lines As String(),
                                 startIdx As Integer,
                                 maxAhead As Integer,
                                 key As String) As String

        Dim rx As New Regex($"\b{Regex.Escape(key)}=""([^""]*)""", RegexOptions.Compiled)
        Dim endIdx = Math.Min(lines.Length - 1, startIdx + maxAhead)
        For i = startIdx To endIdx
            Dim m = rx.Match(lines(i))
            If m.Success Then Return m.Groups(1).Value
        Next
        Return Nothing
    End Function

    Private Sub ParseExpressionNamedSetReferences(lines As String(), obj As FhxObject)
        ' Returns without adding anything when the object's span is missing or lies outside the
        ' array.
        If lines Is Nothing OrElse obj Is Nothing OrElse obj.StartLine < 0 OrElse obj.EndLine >= lines.Length OrElse obj.StartLine > obj.EndLine Then Return

        ' Joining with line breaks lets an EXPRESSION string that spans several lines match as
        ' one.
        Dim block = String.Join(vbCrLf, lines.Skip(obj.StartLine).Take(obj.EndLine - obj.StartLine + 1))

        For Each expressionMatch As Match In _rxExpression.Matches(block)
            Dim expression = expressionMatch.Groups("expr").Value
            ' Comments are removed before the pair search, so a SET:VALUE inside a comment adds no
            ' reference.
            expression = _rxExpressionBlockComment.Replace(expression, String.Empty)
            expression = _rxExpressionRemComment.Replace(expression, String.Empty)
            ' Duplicates are dropped case-insensitively within one expression only, so a set also
            ' found in another expression or by the line scan is added again. For example,
            ' 'VLV_STATES:OPEN' and 'vlv_states:CLOSED' in one expression give a single VLV_STATES
            ' reference.
            Dim seenTargets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each namedSetMatch As Match In _rxExpressionNamedSetRef.Matches(expression)
                Dim target = namedSetMatch.Groups("set").Value.Trim()

                If String.IsNullOrWhiteSpace(target) OrElse Not seenTargets.Add(target) Then Continue For

                obj.References.Add(New FhxReference With {
            .ReferenceType = FhxReferenceType.NamedSet,
            .Target = target
        })
            Next
        Next
    End Sub
End Class
