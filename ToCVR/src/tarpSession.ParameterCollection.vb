' Keeps the session's groups, parameters and graphical tables in typed collections built on
' CollectionBase; the parameter and graphical-table collections also keep a matching tree-view
' node, so adding or removing an entry adds or removes its node. Groups and parameters save
' themselves to a session text file as a bracketed header, then key=value lines, then a blank
' line, and read those lines back until a line with no equals sign. Node lists are arrays whose
' slot 0 stays unused, and the writers and readers both rely on that. Names are checked against
' the other session collections before an entry is added, and MakeMaxMinParameters uses Add and
' Remove to build one MaxGroup and one MinGroup parameter per group.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    Partial Public Class tarpGroupCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Builds an empty collection and adds one entry per source group in the same order, so
        ''' index a in the clone matches index a here. Every scalar field is then overwritten from
        ''' the source. Each array is rebuilt element by element, so the clone never shares an array
        ''' object with the source; the String elements are immutable, so sharing them is harmless.
        ''' </summary>
        Public Function Clone() As tarpGroupCollection 'THIS FUNCTION MAKES A DEEP COPY OF tarpGroups
            Dim a As Integer
            Dim m As Integer
            Dim tarpGroups_Clonex As New tarpGroupCollection
            For a = 0 To Count - 1
                tarpGroups_Clonex.Add(Me(a).GroupName, Me(a).ParentGroup, True)
                ' Fields are set on the entry that was just added at position a, because the clone
                ' started empty and grows by one entry per pass.
                With tarpGroups_Clonex.Item(a)
                    .GroupName = Me(a).GroupName
                    .FullGroupName = Me(a).FullGroupName
                    .GroupLevel = Me(a).GroupLevel
                    .ParentGroup = Me(a).ParentGroup
                    .Filter = Me(a).Filter
                    .HasNodes = Me(a).HasNodes
                    ' A Nothing node list stays Nothing in the clone rather than becoming an empty
                    ' array.
                    If IsNothing(Me(a).NodesInGroup) Then
                        .NodesInGroup = Nothing
                    Else
                        ReDim .NodesInGroup(Me(a).NodesInGroup.GetUpperBound(0))
                        For m = 0 To Me(a).NodesInGroup.GetUpperBound(0)
                            .NodesInGroup(m) = Me(a).NodesInGroup(m)
                        Next
                    End If
                    ' When the source has no sorted list, one is built from NodesInGroup and
                    ' sorted here, so the clone always ends up with a SortedNodesInGroup.
                    If IsNothing(Me(a).SortedNodesInGroup) Then
                        ReDim .SortedNodesInGroup(Me(a).NodesInGroup.GetUpperBound(0))
                        For m = 0 To Me(a).NodesInGroup.GetUpperBound(0)
                            .SortedNodesInGroup(m) = Me(a).NodesInGroup(m)
                        Next
                        ' Sorting only runs when the upper bound is above 1, meaning at least
                        ' three slots (0, 1 and 2). With only slot 0, or slots 0 and 1, the copy
                        ' is kept in its original order.
                        If .SortedNodesInGroup.GetUpperBound(0) > 1 Then
                            ' The last argument is a text label built from the group name, naming
                            ' the sorted list that is passed in.
                            QuickSort(.SortedNodesInGroup, 0, .SortedNodesInGroup.GetUpperBound(0), True, CompareOptions.LongThenString, "CLONE:CalculateLocalGroupsAndParameters" & .GroupName & ".SortedNodesInGroup")
                        End If
                    Else
                        ReDim .SortedNodesInGroup(Me(a).SortedNodesInGroup.GetUpperBound(0))
                        For m = 0 To Me(a).SortedNodesInGroup.GetUpperBound(0)
                            .SortedNodesInGroup(m) = Me(a).SortedNodesInGroup(m)
                        Next
                    End If
                    If IsNothing(Me(a).AllNodesInGroup) Then
                        .AllNodesInGroup = Nothing
                    Else
                        ReDim .AllNodesInGroup(Me(a).AllNodesInGroup.GetUpperBound(0))
                        For m = 0 To Me(a).AllNodesInGroup.GetUpperBound(0)
                            .AllNodesInGroup(m) = Me(a).AllNodesInGroup(m)
                        Next
                    End If
                    If IsNothing(Me(a).AllSortedNodesInGroup) Then
                        .AllSortedNodesInGroup = Nothing
                    Else
                        ReDim .AllSortedNodesInGroup(Me(a).AllSortedNodesInGroup.GetUpperBound(0))
                        For m = 0 To Me(a).AllSortedNodesInGroup.GetUpperBound(0)
                            .AllSortedNodesInGroup(m) = Me(a).AllSortedNodesInGroup(m)
                        Next
                    End If
                End With
            Next
            Return tarpGroups_Clonex
        End Function

        ''' <summary>
        ''' A single group. It holds its name, its parent's name, a filter string and several
        ''' node-name arrays that use indices from 1 up, with slot 0 left unused.
        ''' </summary>
        Public Class tarpGroup
            Public GroupName As String
            Public FullGroupName As String
            Public GroupLevel As Integer
            Public NodesInGroup As String()
            Public SortedNodesInGroup As String()
            Public AllNodesInGroup As String()
            Public AllSortedNodesInGroup As String()
            Public ParentGroup As String
            Public Filter As String = ""
            Public HasNodes As Boolean
            ''' <summary>
            ''' Writes a "[Group]" block. Only GroupName, ParentGroup (under the key ParentName),
            ''' Filter and NodesInGroup are saved. FullGroupName, GroupLevel, HasNodes and the other
            ''' arrays are not written.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionTextStream As System.IO.StreamWriter)
                Dim i As Integer
                With SessionTextStream
                    .WriteLine("[Group]")
                    .WriteLine("  GroupName=" & Me.GroupName)
                    .WriteLine("  ParentName=" & Me.ParentGroup)
                    .WriteLine("  Filter=" & Me.Filter)
                    Dim NodeString As String = "  Nodes="
                    ' Starts at index 1 because slot 0 is unused. For example, {"", "N1", "N2"}
                    ' gives "  Nodes=N1,N2,", and the trailing comma is trimmed on the next line.
                    For i = 1 To UBound(Me.NodesInGroup)
                        NodeString = NodeString & Me.NodesInGroup(i) & ","
                    Next i
                    ' With no nodes the loop never runs, so the line stays "  Nodes=" and
                    ' ReadFromSession reads it back as an empty list.
                    If NodeString Like "*," Then NodeString = Mid(NodeString, 1, Len(NodeString) - 1)
                    .WriteLine(NodeString)
                    ' The blank line ends the block, because ReadFromSession stops at the first
                    ' line without an "=".
                    .WriteLine("")
                End With
            End Sub
            ''' <summary>
            ''' Reads key=value lines that follow a "[Group]" header. It stops at the first line
            ''' without "=", or at the end of the stream. Keys are trimmed, but values are kept
            ''' exactly as they appear after the first "=", including any spaces.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
                Dim i As Integer
                Dim NewString As String
                Dim Description As String
                Dim Value As String
                Dim StringArray() As String
                Dim NumStrings As Integer
                Dim strTemp As String
                On Error GoTo GetGroupError
                ' Any block without a ParentName line is given the parent "Root".
                ParentGroup = "Root"
                Do
                    NewString = SessionTextStream.ReadLine()
                    If IsNothing(NewString) Then
                        Exit Sub
                    ElseIf NewString.IndexOf("=") = -1 Then
                        Exit Do
                    End If
                    Description = Trim(NewString.Substring(0, NewString.IndexOf("=")))
                    ' A line ending in "=" gets an empty value.
                    If NewString Like "*=" Then
                        Value = ""
                    Else
                        ' Only the first "=" splits the line, so a value may itself contain "="
                        ' characters.
                        Value = NewString.Substring(NewString.IndexOf("=") + 1)
                    End If
                    strTemp = Description
                    Select Case strTemp
                        Case "GroupName"
                            Me.GroupName = Value
                        Case "ParentName"
                            Me.ParentGroup = Value
                        Case "Filter"
                            Me.Filter = Value
                        Case "Nodes"
                            ' An empty or whitespace-only list leaves just slot 0, which matches
                            ' the state set by the constructor.
                            If Value.Trim = "" Then
                                ReDim Me.NodesInGroup(0)
                            Else
                                ' If ParseString reports NumStrings = 2 for "a,b", the array gets
                                ' upper bound 2 and holds {Nothing, "A", "B"}. Names are stored in
                                ' upper case.
                                StringArray = ParseString(Value, ",", NumStrings, True)
                                If NumStrings > 0 Then
                                    ReDim Me.NodesInGroup(NumStrings)
                                Else
                                    ReDim Me.NodesInGroup(0)
                                End If
                                For i = 0 To NumStrings - 1
                                    Me.NodesInGroup(i + 1) = StringArray(i).ToUpper
                                Next
                            End If
                        Case Else
                            ' An unrecognised key only raises a message box. Reading then carries
                            ' on with the next line.
                            MsgBox("Unknown parameter " & Description & " found.")
                    End Select
                Loop
                Exit Sub
