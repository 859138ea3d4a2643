' Manages the session's list of static heat map sheets, each wrapping one binary heat map's
' settings. Add and Remove keep the list and the session tree view in step, and a sheet name must
' be unique across every sheet collection in the session. WriteToSession saves one sheet as a
' bracketed header followed by key=value lines and a blank line. ReadFromSession reads those lines
' back. If the saved model output file exists, it also detects the file's format from its header
' text, loads the temperatures and reapplies the saved timestep selection.
Imports System.IO
Imports System.Windows.Forms.DialogResult

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    Partial Public Class tarpStaticHeatMapCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Searches datasets, plots, tables, graphical tables, compares and heat maps in turn, so a
        ''' name used by any sheet type is rejected with a message and nothing is added.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            'Adds a new StaticHeatMap to the tarpStaticHeatMaps.
            '1st check to see if another sheet by this name exists.
            Dim i As Integer
            For i = 0 To tarpDataSets.Count - 1
                If tarpDataSets(i).SheetName = SheetName Then
                    MsgBox(SheetName + " is already defined as a DataSet")
                    Exit Sub
                End If
            Next i

            For i = 0 To tarpPlots.Count - 1
                If tarpPlots(i).SheetName = SheetName Then
                    MsgBox(SheetName + " is already defined as a Plot")
                    Exit Sub
                End If
            Next i

            For i = 0 To tarpTables.Count - 1
                If tarpTables(i).SheetName = SheetName Then
                    MsgBox(SheetName + " is already defined as a Table")
                    Exit Sub
                End If
            Next i

            For i = 0 To tarpGraphicalTables.Count - 1
                If tarpGraphicalTables(i).SheetName = SheetName Then
                    MsgBox(SheetName + " is already defined as a GraphicalTable")
                    Exit Sub
                End If
            Next i

            For i = 0 To tarpRadkCompares.Count - 1
                If tarpRadkCompares(i).SheetName = SheetName Then
                    MsgBox(SheetName + " is already defined as a RadkCompare")
                    Exit Sub
                End If
            Next i

            ' Me(i) goes through the integer Item property, so this compares against heat maps
            ' already in this collection.
            For i = 0 To Count - 1
                If Me(i).SheetName = SheetName Then
                    MsgBox(SheetName + " is already defined as a StaticHeatMap")
                    Exit Sub
                End If
            Next i

            ' The new map starts with the defaults set in tarpStaticHeatMap's constructor, and
            ' only its name is filled in here.
            Dim StaticHeatMapData As New tarpStaticHeatMap
            StaticHeatMapData.SheetName = SheetName
            List.Add(StaticHeatMapData)
            ' The node is placed under the "StaticHeatMaps" group. Because names are unique across
            ' sheets, looking up SheetName next finds this same node, and its parent group is then
            ' expanded so the new entry shows.
            GetNodeFromName("StaticHeatMaps").Nodes.Add(SheetName)
            GetNodeFromName(SheetName).Parent.Expand()

        End Sub

        ''' <summary>
        ''' Removes the first heat map with this name, showing a message instead when no match is
        ''' found.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)

            Dim i As Integer
            Dim index As Integer
            ' When no entry matches, the loop runs to completion and leaves i equal to Count,
            ' which the next test uses to tell "not found" from "found at index".
            For i = 0 To Count - 1
                If Me(i).SheetName = SheetName Then
                    index = i
                    Exit For
                End If
            Next i

            If i = Count Then
                MsgBox(SheetName + " is not defined as a StaticHeatMap")
            Else
                ' A found index always lies between 0 and Count - 1, so this branch only guards
                ' against an out-of-range value.
                If index > Count - 1 Or index < 0 Then
                    MessageBox.Show("Invalid Index")
                Else
                    ' The tree node is removed while the name can still be resolved, and then the
                    ' list entry at the same position is dropped.
                    TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
                    List.RemoveAt(index)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Positional access. An index outside 0 to Count - 1 raises the list's own out-of-range
        ''' error.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpStaticHeatMap
            Get
                Return CType(List.Item(index), tarpStaticHeatMap)
            End Get
        End Property

        ''' <summary>
        ''' Name lookup returns the first match in list order.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpStaticHeatMap
            Get
                Dim i As Integer
                For i = 0 To Count - 1
                    If CType(List.Item(i), tarpStaticHeatMap).SheetName = SheetName Then
                        Return CType(List.Item(i), tarpStaticHeatMap)
                    End If
                Next i
                ' A miss shows a message and returns a fresh, default-filled map that is not in
                ' the list, so callers never get Nothing but changes to it are not kept.
                MsgBox("StaticHeatMap " & SheetName & " not found..")
                Return New tarpStaticHeatMap
            End Get
        End Property

        '******************************************************
        Partial Public Class tarpStaticHeatMap
            ''' <summary>
            ''' Name shown in the tree and used to find this sheet through the collection's string
            ''' indexer.
            ''' </summary>
            Public SheetName As String
            ''' <summary>
            ''' Holds the model files, formats, node subset, timestep selection and loaded
            ''' temperatures that make up this sheet.
            ''' </summary>
            Public HeatMapData As New tarpBinaryHeatMapCollection.tarpBinaryHeatMap

            ''' <summary>
            ''' Copies the name and a clone of HeatMapData into a new instance, leaving this one
            ''' unchanged.
            ''' </summary>
            Public Function Clone(Optional ByVal CloneData As Boolean = True) As tarpStaticHeatMap
                Dim NewStaticHeatMap As New tarpStaticHeatMap
                With NewStaticHeatMap
                    .SheetName = SheetName
                    .HeatMapData = HeatMapData.Clone
                End With
                Clone = NewStaticHeatMap
            End Function

            ''' <summary>
            ''' The keys written here are the ones ReadFromSession recognises. The closing blank
            ''' line is what stops its read loop.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionTextStream As System.IO.StreamWriter)
                SessionTextStream.WriteLine("[StaticHeatMap]")
                SessionTextStream.WriteLine("  SheetName=" + SheetName)
                Dim s As String
                ' NodeSubNetwork is 1-based with slot 0 unused. Values ("A", "B") are joined as
                ' "A,B," and the trailing comma is then stripped. With an empty list, only the key
                ' is written.
                s = "  NodeSubNetwork="
                Dim i As Integer
                For i = 1 To UBound(HeatMapData.NodeSubNetwork)
                    s = s + Me.HeatMapData.NodeSubNetwork(i) + ","
                Next i
                If s Like "*," Then
                    s = Mid(s, 1, Len(s) - 1)
                End If
                SessionTextStream.WriteLine(s)
                SessionTextStream.WriteLine("  TMMFormat=" + Me.HeatMapData.TMMFormat)
                SessionTextStream.WriteLine("  TMMInputFileName=" + Me.HeatMapData.TMMInputFile)
                SessionTextStream.WriteLine("  TMMOutputFileName=" + Me.HeatMapData.TMMOutputFile)
                SessionTextStream.WriteLine("  TempFileName=" + Me.HeatMapData.TempFileName)
                SessionTextStream.WriteLine("  TempFormat=" + Me.HeatMapData.TempFormat)
                SessionTextStream.WriteLine("  HeatFileName=" + Me.HeatMapData.HeatFileName)
                SessionTextStream.WriteLine("  HeatFormat=" + Me.HeatMapData.HeatFormat)
                SessionTextStream.WriteLine("  CondFileName=" + Me.HeatMapData.CondFileName)
                SessionTextStream.WriteLine("  CondFormat=" + Me.HeatMapData.CondFormat)
                SessionTextStream.WriteLine("  CondFileName=" + Me.HeatMapData.CondFileName)
                SessionTextStream.WriteLine("  CondFormat=" + Me.HeatMapData.CondFormat)
                ' Stays True unless some timestep from index 1 upward is unselected.
                Dim AllSelected As Boolean
                AllSelected = True
                s = "  TimeStepsToOutput="
                ' The current selection is taken from the loaded temperature dataset, so
                ' HeatMapData.Temps and its OutputTimeStepsBool must exist before saving.
                ReDim HeatMapData.TimestepsToOutput(HeatMapData.Temps.OutputTimeStepsBool.GetUpperBound(0))
                For i = 0 To HeatMapData.Temps.OutputTimeStepsBool.GetUpperBound(0)
                    HeatMapData.TimestepsToOutput(i) = HeatMapData.Temps.OutputTimeStepsBool(i)
                Next i

                ' One character per timestep from index 1, with slot 0 skipped. The flags (_,
                ' True, False, True) become "TFT".
                For i = 1 To HeatMapData.TimestepsToOutput.GetUpperBound(0)
                    If HeatMapData.TimestepsToOutput(i) = True Then
                        s = s & "T"
                    Else
                        s = s & "F"
                        AllSelected = False
                    End If
                Next i

                ' When every flag is True, or there are no timesteps past index 0, "All" is
                ' written instead of a string of T's.
                If AllSelected Then s = "  TimeStepsToOutput=All"
                SessionTextStream.WriteLine(s)
                ' Numbers and the Boolean go through CType to String. ReadFromSession converts
                ' them back the same way.
                SessionTextStream.WriteLine("  Sigma=" + CType(HeatMapData.LocalSigma, String))
                SessionTextStream.WriteLine("  Toffset=" + CType(HeatMapData.LocalToffset, String))
                SessionTextStream.WriteLine("  OnlyReduceTMMNetwork=" + CType(HeatMapData.ReduceNetwork, String))
                SessionTextStream.WriteLine("")
            End Sub

            ''' <summary>
            ''' Parses the key=value lines that follow a [StaticHeatMap] header, then loads
            ''' temperatures from the model output file if it exists. Any runtime error jumps to
            ''' ErrHand.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
                On Error GoTo ErrHand
                Dim FSO As New Common.FSO2
                Dim s As String
                Dim i As Integer
                ' Reading stops at the end of the stream or at the first line with no "=", such as
                ' the blank line that ends a section.
                While True
                    s = SessionTextStream.ReadLine
                    If IsNothing(s) Then Exit While
                    ' The key is trimmed, but the value keeps everything after the first "=",
                    ' including any spaces and any later "=" signs.
                    If s.IndexOf("=") = -1 Then Exit While
                    Dim parameter As String = Trim(s.Substring(0, s.IndexOf("=")))
                    Dim sParameter As String
                    ' A line ending in "=" has nothing after the sign, so the value is set to an
                    ' empty string explicitly.
                    If s Like "*=" Then
                        sParameter = ""
                    Else
                        sParameter = s.Substring(s.IndexOf("=") + 1)
                    End If
                    Select Case parameter

                        Case "SheetName"
                            SheetName = sParameter

                        Case "NodeSubNetwork"
                            Dim ValueCount As Integer
                            Dim Values() As String
                            Values = Common.ParseString(sParameter, ",", ValueCount, True)
                            ' Rebuilt 1-based to match WriteToSession. "A,B" gives ValueCount 2,
                            ' slot 1 "A" and slot 2 "B". An empty value leaves just the unused
                            ' slot 0.
                            If sParameter <> "" Then
                                ReDim HeatMapData.NodeSubNetwork(ValueCount)

                                For i = 0 To ValueCount - 1
                                    HeatMapData.NodeSubNetwork(i + 1) = Values(i)
                                Next i
                            Else
                                ReDim HeatMapData.NodeSubNetwork(0)
                            End If

                        Case "TMMInputFileName"
                            HeatMapData.TMMInputFile = sParameter

                        Case "TMMOutputFileName"
                            HeatMapData.TMMOutputFile = sParameter

                        Case "TMMFormat"
                            HeatMapData.TMMFormat = sParameter

                        Case "TempFileName"
                            HeatMapData.TempFileName = sParameter

                        Case "TempFormat"
                            HeatMapData.TempFormat = sParameter

                        Case "HeatFileName"
                            HeatMapData.HeatFileName = sParameter

                        Case "HeatFormat"
                            HeatMapData.HeatFormat = sParameter

                        Case "CondFileName"
                            HeatMapData.CondFileName = sParameter

                        Case "CondFormat"
                            HeatMapData.CondFormat = sParameter

                        ' "All" is stored as a single True in slot 0, which the code after loading
                        ' treats as "keep every timestep".
                        Case "TimeStepsToOutput"
                            If sParameter = "All" Then
                                ReDim HeatMapData.TimestepsToOutput(0)
                                HeatMapData.TimestepsToOutput(0) = True
                            Else
                                ' Otherwise slot 0 is False and each character fills one slot from
                                ' 1. "TFT" gives slots 1 to 3 as True, False, True, and any
                                ' character other than T counts as False.
                                ReDim HeatMapData.TimestepsToOutput(sParameter.Length)
                                HeatMapData.TimestepsToOutput(0) = False
                                For i = 1 To sParameter.Length
                                    If sParameter.Substring(i - 1, 1) = "T" Then
                                        HeatMapData.TimestepsToOutput(i) = True
                                    Else
                                        HeatMapData.TimestepsToOutput(i) = False
                                    End If
                                Next i
                            End If

                        ' Text that cannot convert to a Single or Boolean raises an error and ends
                        ' the read through ErrHand.
                        Case "Sigma"
                            HeatMapData.LocalSigma = CType(sParameter, Single)

                        Case "Toffset"
                            HeatMapData.LocalToffset = CType(sParameter, Single)

                        Case "OnlyReduceTMMNetwork"
                            HeatMapData.ReduceNetwork = CType(sParameter, Boolean)

                        ' A line starting with "=" gives an empty key and is ignored.
                        Case ""


                        ' Unrecognised keys are reported but do not stop the read.
                        Case Else
                            MsgBox("Unknown parameter " + parameter + " found.")
                    End Select
                End While
                ' vbNullString is Nothing, so folder stays Nothing unless the header scan below
                ' recognises the file.
                Dim folder As String
                folder = vbNullString

                ' Without an existing output file, only the parsed settings are kept and no
                ' temperature data is loaded.
                If FSO.FileExists(HeatMapData.TMMOutputFile) Then
                    HeatMapData.Temps = New tarpDataSetCollection.tarpDataSet

                    With HeatMapData.Temps
                        If Not IsNothing(HeatMapData.TMMFormat) Then
                            .SourceFormat = HeatMapData.TMMFormat
                        Else
                            .SourceFormat = ""
                        End If
                        .SourceFile = HeatMapData.TMMOutputFile
                        .SourceParameter = "T"
                        ' The dataset gets its own clone of the session groups.
                        .LocalGroups = tarpGroups.Clone
                        Dim st As StreamReaderPlus
                        st = tarpSession.OpenStreamReader(.SourceFile, True, True, True)
                        Dim ss As String
                        Dim CodeSniff As Integer

                        ' Counts scanned lines, so at most 500 lines are read looking for
                        ' identifying header text.
                        CodeSniff = 1
                        While True
                            ss = st.ReadLine
                            If IsNothing(ss) Then Exit While
                            ' Each test below looks for a known header line, sets folder to the
                            ' format name the loader expects, chooses the parameter to read and
                            ' stops the scan. The parameter is T for most formats, G for the
                            ' "Options for run:" header and Q for the last two headers.
                            If ss Like "*EUROPEAN  SPACE  AGENCY*" And Not folder Like "ESA*" Then
                                folder = "ESABLK"
                                .SourceParameter = "T"
                                Exit While
                            End If
                            If Trim(ss) Like "*'85 (SINDA '85)*" And Not folder Like "SINDA85*" Then
                                folder = "SINDA85"
                                .SourceParameter = "T"
                                Exit While
                            End If
                            If Trim(ss) Like "*S I N D A / F L U I N T*" And Not folder Like "SINDA85*" Then
                                folder = "SINDA85"
                                .SourceParameter = "T"
                                Exit While
                            End If
                            If Trim(ss) Like "*Cullimore and Ring Technologies, Inc.*" And Not folder Like "SINDA85*" Then
                                folder = "SINDA85"
                                .SourceParameter = "T"
                                Exit While
                            End If
                            If (ss Like "*J.D.GASKI SINDA/G*" Or ss Like "*GASKI SINDA/G*") And Not folder Like "SINDA/G*" Then
                                folder = "SINDA/G"
                                .SourceParameter = "T"
                                Exit While
                            End If
                            ' A line beginning with -99999 and one beginning with "Options for
                            ' run:" map to the same format name but are read as different
                            ' parameters.
                            If Trim(ss) Like "-99999*" And Not (folder Like "TMG-T*" Or folder Like "TMG-Q QNODEF*") Then
                                folder = "TMG"
                                .SourceParameter = "T"
                                Exit While
                            End If
                            If Trim(ss) Like "Options for run:*" And Not (folder Like "TMG-G*" Or folder Like "TMG-Q REPF*") Then
                                folder = "TMG"
                                .SourceParameter = "G"
                                Exit While
                            End If
                            If Trim(ss) Like "Thermal Analysis Kit*" And Not folder Like "TAK-*" Then
                                folder = "TAK"
                                .SourceParameter = "T"
                                Exit While
                            End If
                            If Trim(ss) = "C ***************** HEATRATE ARRAY DATA *****************" And Not folder Like "TSS-*" Then
                                folder = "TSS"
                                .SourceParameter = "Q"
                                Exit While
                            End If
                            If Trim(ss) Like "C SINDA/FLUINT data created with Thermal Desktop*" And Not folder Like "DESKTOP-*" Then
                                folder = "DESKTOP"
                                .SourceParameter = "Q"
                                Exit While
                            End If
                            CodeSniff = CodeSniff + 1
                            If CodeSniff > 500 Then Exit While
                        End While
                        ' CodeSniff reaches 501 only after 500 lines are scanned without a match.
                        ' A shorter file with no match exits at end of stream without this
                        ' message.
                        If CodeSniff = 501 Then
                            MsgBox("Format could not be identified")
                        End If
                        st.Close()

                        ' The node and timestep counts are reset so the load below fills them from
                        ' the file.
                        FileWritten = False
                        .NoNodes = 0
                        .NoTimesteps = 0
                        ' The detected name, when one is found, replaces the saved TMMFormat
                        ' that was assigned above. The data is loaded using the sniffed format.
                        If Not IsNothing(folder) Then .SourceFormat = folder
                        .SheetName = "Temperatures"
                        ' If GetCSVData raises an error, control goes straight to ErrHand,
                        ' which sets IsRunning back to False.
                        IsRunning = True
                        .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.NodesAndTimestepsOnly, False, Nothing, Nothing, True, "")
                        IsRunning = False
                        ' An "All" selection (a single True in slot 0) leaves the dataset's
                        ' timestep selection as the load set it.
                        If HeatMapData.TimestepsToOutput.GetUpperBound(0) = 0 AndAlso HeatMapData.TimestepsToOutput(0) Then
                        Else
                            ' Otherwise the saved flags are copied from index 1. This ReDim leaves
                            ' slot 0 False.
                            ReDim .OutputTimeStepsBool(HeatMapData.TimestepsToOutput.GetUpperBound(0))
                            For i = 1 To HeatMapData.TimestepsToOutput.GetUpperBound(0)
                                .OutputTimeStepsBool(i) = HeatMapData.TimestepsToOutput(i)
                            Next i
                        End If
                    End With
                Else
                End If
                Exit Sub
