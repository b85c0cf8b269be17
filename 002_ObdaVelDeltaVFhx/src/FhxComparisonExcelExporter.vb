' Builds an Excel workbook that reports how two parsed FHX documents differ, using ClosedXML.
' Export validates its inputs, turns the comparison results into a list and fills five sheets in a
' fixed order: a status summary, changed objects, header property differences, body property
' differences and line-level FHX differences. Each detail sheet skips unchanged results and asks
' FhxObjectComparer for the finer differences of each remaining object. All detail sheets share
' the same helpers for header rows, status colours and final table layout. An optional progress
' reporter gets fixed milestones, and the line sheet reports the range from 55 to 90 in steps.
Imports ObdaVel.DeltaV.Fhx.Comparison
Imports ObdaVel.DeltaV.Fhx.Model
Imports ClosedXML.Excel

Public NotInheritable Class FhxComparisonExcelExporter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes the report to filePath and reports progress as 0, 10, 20, 35, 55, then steps up to
    ''' 90, then 100 once the file is saved. An exception from any sheet writer ends the method
    ''' before SaveAs, so no file is written for that call.
    ''' </summary>
    Public Shared Sub Export(
        filePath As String,
        baselineDocument As FhxDocument,
        currentDocument As FhxDocument,
        results As IEnumerable(Of FhxComparisonResult),
        Optional progress As IProgress(Of Integer) = Nothing
    )

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("An output file path is required.", NameOf(filePath))
        End If

        If baselineDocument Is Nothing Then Throw New ArgumentNullException(NameOf(baselineDocument))
        If currentDocument Is Nothing Then Throw New ArgumentNullException(NameOf(currentDocument))
        If results Is Nothing Then Throw New ArgumentNullException(NameOf(results))

        ' The results are listed once because every sheet writer filters them again and the
        ' summary counts them four times; a lazy sequence would be enumerated anew each time.
        Dim resultList = results.ToList()

        If progress IsNot Nothing Then
            progress.Report(0)
        End If

        ' The workbook is disposed when the Using block ends, so SaveAs has to run inside it.
        Using workbook As New XLWorkbook()

            WriteSummarySheet(
            workbook,
            baselineDocument,
            currentDocument,
            resultList
        )

            If progress IsNot Nothing Then
                progress.Report(10)
            End If

            WriteObjectsSheet(
                workbook,
                resultList
            )
            If progress IsNot Nothing Then
                progress.Report(20)
            End If
            WriteHeaderPropertiesSheet(
                workbook,
                baselineDocument,
                currentDocument,
                resultList
            )
            If progress IsNot Nothing Then
                progress.Report(35)
            End If
            WriteBodyPropertiesSheet(
                workbook,
                baselineDocument,
                currentDocument,
                resultList
            )
            If progress IsNot Nothing Then
                progress.Report(55)
            End If
            WriteFhxDifferencesSheet(
                workbook,
                baselineDocument,
                currentDocument,
                resultList,
                progress
            )
            If progress IsNot Nothing Then
                progress.Report(90)
            End If

            workbook.SaveAs(filePath)

            If progress IsNot Nothing Then
                progress.Report(100)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the file names of both documents and one count per status in fixed cells; rows 6 to
    ''' 10 form a small two-column table under a styled header. A result whose status is none of the
    ''' four listed is counted in no row.
    ''' </summary>
    Private Shared Sub WriteSummarySheet(
    workbook As XLWorkbook,
    baselineDocument As FhxDocument,
    currentDocument As FhxDocument,
    results As List(Of FhxComparisonResult)
)

        Dim ws As IXLWorksheet = workbook.Worksheets.Add("Summary")

        ws.Cell(1, 1).Value = "DVCompare Report"
        ws.Cell(1, 1).Style.Font.Bold = True
        ws.Cell(1, 1).Style.Font.FontSize = 16

        ws.Cell(3, 1).Value = "Baseline"
        ws.Cell(3, 2).Value = GetDocumentFileName(baselineDocument)

        ws.Cell(4, 1).Value = "Current"
        ws.Cell(4, 2).Value = GetDocumentFileName(currentDocument)

        ws.Cell(6, 1).Value = "Status"
        ws.Cell(6, 2).Value = "Count"

        ws.Cell(7, 1).Value = "Modified"
        ws.Cell(7, 2).Value = results.Where(Function(r) r.Status = FhxComparisonStatus.Modified).Count()

        ws.Cell(8, 1).Value = "Added"
        ws.Cell(8, 2).Value = results.Where(Function(r) r.Status = FhxComparisonStatus.Added).Count()

        ws.Cell(9, 1).Value = "Removed"
        ws.Cell(9, 2).Value = results.Where(Function(r) r.Status = FhxComparisonStatus.Removed).Count()

        ws.Cell(10, 1).Value = "Unchanged"
        ws.Cell(10, 2).Value = results.Where(Function(r) r.Status = FhxComparisonStatus.Unchanged).Count()

        FormatHeader(ws.Range(6, 1, 6, 2))
        ws.Cell(3, 1).Style.Font.Bold = True
        ws.Cell(4, 1).Style.Font.Bold = True
        ws.Columns(1, 2).AdjustToContents()

    End Sub

    ''' <summary>
    ''' Returns only the file name part of the document path, for example "C:\dv\plant.fhx" gives
    ''' "plant.fhx"; a blank path gives an empty string.
    ''' </summary>
    Private Shared Function GetDocumentFileName(document As FhxDocument) As String
        If document Is Nothing Then Return String.Empty
        If Not String.IsNullOrWhiteSpace(document.FilePath) Then
            Return System.IO.Path.GetFileName(document.FilePath)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Lists each result that is not Unchanged, one row per object, starting under the header in
    ''' row 2.
    ''' </summary>
    Private Shared Sub WriteObjectsSheet(
    workbook As XLWorkbook,
    results As List(Of FhxComparisonResult)
)

        Dim ws As IXLWorksheet = workbook.Worksheets.Add("Objects")

        Dim headers() As String = {
        "Object Type",
        "Object",
        "Status",
        "Baseline Definition",
        "Current Definition"
    }

        WriteHeaders(ws, headers)

        Dim rowIndex As Integer = 2

        For Each result In results _
        .Where(Function(r) r.Status <> FhxComparisonStatus.Unchanged)

            ws.Cell(rowIndex, 1).Value = result.ObjectType
            ws.Cell(rowIndex, 2).Value = result.Identifier
            ws.Cell(rowIndex, 3).Value = result.Status.ToString()

            ' Only function block definitions fill the two definition columns; a side with no
            ' object, as for an added or removed result, shows "N/A". Other object types leave
            ' those cells blank, but the colour still covers all five columns.
            If result.ObjectType = "FUNCTION_BLOCK_DEFINITION" Then
                ws.Cell(rowIndex, 4).Value = If(result.BaselineObject Is Nothing, "N/A", result.BaselineObject.Identifier)
                ws.Cell(rowIndex, 5).Value = If(result.CurrentObject Is Nothing, "N/A", result.CurrentObject.Identifier)
            End If

            ApplyStatusStyle(
            ws.Range(rowIndex, 1, rowIndex, 5),
            result.Status.ToString()
        )

            rowIndex += 1

        Next

        FinalizeTableSheet(
        ws,
        rowIndex - 1,
        headers.Length
    )

    End Sub

    ''' <summary>
    ''' Writes one row per header property difference of each changed object, so an object with no
    ''' differences adds no row. The Status column holds the type of each difference, not the status
    ''' of the object.
    ''' </summary>
    Private Shared Sub WriteHeaderPropertiesSheet(workbook As XLWorkbook, baselineDocument As FhxDocument, currentDocument As FhxDocument, results As List(Of FhxComparisonResult))
        Dim ws As IXLWorksheet = workbook.Worksheets.Add("Header Properties")
        Dim headers() As String = {"Object Type", "Object", "Status", "Property", "Baseline", "Current"}
        WriteHeaders(ws, headers)
        Dim rowIndex As Integer = 2
        For Each result In results.Where(Function(r) r.Status <> FhxComparisonStatus.Unchanged)
            ' The logical identifier is passed on to the comparer; for types other than function
            ' block definitions it is Nothing.
            Dim logicalIdentifier As String = GetLogicalIdentifier(result)
            Dim differences = FhxObjectComparer.CompareHeaderProperties(result.BaselineObject, result.CurrentObject, logicalIdentifier)
            For Each difference In differences
                ws.Cell(rowIndex, 1).Value = result.ObjectType
                ws.Cell(rowIndex, 2).Value = result.Identifier
                ws.Cell(rowIndex, 3).Value = difference.DifferenceType.ToString()
                ws.Cell(rowIndex, 4).Value = difference.PropertyName
                ws.Cell(rowIndex, 5).Value = difference.BaselineDisplayValue
                ws.Cell(rowIndex, 6).Value = difference.CurrentDisplayValue
                ApplyStatusStyle(ws.Range(rowIndex, 1, rowIndex, 6), difference.DifferenceType.ToString())
                rowIndex += 1
            Next
        Next
        FinalizeTableSheet(ws, rowIndex - 1, headers.Length)
    End Sub

    ''' <summary>
    ''' Same layout as the header property sheet, with an extra column for the path of the nested
    ''' object or block. The comparer here also gets both whole documents next to the two objects.
    ''' </summary>
    Private Shared Sub WriteBodyPropertiesSheet(
    workbook As XLWorkbook,
    baselineDocument As FhxDocument,
    currentDocument As FhxDocument,
    results As List(Of FhxComparisonResult)
)

        Dim ws As IXLWorksheet = workbook.Worksheets.Add("Body Properties")

        Dim headers() As String = {
        "Object Type",
        "Object",
        "Status",
        "Object / Block",
        "Property",
        "Baseline",
        "Current"
    }

        WriteHeaders(ws, headers)

        Dim rowIndex As Integer = 2

        For Each result In results.Where(Function(r) r.Status <> FhxComparisonStatus.Unchanged)

            Dim logicalIdentifier As String = GetLogicalIdentifier(result)

            Dim differences = FhxObjectComparer.CompareBodyProperties(
            baselineDocument,
            result.BaselineObject,
            currentDocument,
            result.CurrentObject,
            logicalIdentifier
        )

            For Each difference In differences

                ws.Cell(rowIndex, 1).Value = result.ObjectType
                ws.Cell(rowIndex, 2).Value = result.Identifier
                ws.Cell(rowIndex, 3).Value = difference.DifferenceType.ToString()
                ws.Cell(rowIndex, 4).Value = difference.ObjectPath
                ws.Cell(rowIndex, 5).Value = difference.PropertyName
                ws.Cell(rowIndex, 6).Value = difference.BaselineDisplayValue
                ws.Cell(rowIndex, 7).Value = difference.CurrentDisplayValue

                ApplyStatusStyle(
                ws.Range(rowIndex, 1, rowIndex, 7),
                difference.DifferenceType.ToString()
            )

                rowIndex += 1

            Next

        Next

        FinalizeTableSheet(
        ws,
        rowIndex - 1,
        headers.Length
    )

    End Sub

    ''' <summary>
    ''' Writes one row per changed FHX line of each changed object; Unchanged lines from the
    ''' comparer are skipped. It also moves progress from 55 to 90 in proportion to the objects
    ''' done.
    ''' </summary>
    Private Shared Sub WriteFhxDifferencesSheet(
    workbook As XLWorkbook,
    baselineDocument As FhxDocument,
    currentDocument As FhxDocument,
    results As List(Of FhxComparisonResult),
    progress As IProgress(Of Integer)
)

        Dim ws As IXLWorksheet = workbook.Worksheets.Add("FHX Differences")

        Dim headers() As String = {
        "Object Type",
        "Object",
        "Status",
        "Baseline Line",
        "Baseline",
        "Current Line",
        "Current"
    }

        WriteHeaders(ws, headers)
        Dim rowIndex As Integer = 2

        ' Made a list so that its count is known before the loop and can drive the progress ratio.
        Dim changedResults = results.Where(Function(r) r.Status <> FhxComparisonStatus.Unchanged).ToList()

        Dim totalObjects As Integer = changedResults.Count
        Dim processedObjects As Integer = 0

        If progress IsNot Nothing Then
            ' FhxDifferenceSheet olarak başlıyoruz.
            progress.Report(55)
        End If

        For Each result In changedResults

            Dim logicalIdentifier As String = GetLogicalIdentifier(result)

            Dim differences = FhxObjectComparer.CompareLines(
            baselineDocument,
            result.BaselineObject,
            currentDocument,
            result.CurrentObject,
            logicalIdentifier
        )

            For Each difference In differences

                ' The comparer also returns unchanged lines, so only the other types are written.
                If difference.DifferenceType <> FhxLineDifferenceType.Unchanged Then

                    ws.Cell(rowIndex, 1).Value = result.ObjectType
                    ws.Cell(rowIndex, 2).Value = result.Identifier
                    ws.Cell(rowIndex, 3).Value = difference.DifferenceType.ToString()

                    ' A line number is written only when present, so a line that exists on one
                    ' side only leaves the other line number cell blank.
                    If difference.BaselineLineNumber.HasValue Then
                        ws.Cell(rowIndex, 4).Value = difference.BaselineLineNumber.Value
                    End If

                    ' A missing line text is written as an empty string.
                    ws.Cell(rowIndex, 5).Value = If(difference.BaselineLine, String.Empty)

                    If difference.CurrentLineNumber.HasValue Then
                        ws.Cell(rowIndex, 6).Value = difference.CurrentLineNumber.Value
                    End If

                    ws.Cell(rowIndex, 7).Value = If(difference.CurrentLine, String.Empty)

                    ws.Cell(rowIndex, 5).Style.Alignment.WrapText = True
                    ws.Cell(rowIndex, 7).Style.Alignment.WrapText = True

                    ApplyStatusStyle(
                    ws.Range(rowIndex, 1, rowIndex, 7),
                    difference.DifferenceType.ToString()
                )

                    rowIndex += 1

                End If

            Next
            ' Counted after each object even when it added no rows, so progress still moves
            ' forward.
            processedObjects += 1

            ' The guard avoids dividing by zero. With three objects the values are 55 +
            ' CInt(11.67) = 67, then 55 + CInt(23.33) = 78, then 55 + 35 = 90; Math.Min keeps
            ' rounding from going past 90.
            If totalObjects > 0 Then
                ' 55'ten 90'a kadar Excel yazma işlemi orantılı ilerlesin.
                Dim lineProgress As Integer =
                55 + CInt((processedObjects / totalObjects) * 35)
                If progress IsNot Nothing Then
                    progress.Report(Math.Min(lineProgress, 90))
                End If
            End If

        Next

        ' With no changed objects the loop never reports, so 90 is sent here.
        If totalObjects = 0 AndAlso progress IsNot Nothing Then
            progress.Report(90)
        End If
        FinalizeTableSheet(
        ws,
        rowIndex - 1,
        headers.Length
    )

        ' These settings run after FinalizeTableSheet on purpose: its 45 cap would otherwise
        ' shrink the 70-wide text columns set below.
        ws.RowsUsed().Style.Alignment.Vertical =
        XLAlignmentVerticalValues.Top
        ws.Column(5).Style.Alignment.WrapText = True
        ws.Column(7).Style.Alignment.WrapText = True

        ws.Column(1).Width = 28
        ws.Column(2).Width = 32
        ws.Column(3).Width = 12
        ws.Column(4).Width = 14
        ws.Column(5).Width = 70
        ws.Column(6).Width = 14
        ws.Column(7).Width = 70

    End Sub

    ''' <summary>
    ''' Returns the identifier only for a function block definition with a non-blank identifier;
    ''' every other result, and a null result, gives Nothing.
    ''' </summary>
    Private Shared Function GetLogicalIdentifier(
    result As FhxComparisonResult
) As String

        If result Is Nothing Then Return Nothing

        If result.ObjectType = "FUNCTION_BLOCK_DEFINITION" AndAlso
        Not String.IsNullOrWhiteSpace(result.Identifier) Then

            Return result.Identifier
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Writes the headers across row 1 from column 1; index ends one past the last header, so index
    ''' - 1 is the count of headers.
    ''' </summary>
    Private Shared Sub WriteHeaders(
ws As IXLWorksheet,
headers As IEnumerable(Of String)
)

        Dim index As Integer = 1

        For Each header In headers

            ws.Cell(1, index).Value = header
            index += 1

        Next

        FormatHeader(ws.Range(1, 1, 1, index - 1))

    End Sub

    Private Shared Sub FormatHeader(range As IXLRange)

        range.Style.Font.Bold = True
        range.Style.Fill.BackgroundColor = XLColor.LightGray
        range.Style.Alignment.Vertical = XLAlignmentVerticalValues.Center

    End Sub

    ''' <summary>
    ''' lastRow is the last written row, which is 1 when nothing was written after the header. With
    ''' at least one data row the used range becomes an Excel table; otherwise row 2 gets a merged
    ''' italic note across all columns.
    ''' </summary>
    Private Shared Sub FinalizeTableSheet(
    ws As IXLWorksheet,
    lastRow As Integer,
    lastColumn As Integer
)

        If lastRow >= 2 Then

            ws.Range(1, 1, lastRow, lastColumn).CreateTable()

        Else

            ws.Cell(2, 1).Value = "No differences found"
            ws.Range(2, 1, 2, lastColumn).Merge()
            ws.Cell(2, 1).Style.Font.Italic = True

        End If

        ' Freezing row 1 keeps the header in view while scrolling.
        ws.SheetView.FreezeRows(1)
        ws.Columns().AdjustToContents()

        ' Columns sized to their contents are then capped at width 45 so long values do not make
        ' very wide columns.
        For column = 1 To lastColumn

            If ws.Column(column).Width > 45 Then
                ws.Column(column).Width = 45
            End If

        Next

    End Sub

    ''' <summary>
    ''' Matches the text of a status or difference type by exact name. Added, Removed, Changed and
    ''' Modified each get a fill colour; any other name, such as Unchanged, keeps the default
    ''' background.
    ''' </summary>
    Private Shared Sub ApplyStatusStyle(
    range As IXLRange,
    status As String
)

        Select Case status

            Case "Added"
                range.Style.Fill.BackgroundColor = XLColor.Honeydew

            Case "Removed"
                range.Style.Fill.BackgroundColor = XLColor.MistyRose

            Case "Changed", "Modified"
                range.Style.Fill.BackgroundColor = XLColor.LightYellow

        End Select

    End Sub

End Class
