Partial Public Class tarpSession
    Inherits Control

    ''' <summary>
    ''' Backed by a Byte, so Off and On are stored as 0 and 1.
    ''' </summary>
    Public Enum OnOff As Byte
        Off = 0
        [On] = 1
    End Enum

    ''' <summary>
    ''' The first byte of a network block in a .cvr file: 11 for the group network that
    ''' MakeBinaryHeatmap writes, 16 for the component network of ThermalModel.WriteToBinaryFile.
    ''' </summary>
    Public Enum tarpFileUnitID As Byte
        Network_Group = 11
        Network_Component = 16
    End Enum

    ''' <summary>
    ''' Creates the session's collections, empty, and reads SessionFile into them when one is named.
    ''' </summary>
    Public Sub New(ByVal SessionFile As String)
        ' Every collection is created before anything is read, so a session built with an empty
        ' file name still has empty collections rather than Nothing, and ReadSession has targets
        ' to fill.
        tarpDataSets = New tarpDataSetCollection
        tarpGroups = New tarpGroupCollection
        tarpParameters = New tarpParameterCollection
        tarpPlots = New tarpPlotCollection
        tarpStripCharts = New tarpStripChartCollection
        tarpTables = New tarpTableCollection
        tarpGraphicalTables = New tarpGraphicalTableCollection
        tarpRadkManipulations = New tarpRadkManipulationCollection
        tarpRadkSynchronizations = New tarpRadkSynchronizationCollection
        tarpRadkCompares = New tarpRadkCompareCollection
        tarpBackloads = New tarpBackloadCollection
        tarpBinaryHeatmaps = New tarpBinaryHeatMapCollection
        tarpStaticHeatmaps = New tarpStaticHeatMapCollection
        tarpWorkBookProperties = New tarpWorkBookProperty
        ' The additional files, which look for Unit_Conversion.csv, belong to a session read
        ' from a file.
        If SessionFile <> "" Then
            ' AdditionalFiles is only created on this branch, before ReadSession runs, so it
            ' already exists while the session file is read; a session built with an empty name
            ' never sets it here.
            AdditionalFiles = New tarpAdditionalFiles
            ReadSession(SessionFile)
        End If
    End Sub

    Partial Public Class tarpGroupCollection
        Inherits CollectionBase
        ''' <summary>
        ''' Declared as Object, so any member used through it is resolved late, at run time.
        ''' </summary>
        Public LinearCombinationCalc As Object
    End Class

    Partial Public Class tarpBackloadCollection
        Inherits CollectionBase

        Partial Public Class tarpBackload
            ''' <summary>
            ''' Reads back the "key=value" lines WriteToSession writes, until end of stream or the
            ''' first line with no "=" (the blank line that ends the block). A non-numeric value
            ''' leaves the default New set.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionFile As StreamReaderPlus)
                ' Any run-time error, such as CBool on a value like "yes", jumps to ErrHandler.
                ' There a message is shown and the Sub returns without rethrowing. Fields set
                ' before the bad line keep their new values, and the stream stays past that line.
                On Error GoTo ErrHandler
                Dim Line1, Parameter, Value As String
                Dim TempArray(), Nodes() As String
                Dim LineCount, i As Integer
                ' msg is a checkpoint that only the error handler reports.
                Dim msg As String = Format(Now, "hh:mm:ss") & ": Reading Backload from Session"

                Do
                    Line1 = SessionFile.ReadLine
                    ' End of stream ends the block normally, with the fields read so far kept.
                    If IsNothing(Line1) Then GoTo NormalExit
                    ' The line with no "=" has already been consumed, so the caller's next
                    ' ReadLine starts after it.
                    If Line1.IndexOf("=") = -1 Then GoTo NormalExit

                    ' Only the first "=" splits the line, so a value may contain "=":
                    ' "RadkFilename=a=b.dat" gives the value "a=b.dat".
                    Parameter = Line1.Substring(0, Line1.IndexOf("=")).Trim
                    ' A key with nothing after its "=", such as "SheetName= ", gets an empty
                    ' value.
                    If Line1.Trim Like "*=" Then
                        Value = ""
                    Else
                        Value = Line1.Substring(Line1.IndexOf("=") + 1).Trim
                    End If

                    Select Case Parameter
                        Case "SheetName" : SheetName = Value
                        Case "BLNodes", "IgnoreNodes", "UseTMMNodes"
                            ' 1-based like WriteToSession: "A,B" fills slots 1 and 2, and an
                            ' empty value gives the single unused slot 0.
                            ReDim Nodes(0)
                            If Value <> "" Then
                                ' The count read back from LineCount sizes Nodes. Slot 0 is left
                                ' Nothing, and item i of the parsed list goes to slot i+1.
                                TempArray = ParseString(Value, ",", LineCount, True)
                                ReDim Nodes(LineCount)
                                For i = 0 To LineCount - 1
                                    Nodes(i + 1) = TempArray(i)
                                Next i
                            End If
                            ' The three node keys share one parsing path. Nodes is re-created by
                            ' ReDim on every such line, so the three fields never share one array.
                            If Parameter = "BLNodes" Then
                                BLNodes = Nodes
                            ElseIf Parameter = "IgnoreNodes" Then
                                IgnoreNodes = Nodes
                            Else
                                UseTMMNodes = Nodes
                            End If
                        ' The IsNumericPlus guard skips the assignment for text that fails the
                        ' check, so a bad number is not converted.
                        Case "TempOffset" : If IsNumericPlus(Value) Then TempOffset = CSng(Value)
                        Case "StefanBoltzman" : If IsNumericPlus(Value) Then StefanBoltzman = CSng(Value)
                        ' CLng rounds a fractional value to the nearest even whole number, so
                        ' "2.5" gives 2 and "3.5" gives 4.
                        Case "StartingArrayNo" : If IsNumericPlus(Value) Then StartingArrayNo = CLng(Value)
                        Case "StartingCondNo" : If IsNumericPlus(Value) Then StartingCondNo = CLng(Value)
                        Case "StartingNodeNo" : If IsNumericPlus(Value) Then StartingNodeNo = CLng(Value)
                        Case "DegradedEmissivity" : If IsNumericPlus(Value) Then DegradedEmissivity = CSng(Value)
                        Case "LowerTemperatureConstraint" : If IsNumericPlus(Value) Then LowerTemperatureConstraint = CSng(Value)
                        ' Unlike the numeric keys, CBool has no guard. "True", "False" or numeric
                        ' text convert ("0" is False, any other number True), while other text
                        ' raises an error and goes to ErrHandler.
                        Case "IgnoreSelfView" : IgnoreSelfView = CBool(Value)
                        Case "RadkFilename" : RadkFilename = Value
                        Case "RadkFormat" : RadkFormat = Value
                        Case "TempFilename" : TempFilename = Value
                        Case "TempFormat" : TempFormat = Value
                        Case "HeatRateFilename1" : HeatRateFilename1 = Value
                        Case "HeatRateFormat1" : HeatRateFormat1 = Value
                        Case "HeatRateFilename2" : HeatRateFilename2 = Value
                        Case "HeatRateFormat2" : HeatRateFormat2 = Value
                        Case "TMMFilename" : TMMFilename = Value
                        Case "TMMFormat" : TMMFormat = Value
                        Case "OutputFilename" : OutputFilename = Value
                        Case "OutputFormat" : OutputFormat = Value
                        Case "ValidationFilename" : ValidationFilename = Value
                        ' Key spellings as WriteToSession writes them, not the field names.
                        Case "OutputBackloadsToExcel" : OutputBackloadToExcel = CBool(Value)
                        Case "OutputSinksToExcel" : OutputSinksToExcel = CBool(Value)
                        Case "UseT^4Average" : UseT4Average = CBool(Value)
                        Case Else
                            ' An unknown key shows a message and reading goes on with the next
                            ' line. LoadPreferences instead skips unknown keys silently.
                            MsgBox("Unknown parameter " & Parameter & " found.")
                    End Select
                Loop

NormalExit:
                msg = Format(Now, "hh:mm:ss") & ": Backload Read from Session"
                Exit Sub

ErrHandler:
                ' The caller gets no exception back. The Sub just returns after the message, with
                ' the fields partly read.
                MsgBox("Error occurred in tarpBackload.ReadFromSession" & vbCrLf & _
                    "Last known checkpoint was " & msg & vbCrLf & _
                    "Last line read was " & Line1 & vbCrLf & _
                    Err.Description & vbCrLf & _
                    "Please contact Northwind Analysis at support@northwind.example")
            End Sub
        End Class
    End Class

    Partial Public Class tarpPreference
        ''' <summary>
        ''' Reads the "Key: Value" lines SavePreferences writes. With no file every default stays.
        ''' Byte flags read True as 1, False as 0 and Prompt as 2; each [PlotSeries] block adds a
        ''' DefaultSeriesCharacteristics entry from 1, filled from its Line and Marker records.
        ''' </summary>
        Public Sub LoadPreferences()
            ' An error anywhere, for example in a short Marker record or an out-of-range unit
            ' number, ends the whole load. Keys after the failing line keep their defaults.
            On Error GoTo ErrHandler
            Dim sr As StreamReader
            Dim Line1, Key, Value As String
            Dim Parts() As String
            Dim Flag As Byte
            Dim SeriesNo, Count As Integer

            ' With no file, DefaultSeriesCharacteristics is not reset either, so whatever it held
            ' before stays.
            If Not File.Exists(PreferenceFile) Then Exit Sub
            If tarpDebug Then MsgBox("Loading Preferences")
            sr = New StreamReader(PreferenceFile)
            ' DefaultSeriesCharacteristics is reset to the single slot 0 before reading, so series
            ' from an earlier load are dropped and new ones start at index 1.
            ReDim DefaultSeriesCharacteristics(0)

            Do
                Line1 = sr.ReadLine
                If IsNothing(Line1) Then Exit Do
                If Line1.Trim = "[PlotSeries]" Then
                    ' SeriesNo counts headers. The Line and Marker records after this header fill
                    ' the new entry until the next header moves on. The header line itself has no
                    ' ":" and is skipped just below.
                    SeriesNo += 1
                    ReDim Preserve DefaultSeriesCharacteristics(SeriesNo)
                    DefaultSeriesCharacteristics(SeriesNo) = New tarpPlotCollection.tarpPlotSeries
                End If
                ' Section headers have no ":". Only the first ":" splits, so a path keeps its drive.
                If Line1.IndexOf(":") = -1 Then Continue Do
                Key = Line1.Substring(0, Line1.IndexOf(":")).Trim
                Value = Line1.Substring(Line1.IndexOf(":") + 1).Trim
                ' Flag is worked out for every line but used only by the flag keys. "true" in any
                ' case gives 1, only the exact text "Prompt" gives 2, and anything else, such as
                ' "Yes" or "prompt", gives 0.
                If Value = "Prompt" Then Flag = 2 Else Flag = IIf(Value.ToUpper = "TRUE", 1, 0)

                Select Case Key
                    Case "EULA" : EULA = Flag
                    Case "DebugGUI" : DebugGUI = Flag
                    Case "StartupFolderInp" : StartupFolderInp = Value
                    Case "StartupFolderExcel" : StartupFolderExcel = Value
                    Case "StartupFolderSession" : StartupFolderSession = Value
                    Case "StartupFolderLimit" : StartupFolderLimit = Value
                    Case "StartupFolderWeighting" : StartupFolderWeighting = Value
                    Case "ExcelPath" : ExcelPath = Value
                    Case "PowerPointPath" : PowerPointPath = Value
                    Case "TextEditorPath" : TextEditorPath = Value
                    Case "MostRecentlyUsed1" : MRU1 = Value
                    Case "MostRecentlyUsed2" : MRU2 = Value
                    Case "MostRecentlyUsed3" : MRU3 = Value
                    Case "MostRecentlyUsed4" : MRU4 = Value
                    Case "ShowNodesInWorkingNodeList" : ShowNodesinWNL = Flag
                    Case "ShowGroupsInWorkingNodeList" : ShowGroupsinWNL = Flag
                    Case "ShowParametersInWorkingNodeList" : ShowParametersinWNL = Flag
                    ' CLng rounds a fractional count to the nearest even whole number before it is
                    ' stored.
                    Case "MaxNodesInWorkingNodeList" : If IsNumericPlus(Value) Then MaxNodesinWNL = CLng(Value)
                    Case "AddSelectedNodesToNewObject" : AddSelectedNodesToNewObject = Flag
                    Case "StartupFolderOut" : StartupFolderOut = Value
                    Case "DebugDataset" : DebugDataset = Flag
                    Case "IncludeSinda85" : IncludeSinda85 = Flag
                    Case "IncludeFluint" : IncludeFluint = Flag
                    Case "IncludeSindaG" : IncludeSindaG = Flag
                    Case "IncludeCOVeR" : IncludeCOVeR = Flag
                    Case "IncludeESABLK" : IncludeESABLK = Flag
                    Case "IncludeESATBL" : IncludeESATBL = Flag
                    Case "IncludeTAK" : IncludeTAK = Flag
                    Case "IncludeTMG" : IncludeTMG = Flag
                    Case "IncludeTSS" : IncludeTSS = Flag
                    Case "IncludeDesktop" : IncludeDesktop = Flag
                    Case "IncludeMisc" : IncludeMisc = Flag
                    Case "FormatAndParameterTogether" : FormatAndParameterTogether = Flag
                    ' CByte takes 0 to 255. A larger number passes IsNumericPlus but overflows in
                    ' CByte, which goes to ErrHandler and stops the load.
                    Case "DefaultTimeUnits" : If IsNumericPlus(Value) Then DefaultTimeUnits = CByte(Value)
                    Case "DefaultTempUnits" : If IsNumericPlus(Value) Then DefaultTempUnits = CByte(Value)
                    Case "DefaultHeatUnits" : If IsNumericPlus(Value) Then DefaultHeatUnits = CByte(Value)
                    Case "DefaultAreaUnits" : If IsNumericPlus(Value) Then DefaultAreaUnits = CByte(Value)
                    Case "DefaultCondUnits" : If IsNumericPlus(Value) Then DefaultCondUnits = CByte(Value)
                    Case "DefaultCapUnits" : If IsNumericPlus(Value) Then DefaultCapUnits = CByte(Value)
                    Case "SheetNameSameAsFileName" : SheetNameSameAsFileName = Flag
                    Case "CompressNonVaryingConds" : CompressNonVaryingConds = Flag
                    Case "DebugPlot" : DebugPlot = Flag
                    Case "RemoveNodeFromListAfterAddingToPlot" : RemoveNodeFromListAfterAddingToPlot = Flag
                    Case "Line", "Marker"
                        ' Line holds type, color, weight; Marker holds type, fore color, back
                        ' color, size, Shadow or NoShadow, frequency.
                        Parts = ParseString(Value, ",", Count, True)
                        ' The With targets the entry for the latest [PlotSeries] header, so a Line
                        ' or Marker record belongs to the block it appears in.
                        With DefaultSeriesCharacteristics(SeriesNo)
                            If Key = "Line" Then
                                .Linetype = Parts(0) : .Color = Parts(1) : .Weight = Parts(2)
                            Else
                                .MarkerType = Parts(0) : .MarkerForeColor = Parts(1) : .MarkerBackColor = Parts(2)
                                .MarkerSize = CByte(Parts(3))
                                ' Only a field equal to "Shadow" sets the shadow. "NoShadow" or
                                ' any other text leaves it False.
                                .MarkerShadow = (Parts(4) = "Shadow")
                                .MarkerFrequency = CByte(Parts(5))
                            End If
                        End With
                    Case "DebugTable" : DebugTable = Flag
                    Case "RemoveNodeFromListAfterAddingToTable" : RemoveNodeFromListAfterAddingToTable = Flag
                    ' Keys with spaces or a slash are matched exactly as written, case and spacing
                    ' included, after the Trim of the text before the colon.
                    Case "Repeat Headers on each Page" : RepeatHeaders = Flag
                    Case "SheetsOnTop/ParamsOnBottom" : SheetsOnTop = Flag
                    Case "Automatically Format Borders" : FormatBorders = Flag
                    Case "Conditionals Formats Are Bold" : ConditionalsAreBold = Flag
                    Case "EnableDynamicColumns" : EnableDynamicColumns = Flag
                    Case "RemoveNodeFromListAfterAddingToGroup" : RemoveNodeFromListAfterAddingToGroup = Flag
                    Case "ShowNodesInChildGroups" : ShowNodesInChildGroups = Flag
                    Case "PromoteSubGroupUponDelete" : PromoteSubGroupUponDelete = Flag
                    Case "AllowGroupModificationsWithinExcel" : AllowGroupModificationsWithinExcel = Flag
                    Case "MaxAllowableGroupLevel" : If IsNumericPlus(Value) Then MaxAllowableGroupLevel = CInt(Value)
                    Case "ReturnUnweightedForZeroWeightingSum" : ReturnUnweightedForZeroWeightingSum = Flag
                    Case "DebugThermalModel" : DebugThermalModel = Flag
                    Case "DebugExcel" : DebugExcel = Flag
                    Case "DeleteLogFile" : DeleteLogFile = Flag
                    ' The row and column characters are kept as the raw text after the first
                    ' colon, trimmed.
                    Case "XL Row Character" : RowChar = Value
                    Case "XL Column Character" : ColChar = Value
                    Case "ShowFullPath" : ShowFullPath = Flag
                    Case "RunInSeparateThread" : RunInSeparateThread = Flag
                    Case "RunAsLowPriority" : RunAsLowPriority = Flag
                    Case "HideExcelWorkbook" : HideExcelWorkbook = Flag
                    Case "AllowTARPToCalculateGroupsAndParameters" : AllowTARPToCalculateGroupsAndParameters = Flag
                    Case "OptimizeForMemory" : OptimizeForMemory = Flag
                    Case Else
                        ' A key this version does not know is skipped, so an older or newer
                        ' TARP.ini still loads.
                End Select
            Loop
            ' The reader is closed here on the normal path. ErrHandler closes it on the error
            ' path.
            sr.Close()
            If tarpDebug Then MsgBox("Preferences Loaded")
            Exit Sub

ErrHandler:
            MsgBox("Error reading preferences from " & PreferenceFile & vbCrLf & _
                "Last line read was " & Line1 & vbCrLf & Err.Description)
            ' sr is still Nothing if the error came before the StreamReader was opened, so the
            ' guard avoids closing an unopened reader.
            If Not IsNothing(sr) Then sr.Close()
        End Sub
    End Class
End Class