' Clears IsRunning, then reports the last session line read together with the error text. The
' error reaches no caller.
ErrHand:
                IsRunning = False
                MsgBox("Error occurred in tarpStaticHeatmap.ReadFromSession" + vbCrLf + _
                       "Last line read was " + s + vbCrLf + Err.Description + vbCrLf + "Please contact Example Vendor at support@vendor.example")
            End Sub

            ''' <summary>
            ''' Defaults for a new sheet: empty file names and format, one subnetwork level and an
            ''' empty node list.
            ''' </summary>
            Public Sub New()
                HeatMapData = New tarpBinaryHeatMapCollection.tarpBinaryHeatMap
                With HeatMapData
                    .TMMInputFile = ""
                    .TMMOutputFile = ""
                    .TMMFormat = ""
                    .SubNetworkLevels = 1
                    ' Size 0 means no entries, because NodeSubNetwork is filled from index 1.
                    ReDim .NodeSubNetwork(0)
                    ' Three boundary node names are stored 1-based in slots 1 to 3.
                    ReDim .BoundaryNodes(3)
                    .BoundaryNodes(1) = "SPACE.1"
                    .BoundaryNodes(2) = "SPACE.9999"
                    .BoundaryNodes(3) = "SPACE.99999"
                End With

            End Sub

            Public Sub Properties()
            End Sub

        End Class

    End Class

End Class
