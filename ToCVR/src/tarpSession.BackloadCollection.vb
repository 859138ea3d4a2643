' Holds settings for three kinds of named sheet: radk comparisons, radk synchronizations and
' backloads, each item kept in a collection built on CollectionBase. Add on the synchronization
' and backload collections rejects a sheet name already used by another sheet kind, then appends a
' new item and adds a tree node under that kind's category node. Remove takes away the tree node
' first and then the list entry. The compare and backload items write their settings as indented
' "Key=Value" lines under a bracketed section header, ended by a blank line, and the compare item
' reads lines in that form back until it meets a line without "=". The backload item can also
' interpolate heat rates in time from one of two datasets.
Imports System.IO

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control


#Region "NetRadCompare"
    Partial Public Class tarpRadkCompareCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpRadkCompare
            ''' <summary>
            ''' These defaults appear three times: in the initializers here, again in New, and again
            ''' in ReadFromSession as the fallback for a non-numeric stored value, so a change to
            ''' one default has to be made in all three places.
            ''' </summary>
            Public AllowableDelta As Single = 0.1
            Public AllowablePercentDelta As Single = 0.01
            Public AllowableDeltaTimesPercentDelta As Single = 0.01
            Public MinimumRadk As Single = 0.00001
            ''' <summary>
            ''' ReadFromSession keeps a stored 0 or 1 and turns any other value into 2.
            ''' </summary>
            Public SortBy As Byte = 2

            ''' <summary>
            ''' Writes the "[RadkCompare]" header and one indented key per line. Numbers go through
            ''' ToString and come back through CSng, and both follow the current culture. The key
            ''' "AllowableDeltaTimePercentDelta" is spelled the same way in ReadFromSession, so the
            ''' two spellings must change together.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionFile As StreamWriter)
                Dim msg As String = Format(Now, "hh:mm:ss") & ": Writing RadkCompare to Session"

                With SessionFile
                    .WriteLine("[RadkCompare]")
                    .WriteLine("  SheetName=" & SheetName)
                    .WriteLine("  RadkFilenameA=" & RadkFilenameA)
                    .WriteLine("  RadkFilenameB=" & RadkFilenameB)
                    .WriteLine("  MinimumRadk=" & MinimumRadk.ToString)
                    .WriteLine("  AllowableDelta=" & AllowableDelta.ToString)
                    .WriteLine("  AllowablePercentDelta=" & AllowablePercentDelta.ToString)
                    .WriteLine("  AllowableDeltaTimePercentDelta=" & AllowableDeltaTimesPercentDelta.ToString)
                    .WriteLine("  SortBy=" & SortBy.ToString)
                    Dim i As Integer
                    ' This blank line closes the section, because ReadFromSession stops at the
                    ' first line that has no "=".
                    SessionFile.WriteLine("")
                End With

                msg = Format(Now, "hh:mm:ss") & ": RadkCompare written to Session"
            End Sub

            ''' <summary>
            ''' Reads key lines until the end of the stream or a line without "=". That stopping
            ''' line is consumed. If the "[RadkCompare]" header were still unread, the loop would
            ''' stop on it at once, so the caller must already be past it.
            ''' </summary>
            Sub ReadFromSession(ByRef SessionFile As StreamReaderPlus)
                On Error GoTo ErrHandler
                Dim Line1, Parameter, Value As String
                Dim msg As String = Format(Now, "hh:mm:ss") & ": Reading RadkCompare from Session"

                Do
                    Line1 = SessionFile.ReadLine
                    If IsNothing(Line1) Then GoTo NormalExit
                    ' This also stops on the blank line that WriteToSession puts after the
                    ' section.
                    If Line1.IndexOf("=") = -1 Then GoTo NormalExit

                    ' Only the first "=" splits the line, so "  SheetName=a=b" gives Parameter
                    ' "SheetName" and Value "a=b".
                    Parameter = Line1.Substring(0, Line1.IndexOf("=")).Trim

                    ' A key with nothing after "=", such as "  RadkFilenameA=", gives an empty
                    ' value.
                    If Line1.Trim Like "*=" Then
                        Value = ""
                    Else
                        Value = Line1.Substring(Line1.IndexOf("=") + 1).Trim
                    End If

                    Select Case Parameter
                        Case "SheetName"
                            SheetName = Value
                        Case "RadkFilenameA"
                            RadkFilenameA = Value
                        Case "RadkFilenameB"
                            RadkFilenameB = Value
                        Case "MinimumRadk"
                            ' When IsNumericPlus rejects the text, the field goes back to its
                            ' constructor default instead of keeping the value it had.
                            If Not IsNumericPlus(Value) Then MinimumRadk = 0.00001 Else MinimumRadk = CSng(Value)
                        Case "AllowableDelta"
                            If Not IsNumericPlus(Value) Then AllowableDelta = 0.1 Else AllowableDelta = CSng(Value)
                        Case "AllowablePercentDelta"
                            If Not IsNumericPlus(Value) Then AllowablePercentDelta = 0.01 Else AllowablePercentDelta = CSng(Value)
                        Case "AllowableDeltaTimePercentDelta"
                            If Not IsNumericPlus(Value) Then AllowableDeltaTimesPercentDelta = 0.01 Else AllowableDeltaTimesPercentDelta = CSng(Value)
                        Case "SortBy"
                            If Not IsNumericPlus(Value) Then
                                SortBy = 2
                            Else
                                ' SortBy = Value converts the string to a Byte. For example "1"
                                ' gives 1, "0" gives 0, and "3" or "abc" gives 2.
                                If Value.Trim = "1" Or Value.Trim = "0" Then
                                    SortBy = Value
                                Else
                                    SortBy = 2
                                End If
                            End If
                        Case Else
                            ' An unrecognised key only shows a message. Reading then goes on with
                            ' the next line.
                            MsgBox("Unknown parameter " & Parameter & " found.")
                    End Select
                Loop

