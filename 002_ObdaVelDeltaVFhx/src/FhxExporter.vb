' Writes selected FHX objects from one or more parsed documents into a single file by copying each
' object's source lines verbatim. Each document's objects are grouped into runs of the same object
' type, and the runs from all documents are merged into one order that keeps the run order of each
' source. Items sort by that merged order, then DocumentOrder, then start line. A dependency pass
' then moves each referenced object ahead of the objects that reference it, using the sorted order
' to break ties.
Imports System.IO
Imports System.Text
Imports ObdaVel.DeltaV.Fhx.Model

Public NotInheritable Class FhxExporter
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sets only Document and FhxObject on each wrapper, after dropping null objects, and then
    ''' defers to the item overload.
    ''' </summary>
    Public Shared Sub Export(document As FhxDocument, objects As IEnumerable(Of FhxObject), outputPath As String)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        If objects Is Nothing Then Throw New ArgumentNullException(NameOf(objects))
        Export(objects.Where(Function(obj) obj IsNot Nothing).Select(Function(obj) New FhxExportItem() With {.Document = document, .FhxObject = obj}), outputPath)
    End Sub

    Public Shared Sub Export(items As IEnumerable(Of FhxExportItem), outputPath As String)
        If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
        If String.IsNullOrWhiteSpace(outputPath) Then Throw New ArgumentException("Output path is required.", NameOf(outputPath))
        Dim exportItems As List(Of FhxExportItem) = items.Where(Function(item) item IsNot Nothing AndAlso item.Document IsNot Nothing AndAlso item.FhxObject IsNot Nothing).ToList()
        If exportItems.Count = 0 Then Throw New InvalidOperationException("No FHX objects were supplied for export.")

        ' A document ranks by the smallest DocumentOrder among its items, so items with orders 3
        ' and 1 rank their document as 1. Rank decides whose block sequence is merged first, which
        ' wins ties in the merged order.
        Dim documentOrder As Dictionary(Of FhxDocument, Integer) = exportItems.GroupBy(Function(item) item.Document).ToDictionary(Function(g) g.Key, Function(g) g.Min(Function(item) item.DocumentOrder))
        Dim objectBlockIndexes As New Dictionary(Of FhxDocument, Dictionary(Of FhxObject, Integer))()
        For Each document As FhxDocument In documentOrder.Keys
            ' Indexes every object in the document, not only the exported ones, so block positions
            ' match those that GetCombinedBlockOrder recomputes.
            objectBlockIndexes(document) = BuildObjectBlockIndex(document)
        Next
        Dim combinedBlockOrder As Dictionary(Of String, Integer) = BuildCombinedBlockTypeOrder(documentOrder.OrderBy(Function(pair) pair.Value).Select(Function(pair) pair.Key).ToList())
        ' An item whose block key is missing gets Integer.MaxValue and sorts after all others.
        Dim sourceOrdered As List(Of FhxExportItem) = exportItems.OrderBy(Function(item) GetCombinedBlockOrder(item, objectBlockIndexes, combinedBlockOrder)).ThenBy(Function(item) item.DocumentOrder).ThenBy(Function(item) item.FhxObject.StartLine).ToList()
        Dim ordered As List(Of FhxExportItem) = ApplyDependencyOrder(sourceOrdered)

        Dim lines As New List(Of String)()
        For Each item As FhxExportItem In ordered
            Dim document As FhxDocument = item.Document
            Dim obj As FhxObject = item.FhxObject
            If document.SourceLines Is Nothing Then Throw New InvalidOperationException($"The source document for {obj.ObjectType} '{obj.Identifier}' does not contain source lines.")
            Dim startLine As Integer = obj.StartLine
            Dim endLine As Integer = obj.EndLine
            ' StartLine and EndLine are zero-based, inclusive indexes into SourceLines, so the
            ' whole range must lie inside the array.
            If startLine < 0 OrElse startLine >= document.SourceLines.Length Then Throw New InvalidDataException($"Invalid start line for {obj.ObjectType} '{obj.Identifier}'.")
            If endLine < startLine OrElse endLine >= document.SourceLines.Length Then Throw New InvalidDataException($"Invalid end line for {obj.ObjectType} '{obj.Identifier}'.")
            For lineIndex As Integer = startLine To endLine
                lines.Add(document.SourceLines(lineIndex))
            Next
            ' A blank line follows every object, the last one included.
            lines.Add(String.Empty)
        Next

        ' UTF8Encoding(False) writes no byte-order mark, and an existing file at the path is
        ' overwritten.
        File.WriteAllLines(outputPath, lines, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Each sequence adds an edge from every block key to the key after it. A key with no remaining
    ''' predecessor may then be taken, and the one seen first wins. Example: sequences X#1,Y#1 and
    ''' Z#1,Y#1 give first-seen X=0, Y=1, Z=2, and the result is X#1=0, Z#1=1, Y#1=2.
    ''' </summary>
    Private Shared Function BuildCombinedBlockTypeOrder(documents As List(Of FhxDocument)) As Dictionary(Of String, Integer)
        Dim orderedTypes As New List(Of String)()
        ' Maps each key to the keys that directly follow it in some document, that is, its
        ' successors.
        Dim dependencies As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim firstSeen As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim nextSeen As Integer = 0
        For Each document As FhxDocument In documents
            Dim sequence As List(Of String) = GetBlockTypeSequence(document)
            For Each blockType As String In sequence
                If Not dependencies.ContainsKey(blockType) Then dependencies(blockType) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                If Not firstSeen.ContainsKey(blockType) Then
                    firstSeen(blockType) = nextSeen
                    nextSeen += 1
                    orderedTypes.Add(blockType)
                End If
            Next
            For blockIndex As Integer = 0 To sequence.Count - 2
                dependencies(sequence(blockIndex)).Add(sequence(blockIndex + 1))
            Next
        Next

        Dim remaining As New HashSet(Of String)(orderedTypes, StringComparer.OrdinalIgnoreCase)
        Dim result As New List(Of String)()
        While remaining.Count > 0
            ' A candidate is a remaining key that no remaining key lists as a successor.
            Dim candidates As List(Of String) = remaining.Where(Function(candidate) Not remaining.Any(Function(other) dependencies.ContainsKey(other) AndAlso dependencies(other).Contains(candidate))).OrderBy(Function(candidate) firstSeen(candidate)).ToList()
            ' If documents order two keys in opposite ways, every key keeps a predecessor, so the
            ' earliest-seen key is taken to keep the loop moving.
            Dim [next] As String = If(candidates.Count > 0, candidates(0), remaining.OrderBy(Function(candidate) firstSeen(candidate)).First())
            result.Add([next])
            remaining.Remove([next])
        End While

        Dim indexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For blockIndex As Integer = 0 To result.Count - 1
            indexes(result(blockIndex)) = blockIndex
        Next
        Return indexes
    End Function

    ''' <summary>
    ''' Collapses each run of consecutive same-type objects into a key made of the type, '#' and the
    ''' run's count for that type. Types are compared ignoring case. For example, types A,A,B,A
    ''' yield A#1, B#1, A#2.
    ''' </summary>
    Private Shared Function GetBlockTypeSequence(document As FhxDocument) As List(Of String)
        Dim sequence As New List(Of String)()
        Dim previousBlockType As String = Nothing
        Dim blockCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each obj As FhxObject In document.Objects.OrderBy(Function(current) current.StartLine)
            If previousBlockType Is Nothing OrElse Not String.Equals(previousBlockType, obj.ObjectType, StringComparison.OrdinalIgnoreCase) Then
                Dim instance As Integer = If(blockCounts.ContainsKey(obj.ObjectType), blockCounts(obj.ObjectType) + 1, 1)
                blockCounts(obj.ObjectType) = instance
                sequence.Add(obj.ObjectType & "#" & instance.ToString())
                previousBlockType = obj.ObjectType
            End If
        Next
        Return sequence
    End Function

    ''' <summary>
    ''' Gives each object the zero-based index of its run, so types A,A,B,A get 0,0,1,2.
    ''' </summary>
    Private Shared Function BuildObjectBlockIndex(document As FhxDocument) As Dictionary(Of FhxObject, Integer)
        Dim result As New Dictionary(Of FhxObject, Integer)()
        Dim blockIndex As Integer = -1
        Dim previousBlockType As String = Nothing
        For Each obj As FhxObject In document.Objects.OrderBy(Function(current) current.StartLine)
            If previousBlockType Is Nothing OrElse Not String.Equals(previousBlockType, obj.ObjectType, StringComparison.OrdinalIgnoreCase) Then
                blockIndex += 1
                previousBlockType = obj.ObjectType
            End If
            result(obj) = blockIndex
        Next
        Return result
    End Function

    ''' <summary>
    ''' Walks the document's runs again until it reaches the item's block index, and rebuilds the
    ''' same type#count key that GetBlockTypeSequence produced. The two key formats must match, or
    ''' the item sorts last.
    ''' </summary>
    Private Shared Function GetCombinedBlockOrder(item As FhxExportItem, blockIndexes As Dictionary(Of FhxDocument, Dictionary(Of FhxObject, Integer)), combinedOrder As Dictionary(Of String, Integer)) As Integer
        Dim document As FhxDocument = item.Document
        Dim obj As FhxObject = item.FhxObject
        ' Throws KeyNotFoundException if the object is not in its document's Objects.
        Dim targetIndex As Integer = blockIndexes(document)(obj)
        Dim orderedObjects As List(Of FhxObject) = document.Objects.OrderBy(Function(current) current.StartLine).ToList()
        Dim blockCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim previousBlockType As String = Nothing
        Dim currentIndex As Integer = -1
        For Each current As FhxObject In orderedObjects
            If previousBlockType Is Nothing OrElse Not String.Equals(previousBlockType, current.ObjectType, StringComparison.OrdinalIgnoreCase) Then
                currentIndex += 1
                Dim instance As Integer = If(blockCounts.ContainsKey(current.ObjectType), blockCounts(current.ObjectType) + 1, 1)
                blockCounts(current.ObjectType) = instance
                previousBlockType = current.ObjectType
                If currentIndex = targetIndex Then
                    Dim key As String = current.ObjectType & "#" & instance.ToString()
                    Dim combinedIndex As Integer = 0
                    If combinedOrder.TryGetValue(key, combinedIndex) Then Return combinedIndex
                    Return Integer.MaxValue
                End If
            End If
        Next
        Return Integer.MaxValue
    End Function

    ''' <summary>
    ''' Example: with source order A,B,C where A references C, B is taken first, then C, which frees
    ''' A, giving B,C,A.
    ''' </summary>
    Private Shared Function ApplyDependencyOrder(sourceOrdered As List(Of FhxExportItem)) As List(Of FhxExportItem)
        ' Zero or one item needs no reordering, so the same list is returned.
        If sourceOrdered Is Nothing OrElse sourceOrdered.Count <= 1 Then Return sourceOrdered
        Dim keyToItem As New Dictionary(Of String, FhxExportItem)(StringComparer.OrdinalIgnoreCase)
        For Each item As FhxExportItem In sourceOrdered
            Dim obj As FhxObject = item.FhxObject
            ' Only the first item for each type and identifier pair can be a reference target.
            ' Items without an identifier can still reference other items.
            If obj IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(obj.Identifier) Then
                Dim key As String = MakeExportObjectKey(obj.ObjectType, obj.Identifier)
                If Not keyToItem.ContainsKey(key) Then keyToItem(key) = item
            End If
        Next
        ' Build directed graph: referenceTarget -> item that references it.
        ' Kahn's BFS algorithm then ensures every referenceTarget appears before
        ' the items that reference it. We must NOT use OrderBy on dependent-count,
        ' which breaks transitive dependencies (a->b->c where a has 0 direct deps
        ' but must come before c which depends on b).
        Dim dependents As New Dictionary(Of FhxExportItem, HashSet(Of FhxExportItem))()
        Dim inDegree As New Dictionary(Of FhxExportItem, Integer)()
        For Each item As FhxExportItem In sourceOrdered
            dependents(item) = New HashSet(Of FhxExportItem)()
            inDegree(item) = 0
        Next
        For Each item As FhxExportItem In sourceOrdered
            Dim obj As FhxObject = item.FhxObject
            If obj Is Nothing OrElse obj.References Is Nothing Then Continue For
            For Each reference As FhxReference In obj.References
                ' The first target type that matches a selected item other than the referencing
                ' item itself creates the edge, and the remaining types are skipped.
                For Each targetObjectType As String In FhxReferenceResolver.GetTargetObjectTypes(reference.ReferenceType)
                    Dim referenceTarget As FhxExportItem = Nothing
                    Dim key As String = MakeExportObjectKey(targetObjectType, reference.Target)
                    If keyToItem.TryGetValue(key, referenceTarget) AndAlso referenceTarget IsNot item Then
                        ' Add returns False for a repeated edge, so repeated references raise the
                        ' in-degree only once, matching the single decrement.
                        If dependents(referenceTarget).Add(item) Then
                            inDegree(item) += 1
                        End If
                        Exit For
                    End If
                Next
            Next
        Next
        ' BFS (Kahn's algorithm): prefer items in source order as tie-breaker.
        Dim ordered As New List(Of FhxExportItem)()
        Dim remaining As New HashSet(Of FhxExportItem)(sourceOrdered)
        While remaining.Count > 0
            Dim [next] As FhxExportItem = Nothing
            ' Pick the first item in sourceOrdered order that has no unresolved references
            For Each candidate As FhxExportItem In sourceOrdered
                If remaining.Contains(candidate) AndAlso inDegree(candidate) = 0 Then
                    [next] = candidate
                    Exit For
                End If
            Next
            ' In a valid DAG this should never happen; break cycle by picking any remaining item
            If [next] Is Nothing Then
                For Each candidate As FhxExportItem In sourceOrdered
                    If remaining.Contains(candidate) Then
                        [next] = candidate
                        Exit For
                    End If
                Next
            End If
            ordered.Add([next])
            remaining.Remove([next])
            For Each dependent As FhxExportItem In dependents([next])
                ' Only items still pending are decremented, and the in-degree never goes below
                ' zero.
                If remaining.Contains(dependent) AndAlso inDegree(dependent) > 0 Then inDegree(dependent) -= 1
            Next
        End While
        Return ordered
    End Function

    ''' <summary>
    ''' The NUL separator keeps pairs like ("AB","C") and ("A","BC") distinct. Case is ignored by
    ''' the dictionary's comparer.
    ''' </summary>
    Private Shared Function MakeExportObjectKey(objectType As String, identifier As String) As String
        Return objectType & ChrW(0) & identifier
    End Function
End Class
