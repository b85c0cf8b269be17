' Loads an FHX export into a grouped, checkable list, lets the user build a selection, and writes
' the selected objects back out as a new FHX file. BtnOpen_Click runs the load: FhxLoader parses
' the file, PopulateTree buckets objects into one ItemGroup per object type, and
' BuildUiIndexAndHandlers builds a per-type lookup and wires change handlers. Those handlers keep
' each group's three-state check and the selection counts in step with item checks. Check-all,
' search, dependency walking and the group checkbox all change IsChecked and then refresh group
' state and counts. ExportSelected_Click passes the loaded document and the checked objects to
' FhxExporter.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports ObdaVel.DeltaV.Fhx
Imports ObdaVel.DeltaV.Fhx.Model
Imports Microsoft.Win32


Partial Public Class MainWindow

    ''' <summary>
    ''' Single view model bound as DataContext; every handler in this window reads and writes
    ''' selection state through it.
    ''' </summary>
    Private ReadOnly _vm As New MainViewModel()

    ''' <summary>
    ''' Lookup is case-insensitive; object types found here get a readable group title and are
    ''' visible by default, while any other type keeps its raw name and is hidden unless hidden
    ''' groups are shown.
    ''' </summary>
    Private ReadOnly _friendlyNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"MODULE_CLASS", "Module Classes"},
        {"MODULE_INSTANCE", "Module Instances"},
        {"MODULE", "Modules"},
        {"SCHEMA", "Schema"},
        {"USER", "Users"},
        {"FUNCTION_BLOCK_DEFINITION", "Function Block Definitions"},
        {"BATCH_RECIPE", "Batch Recipes"},
        {"BATCH_RECIPE_FORMULA", "Batch Recipe Formulas"},
        {"PLANT_AREA", "Areas"},
        {"BATCH_EQUIPMENT_TRAIN_CLASS", "Batch Equipment Train Classes"},
        {"BATCH_EQUIPMENT_TRAIN", "Batch Equipment Trains"},
        {"BATCH_EQUIPMENT_UNIT_MODULE_CLASS", "Batch Unit Module Classes"},
        {"BATCH_EQUIPMENT_UNIT_MODULE", "Batch Unit Modules"},
        {"BATCH_EQUIPMENT_PROCESS_CELL_CLASS", "Batch Process Cell Classes"},
        {"BATCH_EQUIPMENT_PROCESS_CELL", "Batch Process Cells"},
        {"PROCESS_CELL", "Process Cells"},
        {"BATCH_EQUIPMENT_PHASE_CLASS", "Phase Classes"},
        {"ENUMERATION_SET", "Enumeration Sets"}
        }

    ''' <summary>
    ''' Stays Nothing until a load succeeds; export refuses to run while it is Nothing.
    ''' </summary>
    Private _currentDocument As FhxDocument

    Public Sub New()
        InitializeComponent()

        ' The version string also becomes the window title.
        _vm.AppVersion = AppInfo.GetAppVersionString()
        Title = _vm.AppVersion

        _vm.FriendlyNameMap = _friendlyNames
        _vm.ShowHiddenGroups = False

        DataContext = _vm

        ' The group filter captures ShowHiddenGroups when it is built, so it has to be rebuilt
        ' whenever that property changes.
        AddHandler _vm.PropertyChanged,
            Sub(s, args)
                If args.PropertyName = NameOf(MainViewModel.ShowHiddenGroups) Then
                    ApplyGroupFilter()
                End If
            End Sub
        ' The collection view may not exist before the window loads, so the filter is applied
        ' again once it does.
        AddHandler Loaded, Sub() ApplyGroupFilter()


    End Sub

    ''' <summary>
    ''' Shows only ItemGroup entries, and hides groups flagged IsHiddenByDefault unless
    ''' ShowHiddenGroups is on. It does nothing if the GroupsView resource or its view is not
    ''' available yet.
    ''' </summary>
    Private Sub ApplyGroupFilter()
        Dim view = TryCast(Resources("GroupsView"), CollectionViewSource)
        If view Is Nothing Then Return

        Dim icv As ICollectionView = view.View
        If icv Is Nothing Then Return

        ' Copied into a local so the lambda uses the value from this call; a later toggle takes
        ' effect through the PropertyChanged handler, which calls this method again.
        Dim show = _vm.ShowHiddenGroups
        icv.Filter = Function(item)
                         Dim g = TryCast(item, ItemGroup)
                         If g Is Nothing Then Return False
                         If show Then Return True
                         Return Not g.IsHiddenByDefault
                     End Function

        icv.Refresh()
    End Sub

    Private Sub BtnOpen_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog With {
            .Title = "Select the file to analyze",
            .Filter = "DeltaV Export files (*.fhx)|*.fhx",
            .CheckFileExists = True,
            .CheckPathExists = True
        }

        If dlg.ShowDialog(Me) <> True Then
            _vm.Status = "No file selected."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        ' The window is disabled and shows a wait cursor during parsing; the Finally block
        ' restores both, even on the early Return after a parse failure.
        IsEnabled = False
        Cursor = Cursors.Wait

        Try
            ' Path and file name are set before parsing, so the UI shows the chosen file while the
            ' parse runs.
            _vm.SelectedPath = dlg.FileName
            _vm.FileName = Path.GetFileName(dlg.FileName)
            _vm.Status = "Reading and parsing FHX file…"
            _vm.Notify(NameOf(MainViewModel.FileName), NameOf(MainViewModel.Status))

            Try
                _currentDocument = FhxLoader.Load(dlg.FileName)
            Catch ex As Exception
                _vm.Status = "Could not read FHX file: " & ex.Message
                _vm.Notify(NameOf(MainViewModel.Status))
                Return
            End Try

            ' Order matters: the tree must exist before the index and handlers are built over its
            ' groups and items.
            PopulateTree(_currentDocument)

            BuildUiIndexAndHandlers()

            ' Uncheck all items and fix group state
            For Each g In _vm.Groups
                For Each it In g.Items
                    it.IsChecked = False
                Next
                UpdateGroupCheckStateFromChildren(g)
            Next


            RecountSelection()
            ' Right after a load, TotalCount equals the number of parsed objects, so it is
            ' recorded here as the header total.
            _vm.TotalHeaders = _vm.TotalCount
            _vm.Status = $"✅ Done. Headers found: {_vm.TotalCount}. Groups: {_vm.Groups.Count}."
            _vm.Notify(NameOf(MainViewModel.Status),
                       NameOf(MainViewModel.TotalHeaders),
                       NameOf(MainViewModel.Summary),
                       NameOf(MainViewModel.SelectedCount),
                       NameOf(MainViewModel.TotalCount),
                       NameOf(MainViewModel.SelectionSummary))

            ' The new groups need the current hidden-group filter applied.
            ApplyGroupFilter()

        Finally
            IsEnabled = True
            Cursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' If the About window cannot be created or shown, a plain message box shows the version and
    ''' the error instead.
    ''' </summary>
    Private Sub About_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dlg As New AboutWindow With {.Owner = Me}
            dlg.ShowDialog()
        Catch ex As Exception
            Dim ver = AppInfo.GetAppVersionString()
            MessageBox.Show(
                Me,
                $"{ver}{Environment.NewLine}About dialog is unavailable.{Environment.NewLine}{ex.Message}",
                "About DVXtract",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
        End Try
    End Sub


    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Groups appear in the order their type is first met in doc.Objects. For example, objects of
    ''' types MODULE, MODULE_CLASS, MODULE produce two groups, MODULE first and then MODULE_CLASS.
    ''' </summary>
    Private Sub PopulateTree(doc As FhxDocument)
        ' Clear any existing groups/items
        _vm.Groups.Clear()

        ' Grouping is case-sensitive, so type strings that differ only in case make separate
        ' groups, even though the friendly-name lookup would give them the same title.
        Dim groupMap As New Dictionary(Of String, ItemGroup)(StringComparer.Ordinal)

        ' Bucket each object from the document into groups by ObjectType
        For Each obj In doc.Objects
            Dim g As ItemGroup = Nothing
            If Not groupMap.TryGetValue(obj.ObjectType, g) Then
                g = CreateUiGroup(obj.ObjectType)
                groupMap.Add(obj.ObjectType, g)
                _vm.Groups.Add(g)
            End If

            ' StartIndex and FhxObject keep the link back to the parsed object; export and
            ' dependency walking read FhxObject.
            Dim it As New ItemInstance With {
                .Name = obj.Identifier,
                .DbId = obj.DbId,
                .HeaderLine = BuildUiHeaderText(obj),
                .StartIndex = obj.StartLine,
                .FhxObject = obj,
                .IsChecked = False
            }
            g.Items.Add(it)
        Next

        ' Sort items within each group by Name
        For Each g In _vm.Groups
            ' Items are rebuilt in case-insensitive name order; the sort works on a copy because
            ' the collection is cleared and refilled.
            Dim sorted = g.Items.OrderBy(Function(it) it.Name,
                                 StringComparer.OrdinalIgnoreCase).ToList()
            g.Items.Clear()
            For Each it In sorted
                g.Items.Add(it)
            Next
        Next


    End Sub

    Private Function CreateUiGroup(objectType As String) As ItemGroup
        Dim g As New ItemGroup() With {
        .Type = objectType,
        .CheckState = False
    }

        Dim friendly As String = Nothing
        If _friendlyNames.TryGetValue(objectType, friendly) Then
            ' Known category in our map: show a nice name and visible by default
            g.DisplayName = friendly
            g.IsHiddenByDefault = False
        Else
            ' Unknown category: show raw type name and hide by default
            g.DisplayName = objectType
            g.IsHiddenByDefault = True
        End If

        Return g
    End Function

    ''' <summary>
    ''' Plant area is shown in preference to category, never both. A user is appended in
    ''' parentheses, with the modified date in dd-MMM-yyyy form when one is present. With a plant
    ''' area of AREA_A and a user ADMIN but no date, the result is PLANT_AREA="AREA_A" (ADMIN). An
    ''' object with none of these fields gives an empty string.
    ''' </summary>
    Private Function BuildUiHeaderText(obj As FhxObject) As String
        ' Simple UI header line (not used by export, just for display)
        Dim parts As New List(Of String)
        If Not String.IsNullOrWhiteSpace(obj.PlantArea) Then
            parts.Add($"PLANT_AREA=""{obj.PlantArea}""")
        ElseIf Not String.IsNullOrWhiteSpace(obj.Category) Then
            parts.Add($"CATEGORY=""{obj.Category}""")
        End If
        If Not String.IsNullOrWhiteSpace(obj.UserId) Then
            If obj.ModifiedDate.HasValue Then
                parts.Add($"({obj.UserId}: {obj.ModifiedDate.Value:dd-MMM-yyyy})")
            Else
                parts.Add($"({obj.UserId})")
            End If
        End If
        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' Builds _vm.IndexByTypeName, which maps type to a lookup by name or DbId to item; dependency
    ''' walking resolves reference targets through it. This method also subscribes handlers so that
    ''' any item check updates its group and the counts. It must run after PopulateTree, for the new
    ''' items.
    ''' </summary>
    Private Sub BuildUiIndexAndHandlers()
        _vm.IndexByTypeName = New Dictionary(Of String, Dictionary(Of String, ItemInstance))(StringComparer.Ordinal)

        For Each grp In _vm.Groups
            Dim type = grp.Type
            Dim byName As New Dictionary(Of String, ItemInstance)(StringComparer.Ordinal)

            ' Index by both Name and DbId
            For Each it In grp.Items
                If Not String.IsNullOrWhiteSpace(it.Name) Then
                    ' With duplicate names in a group, the item that comes later in sorted order
                    ' replaces the earlier entry.
                    byName(it.Name) = it
                End If

                ' A DbId is added only when no name already uses that key, so a name always takes
                ' priority over an equal DbId.
                If Not String.IsNullOrWhiteSpace(it.DbId) AndAlso Not byName.ContainsKey(it.DbId) Then
                    byName(it.DbId) = it
                End If

                ' Each item change triggers a full group re-evaluation and recount, so bulk loops
                ' that set IsChecked repeat this work once per item.
                AddHandler it.PropertyChanged,
        Sub(s, eargs)
            If eargs.PropertyName = NameOf(ItemInstance.IsChecked) Then
                UpdateGroupCheckStateFromChildren(grp)
                RecountSelection()
                _vm.Notify(NameOf(MainViewModel.SelectedCount),
                   NameOf(MainViewModel.TotalCount),
                   NameOf(MainViewModel.SelectionSummary))
            End If
        End Sub
            Next

            _vm.IndexByTypeName(type) = byName

            ' Also update the selection counts when the group's check state changes
            AddHandler grp.PropertyChanged,
    Sub(s, eargs)
        If eargs.PropertyName = NameOf(ItemGroup.CheckState) Then
            RecountSelection()
            _vm.Notify(NameOf(MainViewModel.SelectedCount),
                           NameOf(MainViewModel.TotalCount),
                           NameOf(MainViewModel.SelectionSummary))
        End If
    End Sub
        Next
    End Sub

    ''' <summary>
    ''' Explicitly refreshes each group and the counts after its loop. The status also changes, so
    ''' Status is notified along with the counts.
    ''' </summary>
    Private Sub CheckAll_Click(sender As Object, e As RoutedEventArgs)
        For Each g In _vm.Groups
            For Each it In g.Items
                it.IsChecked = True
            Next
            UpdateGroupCheckStateFromChildren(g)
        Next
        RecountSelection()
        _vm.Status = "All items checked."
        _vm.Notify(NameOf(MainViewModel.SelectedCount),
               NameOf(MainViewModel.TotalCount),
               NameOf(MainViewModel.SelectionSummary),
               NameOf(MainViewModel.Status))
    End Sub


    Private Sub UncheckAll_Click(sender As Object, e As RoutedEventArgs)
        For Each g In _vm.Groups
            For Each it In g.Items
                it.IsChecked = False
            Next
            UpdateGroupCheckStateFromChildren(g)
        Next
        RecountSelection()
        _vm.Status = "All items unchecked."
        _vm.Notify(NameOf(MainViewModel.SelectedCount),
               NameOf(MainViewModel.TotalCount),
               NameOf(MainViewModel.SelectionSummary),
               NameOf(MainViewModel.Status))
    End Sub
    ''' <summary>
    ''' Routes a mouse press on a group checkbox to the custom tri-state logic instead of the
    ''' checkbox's built-in cycle.
    ''' </summary>
    Private Sub GroupCheckBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        CoerceGroupCheck(sender, e)   ' handle click BEFORE WPF resets the three-state cycle
    End Sub

    Private Sub GroupCheckBox_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        e.Handled = True              ' prevent WPF from changing the visual state after our logic
    End Sub

    ''' <summary>
    ''' Space and Enter on a focused group checkbox get the same custom toggle as a click.
    ''' </summary>
    Private Sub GroupCheckBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Space OrElse e.Key = Key.Enter Then
            CoerceGroupCheck(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' An indeterminate group (CheckState Nothing) or an unchecked group becomes fully checked, and
    ''' a fully checked group becomes fully unchecked. For example, a group with 2 of 5 items
    ''' checked is indeterminate, so one click checks all 5 and its state becomes True.
    ''' </summary>
    Private Sub CoerceGroupCheck(sender As Object, e As RoutedEventArgs)
        Dim cb = TryCast(sender, CheckBox)
        Dim g = TryCast(cb?.DataContext, ItemGroup)
        If g Is Nothing Then Return

        Dim goChecked As Boolean = If(g.CheckState Is Nothing, True, Not g.CheckState.Value)

        ' Marking the event handled keeps the checkbox from applying its own toggle on top of the
        ' item changes below.
        e.Handled = True
        For Each it In g.Items
            it.IsChecked = goChecked
        Next


        UpdateGroupCheckStateFromChildren(g)


        ' Because the built-in toggle was suppressed, the state derived from the items is pushed
        ' onto the checkbox directly.
        cb.IsChecked = g.CheckState

        RecountSelection()
        _vm.Notify(NameOf(MainViewModel.SelectedCount),
               NameOf(MainViewModel.TotalCount),
               NameOf(MainViewModel.SelectionSummary))
    End Sub

    ''' <summary>
    ''' Objects are collected in group display order and then item order. The whole loaded document
    ''' is passed with them, so the exporter has the full parsed content while writing only the
    ''' subset.
    ''' </summary>
    Private Sub ExportSelected_Click(sender As Object, e As RoutedEventArgs)
        If _currentDocument Is Nothing Then
            _vm.Status = "No FHX file loaded. Open a file first."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        ' Work out which objects are selected for export
        Dim selectedObjects As New List(Of FhxObject)

        For Each g In _vm.Groups
            For Each it In g.Items
                ' Items with no parsed object behind them are skipped even when they are checked.
                If it.IsChecked AndAlso it.FhxObject IsNot Nothing Then
                    selectedObjects.Add(it.FhxObject)
                End If
            Next
        Next

        If selectedObjects.Count = 0 Then
            _vm.Status = "Nothing to export. Select one or more items."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        ' Ask the user where to save the exported subset
        Dim dlg As New SaveFileDialog With {
            .Title = "Export Selected Objects",
            .Filter = "DeltaV Export files (*.fhx)|*.fhx",
            .FileName = "DVXtract_Selected.fhx",
            .OverwritePrompt = True
        }

        If dlg.ShowDialog(Me) <> True Then
            _vm.Status = "Export cancelled."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        ' An exporter exception is turned into a status message; the selection is left unchanged.
        Try
            FhxExporter.Export(_currentDocument, selectedObjects, dlg.FileName)

            _vm.Status = $"Exported {selectedObjects.Count} item(s) to {dlg.FileName}"
        Catch ex As Exception
            _vm.Status = "Export failed: " & ex.Message
        End Try

        _vm.Notify(NameOf(MainViewModel.Status))

    End Sub

    ''' <summary>
    ''' Does a breadth-first walk from the checked items: each reference of a mapped kind is
    ''' resolved by target name or DbId and checked, and the target is then queued so its own
    ''' references are followed. For example, if a checked module refers to module class C and C
    ''' refers to function block definition F, both C and F get checked, and the status reads
    ''' Selected 2 dependent item(s). Reference kinds outside the four cases are ignored.
    ''' </summary>
    Private Sub SelectDependencies_Click(sender As Object, e As RoutedEventArgs)
        If _vm.Groups Is Nothing OrElse _vm.Groups.Count = 0 Then
            _vm.Status = "No items to analyze."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        ' Seed the queue with all currently selected items
        Dim queue As New Queue(Of ItemInstance)()
        ' Keys are type|Name and compared case-insensitively; they stop cycles and repeat visits.
        ' Items that start out checked are seeded so they are never counted as new.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each g In _vm.Groups
            For Each it In g.Items
                If it.IsChecked Then
                    queue.Enqueue(it)
                    seen.Add(MakeObjectKey(g.Type, it.Name))
                End If
            Next
        Next

        If queue.Count = 0 Then
            _vm.Status = "Select one or more items first."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        Dim newlyChecked As Integer = 0

        While queue.Count > 0
            Dim current = queue.Dequeue()
            Dim obj = current.FhxObject
            If obj Is Nothing Then Continue While

            For Each r In obj.References

                Select Case r.ReferenceType

                    Case FhxReferenceType.FunctionBlockDefinition
                        SelectAndQueueIfFound(
                    {"FUNCTION_BLOCK_DEFINITION"},
                    r.Target, queue, seen, newlyChecked)

                    Case FhxReferenceType.ModuleClass
                        SelectAndQueueIfFound(
                    {"MODULE_CLASS"},
                    r.Target, queue, seen, newlyChecked)

                    ' A recipe step target is looked for among phase classes first and then among
                    ' batch recipes; the first type that contains it wins.
                    Case FhxReferenceType.RecipeStepDefinition
                        SelectAndQueueIfFound(
                    {"BATCH_EQUIPMENT_PHASE_CLASS", "BATCH_RECIPE"},
                    r.Target, queue, seen, newlyChecked)

                    Case FhxReferenceType.Recipe
                        SelectAndQueueIfFound(
                    {"BATCH_RECIPE"},
                    r.Target, queue, seen, newlyChecked)

                End Select
            Next

        End While

        ' Re-evaluate group check state after all selections
        For Each g In _vm.Groups
            ' Groups are refreshed again once the walk ends, after every dependency check is in
            ' place.
            UpdateGroupCheckStateFromChildren(g)
        Next

        RecountSelection()

        If newlyChecked = 0 Then
            _vm.Status = "No additional dependencies found."
        Else
            _vm.Status = $"Selected {newlyChecked} dependent item(s)."
        End If

        _vm.Notify(
        NameOf(MainViewModel.Status),
        NameOf(MainViewModel.SelectedCount),
        NameOf(MainViewModel.TotalCount),
        NameOf(MainViewModel.SelectionSummary)
    )
    End Sub
    ''' <summary>
    ''' Builds the type|identifier key used by the seen set; the same identifier under different
    ''' types gives different keys.
    ''' </summary>
    Private Function MakeObjectKey(objectType As String, identifier As String) As String
        Return $"{objectType}|{identifier}"
    End Function
    ''' <summary>
    ''' Types are tried in the given order. When the first type that has refName was already
    ''' visited, the search stops without trying later types. Otherwise the target is checked if
    ''' needed, counted in newlyChecked only when it was unchecked, queued and marked seen. Blank
    ''' names and a missing index mean no action.
    ''' </summary>
    Private Sub SelectAndQueueIfFound(candidateTypes As IEnumerable(Of String),
                                  refName As String,
                                  queue As Queue(Of ItemInstance),
                                  seen As HashSet(Of String),
                                  ByRef newlyChecked As Integer)

        If String.IsNullOrWhiteSpace(refName) Then Exit Sub
        If _vm.IndexByTypeName Is Nothing Then Exit Sub

        For Each t In candidateTypes
            Dim byName As Dictionary(Of String, ItemInstance) = Nothing
            If Not _vm.IndexByTypeName.TryGetValue(t, byName) Then Continue For

            Dim targetItem As ItemInstance = Nothing
            If Not byName.TryGetValue(refName, targetItem) Then Continue For

            ' The key uses the item's Name, not refName, so a reference made by DbId and one made
            ' by name reach the same key.
            Dim key = MakeObjectKey(t, targetItem.Name)
            If seen.Contains(key) Then Exit For

            If Not targetItem.IsChecked Then
                targetItem.IsChecked = True
                newlyChecked += 1
            End If

            queue.Enqueue(targetItem)
            seen.Add(key)
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Sets True when every item is checked, False when none are, and Nothing (indeterminate) for a
    ''' mix; an empty group counts as False. For example, items checked, unchecked, checked give
    ''' Nothing.
    ''' </summary>
    Private Sub UpdateGroupCheckStateFromChildren(g As ItemGroup)
        If g Is Nothing Then Return
        If g.Items.Count = 0 Then
            g.CheckState = False
            Return
        End If

        Dim allChecked As Boolean = True
        Dim noneChecked As Boolean = True
        For Each it In g.Items
            If it.IsChecked Then noneChecked = False Else allChecked = False
        Next

        Dim newState As Boolean? =
        If(allChecked, True, If(noneChecked, False, CType(Nothing, Boolean?)))

        ' The property is written only when the state actually changes, so anything hooked to
        ' CheckState does not run for an unchanged value.
        If Not Nullable.Equals(g.CheckState, newState) Then
            g.CheckState = newState
        End If
    End Sub

    ''' <summary>
    ''' Recomputes both counts from scratch across all groups; callers must notify the counts and
    ''' SelectionSummary themselves.
    ''' </summary>
    Private Sub RecountSelection()
        Dim total As Integer = 0
        Dim selected As Integer = 0
        For Each g In _vm.Groups
            For Each it In g.Items
                total += 1
                If it.IsChecked Then selected += 1
            Next
        Next
        _vm.TotalCount = total
        _vm.SelectedCount = selected
    End Sub

    ''' <summary>
    ''' Turns a wildcard pattern into an unanchored regex, so the result matches anywhere inside the
    ''' text. For example, FIC*1? escapes to FIC\*1\? and then becomes FIC.*1., which matches FIC101
    ''' as well as XFIC-1A. A blank pattern returns Nothing.
    ''' </summary>
    Private Function WildcardToRegex(pattern As String) As String
        If String.IsNullOrWhiteSpace(pattern) Then Return Nothing

        ' Escape everything as literal, then turn the escaped * and ? into regex wildcards
        Dim escaped = Regex.Escape(pattern.Trim())
        Return escaped.Replace("\*", ".*").Replace("\?", ".")
    End Function

    ''' <summary>
    ''' Search only adds to the selection and never unchecks anything. Matching is case-insensitive
    ''' against an item's name, DbId or display header line. matchCount includes matches that were
    ''' already checked.
    ''' </summary>
    Private Sub SearchSelect_Click(sender As Object, e As RoutedEventArgs)
        Dim raw = SearchBox.Text
        If String.IsNullOrWhiteSpace(raw) Then
            _vm.Status = "Enter a search term (use * and ? for wildcards)."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        Dim pattern = WildcardToRegex(raw)
        If pattern Is Nothing Then Return

        ' Built fresh for each search; the Compiled option adds a compile step to every search.
        Dim rx As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Dim matchCount As Integer = 0

        For Each g In _vm.Groups
            For Each it In g.Items
                Dim isMatch As Boolean =
            (Not String.IsNullOrEmpty(it.Name) AndAlso rx.IsMatch(it.Name)) OrElse
            (Not String.IsNullOrEmpty(it.DbId) AndAlso rx.IsMatch(it.DbId)) OrElse
            (Not String.IsNullOrEmpty(it.HeaderLine) AndAlso rx.IsMatch(it.HeaderLine))

                If isMatch Then
                    If Not it.IsChecked Then it.IsChecked = True
                    matchCount += 1
                End If
            Next
            UpdateGroupCheckStateFromChildren(g)
        Next

        RecountSelection()

        _vm.Status = If(matchCount = 0,
                    $"No matches for {raw}.",
                    $"Selected {matchCount} item(s) for {raw}.")

        _vm.Notify(
        NameOf(MainViewModel.Status),
        NameOf(MainViewModel.SelectedCount),
        NameOf(MainViewModel.TotalCount),
        NameOf(MainViewModel.SelectionSummary)
    )
    End Sub
    ''' <summary>
    ''' Enter in the search box runs the same search as the button and is marked handled, so the key
    ''' goes no further.
    ''' </summary>
    Private Sub SearchBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            SearchSelect_Click(sender, e)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the message returned by the license dialog first. When a license is then present, that
    ''' message is replaced by a line naming the licensee and its expiry date.
    ''' </summary>
    Private Sub License_Enter_Click(sender As Object, e As RoutedEventArgs)
        Dim currentApp = TryCast(Application.Current, App)
        If currentApp Is Nothing Then Return

        ' This opens the license entry dialog and activates/replaces.
        Dim msg = currentApp.ReplaceLicenseViaDialog()

        _vm.Status = msg
        _vm.Notify(NameOf(MainViewModel.Status))

        If currentApp.CurrentLicense IsNot Nothing Then
            _vm.Status =
            $"Licensed to {currentApp.CurrentLicense.LicenseUser} - {currentApp.CurrentLicense.Organisation}, " &
            $"expires {currentApp.CurrentLicense.ExpiresUtc:dd-MMM-yyyy}."
            _vm.Notify(NameOf(MainViewModel.Status))
        End If
    End Sub

End Class
