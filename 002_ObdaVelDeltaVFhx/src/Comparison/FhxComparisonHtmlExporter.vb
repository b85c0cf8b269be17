' Builds a standalone HTML report comparing a baseline and a current FHX document, then writes it
' to disk as UTF-8. Export counts the results by status for a summary table. For each result that
' is not Unchanged, sorted by object type and then identifier, it asks FhxObjectComparer for
' header-property, body-property and line differences and renders each through the private table
' writers. Every value taken from the documents or results passes through H before it enters the
' markup. Progress goes from 0 to 10, then up to 90 in proportion to the objects written, then 95
' and 100 around the file write.
Imports System.IO
Imports System.Net
Imports System.Text
Imports ObdaVel.DeltaV.Fhx.Model

Namespace Comparison

    Public NotInheritable Class FhxComparisonHtmlExporter

        ''' <summary>
        ''' The private constructor prevents instances, since the class exposes only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' All arguments are checked before any progress is reported or any file is touched, so an
        ''' invalid call throws with no side effects. The progress argument is optional, and every
        ''' Report call is guarded against Nothing.
        ''' </summary>
        Public Shared Sub Export(
            baselineDocument As FhxDocument,
            currentDocument As FhxDocument,
            results As IEnumerable(Of FhxComparisonResult),
            outputPath As String,
            Optional progress As IProgress(Of Integer) = Nothing)

            If baselineDocument Is Nothing Then Throw New ArgumentNullException(NameOf(baselineDocument))
            If currentDocument Is Nothing Then Throw New ArgumentNullException(NameOf(currentDocument))
            If results Is Nothing Then Throw New ArgumentNullException(NameOf(results))
            If String.IsNullOrWhiteSpace(outputPath) Then Throw New ArgumentException("Output path is required.", NameOf(outputPath))

            ' ------------------------------------------------------------
            ' Report start
            ' ------------------------------------------------------------
            If progress IsNot Nothing Then progress.Report(0)

            ' Materialising the results once lets the four status counts and the later filter work
            ' over the list instead of enumerating the caller's sequence again.
            Dim resultList = results.ToList()
            Dim addedCount = resultList.Count(Function(r) r.Status = FhxComparisonStatus.Added)
            Dim removedCount = resultList.Count(Function(r) r.Status = FhxComparisonStatus.Removed)
            Dim modifiedCount = resultList.Count(Function(r) r.Status = FhxComparisonStatus.Modified)
            Dim unchangedCount = resultList.Count(Function(r) r.Status = FhxComparisonStatus.Unchanged)

            Dim sb As New StringBuilder()
            sb.AppendLine("<!DOCTYPE html>")
            sb.AppendLine("<html>")
            sb.AppendLine("<head>")
            sb.AppendLine("<meta charset=""utf-8"">")
            sb.AppendLine("<title>DVCompare Report</title>")
            sb.AppendLine("<style>")
            sb.AppendLine("body{font-family:Segoe UI,Arial,sans-serif;font-size:14px;margin:24px;color:#222;}")
            sb.AppendLine("h1,h2,h3{color:#003366;}")
            sb.AppendLine("table{border-collapse:collapse;width:100%;margin-bottom:24px;}")
            sb.AppendLine("th,td{border:1px solid #ccc;padding:2px 6px;text-align:left;vertical-align:top;}")
            sb.AppendLine("th{background:#f0f0f0;}")
            sb.AppendLine(".added{background:#dff5df;}")
            sb.AppendLine(".removed{background:#ffdada;}")
            sb.AppendLine(".modified{background:#fff3cd;}")
            sb.AppendLine(".unchanged{color:#777;}")
            sb.AppendLine(".code{font-family:Consolas,'Courier New',monospace;white-space:pre-wrap;}")
            sb.AppendLine(".summary td:first-child{font-weight:bold;width:160px;}")
            sb.AppendLine(".property-table td:first-child{font-weight:600;}")
            sb.AppendLine(".definition-info{color:#666;margin:4px 0 12px 0;}")
            sb.AppendLine("</style>")
            sb.AppendLine("</head>")
            sb.AppendLine("<body>")
            sb.AppendLine("<h1>DVCompare Report</h1>")
            sb.AppendLine("<table class=""summary"">")

            ' Only the file name is shown, not the full path. A null FilePath gives null from
            ' Path.GetFileName, which H renders as an empty cell.
            AddSummaryRow(sb, "Baseline", Path.GetFileName(baselineDocument.FilePath))
            AddSummaryRow(sb, "Current", Path.GetFileName(currentDocument.FilePath))
            ' Uses local time. The MMM month abbreviation follows the current culture.
            AddSummaryRow(sb, "Generated", DateTime.Now.ToString("dd-MMM-yyyy HH:mm:ss"))
            AddSummaryRow(sb, "Added", addedCount.ToString())
            AddSummaryRow(sb, "Removed", removedCount.ToString())
            AddSummaryRow(sb, "Modified", modifiedCount.ToString())
            AddSummaryRow(sb, "Unchanged", unchangedCount.ToString())

            sb.AppendLine("</table>")

            ' ------------------------------------------------------------
            ' Object sections
            ' ------------------------------------------------------------
            Dim changed = resultList.
                Where(Function(r) r.Status <> FhxComparisonStatus.Unchanged).
                OrderBy(Function(r) r.ObjectType).
                ThenBy(Function(r) r.Identifier, StringComparer.OrdinalIgnoreCase)

            ' Unchanged results get no section. Sections are ordered by ObjectType with the
            ' default string comparer, then by Identifier ignoring case, so "fb1" sorts before
            ' "FB2".
            Dim changedList = changed.ToList()
            Dim totalObjects = changedList.Count
            Dim processedObjects = 0

            ' Report 10% after collecting results
            If progress IsNot Nothing Then progress.Report(10)

            ' Each changed object produces an h2 heading plus up to three tables. Header and body
            ' tables appear only when they contain differences.
            For Each r As FhxComparisonResult In changedList

                sb.AppendLine("<h2>" & H(r.Identifier) & " - " & H(r.Status.ToString()) & "</h2>")

                ' The logical identifier is non-null only for FUNCTION_BLOCK_DEFINITION results
                ' with a non-blank Identifier. The same value is passed to all three comparer
                ' calls.
                Dim logicalIdentifier = GetLogicalIdentifier(r)

                ' For definitions, both sides' object identifiers are shown. "N/A" marks a side
                ' with no object, as with Added or Removed results.
                If r.ObjectType = "FUNCTION_BLOCK_DEFINITION" Then
                    Dim baselineDefinition = If(r.BaselineObject Is Nothing, "N/A", r.BaselineObject.Identifier)
                    Dim currentDefinition = If(r.CurrentObject Is Nothing, "N/A", r.CurrentObject.Identifier)
                    sb.AppendLine("<div class=""definition-info"">Baseline definition: " & H(baselineDefinition) & "<br>Current definition: " & H(currentDefinition) & "</div>")
                End If

                Dim headerDiffs = FhxObjectComparer.CompareHeaderProperties(r.BaselineObject, r.CurrentObject, logicalIdentifier)

                If headerDiffs.Count > 0 Then
                    sb.AppendLine("<h3>Header Properties</h3>")
                    WriteHeaderPropertyTable(sb, headerDiffs)
                End If

                ' Unlike the header comparison, the body and line comparisons also receive the
                ' whole documents, not just the two objects.
                Dim bodyDiffs = FhxObjectComparer.CompareBodyProperties(baselineDocument, r.BaselineObject, currentDocument, r.CurrentObject, logicalIdentifier)

                If bodyDiffs.Count > 0 Then
                    sb.AppendLine("<h3>Body Properties</h3>")
                    WriteBodyPropertyTable(sb, bodyDiffs)
                End If

                Dim lineDiffs = FhxObjectComparer.CompareLines(baselineDocument, r.BaselineObject, currentDocument, r.CurrentObject, logicalIdentifier)

                ' This heading is always written. If every line is Unchanged, the table holds only
                ' its header row, because WriteDifferenceTable skips Unchanged lines.
                sb.AppendLine("<h3>FHX Differences</h3>")
                WriteDifferenceTable(sb, lineDiffs)

                processedObjects += 1

                ' Map object processing progress to 10–90%
                If totalObjects > 0 Then
                    ' The `/` operator divides as Double and CInt rounds half to even. With 3
                    ' objects, the first gives 10 + CInt(26.67) = 37, the second 63 and the last
                    ' 90, so the 10–90 band is filled in order.
                    Dim pct = 10 + CInt((processedObjects / totalObjects) * 80)
                    If progress IsNot Nothing Then progress.Report(Math.Min(pct, 90))
                End If

            Next

            ' With no changed objects the loop never reports, so 90 is sent here to keep the
            ' sequence moving 0, 10, 90, 95, 100.
            If totalObjects = 0 AndAlso progress IsNot Nothing Then
                progress.Report(90)
            End If

            sb.AppendLine("</body>")
            sb.AppendLine("</html>")

            If progress IsNot Nothing Then progress.Report(95)

            ' UTF8Encoding(False) writes no byte order mark, which matches the meta charset
            ' declared in the head. An existing file at outputPath is overwritten.
            File.WriteAllText(
                outputPath,
                sb.ToString(),
                New UTF8Encoding(False)
            )

            If progress IsNot Nothing Then progress.Report(100)

        End Sub

        ' ============================================================
        ' Helpers
        ' ============================================================

        Private Shared Sub WriteHeaderPropertyTable(sb As StringBuilder, differences As IEnumerable(Of FhxPropertyDifference))

            ' Writes one row per header difference in the order given. The Status column is the
            ' enum name of DifferenceType.
            sb.AppendLine("<table class=""property-table"">")
            sb.AppendLine("<tr><th>Status</th><th>Property</th><th>Baseline</th><th>Current</th></tr>")

            For Each d In differences
                sb.AppendLine("<tr>")
                sb.AppendLine("<td>" & H(d.DifferenceType.ToString()) & "</td>")
                sb.AppendLine("<td>" & H(d.PropertyName) & "</td>")
                sb.AppendLine("<td>" & H(d.BaselineDisplayValue) & "</td>")
                sb.AppendLine("<td>" & H(d.CurrentDisplayValue) & "</td>")
                sb.AppendLine("</tr>")
            Next

            sb.AppendLine("</table>")

        End Sub

        ''' <summary>
        ''' Same layout as the header table plus an Object / Block column. ObjectPath identifies
        ''' which nested object or block the property belongs to.
        ''' </summary>
        Private Shared Sub WriteBodyPropertyTable(sb As StringBuilder, differences As IEnumerable(Of FhxBodyPropertyDifference))

            sb.AppendLine("<table class=""property-table"">")
            sb.AppendLine("<tr><th>Status</th><th>Object / Block</th><th>Property</th><th>Baseline</th><th>Current</th></tr>")

            For Each d In differences
                sb.AppendLine("<tr>")
                sb.AppendLine("<td>" & H(d.DifferenceType.ToString()) & "</td>")
                sb.AppendLine("<td>" & H(d.ObjectPath) & "</td>")
                sb.AppendLine("<td>" & H(d.PropertyName) & "</td>")
                sb.AppendLine("<td>" & H(d.BaselineDisplayValue) & "</td>")
                sb.AppendLine("<td>" & H(d.CurrentDisplayValue) & "</td>")
                sb.AppendLine("</tr>")
            Next

            sb.AppendLine("</table>")

        End Sub

        ''' <summary>
        ''' Both the label and the value are encoded, so file names containing markup characters
        ''' render literally.
        ''' </summary>
        Private Shared Sub AddSummaryRow(sb As StringBuilder, label As String, val As String)
            sb.AppendLine("<tr>")
            sb.AppendLine("<td>" & H(label) & "</td>")
            sb.AppendLine("<td>" & H(val) & "</td>")
            sb.AppendLine("</tr>")
        End Sub

        ''' <summary>
        ''' Only Added, Removed and Changed lines become rows. Any other non-Unchanged type gets an
        ''' empty class and renders without row colouring.
        ''' </summary>
        Private Shared Sub WriteDifferenceTable(sb As StringBuilder, differences As IEnumerable(Of FhxLineDifference))

            sb.AppendLine("<table>")
            sb.AppendLine("<tr><th style=""width:70px"">Status</th><th style=""width:70px"">Line</th><th>Baseline</th><th style=""width:70px"">Line</th><th>Current</th></tr>")

            For Each d In differences

                If d.DifferenceType = FhxDifferenceType.Unchanged Then
                    Continue For
                End If

                Dim cls As String

                Select Case d.DifferenceType
                    Case FhxDifferenceType.Added
                        cls = "added"
                    Case FhxDifferenceType.Removed
                        cls = "removed"
                    Case FhxDifferenceType.Changed
                        cls = "modified"
                    Case Else
                        cls = String.Empty
                End Select

                ' cls comes only from the fixed set above, so it is inserted without encoding.
                sb.AppendLine("<tr class=""" & cls & """>")
                sb.AppendLine("<td>" & H(d.DifferenceText) & "</td>")
                sb.AppendLine("<td>" & H(LineNumberText(d.BaselineLineNumber)) & "</td>")
                sb.AppendLine("<td class=""code"">" & H(d.BaselineLine) & "</td>")
                sb.AppendLine("<td>" & H(LineNumberText(d.CurrentLineNumber)) & "</td>")
                sb.AppendLine("<td class=""code"">" & H(d.CurrentLine) & "</td>")
                sb.AppendLine("</tr>")

            Next

            sb.AppendLine("</table>")

        End Sub

        ''' <summary>
        ''' A missing line number, meaning the line is absent on that side, renders as an empty cell
        ''' rather than 0.
        ''' </summary>
        Private Shared Function LineNumberText(val As Integer?) As String
            If val.HasValue Then Return val.Value.ToString()
            Return String.Empty
        End Function

        ''' <summary>
        ''' Converts null to empty and HTML-encodes everything else, so FHX text containing &lt;,
        ''' &gt; or &amp; shows literally instead of breaking the table.
        ''' </summary>
        Private Shared Function H(val As String) As String
            If val Is Nothing Then Return String.Empty
            Return WebUtility.HtmlEncode(val)
        End Function

        ''' <summary>
        ''' Returns Nothing for a null result, for non-definition objects, and for definitions with
        ''' a blank identifier.
        ''' </summary>
        Private Shared Function GetLogicalIdentifier(result As FhxComparisonResult) As String
            If result Is Nothing Then Return Nothing

            If result.ObjectType = "FUNCTION_BLOCK_DEFINITION" AndAlso
               Not String.IsNullOrWhiteSpace(result.Identifier) Then
                Return result.Identifier
            End If

            Return Nothing
        End Function
    End Class

End Namespace
