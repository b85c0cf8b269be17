' Merges the objects of several parsed documents into one list with a single entry per object type
' and identifier, keeping the latest revision among duplicates. Documents or objects that are
' null, lack an object list, or have a blank type or identifier are skipped. Matching on both
' parts ignores case.
Imports ObdaVel.DeltaV.Fhx.Model

Public NotInheritable Class FhxObjectResolver

    Private Sub New()
    End Sub

    Public Shared Function GetLatestObjects(documents As IEnumerable(Of FhxDocument)) As List(Of FhxObject)
        If documents Is Nothing Then
            Throw New ArgumentNullException(NameOf(documents))
        End If

        Dim latestObjectsByKey As New Dictionary(Of String, FhxObject)(StringComparer.OrdinalIgnoreCase)

        For Each document In documents
            If document Is Nothing OrElse document.Objects Is Nothing Then
                Continue For
            End If

            For Each obj In document.Objects
                If obj Is Nothing OrElse
                   String.IsNullOrWhiteSpace(obj.ObjectType) OrElse
                   String.IsNullOrWhiteSpace(obj.Identifier) Then
                    Continue For
                End If

                Dim key = MakeObjectKey(obj.ObjectType, obj.Identifier)
                Dim existing As FhxObject = Nothing

                If Not latestObjectsByKey.TryGetValue(key, existing) Then
                    latestObjectsByKey.Add(key, obj)
                    Continue For
                End If

                ' A strictly later RevisionTime replaces the stored object, and ties keep the
                ' first one seen. An object without a time never replaces anything, but an untimed
                ' stored object is replaced by any timed one. So a later revision followed by an
                ' earlier one keeps the later.
                If obj.RevisionTime.HasValue Then
                    If existing.RevisionTime.HasValue Then
                        If obj.RevisionTime.Value > existing.RevisionTime.Value Then
                            latestObjectsByKey(key) = obj
                        End If
                    Else
                        latestObjectsByKey(key) = obj
                    End If
                End If
            Next
        Next

        Return latestObjectsByKey.Values.ToList()
    End Function

    Private Shared Function MakeObjectKey(objectType As String, identifier As String) As String
        ' The NUL character separates type from identifier, so "AB"+"C" and "A"+"BC" give
        ' different keys.
        Return objectType & Chr(0) & identifier
    End Function

End Class
