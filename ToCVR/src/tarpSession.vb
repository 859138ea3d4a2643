Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Drawing
Imports System.ComponentModel

Imports Common

Partial Public Class tarpSession
    Inherits Control

#Region "Structures"

    ''' <summary>
    ''' Structure used to define the additional files used with a TARP worksheet
    ''' </summary>
    ''' <remarks>
    ''' Typically set by the TreeView node context menu when 
    ''' triggered on a node named [Name of Session File].AdditionalFiles.[Name of Specific FIle]
    ''' where [Name of Session File] is the filename (without extension) of the TARP session file, 
    ''' and [Name of Specific File] is the specific reference (InputFile, etc) 
    ''' </remarks>
    Public Shared AdditionalFiles As tarpAdditionalFiles

    ''' <summary>
    ''' Structure used to define the workbook properties used by TARP to create a spreadsheet
    ''' </summary>
    ''' <remarks>
    ''' Typically set by the TreeView node context menu when 
    ''' triggered on a node named [Name of Session File].WorkBookProperty.[property]
    ''' where [Name of Session File] is the filename (without extension) of the TARP session file, 
    ''' and [property] is the specific workbook property 
    ''' </remarks>
    Public Shared tarpWorkBookProperties As tarpWorkBookProperty

#End Region

#Region "Collections"

    'Collection to hold all tarpDataSets
    ''' <summary>
    ''' Collection to hold all TARP datasets
    ''' </summary>
    ''' <remarks>
    ''' Each tarpDataSet within this collection corresponds to
    ''' a specific TARP Output File readed into a spreadsheet 
    ''' </remarks>
    Public Shared tarpDataSets As tarpDataSetCollection

    'Collection to hold all tarpGroups
    ''' <summary>
    ''' Collection to hold all TARP Groups
    ''' </summary>
    ''' <remarks>
    ''' Typically set by the TreeView node context menu when 
    ''' triggered on a node named [Name of Session File].Groups.[Name of Specific FIle]
    ''' where [Name of Session File] is the filename (without extension) of the TARP session file, 
    ''' and [Name of Specific File] is the specific reference (InputFile, etc) 
    ''' </remarks>
    Public Shared tarpGroups As tarpGroupCollection

    'Collection to hold all tarpParameters
    ''' <summary>
    ''' Collection to hold all TARP Parameters
    ''' </summary>
    ''' <remarks>
    ''' Each tarpParameter within this collection corresponds to
    ''' a specific TARP Variable 
    ''' </remarks>
    Public Shared tarpParameters As tarpParameterCollection

    'Collection to hold all tarpPlots
    ''' <summary>
    ''' Collection to hold all TARP Plots
    ''' </summary>
    Public Shared tarpPlots As tarpPlotCollection

    'Collection to hold all tarpStripCharts
    ''' <summary>
    ''' Collection to hold all TARP StripCharts
    ''' </summary>
    Public Shared tarpStripCharts As tarpStripChartCollection

    'Collection to hold all tarpTables
    ''' <summary>
    ''' Collection to hold all TARP Tables
    ''' </summary>
    Public Shared tarpTables As tarpTableCollection

    'Collection to hold all tarpGraphicalTables
    ''' <summary>
    ''' Collection to hold all TARP Graphical Tables
    ''' </summary>
    Public Shared tarpGraphicalTables As tarpGraphicalTableCollection

    'Collection to hold all tarpRadkManipulations
    ''' <summary>
    ''' Collection to hold all TARP Radk Manipulattions
    ''' </summary>
    Public Shared tarpRadkManipulations As tarpRadkManipulationCollection

    'Collection to hold all tarpRadkSynchronizations
    ''' <summary>
    ''' Collection to hold all TARP Radk Synchronizations
    ''' </summary>
    Public Shared tarpRadkSynchronizations As tarpRadkSynchronizationCollection

    'Collection to hold all tarpRadkCompares
    ''' <summary>
    ''' Collection to hold all TARP Radk Compare Tables
    ''' </summary>
    Public Shared tarpRadkCompares As tarpRadkCompareCollection

    'Collectin to hold all backloaded data (from xls files)
    ''' <summary>
    ''' Collection to hold all TARP BackLoads
    ''' </summary>
    Public Shared tarpBackloads As tarpBackloadCollection

    'Collection to hold all tarpBinaryHeatmaps
    ''' <summary>
    ''' Collection to hold TARP Binary HeatMaps
    ''' </summary>
    Public Shared tarpBinaryHeatmaps As tarpBinaryHeatMapCollection

    'Collection to hold all tarpStaticHeatmaps
    ''' <summary>
    ''' Collection to hold TARP Static HeatMaps
    ''' </summary>
    Public Shared tarpStaticHeatmaps As tarpStaticHeatMapCollection

    Public Shared tarpPreferences As tarpPreference

#End Region

#Region "Events"

    Public _RemoveDataset As RemoveDatasetDelegate
    Public _AddDataset As AddDatasetDelegate
    Public _SetToMakeXL As SetToMakeXLDelegate
    Public _SetToCancel As SetToCancelDelegate

#End Region

#Region "Properties"

    Private Shared DefaultDataSet As tarpDataSetCollection.tarpDataSet
    Private Shared DefaultPlot As tarpPlotCollection.tarpPlot
    Private Shared DefaultTable As tarpTableCollection.tarpTable

    Private Shared TreeViewControl As TreeView

    Public MainFrm As DummyForm

    ' Not a live property... display only
    ''' <summary>
    ''' Displays the session file with TARP Structure in the Tree View control
    ''' 
    ''' NOTE:  WorkBook properties node version assumes Excel 97 or later
    ''' </summary>
    ''' <value>The populated TreeView control (use a global variable for access to the control)</value>
    ''' <returns>The global TreeView control</returns>
    ''' <remarks></remarks>
    Public Shared Property TreeView() As TreeView
        Get
            ' Returns Nothing until a TreeView has been assigned.
            If IsNothing(TreeViewControl) Then
                Return Nothing
            Else
                Return TreeViewControl
            End If
        End Get

        Set(ByVal value As TreeView)
            ' Clearing the tree when none was ever assigned is a no-op.
            If IsNothing(value) And IsNothing(TreeViewControl) Then
                Exit Property
            End If

            ' In cover mode the control is only stored, and no session nodes are built.
            If IsCover Then
                TreeViewControl = value
                Exit Property
            End If

            If IsNothing(value) Then
                TreeViewControl.Nodes.Clear()
                TreeViewControl = Nothing
                Exit Property
            End If

            ' The order of these Add calls matters. The first two nodes are addressed by index
            ' below, with 0 as WorkBook Properties and 1 as Additional Files. The Pro-only nodes
            ' shift the positions of the nodes that follow them, so only indices 0 and 1 are safe
            ' to use.
            value.Nodes.Clear()
            value.Nodes.Add("WorkBook Properties")
            value.Nodes.Add("Additional Files")
            value.Nodes.Add("DataSets")
            value.Nodes.Add("Groups")
            value.Nodes.Add("Parameters")
            value.Nodes.Add("Plots")
            value.Nodes.Add("StripCharts")
            value.Nodes.Add("Tables")
            If TarpPro Then value.Nodes.Add("GraphicalTables")
            If TarpPro Then value.Nodes.Add("RadkManipulations")
            If TarpPro Then value.Nodes.Add("RadkCompares")
            If TarpPro Then value.Nodes.Add("Backloads")
            If TarpPro Then value.Nodes.Add("BinaryHeatMaps")
            value.Nodes.Add("StaticHeatMaps")

            ' The "(x) " or "( ) " prefix shows whether the property is True. IIf returns Object,
            ' hence the ToString.
            value.Nodes(0).Nodes.Add(IIf(tarpWorkBookProperties.IncludeDescription, "(x) ", "( ) ").ToString & "Include Node Descriptions")
            value.Nodes(0).Nodes.Add(IIf(tarpWorkBookProperties.HeatMap, "(x) ", "( ) ").ToString & "HeatMap")
            value.Nodes(0).Nodes.Add(IIf(tarpWorkBookProperties.CompareHeatMap, "(x) ", "( ) ").ToString & "Compare HeatMap")
            value.Nodes(0).Nodes.Add(IIf(tarpWorkBookProperties.UpdateExistingWorkbook, "(x) ", "( ) ").ToString & "Update Existing Data")


            value.Nodes(1).Nodes.Add("ExcelOutputFile")
            value.Nodes(1).Nodes.Add("InputFile")
            value.Nodes(1).Nodes.Add("InputFileB")
            value.Nodes(1).Nodes.Add("LimitFile")
            value.Nodes(1).Nodes.Add("WeightingFile")
            value.Nodes(1).Nodes.Add("DescriptionFile")
            value.Nodes(1).Nodes.Add("GroupLinkFile")
            value.Nodes(1).Nodes.Add("UnitConversionFile")
            ' Stored only after all nodes are built, so a failure above leaves the previous
            ' control in place.
            TreeViewControl = value

            'Expand the WorkBook and AdditionalFiles nodes by default
            GetNodeFromName("WorkBook Properties").Expand()
            GetNodeFromName("Additional Files").Expand()

        End Set
    End Property

    Private Shared ExcelVer As Integer


#End Region

#Region "Control Methods"

    ''' <summary>
    ''' Holds the last session file name saved. Its folder is the fallback location in
    ''' OpenStreamReader and OpenStreamWriter.
    ''' </summary>
    Public Shared SessionFilename As String

    ''' <summary>
    ''' Opens a stream reader on the given file, looking in the session folder when the file is not found
    ''' </summary>
    ''' <param name="Filename">Name of the file to open (updated to the name actually used)</param>
    ''' <returns>The opened reader, or Nothing if the file could not be opened</returns>
    Public Shared Function OpenStreamReader(ByRef Filename As String, Optional ByVal CheckSessionDir As Boolean = True, Optional ByVal CheckHomePath As Boolean = True, Optional ByVal CheckAppPath As Boolean = True) As StreamReaderPlus

        Dim fso As New FSO2

        ' In VB "\\" is two literal backslashes, not an escape. This collapses doubled separators,
        ' such as those produced by joining a folder that already ends in "\" with "\" and a name.
        ' The same replace is repeated after each join below.
        Filename = VB.Left(Filename, 1) & Mid(Filename, 2).Replace("\\", "\")

        Try
            If Not fso.FileExists(Filename) Then
                If CheckSessionDir Then
                    ' In a Like pattern the backslash is a literal character. This branch is taken
                    ' when the name carries any folder part.
                    If Filename Like "*\*" Then
                        ' The file is missing at the given path, so only its bare name is kept and
                        ' looked for beside the session file. For example, C:\old\data.txt with
                        ' session D:\runs\s.tarp becomes D:\runs\data.txt.
                        Filename = fso.GetParentFolderName(SessionFilename) & "\" & fso.GetFileName(Filename)
                        Filename = VB.Left(Filename, 1) & Mid(Filename, 2).Replace("\\", "\")
                    Else
                        Filename = fso.GetParentFolderName(SessionFilename) & "\" & Filename
                        Filename = VB.Left(Filename, 1) & Mid(Filename, 2).Replace("\\", "\")
                    End If
                End If
            End If

            Return New StreamReaderPlus(Filename)
        Catch ex As Exception
            ' Any failure, including a missing fallback file, returns Nothing instead of raising.
            ' Callers must test the result before use.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a stream writer on the given file, writing into the session folder when the target folder does not exist
    ''' </summary>
    ''' <param name="Filename">Name of the file to write (updated to the name actually used)</param>
    ''' <returns>The opened writer, or Nothing if the file could not be opened</returns>
    Public Shared Function OpenStreamWriter(ByRef Filename As String, Optional ByVal CheckSessionDir As Boolean = True, Optional ByVal CheckHomePath As Boolean = True, Optional ByVal CheckAppPath As Boolean = True) As StreamWriterPlus

        Dim fso As New FSO2

        Filename = VB.Left(Filename, 1) & Mid(Filename, 2).Replace("\\", "\")

        Try
            ' Unlike the reader, the fallback here depends on whether the target folder exists,
            ' not the file. A new file in an existing folder keeps its path.
            If Not fso.FolderExists(fso.GetParentFolderName(Filename)) Then
                If CheckSessionDir Then
                    If Filename Like "*\*" Then
                        Filename = fso.GetParentFolderName(SessionFilename) & "\" & fso.GetFileName(Filename)
                        Filename = VB.Left(Filename, 1) & Mid(Filename, 2).Replace("\\", "\")
                    Else
                        Filename = fso.GetParentFolderName(SessionFilename) & "\" & Filename
                        Filename = VB.Left(Filename, 1) & Mid(Filename, 2).Replace("\\", "\")
                    End If
                End If
            End If

            Return New StreamWriterPlus(Filename)
        Catch ex As Exception
            ' Any failure returns Nothing. SaveSession tests for this and stops before writing
            ' anything.
            Return Nothing
        End Try

    End Function

    'Saves a TARPSession to a file
    ''' <summary>
    ''' Writes an existing TARP data structure out to a session file
    ''' </summary>
    ''' <param name="SessionFile">Full name of the session file (including .tarp extension)</param>
    ''' <remarks>
    ''' Invokes a streamwriter to write the session file out to the full name given (including .tarp extension)
    ''' 
    ''' Specific TARP structures are sent to procedures which write the structure out to a stream
    ''' </remarks>
    Public Sub SaveSession(ByVal SessionFile As String)

        Dim fso As New FSO2

        ' Every step below, including each WriteToSession call, jumps to Err on failure. The
        ' handler then reports workMessage as the last checkpoint reached.
        On Error GoTo Err

        ' Set before the writer is opened, because OpenStreamWriter uses this folder as its
        ' fallback.
        SessionFilename = SessionFile

        Dim workMessage As String
        Dim i As Integer

        workMessage = Format(Now, "hh:mm:ss") & ": Saving Session File"
        If tarpPreference.DebugGUI = OnOff.On Then
            MsgBox(workMessage)
        End If
        ' workMessage is updated whether or not debug messages are shown, so the error report
        ' always names the last step reached.
        workMessage = Format(Now, "hh:mm:ss") & ": Opening Text Stream"
        If tarpPreference.DebugGUI = OnOff.On Then
            MsgBox(workMessage)
        End If

        ' The wait cursor is shown for the whole save, including the debug message boxes.
        Cursor.Current = Cursors.WaitCursor


        ' The backup is taken before the writer opens and truncates the file. It is what the Err
        ' handler copies back if any later write fails, and it is deleted only after a clean
        ' Close.
        If fso.FileExists(SessionFile) = True Then
            FileCopy(SessionFile, SessionFile & ".bak")
        End If
        Dim SessionStream As StreamWriterPlus

        ' SessionFile is passed ByRef and may be redirected to the session folder by the fallback
        ' above.
        SessionStream = OpenStreamWriter(SessionFile)
        If IsNothing(SessionStream) = True Then
            MsgBox("Error creating TextStream for writing TARP Session File:" & vbCrLf & SessionFile)
            ' Nothing has been written at this point, so the existing session file keeps its
            ' previous contents.
            Exit Sub
        End If

        workMessage = Format(Now, "hh:mm:ss") & ": Text Stream Opened"
        If tarpPreference.DebugGUI = OnOff.On Then
            MsgBox(workMessage)
        End If


        With SessionStream

            ' The version line is always the first line of the session file.
            SessionStream.WriteLine("Version:" & Major & "." & Minor & "." & Revision)
            SessionStream.WriteLine("[WorkBook Properties]")
            SessionStream.WriteLine("  IncDesc = " & tarpWorkBookProperties.IncludeDescription)
            SessionStream.WriteLine("  HeatMap = " & tarpWorkBookProperties.HeatMap)
            SessionStream.WriteLine("  CompareHeatMap = " & tarpWorkBookProperties.CompareHeatMap)
            SessionStream.WriteLine("  UpdateExisting = " & tarpWorkBookProperties.UpdateExistingWorkbook)
            SessionStream.WriteLine("")

            SessionStream.WriteLine("[Additional Files]")
            ' This writes one of two layouts. With a second input file, the keys are InputFileA
            ' and InputFileB. Otherwise a single InputFile key carries InputFileA. A Nothing
            ' InputFileB compares equal to "" in VB, so it also takes the single-key layout.
            If AdditionalFiles.InputFileB <> "" Then
                SessionStream.WriteLine("  InputFileA = " & AdditionalFiles.InputFileA)
                SessionStream.WriteLine("  InputFileB = " & AdditionalFiles.InputFileB)
            Else
                SessionStream.WriteLine("  InputFile = " & AdditionalFiles.InputFileA)
            End If
            SessionStream.WriteLine("  LimitFile = " & AdditionalFiles.LimitFile)
            SessionStream.WriteLine("  WeightingFile = " & AdditionalFiles.WeightingFile)
            SessionStream.WriteLine("  DescriptionFile = " & AdditionalFiles.DescriptionFile)
            SessionStream.WriteLine("  GroupLinkFile = " & AdditionalFiles.GroupLinkFile)
            SessionStream.WriteLine("  UnitConversionFile = " & AdditionalFiles.UnitConversionFile)
            SessionStream.WriteLine("  ExcelOutputFile = " & AdditionalFiles.ExcelOutputFile)
            SessionStream.WriteLine("")

            workMessage = Format(Now, "hh:mm:ss") & ": Saving DataSets to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            ' The order of these loops fixes the order of sections in the file. Datasets come
            ' first, then plots, strip charts, tables, graphical tables, groups, parameters, Radk
            ' manipulations, Radk compares, backloads, binary heat maps, and static heat maps
            ' last. An empty collection writes nothing.
            For i = 0 To tarpDataSets.Count - 1
                tarpDataSets(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving Plots to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpPlots.Count - 1
                tarpPlots(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving StripCharts to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpStripCharts.Count - 1
                tarpStripCharts(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving Tables to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpTables.Count - 1
                tarpTables(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving GraphicalTables to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpGraphicalTables.Count - 1
                tarpGraphicalTables(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving Groups to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpGroups.Count - 1
                tarpGroups(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving Parameters to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpParameters.Count - 1
                tarpParameters(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving RadkManipulations to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpRadkManipulations.Count - 1
                tarpRadkManipulations(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving RadkCompares to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpRadkCompares.Count - 1
                tarpRadkCompares(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving Backloads to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpBackloads.Count - 1
                tarpBackloads(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving Binary HeatMaps to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpBinaryHeatmaps.Count - 1
                tarpBinaryHeatmaps(i).WriteToSession(SessionStream)
            Next

            workMessage = Format(Now, "hh:mm:ss") & ": Saving Static HeatMaps to Session"
            If tarpPreference.DebugGUI = OnOff.On Then
                MsgBox(workMessage)
            End If

            For i = 0 To tarpStaticHeatmaps.Count - 1
                tarpStaticHeatmaps(i).WriteToSession(SessionStream)
            Next


        End With

        ' The backup is removed only after Close returns without error, so a failure while
        ' flushing still restores the old file.
        SessionStream.Close()

        workMessage = Format(Now, "hh:mm:ss") & ": Session file Saved"
        If tarpPreference.DebugGUI = OnOff.On Then
            MsgBox(workMessage)
        End If

        If fso.FileExists(SessionFile & ".bak") = True Then
            Kill(SessionFile & ".bak")
        End If

        Exit Sub

Err:

        MsgBox("Error occurred in tarpSession.SaveSession" & vbCrLf & _
               "Last known checkpoint was " & workMessage & vbCrLf & _
               Information.Err.Description & vbCrLf & _
               "Please contact Sample Engineering Group at help@sample.example" & vbCrLf & _
               "Restoring original session file")

        CloseSessionStream(SessionStream)

        ' A backup exists only if the session file was already there before this save. On a first
        ' save that fails, the partly written file stays as it is.
        If fso.FileExists(SessionFile & ".bak") = True Then
            FileCopy(SessionFile & ".bak", SessionFile)
            Kill(SessionFile & ".bak")
        End If

    End Sub

    Private Shared Sub CloseSessionStream(ByVal Stream As StreamWriterPlus)
        Try
            If Not IsNothing(Stream) Then Stream.Close()
        Catch ex As Exception
        End Try
    End Sub


#End Region


#Region "Excel Interface"

    Private xlApp As Microsoft.Office.Interop.Excel.Application
    Private xlBook As Microsoft.Office.Interop.Excel.Workbook
    Private xlSheet As Microsoft.Office.Interop.Excel.Worksheet

    Private Shared xlColors(0, 0) As String
    Private Shared xlLineTypes(0, 0) As String
    Private Shared xlWeights(0, 0) As String
    Private Shared xlSymbols(0, 0) As String

#End Region




End Class
