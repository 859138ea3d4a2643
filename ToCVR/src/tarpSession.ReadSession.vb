' Loads a saved session into this control by reading the session file several times, with one
' StreamReaderPlus open at a time. It first empties every object collection. It then makes up to
' five group passes so that each group is added only after its parent is present, and reconciles
' the deepest group level found with the MaxAllowableGroupLevel preference. A final pass reads
' workbook properties, additional file paths and every other section type, with each section
' object parsing its own lines through ReadFromSession on the shared reader before its placeholder
' tree node is renamed. Datasets whose source files exist are then reloaded and their output
' timestep lists rebuilt, while GroupIsLoaded serves the later group passes as a lookup by name.
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Replaces the whole current session with the contents of SessionFile. Any runtime error after
    ''' the On Error line jumps to ErrorHandler, which reports the last checkpoint and line. If the
    ''' file cannot be opened, the existing objects have already been removed by then, so the
    ''' session is left empty rather than unchanged.
    ''' </summary>
    Public Sub ReadSession(ByVal SessionFile As String)

        Dim fso As New Common.FSO2

        ' i and j are reused as loop counters throughout. ii has two jobs: during the group passes
        ' it holds the deepest GroupLevel added, and later it serves as a timestep index.
        Dim i, ii, j As Integer
        Dim s As String
        ' Holds the text after the first "=" of a key line. It keeps its previous value on lines
        ' that have no " =".
        Dim Rootkey As String
        Dim SearchString As String

        ' Temporary group objects filled by ReadFromSession. Only their name, parent, nodes and
        ' filter are copied into tarpGroups.
        Dim FromParent As tarpGroupCollection.tarpGroup
        Dim ToParent As tarpGroupCollection.tarpGroup

        Dim StatusMessage As String

        ' The reader for the current pass. Each pass opens a fresh reader on the same file and
        ' closes it at end of file, so no two passes share a position.
        Dim mysr As StreamReaderPlus
        ' True only while the preference has been raised above its saved value, so that
        ' ErrorHandler knows whether it must put the old value back.
        Dim GroupLevelRaised As Boolean = False
        On Error GoTo ErrorHandler
        ' Recorded before anything else, so the session name is set even when reading later fails.
        Me.SessionFilename = SessionFile


        ' Every StatusMessage assignment doubles as a checkpoint. ErrorHandler shows the latest
        ' one, and with DebugGUI on each one is also shown as it is reached.
        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Session file"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        With Me

            'Remove All Existing DataSets
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing DataSets"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            ' Each collection is emptied from the last index down to 0, removing each item by its
            ' own name. Going backwards keeps index i valid as the collection shrinks. Going
            ' forwards would skip items or run past the end.
            For i = tarpDataSets.Count - 1 To 0 Step -1
                tarpDataSets.Remove(Me.tarpDataSets(i).SheetName)
            Next

            'Remove All Existing Plots
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing Plots"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpPlots.Count - 1 To 0 Step -1
                tarpPlots.Remove(Me.tarpPlots(i).SheetName)
            Next

            'Remove All Existing StripCharts
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing StripCharts"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpStripCharts.Count - 1 To 0 Step -1
                tarpStripCharts.Remove(Me.tarpStripCharts(i).SheetName)
            Next

            'Remove All Existing Tables
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing Tables"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpTables.Count - 1 To 0 Step -1
                tarpTables.Remove(Me.tarpTables(i).SheetName)
            Next

            'Remove All Existing GraphicalTables
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing GraphicalTables"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpGraphicalTables.Count - 1 To 0 Step -1
                tarpGraphicalTables.Remove(Me.tarpGraphicalTables(i).SheetName)
            Next

            'Remove All Existing Groups
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing Groups"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpGroups.Count - 1 To 0 Step -1
                ' Groups are removed by GroupName with a second argument of True, unlike the other
                ' collections, which take only a name.
                tarpGroups.Remove(Me.tarpGroups(i).GroupName, True)
            Next


            'Remove All Existing Parameters
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing Parameters"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpParameters.Count - 1 To 0 Step -1
                tarpParameters.Remove(Me.tarpParameters(i).ParameterName)

            Next


            'Remove All Existing RadkManipulations
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing RadkManipulations"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpRadkManipulations.Count - 1 To 0 Step -1
                tarpRadkManipulations.Remove(Me.tarpRadkManipulations.Item(i).SheetName)
            Next

            'Remove All Existing RadkCompares
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing RadkCompares"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpRadkCompares.Count - 1 To 0 Step -1
                tarpRadkCompares.Remove(Me.tarpRadkCompares.Item(i).SheetName)
            Next

            'Remove All Existing Backloads
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing Backloads"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpBackloads.Count - 1 To 0 Step -1
                tarpBackloads.Remove(Me.tarpBackloads.Item(i).SheetName)
            Next

            'Remove All Existing BinaryHeatMaps
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing BinaryHeatMaps"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpBinaryHeatmaps.Count - 1 To 0 Step -1
                ' Binary heat maps are keyed by ObjectName rather than SheetName, both here and
                ' when they are renamed after loading.
                tarpBinaryHeatmaps.Remove(Me.tarpBinaryHeatmaps.Item(i).ObjectName)
            Next

            'Remove All Existing StaticHeatMaps
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Removing Existing StaticHeatMaps"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            For i = tarpStaticHeatmaps.Count - 1 To 0 Step -1
                tarpStaticHeatmaps.Remove(Me.tarpStaticHeatmaps.Item(i).SheetName)
            Next

        End With
        StatusMessage = Format(Now(), "hh:mm:ss") & ": Opening TextStream"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
        'Sesame_Step
        mysr = OpenStreamReader(SessionFile, True, True, True)
        ' OpenStreamReader signals failure by returning Nothing. The method then stops with a
        ' message and reads nothing more.
        If IsNothing(mysr) Then
            MsgBox("Error creating TextStream for reading TARP Session File:" & vbCrLf & SessionFile)
            Exit Sub
        End If
        StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Opened"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

        'Sesame_Step
        StatusMessage = Format(Now(), "hh:mm:ss") & ": Entering Main Loop"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

        Do
            With Me
                'Sesame_Step
                s = mysr.ReadLine()
                ' ReadLine returns Nothing only at end of file. An empty line comes back as an
                ' empty string and goes on to the Select below.
                If IsNothing(s) Then Exit Do

                ' Only lines that contain " =" (a space before the equals sign) are split at the
                ' first "=". For example, "HeatMap = True" gives SearchString "HeatMap" and
                ' Rootkey "True". "HeatMap=True" has no " =", so the whole trimmed line becomes
                ' SearchString and matches no case. Section headers such as "[Group]" fall into
                ' the first branch.
                If CBool(s.IndexOf(" =") = -1) Then
                    SearchString = s.Trim
                Else
                    SearchString = s.Substring(0, s.IndexOf("=")).Trim
                    Rootkey = s.Substring(s.IndexOf("=") + 1).Trim
                End If
                ' Lines that match no case, including "Version" and blank lines, which are listed
                ' explicitly, are skipped, and reading moves on to the next line.
                Select Case SearchString

                    'Read Group Information
                    Case "[Group]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Group"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        FromParent = New tarpGroupCollection.tarpGroup
                        ' ReadFromSession reads the group's own lines from the same reader, so
                        ' when it returns the outer loop continues after the group section rather
                        ' than re-reading it.
                        FromParent.ReadFromSession(mysr)
                        If CStr(FromParent.ParentGroup) = "Root" Then
                            ' Add builds its own entry from the name and parent. The nodes and
                            ' filter read from the file are then copied onto that entry, which is
                            ' looked up by GroupName. Two groups with the same name would resolve
                            ' to the same key.
                            Call Me.tarpGroups.Add(FromParent.GroupName, FromParent.ParentGroup, False)
                            Me.tarpGroups(FromParent.GroupName).NodesInGroup = FromParent.NodesInGroup
                            Me.tarpGroups(FromParent.GroupName).Filter = FromParent.Filter
                            FromParent = Nothing
                        End If

                    Case "Version"
                    Case ""

                End Select
            End With
        Loop

        mysr.Close()
        StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Closed"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
        ' Deepest group level seen so far. It starts at 1, and the prompt further down compares it
        ' against the saved limit.
        ii = 1
        'Record Current MaxGrp and determine level
        Dim tmpMaxAllowableGroupLevel As Integer = tarpPreference.MaxAllowableGroupLevel
        ' A positive limit is temporarily raised to 5, so that all four later pass conditions hold
        ' and every level can be loaded before the user decides. A negative limit also runs every
        ' pass unchanged, while a limit of 0 skips passes 2 to 5 and keeps only top-level groups.
        If tarpPreference.MaxAllowableGroupLevel > 0 Then tarpPreference.MaxAllowableGroupLevel = 5
        ' This is True only when the raise actually changed the value. With a saved limit of 5 or
        ' less than 1 it stays False, and ErrorHandler leaves the preference alone.
        GroupLevelRaised = tarpPreference.MaxAllowableGroupLevel <> tmpMaxAllowableGroupLevel
        ' Second pass. It adds each non-root group whose parent is already in tarpGroups. A child
        ' can also be added here when its parent appeared earlier in the file during this same
        ' pass. For example, with file order C (parent B), B (parent A), A (parent Root): pass 1
        ' adds A, pass 2 adds B but not C, and pass 3 adds C.
        If tarpPreference.MaxAllowableGroupLevel > 1 Or tarpPreference.MaxAllowableGroupLevel < 0 Then
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Opening TextStream (2nd Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            'Sesame_Step
            mysr = OpenStreamReader(SessionFile, True, True, True)
            If IsNothing(mysr) Then
                MsgBox("Error creating TextStream for reading TARP Session File:" & vbCrLf & SessionFile)
                ' On a failed reopen the saved limit is put back before leaving, because the raise
                ' made at the pass start would otherwise persist.
                tarpPreference.MaxAllowableGroupLevel = tmpMaxAllowableGroupLevel
                Exit Sub
            End If
            StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Opened"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Entering Main Loop (2nd Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            Do
                With Me
                    'Sesame_Step
                    s = mysr.ReadLine()
                    If IsNothing(s) Then Exit Do

                    If CBool(s.IndexOf(" =") = -1) Then
                        SearchString = s.Trim
                    Else
                        SearchString = s.Substring(0, s.IndexOf("=")).Trim
                        Rootkey = s.Substring(s.IndexOf("=") + 1).Trim
                    End If
                    Select Case SearchString

                        'Read Group Information
                        Case "[Group]"
                            StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Group"
                            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                            ToParent = New tarpGroupCollection.tarpGroup
                            ToParent.ReadFromSession(mysr)
                            ' Pass 2 has no duplicate-name check. Groups added in pass 1 are
                            ' skipped here because their parent is "Root", and each other group
                            ' appears once in the file, so it is seen once in this pass.
                            If CStr(ToParent.ParentGroup) <> "Root" Then
                                'Find parent and add node
                                For i = 0 To Me.tarpGroups.Count - 1
                                    ' This is a linear search for the parent by name. When no
                                    ' group matches, the loop ends without adding, and the group
                                    ' waits for a later pass.
                                    If CStr(Me.tarpGroups(i).GroupName) = CStr(ToParent.ParentGroup) Then
                                        Call Me.tarpGroups.Add(ToParent.GroupName, ToParent.ParentGroup, False)
                                        Me.tarpGroups(ToParent.GroupName).NodesInGroup = ToParent.NodesInGroup
                                        Me.tarpGroups(ToParent.GroupName).Filter = ToParent.Filter
                                        ' Keeps ii at the highest GroupLevel reported by any group
                                        ' added so far. For example, adding groups at levels 2
                                        ' then 3 leaves ii at 3.
                                        If ii < Me.tarpGroups(ToParent.GroupName).GroupLevel Then
                                            ii = Me.tarpGroups(ToParent.GroupName).GroupLevel
                                        End If
                                        ToParent = Nothing
                                        Exit For
                                    End If
                                Next
                            End If

                        Case "Version"
                        Case ""

                    End Select
                End With
            Loop

            mysr.Close()
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Session File Read (2nd Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            'If insufficient levels, continue reading.  If level not needed (ie at level 0 - Root),
        End If
        ' The third pass runs only when the effective limit exceeds 2 or is negative. After the
        ' raise, that means any positive saved limit.
        If tarpPreference.MaxAllowableGroupLevel > 2 Or tarpPreference.MaxAllowableGroupLevel < 0 Then
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Opening TextStream (3rd Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            'Sesame_Step
            mysr = OpenStreamReader(SessionFile, True, True, True)
            If IsNothing(mysr) Then
                MsgBox("Error creating TextStream for reading TARP Session File:" & vbCrLf & SessionFile)
                tarpPreference.MaxAllowableGroupLevel = tmpMaxAllowableGroupLevel
                Exit Sub
            End If
            StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Opened"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Entering Main Loop (3rd Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            Do
                With Me
                    'Sesame_Step
                    s = mysr.ReadLine()
                    If IsNothing(s) Then Exit Do

                    If CBool(s.IndexOf(" =") = -1) Then
                        SearchString = s.Trim
                    Else
                        SearchString = s.Substring(0, s.IndexOf("=")).Trim
                        Rootkey = s.Substring(s.IndexOf("=") + 1).Trim
                    End If
                    Select Case SearchString

                        'Read Group Information
                        Case "[Group]"
                            StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Group"
                            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                            ToParent = New tarpGroupCollection.tarpGroup
                            ToParent.ReadFromSession(mysr)
                            ' From this pass on, a group is added when its name is not yet
                            ' present. These passes reread every group, including those already
                            ' added, so the name check is what prevents duplicates. As in the
                            ' second pass, a group waits until its parent is present.
                            If CStr(ToParent.ParentGroup) <> "Root" Then
                                'Add group if not already present
                                For i = 0 To Me.tarpGroups.Count - 1
                                    If CStr(Me.tarpGroups(i).GroupName) = CStr(ToParent.GroupName) Then
                                        Exit For
                                    End If
                                Next
                                ' When the search loop runs to the end without Exit For, VB leaves
                                ' i equal to Count. For example, with 4 groups loaded and no name
                                ' match, i ends at 4, and the group is added only if its parent is
                                ' loaded as well.
                                If i = Me.tarpGroups.Count AndAlso GroupIsLoaded(CStr(ToParent.ParentGroup)) Then
                                    'Add it
                                    Call Me.tarpGroups.Add(ToParent.GroupName, ToParent.ParentGroup, False)
                                    Me.tarpGroups(ToParent.GroupName).NodesInGroup = ToParent.NodesInGroup
                                    Me.tarpGroups(ToParent.GroupName).Filter = ToParent.Filter
                                    If ii < Me.tarpGroups(ToParent.GroupName).GroupLevel Then
                                        ii = Me.tarpGroups(ToParent.GroupName).GroupLevel
                                    End If
                                    ToParent = Nothing
                                End If
                            End If

                        Case "Version"
                        Case ""

                    End Select
                End With
            Loop

            mysr.Close()
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Session File Read (3rd Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            'If insufficient levels, continue reading.  If level not needed (ie at level 0 - Root),
        End If
        ' The fourth pass repeats the third, reaching one more level of groups whose parents
        ' appear later in the file than they do.
        If tarpPreference.MaxAllowableGroupLevel > 3 Or tarpPreference.MaxAllowableGroupLevel < 0 Then
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Opening TextStream (4th Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            'Sesame_Step
            mysr = OpenStreamReader(SessionFile, True, True, True)
            If IsNothing(mysr) Then
                MsgBox("Error creating TextStream for reading TARP Session File:" & vbCrLf & SessionFile)
                tarpPreference.MaxAllowableGroupLevel = tmpMaxAllowableGroupLevel
                Exit Sub
            End If
            StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Opened"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Entering Main Loop (4th Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            Do
                With Me
                    'Sesame_Step
                    s = mysr.ReadLine()
                    If IsNothing(s) Then Exit Do

                    If CBool(s.IndexOf(" =") = -1) Then
                        SearchString = s.Trim
                    Else
                        SearchString = s.Substring(0, s.IndexOf("=")).Trim
                        Rootkey = s.Substring(s.IndexOf("=") + 1).Trim
                    End If
                    Select Case SearchString

                        'Read Group Information
                        Case "[Group]"
                            StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Group"
                            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                            ToParent = New tarpGroupCollection.tarpGroup
                            ToParent.ReadFromSession(mysr)
                            If CStr(ToParent.ParentGroup) <> "Root" Then
                                'Add group if not already present
                                For i = 0 To Me.tarpGroups.Count - 1
                                    If CStr(Me.tarpGroups(i).GroupName) = CStr(ToParent.GroupName) Then
                                        Exit For
                                    End If
                                Next
                                If i = Me.tarpGroups.Count AndAlso GroupIsLoaded(CStr(ToParent.ParentGroup)) Then
                                    'Add it
                                    Call Me.tarpGroups.Add(ToParent.GroupName, ToParent.ParentGroup, False)
                                    Me.tarpGroups(ToParent.GroupName).NodesInGroup = ToParent.NodesInGroup
                                    Me.tarpGroups(ToParent.GroupName).Filter = ToParent.Filter
                                    If ii < Me.tarpGroups(ToParent.GroupName).GroupLevel Then
                                        ii = Me.tarpGroups(ToParent.GroupName).GroupLevel
                                    End If
                                    ToParent = Nothing
                                End If
                            End If

                        Case "Version"
                        Case ""

                    End Select
                End With
            Loop

            mysr.Close()
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Session File Read (4th Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            'If insufficient levels, continue reading.  If level not needed (ie at level 1 - Root),
        End If
        ' The fifth and last pass. Groups still missing after it, because their chain of ancestors
        ' needs more passes or never reaches a loaded group, are not loaded.
        If tarpPreference.MaxAllowableGroupLevel > 4 Or tarpPreference.MaxAllowableGroupLevel < 0 Then
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Opening TextStream (5th Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            'Sesame_Step
            mysr = OpenStreamReader(SessionFile, True, True, True)
            If IsNothing(mysr) Then
                MsgBox("Error creating TextStream for reading TARP Session File:" & vbCrLf & SessionFile)
                tarpPreference.MaxAllowableGroupLevel = tmpMaxAllowableGroupLevel
                Exit Sub
            End If
            StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Opened"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Entering Main Loop (5th Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

            Do
                With Me
                    'Sesame_Step
                    s = mysr.ReadLine()
                    If IsNothing(s) Then Exit Do

                    If CBool(s.IndexOf(" =") = -1) Then
                        SearchString = s.Trim
                    Else
                        SearchString = s.Substring(0, s.IndexOf("=")).Trim
                        Rootkey = s.Substring(s.IndexOf("=") + 1).Trim
                    End If
                    Select Case SearchString

                        'Read Group Information
                        Case "[Group]"
                            StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Group"
                            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                            ToParent = New tarpGroupCollection.tarpGroup
                            ToParent.ReadFromSession(mysr)
                            If CStr(ToParent.ParentGroup) <> "Root" Then
                                'Add group if not already present
                                For i = 0 To Me.tarpGroups.Count - 1
                                    If CStr(Me.tarpGroups(i).GroupName) = CStr(ToParent.GroupName) Then
                                        Exit For
                                    End If
                                Next
                                If i = Me.tarpGroups.Count AndAlso GroupIsLoaded(CStr(ToParent.ParentGroup)) Then
                                    'Add it
                                    Call Me.tarpGroups.Add(ToParent.GroupName, ToParent.ParentGroup, False)
                                    Me.tarpGroups(ToParent.GroupName).NodesInGroup = ToParent.NodesInGroup
                                    Me.tarpGroups(ToParent.GroupName).Filter = ToParent.Filter
                                    If ii < Me.tarpGroups(ToParent.GroupName).GroupLevel Then
                                        ii = Me.tarpGroups(ToParent.GroupName).GroupLevel
                                    End If
                                    ToParent = Nothing
                                End If
                            End If

                        Case "Version"
                        Case ""

                    End Select
                End With
            Loop

            mysr.Close()
            StatusMessage = Format(Now(), "hh:mm:ss") & ": Session File Read (5th Pass)"
            If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

        End If

        ' The prompt appears only for a positive saved limit that the loaded groups exceed. For
        ' example, a saved limit of 3 with ii equal to 5 asks the user whether to raise the limit
        ' to 5 or to merge levels 4 and 5 away. A negative or zero limit never prompts.
        If tmpMaxAllowableGroupLevel > 0 And tmpMaxAllowableGroupLevel < ii Then
            If MsgBox("Session file includes groups at level " & ii & ", but the" & vbCrLf & "Preferences only allow groups to level " & tmpMaxAllowableGroupLevel & "." & vbCrLf & vbCrLf & _
                      "Do you wish to:" & vbCrLf & _
                      "   YES: Expand Preferences to allow groups at level " & ii & vbCrLf & _
                      "   NO:  Delete groups below level " & tmpMaxAllowableGroupLevel & vbCrLf & _
                      "        (Nodes in deleted child groups will be promoted)", MsgBoxStyle.YesNo, "Groups encountered below MaxGroupLevel") = MsgBoxResult.No Then
                ' Used while merging. Group4Addition is the ancestor that receives a removed
                ' group's nodes, and LastGroup4Index is that ancestor's upper bound before it
                ' grows.
                Dim LastGroup4Index As Integer
                Dim Group4Addition As tarpGroupCollection.tarpGroup
                ' Level-5 groups are merged first, walking backwards because each one is removed
                ' inside the loop. Each group's nodes go straight to its ancestor at the saved
                ' limit's level, reached through 5 minus the limit ParentGroup hops, rather than
                ' to its immediate parent.
                For i = Me.tarpGroups.Count - 1 To 0 Step -1
                    If tarpGroups(i).GroupLevel = 5 Then
                        'This is a potential group to deallocate.
                        If tmpMaxAllowableGroupLevel = 4 Then
                            ' With a limit of 4 the receiver is the direct parent. Each extra
                            ' ParentGroup lookup in the branches below climbs one more level.
                            Group4Addition = tarpGroups(tarpGroups(i).ParentGroup)
                            LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                            ' NodesInGroup is used from index 1 upward, and index 0 is not copied.
                            ' For example, if the ancestor's upper bound is 3 and the child's is
                            ' 2, the array grows to upper bound 5, and child items 1 and 2 land at
                            ' 4 and 5.
                            ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                            For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                            Next
                        ElseIf tmpMaxAllowableGroupLevel = 3 Then
                            ' With a limit of 3 the receiver is the grandparent, which is the
                            ' level-3 ancestor of this level-5 group.
                            Group4Addition = tarpGroups(tarpGroups(tarpGroups(i).ParentGroup).ParentGroup)
                            LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                            ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                            For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                            Next
                        ElseIf tmpMaxAllowableGroupLevel = 2 Then
                            Group4Addition = tarpGroups(tarpGroups(tarpGroups(tarpGroups(i).ParentGroup).ParentGroup).ParentGroup)
                            LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                            ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                            For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                            Next
                        ElseIf tmpMaxAllowableGroupLevel = 1 Then
                            Group4Addition = tarpGroups(tarpGroups(tarpGroups(tarpGroups(tarpGroups(i).ParentGroup).ParentGroup).ParentGroup).ParentGroup)
                            LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                            ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                            For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                            Next
                        End If
                        ' The group is removed only after its nodes have been copied. Removing it
                        ' first would lose the entry whose NodesInGroup is being read.
                        tarpGroups.Remove(tarpGroups(i).GroupName, True)
                    End If
                Next
                ' Level-4 groups are handled next, but only when the limit is below 4. Level-5
                ' groups are already gone by now, so their nodes are not moved a second time.
                If tmpMaxAllowableGroupLevel < 4 Then
                    For i = Me.tarpGroups.Count - 1 To 0 Step -1
                        If tarpGroups(i).GroupLevel = 4 Then
                            'This is a potential group to deallocate.
                            If tmpMaxAllowableGroupLevel = 3 Then
                                Group4Addition = tarpGroups(tarpGroups(i).ParentGroup)
                                LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                                ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                                For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                    Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                                Next
                            ElseIf tmpMaxAllowableGroupLevel = 2 Then
                                Group4Addition = tarpGroups(tarpGroups(tarpGroups(i).ParentGroup).ParentGroup)
                                LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                                ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                                For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                    Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                                Next
                            ElseIf tmpMaxAllowableGroupLevel = 1 Then
                                Group4Addition = tarpGroups(tarpGroups(tarpGroups(tarpGroups(i).ParentGroup).ParentGroup).ParentGroup)
                                LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                                ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                                For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                    Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                                Next
                            End If
                            tarpGroups.Remove(tarpGroups(i).GroupName, True)
                        End If
                    Next
                End If
                ' The same merge is applied to level-3 groups, when the limit is 2 or 1.
                If tmpMaxAllowableGroupLevel < 3 Then
                    For i = Me.tarpGroups.Count - 1 To 0 Step -1
                        If tarpGroups(i).GroupLevel = 3 Then
                            'This is a potential group to deallocate.
                            If tmpMaxAllowableGroupLevel = 2 Then
                                Group4Addition = tarpGroups(tarpGroups(i).ParentGroup)
                                LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                                ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                                For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                    Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                                Next
                            ElseIf tmpMaxAllowableGroupLevel = 1 Then
                                Group4Addition = tarpGroups(tarpGroups(tarpGroups(i).ParentGroup).ParentGroup)
                                LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                                ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                                For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                    Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                                Next
                            End If
                            tarpGroups.Remove(tarpGroups(i).GroupName, True)
                        End If
                    Next
                End If
                ' Finally, level-2 groups are merged into their level-1 parents, which only
                ' happens when the limit is 1.
                If tmpMaxAllowableGroupLevel < 2 Then
                    For i = Me.tarpGroups.Count - 1 To 0 Step -1
                        If tarpGroups(i).GroupLevel = 2 Then
                            'This is a potential group to deallocate.
                            If tmpMaxAllowableGroupLevel = 1 Then
                                Group4Addition = tarpGroups(tarpGroups(i).ParentGroup)
                                LastGroup4Index = Group4Addition.NodesInGroup.GetUpperBound(0)
                                ReDim Preserve Group4Addition.NodesInGroup(LastGroup4Index + _
                                        tarpGroups(i).NodesInGroup.GetUpperBound(0))
                                For j = 1 To tarpGroups(i).NodesInGroup.GetUpperBound(0)
                                    Group4Addition.NodesInGroup(LastGroup4Index + j) = tarpGroups(i).NodesInGroup(j)
                                Next
                            End If
                            tarpGroups.Remove(tarpGroups(i).GroupName, True)
                        End If
                    Next
                End If
                ' The user kept their limit. It is restored, since the deeper groups were just
                ' removed, and saved.
                tarpPreference.MaxAllowableGroupLevel = tmpMaxAllowableGroupLevel
                tarpPreferences.SavePreferences()
            Else
                ' The user chose to expand, so the deepest level actually found becomes the new
                ' saved limit.
                tarpPreference.MaxAllowableGroupLevel = ii
                tarpPreferences.SavePreferences()
            End If
        Else
            ' No conflict was found, so the temporary raise to 5 is undone and the original limit
            ' is saved back.
            tarpPreference.MaxAllowableGroupLevel = tmpMaxAllowableGroupLevel
            tarpPreferences.SavePreferences()
        End If
        ' The preference has been settled and saved, so from here on ErrorHandler must not restore
        ' the old value.
        GroupLevelRaised = False

        StatusMessage = Format(Now(), "hh:mm:ss") & ": Opening TextStream"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
        'Sesame_Step
        mysr = OpenStreamReader(SessionFile, True, True, True)
        If IsNothing(mysr) Then
            MsgBox("Error creating TextStream for reading TARP Session File:" & vbCrLf & SessionFile)
            Exit Sub
        End If
        StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Opened"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

        StatusMessage = Format(Now(), "hh:mm:ss") & ": Entering Main Loop"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

        Do
            With Me
                'Sesame_Step
                s = mysr.ReadLine()
                If IsNothing(s) Then Exit Do

                If CBool(s.IndexOf(" =") = -1) Then
                    SearchString = s.Trim
                Else
                    SearchString = s.Substring(0, s.IndexOf("=")).Trim
                    Rootkey = s.Substring(s.IndexOf("=") + 1).Trim
                End If
                Select Case SearchString

                    'Read WorkBook Properties
                    Case "[WorkBook Properties]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading WorkBook Properties"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                    ' CBool accepts text such as "True" or "False". Text that cannot be converted
                    ' raises an error, which sends control to ErrorHandler.
                    Case "IncDesc" : Me.tarpWorkBookProperties.IncludeDescription = CBool(Rootkey)

                    Case "HeatMap" : Me.tarpWorkBookProperties.HeatMap = CBool(Rootkey)
                    Case "CompareHeatMap" : Me.tarpWorkBookProperties.CompareHeatMap = CBool(Rootkey)
                    Case "UpdateExisting" : Me.tarpWorkBookProperties.UpdateExistingWorkbook = CBool(Rootkey)

                    'Read Addiional File Information
                    Case "[Additional Files]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Additional Files"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                    ' "InputFile" is handled exactly like "InputFileA" and fills the same
                    ' property.
                    Case "InputFile" : AdditionalFiles.InputFileA = Rootkey
                        If Rootkey <> "" Then
                            ' If the stored path's folder does not exist, the file keeps its name
                            ' but moves beside the session file. For example, a session in folder
                            ' S with an input path in a missing folder M becomes S plus the same
                            ' file name. The existence of the file itself is not checked.
                            If Not fso.FolderExists(fso.GetParentFolderName(AdditionalFiles.InputFileA)) Then
                                MsgBox("Folder " & fso.GetParentFolderName(AdditionalFiles.InputFileA) & " not found" & vbCrLf & _
                                       "Input file " & fso.GetFileName(AdditionalFiles.InputFileA) & " will be output to" & vbCrLf & _
                                       fso.GetParentFolderName(SessionFile))
                                AdditionalFiles.InputFileA = fso.GetParentFolderName(SessionFile) & "\" & fso.GetFileName(AdditionalFiles.InputFileA)
                            End If
                        End If
                    Case "InputFileA" : AdditionalFiles.InputFileA = Rootkey
                        If Rootkey <> "" Then
                            If Not fso.FolderExists(fso.GetParentFolderName(AdditionalFiles.InputFileA)) Then
                                MsgBox("Folder " & fso.GetParentFolderName(AdditionalFiles.InputFileA) & " not found" & vbCrLf & _
                                       "Input file " & fso.GetFileName(AdditionalFiles.InputFileA) & " will be output to" & vbCrLf & _
                                       fso.GetParentFolderName(SessionFile))
                                AdditionalFiles.InputFileA = fso.GetParentFolderName(SessionFile) & "\" & fso.GetFileName(AdditionalFiles.InputFileA)
                            End If
                        End If
                    Case "InputFileB" : AdditionalFiles.InputFileB = Rootkey
                        If Rootkey <> "" Then
                            If Not fso.FolderExists(fso.GetParentFolderName(AdditionalFiles.InputFileB)) Then
                                MsgBox("Folder " & fso.GetParentFolderName(AdditionalFiles.InputFileB) & " not found" & vbCrLf & _
                                       "Input file " & fso.GetFileName(AdditionalFiles.InputFileB) & " will be output to" & vbCrLf & _
                                       fso.GetParentFolderName(SessionFile))
                                AdditionalFiles.InputFileB = fso.GetParentFolderName(SessionFile) & "\" & fso.GetFileName(AdditionalFiles.InputFileB)
                            End If
                        End If
                    ' These paths are stored as read. Only LimitFile gets a fallback search, after
                    ' all datasets are loaded.
                    Case "LimitFile" : AdditionalFiles.LimitFile = Rootkey
                    Case "WeightingFile" : AdditionalFiles.WeightingFile = Rootkey
                    Case "DescriptionFile" : AdditionalFiles.DescriptionFile = Rootkey
                    Case "GroupLinkFile" : AdditionalFiles.GroupLinkFile = Rootkey
                    Case "UnitConversionFile"
                        AdditionalFiles.UnitConversionFile = Rootkey
                        ' When the named conversion file is not found, the default
                        ' Unit_Conversion.csv under HomePath is used instead.
                        If Not fso.FileExists(Rootkey) Then
                            AdditionalFiles.UnitConversionFile = ToCVR.HomePath & "\Unit_Conversion.csv"
                        End If
                    Case "ExcelOutputFile" : AdditionalFiles.ExcelOutputFile = Rootkey
                        ' A blank value is kept as it is, with no message. A path whose folder is
                        ' missing is redirected to the session file's folder, as with the input
                        ' files.
                        If Rootkey.Trim = "" Then
                        ElseIf Not fso.FolderExists(fso.GetParentFolderName(AdditionalFiles.ExcelOutputFile)) Then
                            MsgBox("Folder " & fso.GetParentFolderName(AdditionalFiles.ExcelOutputFile) & " not found" & vbCrLf & _
                                   "Excel file " & fso.GetFileName(AdditionalFiles.ExcelOutputFile) & " will be output to" & vbCrLf & _
                                   fso.GetParentFolderName(SessionFile))
                            AdditionalFiles.ExcelOutputFile = fso.GetParentFolderName(SessionFile) & "\" & fso.GetFileName(AdditionalFiles.ExcelOutputFile)
                        End If

                    'Read DataSet
                    Case "[DataSet]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Dataset"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        ' Every object section follows the same order. The object is added under a
                        ' placeholder name, which creates a tree node with that text. The new last
                        ' item then reads its section from the shared reader, and the node found
                        ' by the placeholder text is renamed to the loaded name.
                        tarpDataSets.Add("NewDataSet")
                        tarpDataSets(tarpDataSets.Count - 1).ReadFromSession(mysr)
                        'Verify SourceFile exists
                        If Not fso.FileExists(tarpDataSets(tarpDataSets.Count - 1).SourceFile) Then
                            If fso.FileExists(fso.GetParentFolderName(SessionFile) & "\" & fso.GetFileName(tarpDataSets(tarpDataSets.Count - 1).SourceFile)) Then
                                tarpDataSets(tarpDataSets.Count - 1).SourceFile = fso.GetParentFolderName(SessionFile) & "\" & fso.GetFileName(tarpDataSets(tarpDataSets.Count - 1).SourceFile)
                            Else
                                'Could not find the source file file.  adding node for now will cause
                                'errors down the road.
                            End If
                        End If
                        ' The rename must happen before the next dataset is added, because
                        ' GetNodeFromName finds the node by the placeholder text "NewDataSet".
                        GetNodeFromName("NewDataSet").Text = Me.tarpDataSets(tarpDataSets.Count - 1).SheetName

                    'Read Plot
                    Case "[Plot]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Plot"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        tarpPlots.Add("NewPlot")
                        tarpPlots(tarpPlots.Count - 1).ReadFromSession(mysr)
                        GetNodeFromName("NewPlot").Text = Me.tarpPlots(tarpPlots.Count - 1).SheetName

                    'Read StripChart
                    Case "[StripChart]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading StripChart"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        tarpStripCharts.Add("NewStripChart")
                        tarpStripCharts(tarpStripCharts.Count - 1).ReadFromSession(mysr)
                        GetNodeFromName("NewStripChart").Text = Me.tarpStripCharts(tarpStripCharts.Count - 1).SheetName

                    'Read Table
                    Case "[Table]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Table"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        tarpTables.Add("NewTable")
                        tarpTables(tarpTables.Count - 1).ReadFromSession(mysr)
                        GetNodeFromName("NewTable").Text = Me.tarpTables(tarpTables.Count - 1).SheetName

                    'Read GraphicalTable
                    Case "[GraphicalTable]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading GraphicalTable"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        ' When TarpPro is off, nothing reads the section body, so its lines are
                        ' matched one by one against the cases here, and the object is not
                        ' created.
                        If Not TarpPro Then
                        Else
                            ' Graphical tables share the "NewTable" placeholder with plain tables.
                            ' Finding the right node relies on each earlier placeholder having
                            ' already been renamed.
                            tarpGraphicalTables.Add("NewTable")
                            tarpGraphicalTables(tarpGraphicalTables.Count - 1).ReadFromSession(mysr)
                            GetNodeFromName("NewTable").Text = Me.tarpGraphicalTables(tarpGraphicalTables.Count - 1).SheetName
                        End If

                    'Read RadkManipulations
                    Case "[RadkManipulation]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading RadkManipulation"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        If Not TarpPro Then
                        Else
                            tarpRadkManipulations.Add("NewRadk")
                            tarpRadkManipulations(tarpRadkManipulations.Count - 1).ReadFromSession(mysr)
                            GetNodeFromName("NewRadk").Text = Me.tarpRadkManipulations(tarpRadkManipulations.Count - 1).SheetName
                        End If

                    'Read RadkCompares
                    Case "[RadkCompare]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading RadkCompares"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
                        If Not TarpPro Then
                        Else
                            tarpRadkCompares.Add("NewRadkCompare")
                            tarpRadkCompares(tarpRadkCompares.Count - 1).ReadFromSession(mysr)
                            GetNodeFromName("NewRadkCompare").Text = Me.tarpRadkCompares(tarpRadkCompares.Count - 1).SheetName
                        End If

                    'Read Backloads
                    Case "[Backload]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Backload"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
                        If Not TarpPro Then
                        Else
                            tarpBackloads.Add("NewBackload")
                            tarpBackloads(tarpBackloads.Count - 1).ReadFromSession(mysr)
                            GetNodeFromName("NewBackload").Text = Me.tarpBackloads(tarpBackloads.Count - 1).SheetName
                        End If

                    'Read HeatMap
                    Case "[BinaryHeatMap]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Binary HeatMap"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
                        If Not TarpPro Then
                        Else
                            tarpBinaryHeatmaps.Add("NewBinHeatMap")
                            tarpBinaryHeatmaps(tarpBinaryHeatmaps.Count - 1).ReadFromSession(mysr)
                            GetNodeFromName("NewBinHeatMap").Text = Me.tarpBinaryHeatmaps(tarpBinaryHeatmaps.Count - 1).ObjectName
                        End If

                    'Read Static Heat Map
                    Case "[StaticHeatMap]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Static HeatMap"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        tarpStaticHeatmaps.Add("NewStatHeatMap")
                        tarpStaticHeatmaps(tarpStaticHeatmaps.Count - 1).ReadFromSession(mysr)
                        GetNodeFromName("NewStatHeatMap").Text = Me.tarpStaticHeatmaps(tarpStaticHeatmaps.Count - 1).SheetName

                    ' This header is handled like the first group pass. A group is added only if
                    ' its parent is "Root", and only the name, nodes and filter are kept.
                    Case "[Group]-IGNORE"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Group"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)
                        Dim FromParentIgnore As New tarpGroupCollection.tarpGroup
                        FromParentIgnore.ReadFromSession(mysr)
                        If CStr(FromParentIgnore.ParentGroup) = "Root" Then
                            Call Me.tarpGroups.Add(FromParentIgnore.GroupName, FromParentIgnore.ParentGroup, False)
                            Me.tarpGroups(FromParentIgnore.GroupName).NodesInGroup = FromParentIgnore.NodesInGroup
                            Me.tarpGroups(FromParentIgnore.GroupName).Filter = FromParentIgnore.Filter
                            FromParentIgnore = Nothing
                        End If


                    Case "[Parameter]"
                        StatusMessage = Format(Now(), "hh:mm:ss") & ": Reading Parameter"
                        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

                        Dim ParameterText As String
                        ' Every parameter starts as a Difference, so its placeholder node reads
                        ' "NewParameter (Dif)". After ReadFromSession sets the real type, the node
                        ' is found by that text and given the real name plus a short type tag, for
                        ' example "Flow (MaxGrp)" for a MaxGroup parameter named Flow.
                        tarpParameters.Add("NewParameter", ParameterTypes.Difference)
                        tarpParameters(tarpParameters.Count - 1).ReadFromSession(mysr)
                        Select Case tarpParameters(tarpParameters.Count - 1).ParameterType
                            Case ParameterTypes.Difference : ParameterText = "Dif"
                            Case ParameterTypes.MaxGroup : ParameterText = "MaxGrp"
                            Case ParameterTypes.MaxNodes : ParameterText = "MaxNds"
                            Case ParameterTypes.MinGroup : ParameterText = "MinGrp"
                            Case ParameterTypes.MinNodes : ParameterText = "MinNds"
                        End Select

                        Me.GetNodeFromName("NewParameter (Dif)").Text = tarpParameters(tarpParameters.Count - 1).ParameterName & " (" & ParameterText & ")"

                    Case "Version"
                    Case ""
                End Select
            End With

        Loop

        mysr.Close()
        StatusMessage = Format(Now(), "hh:mm:ss") & ": TextStream Closed"
        If tarpPreference.DebugGUI Then MsgBox(StatusMessage)

        ' Groups from the link file are loaded only when the preference is on and the path read
        ' above names a file that exists.
        If tarpPreference.ImportGroupsFromGroupLinkFile And fso.FileExists(AdditionalFiles.GroupLinkFile) Then
            Me.LoadGroupsAndMakeMaxMinParams(AdditionalFiles.GroupLinkFile)
        End If

        For i = 0 To Me.tarpDataSets.Count - 1
            ' IsRunning stays True while a dataset is being rebuilt. It is cleared both inside the
            ' block and after it, so it ends False even for datasets whose source is missing.
            IsRunning = True

            With Me.tarpDataSets(i)
                If fso.FileExists(.SourceFile) Then
                    ' Only datasets whose source file exists are reloaded. The call asks for nodes
                    ' and timesteps only, and these fill NoTimesteps and TimeSteps for the steps
                    ' below.
                    .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.NodesAndTimestepsOnly, False, Nothing, Nothing, False, "")
                    ' An interval of 0 means the session already stored the per-timestep flags.
                    ' They are only resized when the stored upper bound differs from NoTimesteps.
                    If .TimestepOutputInterval = 0 Then
                        'OutputtimeStepsBool is already filled appropriately.
                        If Not .NoTimesteps = .OutputTimeStepsBool.GetUpperBound(0) Then
                            ReDim Preserve .OutputTimeStepsBool(.NoTimesteps)
                        End If
                    Else
                        'Modify OutputTimeStepsbool to account for interval and skip-interval
                        ReDim Preserve .OutputTimeStepsBool(.NoTimesteps - 1)
                        ii = 0
                        Do
                            For j = 1 To .TimestepOutputInterval
                                If ii <= .OutputTimeStepsBool.GetUpperBound(0) Then
                                    .OutputTimeStepsBool(ii) = True
                                    ii = ii + 1
                                    If ii > .NoTimesteps - 1 Then Exit Do
                                Else
                                    ' Shows the dataset's position counted from 1.
                                    MsgBox("Error: timestep inconsistency found for DataSet " & i + 1)
                                    Exit Do
                                End If
                            Next
                            For j = 1 To .TimestepSkipInterval
                                If ii <= .OutputTimeStepsBool.GetUpperBound(0) Then
                                    .OutputTimeStepsBool(ii) = False
                                    ii = ii + 1
                                    If ii > .NoTimesteps - 1 Then Exit Do
                                Else
                                    MsgBox("Error: timestep inconsistency found for DataSet " & i + 1)
                                    Exit Do
                                End If
                            Next
                        Loop
                    End If
                    ii = 0
                    ' TimeSteps values whose flag is set are copied to the front of
                    ' OutputTimeSteps in order. In the 7-step example above, the array ends
                    ' holding the 5 selected values at indexes 0 to 4, and NoOutputTimeSteps is 5.
                    ReDim .OutputTimeSteps(.NoTimesteps)
                    For j = 0 To .NoTimesteps - 1
                        If .OutputTimeStepsBool(j) = True Then
                            .OutputTimeSteps(ii) = .TimeSteps(j)
                            ii = ii + 1
                        End If
                    Next
                    ' This trims the array to the count copied. If no flag was set, ii is 0, and
                    ' ReDim to an upper bound of -1 leaves an empty array.
                    ReDim Preserve .OutputTimeSteps(ii - 1)
                    .NoOutputTimeSteps = ii
                    .Reload = False
                    IsRunning = False
                    ' The stored cycle bounds are clamped to the last valid timestep index, in
                    ' case the source file now has fewer timesteps than when the session was
                    ' saved.
                    If .LastCycleStart > .NoTimesteps - 1 Then
                        .LastCycleStart = .NoTimesteps - 1
                    End If
                    If .LastCycleEnd > .NoTimesteps - 1 Then
                        .LastCycleEnd = .NoTimesteps - 1
                    End If

                End If
            End With

            IsRunning = False
        Next i
        ' If the limit file is not found as stored, its value is tried relative to each dataset's
        ' source folder in turn, and the first existing match is kept. Path.Combine returns a
        ' rooted second argument unchanged, so only a relative LimitFile value gains anything from
        ' this search.
        If Not fso.FileExists(AdditionalFiles.LimitFile) Then
            If Me.tarpDataSets.Count > 0 Then
                'Not able to find LimitFile.  Try to use limit File from DataSet folder
                For i = 0 To Me.tarpDataSets.Count - 1
                    If fso.FileExists((System.IO.Path.Combine(fso.GetParentFolderName(tarpDataSets(i).SourceFile), AdditionalFiles.LimitFile))) Then
                        AdditionalFiles.LimitFile = System.IO.Path.Combine(fso.GetParentFolderName(tarpDataSets(i).SourceFile), AdditionalFiles.LimitFile)
                        Exit For
                    End If
                Next
            End If
        End If

        ' Normal completion leaves here so that the handler below runs only after an error.
        Exit Sub
' The stream is closed on this path. The message names the last checkpoint and the last line
' read to locate the failure.
ErrorHandler:
        ' This clears the flag in case the error happened while a dataset was being rebuilt.
        IsRunning = False
        If Not IsNothing(mysr) Then mysr.Close()
        ' The saved limit is restored only if the error struck between the raise and the point
        ' where the preference was settled.
        If GroupLevelRaised Then tarpPreference.MaxAllowableGroupLevel = tmpMaxAllowableGroupLevel

        MsgBox("Error occurred in tarpSession.ReadSession" &
                vbCrLf & "Last known checkpoint was " & StatusMessage &
                vbCrLf & "Last line read was " & s &
                vbCrLf & Err.Description &
                vbCrLf & "Please contact Contoso Support at support@contoso.example")


    End Sub

    ''' <summary>
    ''' Returns True as soon as any loaded group's name equals GroupName, and False for an empty
    ''' collection or when there is no match. Passes 3 to 5 use it to hold back a group until its
    ''' parent is present.
    ''' </summary>
    Private Function GroupIsLoaded(ByVal GroupName As String) As Boolean
        Dim k As Integer
        For k = 0 To Me.tarpGroups.Count - 1
            If CStr(Me.tarpGroups(k).GroupName) = GroupName Then Return True
        Next
        Return False
    End Function


End Class