NormalExit:
                msg = Format(Now, "hh:mm:ss") & ": RadkCompare Read from Session"
                Exit Sub

' Any runtime error while reading, such as a failed CSng conversion, lands here. The message shows
' the last checkpoint and the last line read, and the sub then returns with the fields read so far
' already changed.
ErrHandler:
                MsgBox("Error occurred in tarpRadkCompare.ReadFromSession" & vbCrLf & _
                    "Last known checkpoint was " & msg & vbCrLf & _
                    "Last line read was " & Line1 & vbCrLf & _
                    Err.Description & vbCrLf & _
                    "Please contact Northwind Analysis at support@northwind.example")
            End Sub

            ''' <summary>
            ''' Repeats the field defaults and clears both file names. SheetName stays Nothing,
            ''' which WriteToSession writes as an empty value.
            ''' </summary>
            Public Sub New()
                RadkFilenameA = ""
                RadkFilenameB = ""
                AllowableDelta = 0.1
                AllowablePercentDelta = 0.01
                AllowableDeltaTimesPercentDelta = 0.01
                MinimumRadk = 0.00001
                SortBy = 2
            End Sub

            Sub Properties()
            End Sub

        End Class

    End Class
#End Region


#Region "tarpRadkSynchronizationCollection"


    ''' <summary>
    ''' Keeps radk synchronization entries in step with the session tree. Each entry is found by its
    ''' SheetName.
    ''' </summary>
    Public Class tarpRadkSynchronizationCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Returns without any message unless TarpPro is set. The name is checked against DataSets,
        ''' Plots, Tables, GraphicalTables and RadkCompares in that order, and the first match shows
        ''' a message and abandons the add.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            If Not TarpPro Then Exit Sub

            Dim i As Integer
            Dim NewRadkSync As tarpRadkSynchronizationCollection.tarpRadkSynchronization

            'first check for conflict with a defined DataSet - DataSets were defined first
            For i = 0 To tarpDataSets.Count - 1
                If tarpDataSets(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a DataSet")
                    Exit Sub
                End If
            Next

            'next check for conflict with a defined Plot - Plots were defined second
            For i = 0 To tarpPlots.Count - 1
                If tarpPlots(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a Plot")
                    Exit Sub
                End If
            Next

            'Next check for conflict with a defined Table - Tables were defined third
            For i = 0 To tarpTables.Count - 1
                If tarpTables(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a Table")
                    Exit Sub
                End If
            Next

            For i = 0 To tarpGraphicalTables.Count - 1
                If tarpGraphicalTables(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a GraphicalTable")
                    Exit Sub
                End If
            Next

            'Next check for conflict with a defined RadkCompare
            For i = 0 To tarpRadkCompares.Count - 1
                If tarpRadkCompares(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a RadkCompare")
                    Exit Sub
                End If
            Next


            ' The item goes into the list before its tree node is created. The node is then found
            ' again by SheetName so that its parent category can be expanded and the new entry
            ' shown.
            NewRadkSync = New tarpRadkSynchronizationCollection.tarpRadkSynchronization
            With NewRadkSync
                .SheetName = SheetName
            End With
            Me.List.Add(NewRadkSync)

            GetNodeFromName("RadkSynchronization").Nodes.Add(SheetName)
            GetNodeFromName(SheetName).Parent.Expand()

        End Sub

        ''' <summary>
        ''' Linear search by SheetName. If no item matches, the loop runs to the end and i equals
        ''' Count: for example, with Count 3 and no match, i ends at 3. An empty collection gives i
        ''' = 0 = Count, so the "not defined" message also covers that case.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)
            Dim i, RadkSynchNo As Integer

            For i = 0 To Count - 1
                If Me.Item(i).SheetName = SheetName Then
                    RadkSynchNo = i
                    Exit For
                End If
            Next
            If i = Count Then
                MsgBox(SheetName & " is not defined as a RadkSynchronization")
                Exit Sub
            End If

            If RadkSynchNo > Count - 1 Or RadkSynchNo < 0 Then
                MessageBox.Show("Invalid Index")
            Else
                ' The tree node is removed through a lookup by SheetName, so it must still exist
                ' under that name when Remove runs.
                TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
                List.RemoveAt(RadkSynchNo)
            End If
        End Sub

        ''' <summary>
        ''' List.Item throws for an index out of range, and DirectCast throws if the stored object
        ''' is not a tarpRadkSynchronization.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpRadkSynchronizationCollection.tarpRadkSynchronization
            Get
                Return DirectCast(List.Item(index), tarpRadkSynchronizationCollection.tarpRadkSynchronization)
            End Get
        End Property

        ''' <summary>
        ''' Returns the first item whose SheetName matches. On a miss it shows a message and returns
        ''' a new empty item that is not added to the collection, so changes made to that item are
        ''' not kept.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpRadkSynchronizationCollection.tarpRadkSynchronization
            Get
                Dim retSyncR As tarpRadkSynchronizationCollection.tarpRadkSynchronization
                Dim SheetNo As Integer

                With Me
                    For SheetNo = 0 To .Count - 1
                        If CType(.List.Item(SheetNo), tarpRadkSynchronizationCollection.tarpRadkSynchronization).SheetName = SheetName Then
                            retSyncR = CType(.List.Item(SheetNo), tarpRadkSynchronizationCollection.tarpRadkSynchronization)
                            GoTo retSyncRadk
                        End If
                    Next SheetNo
                    MsgBox("RadkSynchronization " & SheetName & " not found..")
                    retSyncR = New tarpRadkSynchronizationCollection.tarpRadkSynchronization
retSyncRadk:
                    Return retSyncR
                End With
            End Get
        End Property


        ''' <summary>
        ''' Only holds the sheet name and three file names. Nothing in this class reads or writes
        ''' them.
        ''' </summary>
        Public Class tarpRadkSynchronization
            Public SheetName As String
            Public RadkFileNameA As String
            Public RadkFileNameB As String
            Public OutputRadkFile As String


        End Class

    End Class

#End Region

#Region "tarpBackloadCollection"

    Partial Public Class tarpBackloadCollection
        Inherits System.Collections.CollectionBase


        ''' <summary>
        ''' Returns without any message unless TarpPro is set. The name is checked against DataSets,
        ''' Plots, Tables and GraphicalTables, and the first match abandons the add.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            Dim i As Integer
            Dim NewBackload As tarpBackloadCollection.tarpBackload

            If Not TarpPro Then Exit Sub

            'first check for conflict with a defined DataSet - DataSets were defined first
            For i = 0 To tarpDataSets.Count - 1
                If tarpDataSets(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a DataSet")
                    Exit Sub
                End If
            Next

            'next check for conflict with a defined Plot - Plots were defined second
            For i = 0 To tarpPlots.Count - 1
                If tarpPlots(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a Plot")
                    Exit Sub
                End If
            Next

            'Next check for conflict with a defined Table - Tables were defined third
            For i = 0 To tarpTables.Count - 1
                If tarpTables(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a Table")
                    Exit Sub
                End If
            Next

            For i = 0 To tarpGraphicalTables.Count - 1
                If tarpGraphicalTables(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a GraphicalTable")
                    Exit Sub
                End If
            Next

            NewBackload = New tarpBackloadCollection.tarpBackload
            With NewBackload
                .SheetName = SheetName
            End With
            Me.List.Add(NewBackload)

            ' New backload nodes go under the "Backloads" category node, and the parent is
            ' expanded so the new node is visible.
            GetNodeFromName("Backloads").Nodes.Add(SheetName)
            GetNodeFromName(SheetName).Parent.Expand()

        End Sub

        ''' <summary>
        ''' Same search as in the synchronization collection: when nothing matches, or the
        ''' collection is empty, i finishes equal to Count and the method only shows a message.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)

            Dim i, BackloadNo As Integer

            For i = 0 To Count - 1
                If Me.Item(i).SheetName = SheetName Then
                    BackloadNo = i
                    Exit For
                End If
            Next
            If i = Count Then
                MsgBox(SheetName & " is not defined as a Backload")
                Exit Sub
            End If

            If BackloadNo > Count - 1 Or BackloadNo < 0 Then
                MessageBox.Show("Invalid Index")
            Else
                ' The tree node goes first, found by name, and then the list entry at the index
                ' the search found.
                TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
                List.RemoveAt(BackloadNo)
            End If
        End Sub


        ''' <summary>
        ''' Throws if the index is out of range or the stored object is not a tarpBackload.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpBackloadCollection.tarpBackload
            Get
                Return DirectCast(List.Item(index), tarpBackloadCollection.tarpBackload)
            End Get
        End Property

        ''' <summary>
        ''' Returns the first match by SheetName. A miss shows a message and returns a new, unlisted
        ''' tarpBackload.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpBackloadCollection.tarpBackload
            Get
                Dim retBackload As tarpBackloadCollection.tarpBackload
                Dim SheetNo As Integer

                With Me
                    For SheetNo = 0 To .Count - 1
                        If CType(.List.Item(SheetNo), tarpBackloadCollection.tarpBackload).SheetName = SheetName Then
                            retBackload = CType(.List.Item(SheetNo), tarpBackloadCollection.tarpBackload)
                            GoTo retblDS
                        End If
                    Next SheetNo
                    MsgBox("Backload " & SheetName & " not found..")
                    retBackload = New tarpBackloadCollection.tarpBackload
retblDS:
                    Return retBackload
                End With
            End Get
        End Property


        Partial Public Class tarpBackload
            Public SheetName As String
            ''' <summary>
            ''' New sets TempOffset to 273.15 and StefanBoltzman to 5.67e-8.
            ''' </summary>
            Public TempOffset As Single
            Public StefanBoltzman As Single
            Public StartingArrayNo As Long
            Public StartingCondNo As Long
            Public StartingNodeNo As Long
            ''' <summary>
            ''' New does not set this, so 1 comes from the initializer here.
            ''' </summary>
            Public DegradedEmissivity As Single = 1
            ''' <summary>
            ''' New sets this to -TempOffset, which is -273.15. A later change to TempOffset does
            ''' not move it.
            ''' </summary>
            Public LowerTemperatureConstraint As Single
            ''' <summary>
            ''' These node-name arrays are used from index 1. New sizes each one to a single unused
            ''' slot 0, so an upper bound of 0 means an empty list, and WriteToSession starts its
            ''' loops at 1.
            ''' </summary>
            Public BLNodes() As String
            Public DereferencedBLNodes() As String
            Public IgnoreSelfView As Boolean = True
            Public IgnoreNodes() As String
            Public UseTMMNodes() As String
            Public RadkFilename As String
            Public RadkFormat As String
            Public TempFormat As String
            Public TempFilename As String
            Public HeatRateFilename1 As String
            Public HeatRateFormat1 As String
            Public HeatRateFilename2 As String
            Public HeatRateFormat2 As String
            Public TMMFilename As String
            Public TMMFormat As String
            Public OutputFilename As String
            Public OutputFormat As String
            Public ValidationFilename As String
            Public OutputBackloadToExcel As Boolean = False
            Public OutputSinksToExcel As Boolean = False
            Public UseT4Average As Boolean = True

            Private BLNodeList() As String
            Private TempNodeList() As String
            Private BLHeats() As Single
            Private BLValueList(,) As Single
            Private TempIndexList() As Single
            Private SinkValueList(,) As Single
            Public CondSums() As Single

            Private TimeArray1() As Single
            Private HeatArray1() As Single
            Private TimeArray2() As Single
            Private HeatArray2() As Single

            Private TMM As New ThermalModel

            ''' <summary>
            ''' New creates TempDataSet. Heat1DataSet and Heat2DataSet stay Nothing until something
            ''' assigns them, and InterpolateInHeatArray needs the one it reads to be set.
            ''' </summary>
            Public TempDataSet As tarpDataSetCollection.tarpDataSet
            Public Heat1DataSet As tarpDataSetCollection.tarpDataSet
            Public Heat2DataSet As tarpDataSetCollection.tarpDataSet

            Private SSIndex As Integer
            Private LastCycleStart As Integer
            Private LastCycleEnd As Integer

            ''' <summary>
            ''' Linear interpolation of a node's heat value at TimeValue, from Heat1DataSet or, when
            ''' Heat1 is False, from Heat2DataSet. A time past the last timestep wraps with Mod:
            ''' with a last time of 100, 250 becomes 50. The search starts with the interval
            ''' TimeSteps(1) to TimeSteps(2). Example: times 10 and 20 at indices 1 and 2, values 5
            ''' and 9, and TimeValue 15 give slope 0.4, intercept 1 and a result of 7.
            ''' </summary>
            Private Function InterpolateInHeatArray(ByVal NodeIndex As Integer, ByVal TimeValue As Single, Optional ByVal Heat1 As Boolean = True) As Single
                Dim bc As Long
                Dim Slope, Intercept As Single

                If Heat1 Then
                    With Heat1DataSet
                        If TimeValue > CSng(.TimeSteps(.NoTimesteps - 1)) Then TimeValue = TimeValue Mod CSng(.TimeSteps(.NoTimesteps - 1))

                        For bc = 2 To .NoTimesteps - 1
                            If CSng(.TimeSteps(bc - 1)) <= TimeValue And CSng(.TimeSteps(bc)) >= TimeValue Then
                                Slope = (.GetDataPoint(NodeIndex, bc) - .GetDataPoint(NodeIndex, bc - 1)) / (CSng(.TimeSteps(bc)) - CSng(.TimeSteps(bc - 1)))
                                Intercept = .GetDataPoint(NodeIndex, bc) - Slope * CSng(.TimeSteps(bc))
                                InterpolateInHeatArray = Slope * TimeValue + Intercept
                                GoTo nlt
                            End If
                        Next
                        ' If no interval brackets the time, the loop leaves bc at NoTimesteps and
                        ' execution reaches Stop. Otherwise the GoTo has already left with the
                        ' result set.
                        If bc = .NoTimesteps Then Stop
                    End With
                Else
                    With Heat2DataSet
                        If TimeValue > CSng(.TimeSteps(.NoTimesteps - 1)) Then TimeValue = TimeValue Mod CSng(.TimeSteps(.NoTimesteps - 1))

                        For bc = 2 To .NoTimesteps - 1
                            ' Uses CDbl for the comparison, unlike the Heat1 branch, but the
                            ' bracketing test and the interpolation are otherwise the same.
                            If CDbl(.TimeSteps(bc - 1)) <= TimeValue And CDbl(.TimeSteps(bc)) >= TimeValue Then
                                Slope = (.GetDataPoint(NodeIndex, bc) - .GetDataPoint(NodeIndex, bc - 1)) / (CSng(.TimeSteps(bc)) - CSng(.TimeSteps(bc - 1)))
                                Intercept = .GetDataPoint(NodeIndex, bc) - Slope * CSng(.TimeSteps(bc))
                                InterpolateInHeatArray = Slope * TimeValue + Intercept
                                GoTo nlt
                            End If
                        Next
                        If bc = .NoTimesteps Then Stop
                    End With
                End If
nlt:
            End Function

            ''' <summary>
            ''' Sets the physical constants and starting numbers, sizes the node lists to one unused
            ''' slot, and clears the file names and formats.
            ''' </summary>
            Public Sub New()
                TempOffset = 273.15
                StefanBoltzman = 0.0000000567
                ' Derived from TempOffset at construction time, so it equals -273.15 unless a
                ' session value replaces it.
                LowerTemperatureConstraint = -TempOffset
                StartingArrayNo = 1
                StartingCondNo = 1
                StartingNodeNo = 1
                ReDim BLNodes(0)
                ReDim DereferencedBLNodes(0)
                ReDim IgnoreNodes(0)
                ReDim UseTMMNodes(0)
                IgnoreSelfView = True
                TempFilename = ""
                TempFormat = ""
                HeatRateFilename1 = ""
                HeatRateFormat1 = ""
                HeatRateFilename2 = ""
                HeatRateFormat2 = ""
                RadkFilename = ""
                RadkFormat = ""
                OutputFilename = ""
                OutputFormat = ""
                TempDataSet = New tarpDataSetCollection.tarpDataSet
            End Sub

            ''' <summary>
            ''' Writes the "[Backload]" section. Each node list is joined with commas from index 1:
            ''' {"", "A", "B"} gives "  BLNodes=A,B", and an empty list gives "  BLNodes=". Numbers
            ''' and Booleans are concatenated as text, so they follow the current culture and appear
            ''' as True or False.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionTextStream As StreamWriter)
                With SessionTextStream
                    .WriteLine("[Backload]")
                    .WriteLine("  SheetName=" & SheetName)
                    Dim i As Integer
                    Dim bls As String
                    bls = "  BLNodes="
                    For i = 1 To BLNodes.GetUpperBound(0)
                        bls = bls & BLNodes(i) & ","
                    Next
                    ' Strips the comma left after the last name. When no names were added the line
                    ' has no trailing comma, so nothing is removed.
                    If bls Like "*," Then bls = Mid(bls, 1, bls.Length - 1)
                    .WriteLine(bls)
                    .WriteLine("  TempOffset=" & TempOffset)
                    .WriteLine("  StefanBoltzman=" & StefanBoltzman)
                    .WriteLine("  StartingArrayNo=" & StartingArrayNo)
                    .WriteLine("  StartingCondNo=" & StartingCondNo)
                    .WriteLine("  StartingNodeNo=" & StartingNodeNo)
                    .WriteLine("  DegradedEmissivity=" & DegradedEmissivity)
                    .WriteLine("  LowerTemperatureConstraint=" & LowerTemperatureConstraint)
                    bls = "  IgnoreNodes="
                    For i = 1 To IgnoreNodes.GetUpperBound(0)
                        bls = bls & IgnoreNodes(i) & ","
                    Next
                    If bls Like "*," Then bls = Mid(bls, 1, bls.Length - 1)
                    .WriteLine(bls)
                    bls = "  UseTMMNodes="
                    For i = 1 To UseTMMNodes.GetUpperBound(0)
                        bls = bls & UseTMMNodes(i) & ","
                    Next
                    If bls Like "*," Then bls = Mid(bls, 1, bls.Length - 1)
                    .WriteLine(bls)
                    .WriteLine("  IgnoreSelfView=" & IgnoreSelfView)
                    .WriteLine("  RadkFilename=" & RadkFilename)
                    .WriteLine("  RadkFormat=" & RadkFormat)
                    .WriteLine("  TempFilename=" & TempFilename)
                    .WriteLine("  TempFormat=" & TempFormat)
                    .WriteLine("  HeatRateFilename1=" & HeatRateFilename1)
                    .WriteLine("  HeatRateFormat1=" & HeatRateFormat1)
                    .WriteLine("  HeatRateFilename2=" & HeatRateFilename2)
                    .WriteLine("  HeatRateFormat2=" & HeatRateFormat2)
                    .WriteLine("  TMMFilename=" & TMMFilename)
                    .WriteLine("  TMMFormat=" & TMMFormat)
                    .WriteLine("  OutputFilename=" & OutputFilename)
                    .WriteLine("  OutputFormat=" & OutputFormat)
                    .WriteLine("  ValidationFilename=" & ValidationFilename)
                    ' These keys are "OutputBackloadsToExcel" and "UseT^4Average", not the field
                    ' names, and any reader has to match these exact spellings.
                    .WriteLine("  OutputBackloadsToExcel=" & OutputBackloadToExcel)
                    .WriteLine("  OutputSinksToExcel=" & OutputSinksToExcel)
                    .WriteLine("  UseT^4Average=" & UseT4Average)

                    ' The blank line ends the section, the same way the RadkCompare section is
                    ' ended.
                    .WriteLine("")
                End With
            End Sub

        End Class
    End Class
#End Region

End Class
