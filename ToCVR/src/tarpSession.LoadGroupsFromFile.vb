' Imports group definitions from a text file into the nested group collection, merging them with
' any groups already loaded. The single method can first clear existing groups, deepest level
' first, and then reads the file five times. On each pass it hands the stream to
' tarpGroup.ReadFromSession at every "[Group]" header, then either merges the parsed group into an
' existing entry with the same name or adds it as a new one. The first pass takes only groups
' whose parent is "Root", and later passes take groups whose parent is already in the collection,
' so the hierarchy grows one level per pass whatever order the file lists groups in.
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control


    Partial Public Class tarpGroupCollection
        Inherits System.Collections.CollectionBase
        ''' <summary>
        ''' Merges every group in Filename into this collection. Node lists and comma-separated
        ''' filters are unioned, so nothing already present is dropped or duplicated. Five passes
        ''' guarantee a parent is added before its children. For example, a file listing C (parent
        ''' B), then B (parent A), then A (parent Root) gains A in pass 1. In pass 2, C is skipped
        ''' because B is still missing, and B is added. C is added in pass 3.
        ''' </summary>
        Public Sub LoadGroupsFromFile(ByVal Filename As String)
            Dim FSO As New Common.FSO2
            ' IncludeIndex is never assigned, so every ParseString call below receives 0.
            Dim IncludeIndex As Integer
            Dim SFilter() As String
            Dim IFilter() As String
            Dim I As Integer
            Dim J As Integer
            Dim II As Integer
            Dim tString As String
            ' NodeOverride is reused for two jobs: in each pass it first flags whether the new
            ' group's parent exists, and inside the node merge it flags whether a node is already
            ' present.
            Dim NodeOverride As Boolean

            ' Only asks the question when there is something to remove. Answering No keeps every
            ' existing group, and the import then merges into them.
            If CInt(Me.Count) > 0 Then
                Dim Ans As MsgBoxResult
                Ans = MsgBox("Do you wish to remove existing groups prior to import?  No will append", MsgBoxStyle.YesNo)
                If Ans = MsgBoxResult.Yes Then
                    ' Levels are removed from 5 down to 1 so children go before their parents, and
                    ' each loop walks backwards so removing an item does not shift the unvisited
                    ' indexes. Groups whose GroupLevel is outside 1 to 5 are never removed.
                    For I = Me.Count - 1 To 0 Step -1
                        If Me(I).GroupLevel = 5 Then
                            Me.Remove(Me(I).GroupName, False)
                        End If

                    Next

                    For I = Me.Count - 1 To 0 Step -1
                        If Me(I).GroupLevel = 4 Then
                            Me.Remove(Me(I).GroupName, False)
                        End If

                    Next

                    For I = Me.Count - 1 To 0 Step -1
                        If Me(I).GroupLevel = 3 Then
                            Me.Remove(Me(I).GroupName, False)
                        End If

                    Next

                    For I = Me.Count - 1 To 0 Step -1
                        If Me(I).GroupLevel = 2 Then
                            Me.Remove(Me(I).GroupName, False)
                        End If

                    Next

                    For I = Me.Count - 1 To 0 Step -1
                        If Me(I).GroupLevel = 1 Then
                            Me.Remove(Me(I).GroupName, False)
                        End If

                    Next
                End If
            End If


            ' The prompt and removal already happened, so answering Yes and then passing a missing
            ' file leaves the collection without its level 1 to 5 groups and imports nothing.
            If Not FSO.FileExists(Filename) Then
                Exit Sub
            End If

            Dim TextStream As StreamReaderPlus
            ' First pass: only top-level groups (parent "Root") are merged or added, so later
            ' passes have parents to attach to.
            TextStream = OpenStreamReader(Filename, True, True, True)
            While True

                tString = TextStream.ReadLine
                ' ReadLine returns Nothing only at end of stream, which ends the pass.
                If IsNothing(tString) Then
                    Exit While
                End If

                If tString.Trim = "[Group]" Then
                    Dim NewGroup As New tarpGroup
                    ' ReadFromSession reads the group's fields from the same stream, so this outer
                    ' loop resumes scanning at whatever line that call stopped on.
                    NewGroup.ReadFromSession(TextStream)
                    If NewGroup.ParentGroup = "Root" Then
                        For I = 0 To Me.Count - 1
                            ' An exact match on both name and parent merges nodes as well as
                            ' filters. The existing node array is extended in place rather than
                            ' replaced.
                            If Me(I).GroupName = NewGroup.GroupName And Me(I).ParentGroup = NewGroup.ParentGroup Then
                                'Do not replace nodeslist.
                                For J = 1 To NewGroup.NodesInGroup.GetUpperBound(0)
                                    NodeOverride = False
                                    ' Both node arrays are scanned from index 1, so element 0 is
                                    ' never compared or copied.
                                    For II = 1 To Me(I).NodesInGroup.GetUpperBound(0)
                                        If Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J) Then
                                            'Group Already Contains Node
                                            NodeOverride = True
                                            Exit For
                                        End If
                                    Next
                                    If NodeOverride = False Then
                                        ' When the inner loop found no match, II equals the old
                                        ' upper bound plus one, so this grows the array by exactly
                                        ' one slot and appends there. For example, an existing
                                        ' array with upper bound 3 gets the new node at index 4.
                                        ReDim Preserve Me(I).NodesInGroup(II)
                                        Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J)
                                    End If
                                Next

                                ' SFilter holds the incoming filter terms and IFilter the existing
                                ' ones, both split on commas.
                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    ' II past the last index means the term was not found, so it
                                    ' is appended. For example, existing "a,b" merged with
                                    ' incoming "b,c" becomes "a,b,c". IFilter is not re-parsed
                                    ' after an append within this loop.
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading
                            ElseIf Me(I).GroupName = NewGroup.GroupName Then
                                ' Same name under a different parent: only the filters are merged
                                ' and no second entry is added. The add below looks the group up
                                ' by name, so names act as the collection's key.
                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading
                            End If
                        Next
ContinueLoading:
                        If I = Me.Count Then
                            ' Add receives only the name and parent. The node array is then
                            ' attached by reference, and the incoming filter is not copied here;
                            ' it is merged only if a later pass finds this group by name.
                            Me.Add(NewGroup.GroupName, NewGroup.ParentGroup, False)
                            Me(NewGroup.GroupName).NodesInGroup = NewGroup.NodesInGroup
                        End If
                        ' The parsed group is dropped after each header. Its node array lives on
                        ' only if it was attached to a newly added entry.
                        NewGroup = Nothing

                    End If
                End If
            End While

            TextStream.Close()


            ' Second pass: reopens the file from the top and accepts any group whose parent is now
            ' in the collection. This adds the children of the groups added in pass 1.
            TextStream = OpenStreamReader(Filename, True, True, True)
            While True

                tString = TextStream.ReadLine
                If IsNothing(tString) Then
                    Exit While
                End If

                If tString.Trim = "[Group]" Then
                    Dim NewGroup As New tarpGroup
                    NewGroup.ReadFromSession(TextStream)

                    ' This scan only confirms the parent exists somewhere by name; it does not
                    ' check the parent's level.
                    NodeOverride = False
                    For I = 0 To Me.Count - 1
                        If Me(I).GroupName = NewGroup.ParentGroup Then
                            NodeOverride = True
                            Exit For
                        End If
                    Next

                    If NodeOverride = True Then
                        For I = 0 To Me.Count - 1
                            ' Unlike passes 3 to 5, this match has no level condition, so any
                            ' exact name-and-parent match gets its nodes and filters merged.
                            If Me(I).GroupName = NewGroup.GroupName And Me(I).ParentGroup = NewGroup.ParentGroup Then
                                'Do not replace nodeslist.
                                For J = 1 To NewGroup.NodesInGroup.GetUpperBound(0)
                                    NodeOverride = False
                                    For II = 1 To Me(I).NodesInGroup.GetUpperBound(0)
                                        If Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J) Then
                                            'Group Already Contains Node
                                            NodeOverride = True
                                            Exit For
                                        End If
                                    Next
                                    If NodeOverride = False Then
                                        ReDim Preserve Me(I).NodesInGroup(II)
                                        Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J)
                                    End If
                                Next

                                ' Re-merging a group that an earlier pass already merged is
                                ' harmless, because terms and nodes already present are skipped.
                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading2
                            ElseIf Me(I).GroupName = NewGroup.GroupName Then
                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading2
                            End If
                        Next
ContinueLoading2:
                        If I = Me.Count Then
                            Me.Add(NewGroup.GroupName, NewGroup.ParentGroup, False)
                            Me(NewGroup.GroupName).NodesInGroup = NewGroup.NodesInGroup
                        End If
                        NewGroup = Nothing
                    End If

                End If
            End While

            TextStream.Close()


            ' Third pass: same flow as pass 2, but the full node merge now also requires the
            ' existing group's parent to be a level 2 group.
            TextStream = OpenStreamReader(Filename, True, True, True)
            While True

                tString = TextStream.ReadLine
                If IsNothing(tString) Then
                    Exit While
                End If

                If tString.Trim = "[Group]" Then
                    Dim NewGroup As New tarpGroup
                    NewGroup.ReadFromSession(TextStream)

                    NodeOverride = False
                    For I = 0 To Me.Count - 1
                        If Me(I).GroupName = NewGroup.ParentGroup Then
                            NodeOverride = True
                            Exit For
                        End If
                    Next

                    If NodeOverride = True Then
                        For I = 0 To Me.Count - 1
                            ' AndAlso matters here: the lookup of the parent by name is evaluated
                            ' only after the parent is known not to be "Root". Matches whose
                            ' parent is at another level fall through to the name-only branch
                            ' below.
                            If Me(I).GroupName = NewGroup.GroupName AndAlso Me(I).ParentGroup = NewGroup.ParentGroup AndAlso Me(I).ParentGroup <> "Root" AndAlso (Me(Me(I).ParentGroup).GroupLevel = 2) Then
                                'Do not replace nodeslist.
                                For J = 1 To NewGroup.NodesInGroup.GetUpperBound(0)
                                    NodeOverride = False
                                    For II = 1 To Me(I).NodesInGroup.GetUpperBound(0)
                                        If Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J) Then
                                            'Group Already Contains Node
                                            NodeOverride = True
                                            Exit For
                                        End If
                                    Next
                                    If NodeOverride = False Then
                                        ReDim Preserve Me(I).NodesInGroup(II)
                                        Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J)
                                    End If
                                Next

                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading3
                            ElseIf Me(I).GroupName = NewGroup.GroupName Then
                                ' Besides same-named groups under other parents, this branch now
                                ' also catches exact matches whose parent is not level 2. Those
                                ' get their filters merged but not their nodes.
                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading3
                            End If
                        Next
ContinueLoading3:
                        ' Groups first found in this pass, one level below the groups added in
                        ' pass 2, are added here.
                        If I = Me.Count Then
                            Me.Add(NewGroup.GroupName, NewGroup.ParentGroup, False)
                            Me(NewGroup.GroupName).NodesInGroup = NewGroup.NodesInGroup
                        End If
                        NewGroup = Nothing
                    End If

                End If
            End While

            TextStream.Close()


            ' Fourth pass: identical to pass 3 except the full node merge requires the parent to
            ' be a level 3 group.
            TextStream = OpenStreamReader(Filename, True, True, True)
            While True

                tString = TextStream.ReadLine
                If IsNothing(tString) Then
                    Exit While
                End If

                If tString.Trim = "[Group]" Then
                    Dim NewGroup As New tarpGroup
                    NewGroup.ReadFromSession(TextStream)

                    NodeOverride = False
                    For I = 0 To Me.Count - 1
                        If Me(I).GroupName = NewGroup.ParentGroup Then
                            NodeOverride = True
                            Exit For
                        End If
                    Next

                    If NodeOverride = True Then
                        For I = 0 To Me.Count - 1
                            ' With parent level 3, this targets the groups that sit one level
                            ' below those handled in pass 3.
                            If Me(I).GroupName = NewGroup.GroupName AndAlso Me(I).ParentGroup = NewGroup.ParentGroup AndAlso Me(I).ParentGroup <> "Root" AndAlso (Me(Me(I).ParentGroup).GroupLevel = 3) Then
                                'Do not replace nodeslist.
                                For J = 1 To NewGroup.NodesInGroup.GetUpperBound(0)
                                    NodeOverride = False
                                    For II = 1 To Me(I).NodesInGroup.GetUpperBound(0)
                                        If Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J) Then
                                            'Group Already Contains Node
                                            NodeOverride = True
                                            Exit For
                                        End If
                                    Next
                                    If NodeOverride = False Then
                                        ReDim Preserve Me(I).NodesInGroup(II)
                                        Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J)
                                    End If
                                Next

                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading4
                            ElseIf Me(I).GroupName = NewGroup.GroupName Then
                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading4
                            End If
                        Next
ContinueLoading4:
                        If I = Me.Count Then
                            Me.Add(NewGroup.GroupName, NewGroup.ParentGroup, False)
                            ' The new entry is looked up by name immediately after adding, so a
                            ' same-named group elsewhere would have been caught by the ElseIf
                            ' branch before reaching this point.
                            Me(NewGroup.GroupName).NodesInGroup = NewGroup.NodesInGroup
                        End If
                        NewGroup = Nothing
                    End If

                End If
            End While

            TextStream.Close()


            ' Fifth and final pass: node merging is limited to groups whose parent is level 4.
            ' This is the deepest level the removal step at the top handles.
            TextStream = OpenStreamReader(Filename, True, True, True)
            While True

                tString = TextStream.ReadLine
                If IsNothing(tString) Then
                    Exit While
                End If

                If tString.Trim = "[Group]" Then
                    Dim NewGroup As New tarpGroup
                    NewGroup.ReadFromSession(TextStream)

                    NodeOverride = False
                    For I = 0 To Me.Count - 1
                        If Me(I).GroupName = NewGroup.ParentGroup Then
                            NodeOverride = True
                            Exit For
                        End If
                    Next

                    If NodeOverride = True Then
                        For I = 0 To Me.Count - 1
                            ' Same pattern as the earlier passes, shifted one level deeper. Any
                            ' other exact match only has its filters merged.
                            If Me(I).GroupName = NewGroup.GroupName AndAlso Me(I).ParentGroup = NewGroup.ParentGroup AndAlso Me(I).ParentGroup <> "Root" AndAlso (Me(Me(I).ParentGroup).GroupLevel = 4) Then
                                'Do not replace nodeslist.
                                For J = 1 To NewGroup.NodesInGroup.GetUpperBound(0)
                                    NodeOverride = False
                                    For II = 1 To Me(I).NodesInGroup.GetUpperBound(0)
                                        If Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J) Then
                                            'Group Already Contains Node
                                            NodeOverride = True
                                            Exit For
                                        End If
                                    Next
                                    If NodeOverride = False Then
                                        ReDim Preserve Me(I).NodesInGroup(II)
                                        Me(I).NodesInGroup(II) = NewGroup.NodesInGroup(J)
                                    End If
                                Next

                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading5
                            ElseIf Me(I).GroupName = NewGroup.GroupName Then
                                SFilter = Common.ParseString(NewGroup.Filter, ",", IncludeIndex, True)
                                IFilter = Common.ParseString(Me(I).Filter, ",", IncludeIndex, True)

                                For J = 0 To SFilter.GetUpperBound(0)
                                    For II = 0 To IFilter.GetUpperBound(0)
                                        If IFilter(II) = SFilter(J) Then
                                            'Group Already Contains Filter
                                            Exit For
                                        End If
                                    Next
                                    If II = (IFilter.GetUpperBound(0) + 1) Then
                                        Me(I).Filter = Me(I).Filter + "," + SFilter(J)
                                    End If
                                Next

                                GoTo ContinueLoading5
                            End If
                        Next
ContinueLoading5:
                        ' A group whose parent has still not appeared after this pass, for example
                        ' one nested deeper than five levels and listed before its ancestors, is
                        ' never added.
                        If I = Me.Count Then
                            Me.Add(NewGroup.GroupName, NewGroup.ParentGroup, False)
                            Me(NewGroup.GroupName).NodesInGroup = NewGroup.NodesInGroup
                        End If
                        NewGroup = Nothing
                    End If

                End If
            End While

            ' After this close, no stream remains open; each pass opened and closed its own
            ' reader.
            TextStream.Close()

        End Sub

    End Class
End Class