' Any runtime error shows the last line read and the error text, then leaves. Fields already set
' from earlier lines keep their values.
GetGroupError:
                MsgBox("Error occurred in tarpGroup.ReadFromSession" & Chr(13) & Chr(10) & "Last line read was " & NewString & Chr(13) & Chr(10) & Err.Description & Chr(13) & Chr(10) & "Please contact Product Support at help@support.example")
                Exit Sub
            End Sub
            ''' <summary>
            ''' Starts with a one-slot array so that UBound works and WriteToSession writes an empty
            ''' Nodes line for a new group.
            ''' </summary>
            Public Sub New()
                ReDim Me.NodesInGroup(0)
            End Sub
        End Class

    End Class

    'tarpParameterCollection contains a set of tarpParameters.  Each tarpParameter will have a value
    'for each solution or PreSolution ("Parameters") or PostSolution ("PostParameters")
    'Values are stored in an array of tarpParameterValue.

    Public Class tarpParameterCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Empty constructor. The attribute makes the debugger step over it as non-user code.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Rejects a name already used by any entry in tarpGroups or tarpParameters, showing a
        ''' message box and adding nothing. Otherwise it appends the parameter and, if a
        ''' "Parameters" tree node exists, adds a child node whose label carries a type suffix.
        ''' </summary>
        Public Sub Add(ByVal NewName As String, ByVal ParameterType As ParameterTypes)
            Dim a As Integer
            Dim NewParameter As tarpParameter
            For a = 0 To tarpGroups.Count - 1
                If tarpGroups(a).GroupName = NewName Then
                    MsgBox(NewName & " is already defined as a Group")
                    Exit Sub
                End If
            Next
            For a = 0 To tarpParameters.Count - 1
                If tarpParameters(a).ParameterName = NewName Then
                    MsgBox(NewName & " is already defined as a Parameter")
                    Exit Sub
                End If
            Next
            NewParameter = New tarpParameter
            NewParameter.ParameterName = NewName
            NewParameter.ParameterType = ParameterType
            List.Add(NewParameter)
            ' For example, "MaxA" of type MaxGroup gets the tree label "MaxA (MaxGrp)". Remove
            ' rebuilds this same label to find the node, so the two suffix lists must stay the
            ' same.
            Select Case NewParameter.ParameterType
                Case ParameterTypes.Difference
                    NewName = NewName & " (Dif)"
                Case ParameterTypes.MaxGroup
                    NewName = NewName & " (MaxGrp)"
                Case ParameterTypes.MaxNodes
                    NewName = NewName & " (MaxNds)"
                Case ParameterTypes.MinGroup
                    NewName = NewName & " (MinGrp)"
                Case ParameterTypes.MinNodes
                    NewName = NewName & " (MinNds)"
            End Select
            If NameExists("Parameters") Then
                GetNodeFromName("Parameters").Nodes.Add(NewName)
                ' The new node is looked up again by its suffixed label, and its parent is
                ' expanded so the node is visible.
                GetNodeFromName(NewName).Parent.Expand()
            End If
        End Sub

        ''' <summary>
        ''' Finds the first parameter with this name, rebuilds its tree label the same way Add does,
        ''' removes that node if a "Parameters" node exists, and then removes the list entry.
        ''' </summary>
        Public Sub Remove(ByVal ParameterName As String)
            Dim NodeName As String
            Dim a As Integer
            Dim Index As Integer
            For a = 0 To Count - 1
                If Me(a).ParameterName = ParameterName Then
                    Index = a
                    Exit For
                End If
            Next
            ' A For loop that finds no match leaves the counter at Count. That is how the no-match
            ' case is detected here.
            If a = Count Then
                MsgBox(ParameterName & " is not defined as a Parameter")
            Else
                NodeName = ParameterName & " ("
                If tarpParameters(ParameterName).ParameterType = ParameterTypes.Difference Then
                    NodeName = NodeName & "Dif)"
                ElseIf tarpParameters(ParameterName).ParameterType = ParameterTypes.MaxGroup Then
                    NodeName = NodeName & "MaxGrp)"
                ElseIf tarpParameters(ParameterName).ParameterType = ParameterTypes.MinGroup Then
                    NodeName = NodeName & "MinGrp)"
                ElseIf tarpParameters(ParameterName).ParameterType = ParameterTypes.MaxNodes Then
                    NodeName = NodeName & "MaxNds)"
                ElseIf tarpParameters(ParameterName).ParameterType = ParameterTypes.MinNodes Then
                    NodeName = NodeName & "MinNds)"
                End If
                ' After a match, Index is always within 0 to Count-1, so the removal branch below
                ' is the one that runs.
                If Index > Count - 1 Or Index < 0 Then
                    System.Windows.Forms.MessageBox.Show("Invalid Index")
                Else
                    If NameExists("Parameters") Then
                        TreeViewControl.Nodes.Remove(GetNodeFromName(NodeName))
                    End If
                    List.RemoveAt(Index)
                End If
            End If
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpParameter
            Get
                Return CType(List(index), tarpParameter)
            End Get
        End Property

        ''' <summary>
        ''' A linear search that returns the first parameter with an exact, case-sensitive name
        ''' match. If there is no match, it shows a message box and returns a new tarpParameter that
        ''' is not in the list, so changes made to that object are not kept.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal ParameterName As String) As tarpParameter
            Get
                Dim a As Integer
                For a = 0 To Count - 1
                    If CType(List(a), tarpParameter).ParameterName = ParameterName Then Return CType(List(a), tarpParameter)
                Next
                MsgBox("Parameter " & ParameterName & " not found..")
                Return New tarpParameter
            End Get
        End Property

        ''' <summary>
        ''' Uses tarpGroups when no collection is passed in. For groups A and B it adds MaxA, MaxB,
        ''' MinA and MinB, and each new parameter's node list holds just its group name at index 1.
        ''' </summary>
        Public Sub MakeMaxMinParameters(Optional ByVal Groups As tarpGroupCollection = Nothing)
            Dim a As Integer
            Dim b As Integer
            If IsNothing(Groups) Then Groups = tarpGroups
            If Not Count = 0 Then
                ' Scans from the end for the first MaxGroup or MinGroup parameter. The user is
                ' asked once, and the scan ends after the first hit whatever the answer is.
                For a = Count - 1 To 0 Step -1
                    If Me(a).ParameterType = ParameterTypes.MaxGroup Or Me(a).ParameterType = ParameterTypes.MinGroup Then
                        If MsgBox("Do you wish to delete all existing MaxGroup/MinGroup Parameters first?", MsgBoxStyle.YesNo, "Delete Parameters?") = MsgBoxResult.Yes Then
                            ' Removes entries from the end backwards, so a removal never shifts
                            ' entries that have not been checked yet.
                            For b = Count - 1 To 0 Step -1
                                If Me(b).ParameterType = ParameterTypes.MaxGroup Or Me(b).ParameterType = ParameterTypes.MinGroup Then Remove(Me(b).ParameterName)
                            Next
                        End If
                        Exit For
                    End If
                Next
            End If
            For a = 0 To Groups.Count - 1
                ' If the user kept an existing MaxA, Add shows "already defined" and skips it. The
                ' ReDim on the next line then still resets that existing parameter's node list to
                ' just this group name.
                Add("Max" & Groups(a).GroupName, ParameterTypes.MaxGroup)
                ReDim Me("Max" & Groups(a).GroupName).NodesInParameter(1)
                Me("Max" & Groups(a).GroupName).NodesInParameter(1) = Groups(a).GroupName
            Next
            For a = 0 To Groups.Count - 1
                Add("Min" & Groups(a).GroupName, ParameterTypes.MinGroup)
                ReDim Me("Min" & Groups(a).GroupName).NodesInParameter(1)
                Me("Min" & Groups(a).GroupName).NodesInParameter(1) = Groups(a).GroupName
            Next
        End Sub

        ''' <summary>
        ''' A single parameter. It holds its name, one of the ParameterTypes values, and node names
        ''' stored from index 1 up, with slot 0 unused.
        ''' </summary>
        Public Class tarpParameter
            Public ParameterName As String
            Public ParameterType As ParameterTypes 'Values may be "Difference", "MaxGroup", "MaxNodes", "MinGroup", "MinNodes"
            Public NodesInParameter As String()
            ''' <summary>
            ''' Writes a "[Parameter]" block. The type is written as its text name on one line, and
            ''' no type line is written for any other value.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionTextStream As System.IO.StreamWriter) 'PROVIDES FOR USER-DEFINED ORDER OF VARIABLE APPEARANCE
                Dim i As Integer
                With SessionTextStream
                    .WriteLine("[Parameter]")
                    .WriteLine("  ParameterName=" & Me.ParameterName)
                    If Me.ParameterType = ParameterTypes.Difference Then .WriteLine("  ParameterType=Difference")
                    If Me.ParameterType = ParameterTypes.MaxGroup Then .WriteLine("  ParameterType=MaxGroup")
                    If Me.ParameterType = ParameterTypes.MaxNodes Then .WriteLine("  ParameterType=MaxNodes")
                    If Me.ParameterType = ParameterTypes.MinGroup Then .WriteLine("  ParameterType=MinGroup")
                    If Me.ParameterType = ParameterTypes.MinNodes Then .WriteLine("  ParameterType=MinNodes")
                    Dim NodeString As String = "  Nodes="
                    ' Joins slots 1 up to UBound with commas. For example, {"", "G1"} gives "
                    ' Nodes=G1". An empty list gives "  Nodes=".
                    For i = 1 To UBound(Me.NodesInParameter)
                        NodeString = NodeString & Me.NodesInParameter(i) & ","
                    Next i
                    If NodeString Like "*," Then NodeString = Mid(NodeString, 1, Len(NodeString) - 1)
                    .WriteLine(NodeString)
                    .WriteLine("")
                End With
            End Sub
            ''' <summary>
            ''' Uses the same line protocol as tarpGroup.ReadFromSession, but it does not preset any
            ''' field before reading.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
                Dim i As Integer
                Dim NewString As String
                Dim Description As String
                Dim Value As String
                Dim StringArray() As String
                Dim NumStrings As Integer
                Dim strTemp As String
                On Error GoTo GetParameterError
                Do
                    NewString = SessionTextStream.ReadLine()
                    If IsNothing(NewString) Then
                        Exit Sub
                    ElseIf NewString.IndexOf("=") = -1 Then
                        Exit Do
                    End If
                    Description = Trim(NewString.Substring(0, NewString.IndexOf("=")))
                    If NewString Like "*=" Then
                        Value = ""
                    Else
                        Value = NewString.Substring(NewString.IndexOf("=") + 1)
                    End If
                    strTemp = Description
                    Select Case strTemp
                        Case "ParameterName"
                            Me.ParameterName = Value
                        Case "ParameterType"
                            ' Only an exact, case-sensitive match of one of the five names changes
                            ' the type. Any other text leaves the current type in place.
                            If Value = "Difference" Then Me.ParameterType = ParameterTypes.Difference
                            If Value = "MaxGroup" Then Me.ParameterType = ParameterTypes.MaxGroup
                            If Value = "MaxNodes" Then Me.ParameterType = ParameterTypes.MaxNodes
                            If Value = "MinGroup" Then Me.ParameterType = ParameterTypes.MinGroup
                            If Value = "MinNodes" Then Me.ParameterType = ParameterTypes.MinNodes
                        Case "Nodes"
                            ' ParseString runs even when Value is empty. Unlike the group reader,
                            ' a value made only of spaces is not treated as empty and goes through
                            ' the parsing branch.
                            StringArray = ParseString(Value, ",", NumStrings, True)
                            If Not Value = "" Then
                                ReDim Me.NodesInParameter(NumStrings)
                                For i = 0 To NumStrings - 1
                                    ' Names go into slots 1 to NumStrings in upper case, and slot
                                    ' 0 stays unused.
                                    Me.NodesInParameter(i + 1) = StringArray(i).ToUpper
                                Next
                            Else
                                ReDim Me.NodesInParameter(0)
                            End If
                        Case Else
                            MsgBox("Unknown parameter " & Description & " found.")
                    End Select
                Loop
                Exit Sub
' Shows the last line read and the error text, then leaves. Fields set before the error keep their
' values.
GetParameterError:
                MsgBox("Error occurred in tarpParameter.ReadFromSession" & Chr(13) & Chr(10) & "Last line read was " & NewString & Chr(13) & Chr(10) & Err.Description & Chr(13) & Chr(10) & "Please contact Product Support at help@support.example")
                Exit Sub
            End Sub
            ''' <summary>
            ''' Starts with a one-slot array so that UBound and WriteToSession work before any nodes
            ''' are assigned.
            ''' </summary>
            Public Sub New()
                ReDim Me.NodesInParameter(0)
            End Sub
        End Class
    End Class

    Partial Public Class tarpGraphicalTableCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Empty constructor. The attribute makes the debugger step over it as non-user code.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Does nothing at all unless ToCVR.TarpPro is True. Otherwise it rejects a sheet name
        ''' already used by a DataSet, Plot, Table, GraphicalTable or RadkCompare, so the name is
        ''' unique across all five sheet collections.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            Dim a As Integer
            Dim NewGraphicalTable As tarpGraphicalTable
            If ToCVR.TarpPro Then
                For a = 0 To tarpDataSets.Count - 1
                    If tarpDataSets(a).SheetName = SheetName Then
                        MsgBox(SheetName & " is already defined as a DataSet")
                        Exit Sub
                    End If
                Next
                For a = 0 To tarpPlots.Count - 1
                    If tarpPlots(a).SheetName = SheetName Then
                        MsgBox(SheetName & " is already defined as a Plot")
                        Exit Sub
                    End If
                Next
                For a = 0 To tarpTables.Count - 1
                    If tarpTables(a).SheetName = SheetName Then
                        MsgBox(SheetName & " is already defined as a Table")
                        Exit Sub
                    End If
                Next
                For a = 0 To tarpGraphicalTables.Count - 1
                    If tarpGraphicalTables(a).SheetName = SheetName Then
                        MsgBox(SheetName & " is already defined as a GraphicalTable")
                        Exit Sub
                    End If
                Next
                For a = 0 To tarpRadkCompares.Count - 1
                    If tarpRadkCompares(a).SheetName = SheetName Then
                        MsgBox(SheetName & " is already defined as a RadkCompare")
                        Exit Sub
                    End If
                Next
                NewGraphicalTable = New tarpGraphicalTable
                NewGraphicalTable.SheetName = SheetName
                List.Add(NewGraphicalTable)
                ' Unlike the parameter Add, there is no NameExists check here, so a
                ' "GraphicalTables" node is expected to be present.
                GetNodeFromName("GraphicalTables").Nodes.Add(SheetName)
                GetNodeFromName(SheetName).Parent.Expand()
            End If
        End Sub

        ''' <summary>
        ''' Finds the first table with this sheet name, removes its tree node (labelled with the
        ''' plain sheet name), and then removes the list entry.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)
            Dim a As Integer
            Dim Index As Integer
            For a = 0 To Count - 1
                If Me(a).SheetName = SheetName Then
                    Index = a
                    Exit For
                End If
            Next
            ' As in the parameter Remove, a loop that finds no match leaves a equal to Count.
            If a = Count Then
                MsgBox(SheetName & " is not defined as a Table")
            Else
                If Index > Count - 1 Or Index < 0 Then
                    System.Windows.Forms.MessageBox.Show("Invalid Index")
                Else
                    TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
                    List.RemoveAt(Index)
                End If
            End If
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpGraphicalTable
            Get
                Return CType(List(index), tarpGraphicalTable)
            End Get
        End Property

        ''' <summary>
        ''' A linear search that returns the first table with an exact sheet-name match. If there is
        ''' no match, it shows a message box and returns a new table that is not in the list.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpGraphicalTable
            Get
                Dim a As Integer
                For a = 0 To Count - 1
                    If CType(List(a), tarpGraphicalTable).SheetName = SheetName Then Return CType(List(a), tarpGraphicalTable)
                Next
                MsgBox("Table " & SheetName & " not found..")
                Return New tarpGraphicalTable
            End Get
        End Property

        Partial Public Class tarpGraphicalTable
            ''' <summary>
            ''' SheetName is the key used for lookups, for the duplicate checks across collections,
            ''' and as the tree node label.
            ''' </summary>
            Public SheetName As String
            ''' <summary>
            ''' The four limit fields and the title are stored as text, not as numbers.
            ''' </summary>
            Public LowerOuterLimit As String
            Public LowerInnerLimit As String
            Public UpperInnerLimit As String
            Public UpperOuterLimit As String
            Public Title As String

        End Class

    End Class

End Class
