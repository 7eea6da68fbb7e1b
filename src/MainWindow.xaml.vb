' Loads a text export, finds its object headers, groups them by type in a check-box list, and
' writes the chosen objects' blocks to a new file. Opening a file decodes it into SourceLines.
' ParseHeaders then builds one group per header type, with items that record their header's line
' index, and the view model's groups and per-type name index are replaced. Items can be checked by
' hand, by group, by wildcard search or by following references between blocks. Each of these
' paths ends by recomputing the groups' tri-states and the counts. Export and dependency search
' both read SourceLines by StartIndex, so the lines and the groups must come from the same load.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Microsoft.Win32

Partial Public Class MainWindow

    ''' <summary>
    ''' A header is a line holding only an uppercase token followed by KEY=value pairs, where each
    ''' value is either quoted or a bare run without spaces or quotes; trailing whitespace is
    ''' allowed. For example `MODULE_CLASS NAME="A" X=1` matches, while any lowercase or unpaired
    ''' text does not.
    ''' </summary>
    Private Const SectionStartRegex As String = "^[A-Z0-9_]+(?:\s+[A-Z0-9_]+=(?:""[^""]*""|[^""\s]+))*\s*$"
    Private ReadOnly _rxHeader As New Regex(SectionStartRegex, RegexOptions.Compiled)
    ''' <summary>
    ''' Captures the leading type token. The header pattern already requires that token to end at
    ''' whitespace or at line end, so the word boundary holds on every header.
    ''' </summary>
    Private ReadOnly _rxType As New Regex("^([A-Z0-9_]+)\b", RegexOptions.Compiled)
    Private ReadOnly _rxName As New Regex("\bNAME=""([^""]+)""", RegexOptions.Compiled)
    Private ReadOnly _rxUserTime As New Regex("^\s*user=""([^""]+)""\s+time=\d+/\*\s*""([^""]+)""\s*\*/", RegexOptions.Compiled)
    ''' <summary>
    ''' The word boundary after FUNCTION_BLOCK fails when an underscore follows, so
    ''' FUNCTION_BLOCK_DEFINITION headers are not taken as references.
    ''' </summary>
    Private ReadOnly _rxFuncDefRef As New Regex("^\s*FUNCTION_BLOCK\b.*\bDEFINITION\s*=\s*""([^""]+)""", RegexOptions.Compiled)
    ''' <summary>
    ''' Matches lines opening with MODULE_BLOCK and captures the MODULE="..." value, which
    ''' SelectDependencies looks up among MODULE_CLASS items.
    ''' </summary>
    Private ReadOnly _rxModuleRef As New Regex("^\s*MODULE_BLOCK\b.*\bMODULE\s*=\s*""([^""]+)""", RegexOptions.Compiled)
    ''' <summary>
    ''' Captures the DEFINITION of a STEP line, which is looked up as a phase class first and as a
    ''' batch recipe second.
    ''' </summary>
    Private ReadOnly _rxRecipeStepDefRef As New Regex("^\s*STEP\b.*\bDEFINITION\s*=\s*""([^""]+)""", RegexOptions.Compiled)
    Private ReadOnly _rxTag As New Regex("\bTAG=""([^""]+)""", RegexOptions.Compiled)

    ''' <summary>
    ''' The single data context. SourceLines, Groups and IndexByTypeName on it are replaced on each
    ''' load and read by every other handler.
    ''' </summary>
    Private ReadOnly _vm As New MainViewModel()
    ''' <summary>
    ''' Maps header types to display names, ignoring case. Types absent from this map still get
    ''' groups, but ParseHeaders hides them by default.
    ''' </summary>
    Private ReadOnly _friendlyNames As Dictionary(Of String, String)

    Public Sub New()

        ' Built before InitializeComponent and before any parse, since ParseHeaders reads it and
        ' the view model receives the same instance.
        _friendlyNames = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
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

        Me.InitializeComponent()

        _vm.AppVersion = AppInfo.GetAppVersionString()
        Me.Title = _vm.AppVersion
        _vm.FriendlyNameMap = _friendlyNames
        _vm.ShowHiddenGroups = False

        Me.DataContext = _vm

        ' The filter lambda copies ShowHiddenGroups when it is built, so it must be rebuilt
        ' whenever that flag changes.
        AddHandler _vm.PropertyChanged, Sub(s, args)
                                            If args.PropertyName = NameOf(MainViewModel.ShowHiddenGroups) Then
                                                ApplyGroupFilter()
                                            End If
                                        End Sub

        ' Also applied once the window has loaded. ApplyGroupFilter returns early while the
        ' GroupsView resource or its view is absent.
        AddHandler Me.Loaded, Sub()
                                  ApplyGroupFilter()
                              End Sub
    End Sub

    ''' <summary>
    ''' Installs a filter on the GroupsView collection view. Anything that is not a group is
    ''' dropped, and groups flagged hidden by default are kept only while ShowHiddenGroups is true.
    ''' </summary>
    Private Sub ApplyGroupFilter()
        Dim viewSource = TryCast(Me.Resources("GroupsView"), CollectionViewSource)
        Dim view As ICollectionView = If(viewSource Is Nothing, Nothing, viewSource.View)
        If view Is Nothing Then Return

        Dim show = _vm.ShowHiddenGroups
        view.Filter = Function(item As Object)
                          Dim g = TryCast(item, ItemGroup)
                          If g Is Nothing Then Return False
                          If show Then Return True
                          Return Not g.IsHiddenByDefault
                      End Function
        view.Refresh()
    End Sub

    ''' <summary>
    ''' Reads and parses the chosen file, then replaces the groups and the per-type name index. The
    ''' window stays disabled with a wait cursor for the duration, and every exit path restores
    ''' both.
    ''' </summary>
    Private Sub BtnOpen_Click(sender As Object, e As RoutedEventArgs)
        Me.IsEnabled = False
        Me.Cursor = Cursors.Wait

        Dim ofd As New OpenFileDialog With {
            .Title = "Select the file to analyze",
            .Filter = "DeltaV Export files (*.fhx)|*.fhx",
            .CheckFileExists = True,
            .CheckPathExists = True
        }

        If ofd.ShowDialog(Me) <> True Then
            _vm.Status = "No file selected."
            _vm.Notify(NameOf(MainViewModel.Status), NameOf(MainViewModel.Summary), NameOf(MainViewModel.SelectionSummary))
            Me.IsEnabled = True
            Me.Cursor = Cursors.Arrow
            Exit Sub
        End If

        _vm.SelectedPath = ofd.FileName
        _vm.FileName = Path.GetFileName(ofd.FileName)
        _vm.Status = "Reading file…"
        _vm.Notify(NameOf(MainViewModel.FileName), NameOf(MainViewModel.Status), NameOf(MainViewModel.Summary), NameOf(MainViewModel.SelectionSummary))

        Dim lines As String()
        Try
            lines = ReadLinesWithFallback(ofd.FileName)
        Catch ex As Exception
            _vm.Status = "❌ Could not decode the file with supported encodings."
            _vm.Notify(NameOf(MainViewModel.Status), NameOf(MainViewModel.Summary), NameOf(MainViewModel.SelectionSummary))
            Me.IsEnabled = True
            Me.Cursor = Cursors.Arrow
            Exit Sub
        End Try

        ' Stored before parsing because export and dependency search read block lines from this
        ' exact array by StartIndex.
        _vm.SourceLines = lines

        _vm.Status = "Parsing…"
        _vm.Notify(NameOf(MainViewModel.Status), NameOf(MainViewModel.Summary), NameOf(MainViewModel.SelectionSummary))
        Dim groups = ParseHeaders(lines)

        ' Items are sorted by name, ignoring case. The collection is cleared and refilled rather
        ' than replaced, so anything bound to g.Items keeps the same instance.
        For Each g In groups
            Dim sortedItems = g.Items.OrderBy(Function(it) it.Name, StringComparer.OrdinalIgnoreCase).ToList()
            g.Items.Clear()
            For Each it In sortedItems
                g.Items.Add(it)
            Next
        Next

        For Each g In groups
            For Each it In g.Items
                ' Items start unchecked after each load, and each group starts False to match.
                it.IsChecked = False
            Next
            g.CheckState = False
        Next

        _vm.Groups.Clear()
        For Each g In groups
            _vm.Groups.Add(g)
        Next

        ' Index keyed by type, then by exact item name, and used by SelectAndQueueIfFound. When
        ' two items in a group share a name, the later one in sorted order takes the slot.
        _vm.IndexByTypeName = New Dictionary(Of String, Dictionary(Of String, ItemInstance))(StringComparer.Ordinal)
        For Each g In _vm.Groups
            Dim nameDict As New Dictionary(Of String, ItemInstance)(StringComparer.Ordinal)
            For Each it In g.Items
                nameDict(it.Name) = it
                ' An item's check change recomputes its group's tri-state and the counts, so
                ' ticking one of three items moves the group to indeterminate.
                AddHandler it.PropertyChanged, Sub(s, eargs)
                                                   If eargs.PropertyName = NameOf(ItemInstance.IsChecked) Then
                                                       UpdateGroupCheckStateFromChildren(g)
                                                       RecountSelection()
                                                       _vm.Notify(NameOf(MainViewModel.SelectedCount),
                                                           NameOf(MainViewModel.TotalCount),
                                                           NameOf(MainViewModel.SelectionSummary))
                                                   End If
                                               End Sub
            Next
            _vm.IndexByTypeName(g.Type) = nameDict
            ' Group changes also recount. This covers state set through
            ' UpdateGroupCheckStateFromChildren as well as state set from the group check box.
            AddHandler g.PropertyChanged, Sub(s, eargs)
                                              If eargs.PropertyName = NameOf(ItemGroup.CheckState) Then
                                                  RecountSelection()
                                                  _vm.Notify(NameOf(MainViewModel.SelectedCount),
                                                          NameOf(MainViewModel.TotalCount),
                                                          NameOf(MainViewModel.SelectionSummary))
                                              End If
                                          End Sub
        Next

        For Each g In _vm.Groups
            UpdateGroupCheckStateFromChildren(g)
        Next

        RecountSelection()
        _vm.Status = $"✅ Done. Headers found: {_vm.TotalCount}. Groups: {_vm.Groups.Count}."
        _vm.Notify(NameOf(MainViewModel.Status), NameOf(MainViewModel.Summary), NameOf(MainViewModel.SelectionSummary))

        ' Reapplied because the groups were just replaced.
        ApplyGroupFilter()

        Me.IsEnabled = True
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' If the About window cannot be shown, a message box reports the version and the exception
    ''' message instead.
    ''' </summary>
    Private Sub About_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim w As New AboutWindow With {
                .Owner = Me
            }
            w.ShowDialog()
        Catch ex As Exception
            Dim ver = AppInfo.GetAppVersionString()
            MessageBox.Show(Me, $"{ver}{Environment.NewLine}About dialog is unavailable.{Environment.NewLine}{ex.Message}",
                        "About DVXtract", MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Scans every line except the last, since a header only counts when the line after it starts
    ''' with user=. Groups appear in the order their type first occurs, and each item keeps its
    ''' header's index as StartIndex.
    ''' </summary>
    Private Function ParseHeaders(ByVal lines As String()) As List(Of ItemGroup)
        Dim groups As New List(Of ItemGroup)
        Dim map As New Dictionary(Of String, ItemGroup)(StringComparer.Ordinal)

        For i = 0 To lines.Length - 2
            Dim line = lines(i)
            Dim nextLine = lines(i + 1).TrimStart()
            If Not _rxHeader.IsMatch(line) Then Continue For
            If Not nextLine.StartsWith("user=") Then Continue For

            Dim t As String = "UNKNOWN"
            Dim n As String = "(no NAME/TAG)"

            Dim typeMatch = _rxType.Match(line)
            If typeMatch.Success Then t = typeMatch.Groups(1).Value

            Dim g As ItemGroup = Nothing
            ' A new group takes its display name from _friendlyNames when that map has a non-empty
            ' entry. Otherwise the raw type is shown and the group is hidden by default.
            If Not map.TryGetValue(t, g) Then
                g = New ItemGroup With {.Type = t}

                Dim friendly As String = Nothing
                Dim hasFriendly = False
                If _friendlyNames IsNot Nothing Then
                    hasFriendly = _friendlyNames.TryGetValue(t, friendly)
                End If

                If hasFriendly AndAlso Not String.IsNullOrEmpty(friendly) Then
                    g.DisplayName = friendly
                    g.IsHiddenByDefault = False
                Else
                    g.DisplayName = t
                    g.IsHiddenByDefault = True
                End If

                map.Add(t, g)
                groups.Add(g)
            End If

            Dim fullHeader As String = line.Trim()

            Dim nameMatch As Match
            ' MODULE and MODULE_INSTANCE headers are named by TAG when present, falling back to
            ' NAME. Other types use NAME only and keep "(no NAME/TAG)" when it is missing.
            If t = "MODULE" OrElse t = "MODULE_INSTANCE" Then
                nameMatch = _rxTag.Match(line)
                If Not nameMatch.Success Then
                    nameMatch = _rxName.Match(line)
                End If
            Else
                nameMatch = _rxName.Match(line)
            End If

            ' The header text kept for display is whatever follows the matched attribute, so
            ' `MODULE_CLASS NAME="A" CATEGORY="C"` is stored as `CATEGORY="C"` with name A. If no
            ' attribute matched, the whole trimmed header line is kept.
            If nameMatch.Success Then
                n = nameMatch.Groups(1).Value
                Dim full = nameMatch.Value
                Dim idx = fullHeader.IndexOf(full, StringComparison.Ordinal)
                If idx >= 0 Then fullHeader = fullHeader.Substring(idx + full.Length).Trim()
            End If

            ' Unit module class headers keep none of their header text; only a CATEGORY found
            ' below, if any, is shown.
            If t = "BATCH_EQUIPMENT_UNIT_MODULE_CLASS" Then
                fullHeader = ""
            End If

            If t.EndsWith("ENUMERATION_SET") OrElse t = "BATCH_EQUIPMENT_UNIT_MODULE_CLASS" Then
                ' Searches the seven lines from i+2 to i+8, skipping the user= line. A non-empty
                ' value is appended as CATEGORY="value", separated from any existing text by a
                ' space.
                Dim categoryValue As String = FindAttrInLookahead(lines, i + 2, 6, "CATEGORY")
                If Not String.IsNullOrEmpty(categoryValue) Then
                    If fullHeader.Length > 0 Then fullHeader &= " "
                    fullHeader &= $"CATEGORY=""{categoryValue}"""
                End If
            End If

            Dim tu = _rxUserTime.Match(nextLine)
            If tu.Success Then
                Dim user = tu.Groups(1).Value
                Dim dt As String = tu.Groups(2).Value.Split(" "c)(0)
                fullHeader &= $" ({user}: {dt})"
            End If

            g.Items.Add(New ItemInstance With {
            .Name = n,
            .HeaderLine = fullHeader,
            .StartIndex = i,
            .IsChecked = False
        })
        Next

        Return groups
    End Function

    ''' <summary>
    ''' Returns the first KEY="value" found in lines startIdx through startIdx+maxAhead inclusive,
    ''' clamped to the last line. It returns Nothing when no line matches or startIdx is already
    ''' past the end. An empty quoted value does not match, since the pattern requires at least one
    ''' character.
    ''' </summary>
    Private Function FindAttrInLookahead(lines As String(), startIdx As Integer, maxAhead As Integer, key As String) As String
        Dim rx = New Regex("\b" & Regex.Escape(key) & "=""([^""]+)""", RegexOptions.Compiled)
        Dim last = Math.Min(lines.Length - 1, startIdx + maxAhead)
        For j = startIdx To last
            Dim m = rx.Match(lines(j))
            If m.Success Then Return m.Groups(1).Value
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' StreamReader detects a byte order mark and otherwise decodes as strict UTF-8, so invalid bytes
    ''' throw and the fallback list is tried; it holds no UTF-8 entry, which would only fail again.
    ''' UTF-16 LE is tried only on bytes holding a zero, which this mostly ASCII format always has in
    ''' UTF-16 and never has in a single-byte code page.
    ''' </summary>
    Private Function ReadLinesWithFallback(ByVal filePath As String) As String()
        Try
            Using sr As New IO.StreamReader(filePath, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True), True)
                Dim text = sr.ReadToEnd()
                ' CurrentEncoding is read after ReadToEnd, so it names the encoding the reader
                ' settled on, which differs from UTF-8 when a byte order mark selected another.
                _vm.Status = $"Loaded with {sr.CurrentEncoding.WebName}"
                _vm.Notify(NameOf(MainViewModel.Status))
                Return SplitToLines(text)
            End Using
        Catch
        End Try

        ' Tried in order, and each status message names the encoding that produced the text.
        Dim encodings As (Encoding As Encoding, Name As String)() = {
        (Encoding.Unicode, "utf-16le"),
        (Encoding.GetEncoding(1252), "cp1252")
    }

        Dim bytes = IO.File.ReadAllBytes(filePath)
        For Each enc In encodings
            If enc.Name = "utf-16le" AndAlso Array.IndexOf(bytes, CByte(0)) < 0 Then Continue For
            Try
                Dim text = enc.Encoding.GetString(bytes)
                _vm.Status = $"Loaded with {enc.Name}"
                _vm.Notify(NameOf(MainViewModel.Status))
                Return SplitToLines(text)
            Catch
            End Try
        Next

        ' BtnOpen_Click catches this and reports the decode failure in the status line.
        Throw New InvalidDataException("Unable to decode file with UTF BOM, UTF-8, UTF-16 LE, or CP-1252.")
    End Function

    ''' <summary>
    ''' CRLF is replaced before lone CR, so a CRLF pair becomes one break rather than two. Text
    ''' ending in a newline yields a final empty element.
    ''' </summary>
    Private Function SplitToLines(ByVal text As String) As String()
        text = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Return text.Split({vbLf}, StringSplitOptions.None)
    End Function

    ''' <summary>
    ''' Sets every item, then each group's tri-state, then the totals. Groups hidden by the filter
    ''' are included.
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
        _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary), NameOf(MainViewModel.Status))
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
        _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary), NameOf(MainViewModel.Status))
    End Sub

    ''' <summary>
    ''' Mouse down performs the group toggle itself and marks the event handled.
    ''' </summary>
    Private Sub GroupCheckBox_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        CoerceGroupCheck(sender, e)
    End Sub

    ''' <summary>
    ''' Swallowing the button-up keeps the CheckBox from applying its own click toggle after the
    ''' press has already changed the group.
    ''' </summary>
    Private Sub GroupCheckBox_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Space and Enter toggle a focused group the same way a click does.
    ''' </summary>
    Private Sub GroupCheckBox_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Space OrElse e.Key = Key.Enter Then
            CoerceGroupCheck(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Cycles a group from its current tri-state. Checked becomes unchecked, while unchecked and
    ''' indeterminate both become checked, so a partly selected group is filled rather than cleared.
    ''' </summary>
    Private Sub CoerceGroupCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim checkbox = TryCast(sender, CheckBox)
        Dim group = TryCast(checkbox?.DataContext, ItemGroup)
        If group Is Nothing Then Exit Sub

        Dim desired As Boolean = If(group.CheckState.HasValue, Not group.CheckState.Value, True)

        ' Handled is set before any change so the event does not reach the CheckBox's own toggle
        ' logic.
        e.Handled = True

        For Each it In group.Items
            it.IsChecked = desired
        Next

        UpdateGroupCheckStateFromChildren(group)

        ' SetCurrentValue keeps the CheckState binding, which a plain assignment would override.
        If group.CheckState.HasValue Then
            checkbox.SetCurrentValue(CheckBox.IsCheckedProperty, group.CheckState.Value)
        Else
            checkbox.SetCurrentValue(CheckBox.IsCheckedProperty, Nothing)
        End If

        RecountSelection()
        _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
    End Sub

    ''' <summary>
    ''' Writes each checked item's whole block, from its header line through the line holding its
    ''' closing brace, followed by a blank line. Items come out in group order, then in sorted name
    ''' order, not in their order in the file.
    ''' </summary>
    Private Sub ExportSelected_Click(sender As Object, e As RoutedEventArgs)
        If _vm.SourceLines Is Nothing OrElse _vm.SourceLines.Length = 0 Then
            _vm.Status = "No file loaded. Open a file first."
            _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
            Exit Sub
        End If

        Dim selected As New List(Of ItemInstance)

        For Each g In _vm.Groups
            For Each it In g.Items
                If it.IsChecked Then selected.Add(it)
            Next
        Next

        If selected.Count = 0 Then
            _vm.Status = "Nothing to export. Select (check) one or more items."
            _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
            Exit Sub
        End If

        Dim sfd = New SaveFileDialog With {
            .Title = "Export Selected Objects",
            .Filter = "Text files (*.fhx)|*.fhx",
            .FileName = "DVXtract_Selected.fhx",
            .OverwritePrompt = True
            }

        If sfd.ShowDialog(Me) <> True Then
            _vm.Status = "Export canceled."
            _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
            Exit Sub
        End If

        Dim outLines As New List(Of String)

        For Each it In selected
            Dim start = it.StartIndex
            ' FindBlockEndIndex returns the header index when no balanced block is found, which
            ' exports that one line.
            Dim [end] = FindBlockEndIndex(_vm.SourceLines, start)

            If [end] < start Then
                outLines.Add(_vm.SourceLines(start).TrimEnd(ControlChars.Cr, ControlChars.Lf))
                outLines.Add("")
            Else
                For idx = start To [end]
                    outLines.Add(_vm.SourceLines(idx).TrimEnd(ControlChars.Cr, ControlChars.Lf))
                Next
                outLines.Add("")
            End If
        Next

        ' The output is UTF-8 without a byte order mark, whatever encoding the source was read
        ' with. An existing file is replaced once the overwrite prompt is accepted.
        IO.File.WriteAllLines(sfd.FileName, outLines, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
        _vm.Status = $"✅ Exported {selected.Count} item(s) to: {sfd.FileName}"
        RecountSelection()
        _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
    End Sub

    ''' <summary>
    ''' Counts braces character by character from the header line and returns the line whose closing
    ''' brace brings the depth back to zero after the first opening brace. Double quotes toggle a
    ''' string flag that carries across lines, so braces inside quoted text are ignored. For a
    ''' header, `{`, `{ }` and `}` on four lines, the result is the fourth line. When no opening
    ''' brace appears or the block never closes, the header index is returned.
    ''' </summary>
    Private Function FindBlockEndIndex(lines() As String, headerIndex As Integer) As Integer
        Dim inString As Boolean = False
        Dim depth As Integer = 0
        Dim started As Boolean = False

        For i = headerIndex To lines.Length - 1
            Dim s = lines(i)
            For j = 0 To s.Length - 1
                Dim ch = s(j)
                If ch = """"c Then
                    inString = Not inString
                ElseIf Not inString Then
                    If ch = "{"c Then
                        depth += 1
                        started = True
                    ElseIf ch = "}"c Then
                        depth -= 1
                        If started AndAlso depth = 0 Then
                            Return i
                        End If
                    End If
                End If
            Next
        Next
        Return headerIndex
    End Function

    ''' <summary>
    ''' Adds referenced objects to the selection with a breadth-first walk that starts from every
    ''' checked item. Each dequeued item's block is scanned for function block definitions, module
    ''' classes and step definitions. Targets found this way are checked and queued in turn, so
    ''' references of references are followed. The seen set, keyed as type|name, stops cycles and
    ''' repeated scans.
    ''' </summary>
    Private Sub SelectDependencies_Click(sender As Object, e As RoutedEventArgs)
        If _vm.SourceLines Is Nothing OrElse _vm.SourceLines.Length = 0 Then
            _vm.Status = "No file loaded. Open a file first."
            _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
            Exit Sub
        End If
        If _vm.Groups Is Nothing OrElse _vm.Groups.Count = 0 Then
            _vm.Status = "No items to analyze."
            _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
            Exit Sub
        End If

        Dim q As New Queue(Of ItemInstance)()
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)

        For Each g In _vm.Groups
            For Each it In g.Items
                If it.IsChecked Then
                    q.Enqueue(it)
                    seen.Add(g.Type & "|" & it.Name)
                End If
            Next
        Next

        Dim newlyChecked As Integer = 0

        While q.Count > 0
            Dim seed = q.Dequeue()

            ' Items not found in any group are skipped.
            Dim typeKey As String = Nothing
            For Each g In _vm.Groups
                If g.Items.Contains(seed) Then
                    typeKey = g.Type
                    Exit For
                End If
            Next
            If String.IsNullOrEmpty(typeKey) Then Continue While

            Dim start = seed.StartIndex
            Dim [end] = FindBlockEndIndex(_vm.SourceLines, start)
            If [end] < start Then [end] = start

            For i = start To [end]
                Dim ln = _vm.SourceLines(i)

                Dim mFunc = _rxFuncDefRef.Match(ln)
                If mFunc.Success Then
                    Dim defName = mFunc.Groups(1).Value
                    SelectAndQueueIfFound(New String() {"FUNCTION_BLOCK_DEFINITION"}, defName, q, seen, newlyChecked)
                End If

                Dim mMod = _rxModuleRef.Match(ln)
                If mMod.Success Then
                    Dim modCls = mMod.Groups(1).Value
                    SelectAndQueueIfFound(New String() {"MODULE_CLASS"}, modCls, q, seen, newlyChecked)
                End If

                Dim mStep = _rxRecipeStepDefRef.Match(ln)
                If mStep.Success Then
                    Dim stepDef = mStep.Groups(1).Value
                    SelectAndQueueIfFound(
                        New String() {"BATCH_EQUIPMENT_PHASE_CLASS", "BATCH_RECIPE"},
                        stepDef, q, seen, newlyChecked)
                End If
            Next
        End While

        For Each g In _vm.Groups
            UpdateGroupCheckStateFromChildren(g)
        Next

        RecountSelection()
        _vm.Notify(NameOf(MainViewModel.SelectedCount), NameOf(MainViewModel.TotalCount), NameOf(MainViewModel.SelectionSummary))
        ' newlyChecked counts only items that were unchecked before, so a walk that reaches only
        ' already-checked targets reports none.
        If newlyChecked = 0 Then
            _vm.Status = "No additional dependencies found."
        Else
            _vm.Status = $"Selected {newlyChecked} dependent item(s)."
        End If
        _vm.Notify(NameOf(MainViewModel.Status))
    End Sub

    ''' <summary>
    ''' Looks refName up in each candidate type's index in order and acts on the first type that
    ''' holds it. A step definition naming both a phase class and a batch recipe therefore resolves
    ''' to the phase class. A target already seen ends the search without trying later types;
    ''' otherwise the target is checked if needed, counted in newlyChecked and queued. Names compare
    ''' exactly, case included.
    ''' </summary>
    Private Sub SelectAndQueueIfFound(
    candidateTypes As IEnumerable(Of String),
    refName As String,
    queue As Queue(Of ItemInstance),
    seen As HashSet(Of String),
    ByRef newlyChecked As Integer)

        For Each cand In candidateTypes
            Dim dict As Dictionary(Of String, ItemInstance) = Nothing
            If _vm.IndexByTypeName IsNot Nothing AndAlso _vm.IndexByTypeName.TryGetValue(cand, dict) Then
                Dim target As ItemInstance = Nothing
                If dict.TryGetValue(refName, target) Then

                    Dim key = cand & "|" & target.Name
                    If seen.Contains(key) Then Exit For
                    If Not target.IsChecked Then
                        target.IsChecked = True
                        newlyChecked += 1
                    End If
                    queue.Enqueue(target)
                    seen.Add(key)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Derives a group's tri-state: all items checked gives True, none checked gives False, and a
    ''' mix gives Nothing. An empty group is False.
    ''' </summary>
    Private Sub UpdateGroupCheckStateFromChildren(ByVal g As ItemGroup)
        If g Is Nothing Then Exit Sub
        If g.Items.Count = 0 Then
            g.CheckState = False
            Exit Sub
        End If

        Dim allChecked = True
        Dim allUnchecked = True
        For Each it In g.Items
            If it.IsChecked Then
                allUnchecked = False
            Else
                allChecked = False
            End If
        Next

        Dim newState As Boolean?
        If allChecked Then
            newState = True
        ElseIf allUnchecked Then
            newState = False
        Else
            newState = Nothing
        End If

        ' Nullable.Equals treats two empty values as equal, so the assignment and its change
        ' notification happen only on an actual change. This avoids an extra recount from the
        ' group handler.
        If Not Nullable.Equals(g.CheckState, newState) Then
            g.CheckState = newState
        End If
    End Sub

    ''' <summary>
    ''' Counts every item in every group, including groups hidden by the filter. Callers raise
    ''' Notify for the counts themselves afterwards.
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
    ''' Escapes the trimmed pattern, then turns the escaped * and ? back into .* and . so that only
    ''' those two act as wildcards. The result is not anchored: "P*1" becomes "P.*1" and matches
    ''' inside "XP21Y".
    ''' </summary>
    Private Function WildcardToRegex(pattern As String) As String
        If String.IsNullOrWhiteSpace(pattern) Then Return Nothing
        Dim p = Regex.Escape(pattern.Trim())
        p = p.Replace("\*", ".*").Replace("\?", ".")
        Return p
    End Function

    ''' <summary>
    ''' Checks every item whose name, DbId or header text matches the wildcard term, ignoring case.
    ''' Matching only adds checks and never clears any, and matchCount includes items that were
    ''' already checked.
    ''' </summary>
    Private Sub SearchSelect_Click(sender As Object, e As RoutedEventArgs)
        Dim term As String = SearchBox.Text
        If String.IsNullOrWhiteSpace(term) Then
            _vm.Status = "Enter a search term (use * and ? for wildcards)."
            _vm.Notify(NameOf(MainViewModel.Status))
            Exit Sub
        End If

        Dim pattern = WildcardToRegex(term)
        If pattern Is Nothing Then Exit Sub

        Dim rx As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Dim matchCount As Integer = 0

        For Each g In _vm.Groups
            For Each it In g.Items
                Dim isMatch As Boolean
                If Not String.IsNullOrEmpty(it.Name) AndAlso rx.IsMatch(it.Name) Then
                    isMatch = True
                ElseIf Not String.IsNullOrEmpty(it.DbId) AndAlso rx.IsMatch(it.DbId) Then
                    isMatch = True
                ElseIf Not String.IsNullOrEmpty(it.HeaderLine) AndAlso rx.IsMatch(it.HeaderLine) Then
                    isMatch = True
                Else
                    isMatch = False
                End If

                If isMatch Then
                    If Not it.IsChecked Then it.IsChecked = True
                    matchCount += 1
                End If
            Next

            UpdateGroupCheckStateFromChildren(g)
        Next

        RecountSelection()

        If matchCount = 0 Then
            _vm.Status = $"No matches for {term}."
        Else
            _vm.Status = $"Selected {matchCount} item(s) for {term}."
        End If
        _vm.Notify(NameOf(MainViewModel.Status),
               NameOf(MainViewModel.SelectedCount),
               NameOf(MainViewModel.TotalCount),
               NameOf(MainViewModel.SelectionSummary))
    End Sub

    ''' <summary>
    ''' Enter runs the search and is marked handled so it goes no further.
    ''' </summary>
    Private Sub SearchBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            SearchSelect_Click(sender, e)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the license replacement dialog and displays its message. When a license is then
    ''' current, that message is replaced by the holder, the organisation and the expiry date.
    ''' </summary>
    Private Sub License_Enter_Click(sender As Object, e As RoutedEventArgs)
        Dim theApp = TryCast(Application.Current, App)
        If theApp IsNot Nothing Then
            Dim msg = theApp.ReplaceLicenseViaDialog()
            _vm.Status = msg
            _vm.Notify(NameOf(MainViewModel.Status))

            If theApp.CurrentLicense IsNot Nothing Then
                _vm.Status = $"Licensed to {theApp.CurrentLicense.LicenseUser} - {theApp.CurrentLicense.Organisation}, expires {theApp.CurrentLicense.ExpiresUtc:dd-MMM-yyyy}."
                _vm.Notify(NameOf(MainViewModel.Status))
            End If
        End If
    End Sub

End Class
