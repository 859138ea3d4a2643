' Builds the session's Excel workbook in one long routine that also acts as its own cancel button.
' A second call while IsRunning is set only clears the flag, and the running call notices this at
' its DoEvents/IsRunning checkpoints and jumps to Finish. A run first writes a log holding the
' session, the preferences and diagnostics. It then chooses, opens or copies a workbook, gathers
' referenced node names and submodel prefixes, and loads the weighting and description lists. Next
' it writes each dataset, then backloads, groups, plots, strip charts, tables, heatmap sheets,
' Radk outputs and heatmap files, in that fixed order. Every exit passes through GetOut or Finish,
' which restore Excel's separators, calculation mode and alerts, delete the scratch template copy,
' quit Excel and reset the form.
Imports System.IO
Imports System.Threading
Imports Excel = Microsoft.Office.Interop.Excel
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Shares state with the rest of the class: xlApp, xlBook, xlSheet, LogStream, LogFile,
    ''' IsRunning and the tarp* collections. Dataset additions and removals go through
    ''' TreeViewControl.Invoke, so the dataset list and the tree stay in step however the call is
    ''' made.
    ''' </summary>
    Public Sub CreateWorkbook()
        ' Names of the default sheets of a freshly added blank workbook, held in slots 1 and up.
        ' Once real sheets exist they are deleted by name. Template and existing-workbook paths
        ' leave only slot 0, so nothing is deleted for them.
        Dim TempSheets() As String
        ' Start_DecimalSeparator, Start_UseSystemSeparators and Start_ThousandsSeparator hold
        ' Excel's own settings, captured before they are forced to "." and ",". Every exit block
        ' writes them back, so the capture must stay ahead of the override.
        Dim Start_DecimalSeparator As String
        Dim Start_UseSystemSeparators As Boolean
        Dim Start_ThousandsSeparator As String
        ' Full path the output workbook was saved under. The cleanup blocks open this path in
        ' Excel when the file exists.
        Dim XSPg As String
        ' Path of the scratch copy of a template, which is opened in place of the template itself
        ' and deleted at every exit. While unset it is Nothing, which VB treats as equal to "", so
        ' the cleanup tests skip it.
        Dim XSPg2 As String
        ' Suffix counter used to find an unused name, giving TARP.log, then TARP1.log, TARP2.log
        ' and so on.
        Dim FileCounter As Byte
        Dim NoRows As Integer
        Dim NoNodes As Integer
        Dim BLCount As Integer
        Dim TempCount As Integer
        ' Not reassigned anywhere in this method, so at Go_On_Esatan the final save depends only
        ' on DoDataSheets.
        Dim MakeExcel As Boolean = True
        ' Decides whether Excel is started and any sheets are written. It is recomputed before the
        ' output file is removed.
        Dim DoDataSheets As Boolean = True
        Dim StartTime As Date
        Dim Result As Boolean
        Dim ColIndex As Byte
        Dim RowIndex As Long
        Dim ThermModelA, ThermModelB As New ThermalModel
        Dim Fso2 As New Common.FSO2
        Dim I, J, K As Integer
        Dim MessageBoxDialog As Common.MsgBoxThread
        ' The initial 3 is always replaced just below, either by the preference or by the scanned
        ' group depth.
        Dim TotalNoRows As Integer = 3
        Dim TempString2 As String
        Dim PW As StreamReaderPlus, Pw2 As StreamReaderPlus
        Dim FilteredCount As Integer
        Dim SaveDialog As SaveFileDialog
        Dim TempString As String
        Dim SinksUseT4Average As Boolean
        Dim Ds As tarpDataSetCollection.tarpDataSet
        Dim DataSetIndex As Integer
        Dim DataSetIndex2 As Integer
        Dim Ds2 As tarpDataSetCollection.tarpDataSet
        Dim TempObject2 As Object
        Dim I_Thread As System.IAsyncResult
        Dim J_Thread As System.IAsyncResult
        Dim SplitStrings() As String
        Dim TempString1 As String
        ' Temporary CSV writer used only by the heatmap Lin and Rad steps. Finish closes it if a
        ' cancel interrupts one of those steps.
        Dim objStreamWriter As StreamWriterPlus
        Dim WBThread As Thread
        Dim SavedSessionFilename As String
        Dim TempRadk2 As String

        ' Sets how many header rows the group levels take; writers receive TotalNoRows + 1 as
        ' their starting row. A positive preference wins. Otherwise the deepest GroupLevel is
        ' used, starting at 1 and stopping the scan at 5. Example: levels 2, 4 and 3 give 4, so
        ' writers get 5.
        If tarpPreference.MaxAllowableGroupLevel > 0 Then
            TotalNoRows = tarpPreference.MaxAllowableGroupLevel
        Else
            TotalNoRows = 1
            For I = 0 To tarpGroups.Count - 1
                If tarpGroups(I).GroupLevel > TotalNoRows Then TotalNoRows = tarpGroups(I).GroupLevel
                If TotalNoRows = 5 Then Exit For
            Next
        End If

        ' Re-entry while a run is active acts as cancel. The flag is cleared and the button
        ' restored, and the first call, which is still inside its DoEvents loop, sees IsRunning
        ' False at its next checkpoint and jumps to Finish.
        If IsRunning = True Then
            _SetToMakeXL()
            IsRunning = False
            Exit Sub
        End If
        ' Switches the button to its cancel state. DoEvents repaints it before the long work
        ' starts.
        _SetToCancel()
        Application.DoEvents()

        IsRunning = True
        ' For binary heatmaps an empty output name defaults to the first heatmap's TMMOutputFile
        ' folder and base name plus ".xls"; the IIf adds a backslash only when the folder lacks
        ' one. Example: "C:\run\model.out" gives "C:\run\model.xls".
        If (tarpWorkBookProperties.HeatMap Or tarpWorkBookProperties.CompareHeatMap) Then
            If tarpBinaryHeatmaps.Count > 0 Then
                If Trim(AdditionalFiles.ExcelOutputFile) = "" Then
                    AdditionalFiles.ExcelOutputFile = Fso2.GetParentFolderName(tarpBinaryHeatmaps(0).TMMOutputFile) & IIf(Fso2.GetParentFolderName(tarpBinaryHeatmaps(0).TMMOutputFile) Like "*\", "", "\").ToString & Fso2.GetBaseName(tarpBinaryHeatmaps(0).TMMOutputFile) & ".xls"
                Else
                End If
                AdditionalFiles.InputFileA = tarpBinaryHeatmaps(0).TMMInputFile
                AdditionalFiles.InputFileFormatA = tarpBinaryHeatmaps(0).TMMFormat
            End If
            ' Model B inputs are taken only when exactly two binary heatmaps exist.
            If tarpBinaryHeatmaps.Count = 2 Then
                AdditionalFiles.InputFileB = tarpBinaryHeatmaps(1).TMMInputFile
                AdditionalFiles.InputFileFormatB = tarpBinaryHeatmaps(1).TMMFormat
            End If
        End If

        Try

            'DISALLOW CREATING OF A BLANK EXCEL SHEET
            If (tarpRadkManipulations.Count > 0 OrElse tarpBackloads.Count > 0 OrElse tarpBinaryHeatmaps.Count > 0) AndAlso (tarpDataSets.Count = 1 AndAlso tarpDataSets(0).SourceFile = "" AndAlso tarpPlots.Count + tarpTables.Count + tarpGraphicalTables.Count + tarpGroups.Count + tarpParameters.Count = 0) Then
                ' Drops the single placeholder dataset, which has no source and no dependent
                ' plots, tables, groups or parameters, so a run made only of Radk, backload or
                ' binary-heatmap work produces no empty data sheet.
                tarpDataSets.Remove(tarpDataSets(0).SheetName)
            End If
            ' Cleared here and set by the outer Catch; GetOut and Finish read it to choose the
            ' message and to decide whether the log is kept.
            ErrorEncountered = False

            'OPEN FILE
            If (MainFrm.SessionFilename <> "") And (MainFrm.SessionFilename <> "Unnamed.trp") Then
                LogFile = Fso2.GetParentFolderName(MainFrm.SessionFilename) & IIf(Fso2.GetParentFolderName(MainFrm.SessionFilename) Like "*\", "", "\").ToString & Fso2.GetBaseName(MainFrm.SessionFilename) & ".log"
            ElseIf (tarpDataSets.Count > 0) AndAlso (Fso2.FileExists(tarpDataSets.item(0).SourceFile)) Then
                ' Without a session name, the log goes beside the first dataset's source file as
                ' the first free name among TARP.log, TARP1.log and so on.
                LogFile = Fso2.GetParentFolderName(tarpDataSets.item(0).SourceFile) & IIf(Fso2.GetParentFolderName(tarpDataSets(0).SourceFile) Like "*\", "", "\").ToString & "TARP.log"
                FileCounter = 0
                While Fso2.FileExists(LogFile)
                    FileCounter += 1
                    LogFile = Fso2.GetParentFolderName(tarpDataSets.item(0).SourceFile) & IIf(Fso2.GetParentFolderName(tarpDataSets.item(0).SourceFile) Like "*\", "", "\").ToString & "TARP" & FileCounter.ToString & ".log"
                End While
            Else
                ' The last fallback is a fixed subfolder of the roaming application-data folder,
                ' using the same numbered naming.
                LogFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                LogFile = Path.Combine(LogFile, "BRIRENEX")
                LogFile = Path.Combine(LogFile, "TARP.log")
                While Fso2.FileExists(LogFile)
                    FileCounter += 1
                    LogFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                    LogFile = Path.Combine(LogFile, "BRIRENEX")
                    LogFile = Path.Combine(LogFile, "TARP" & FileCounter.ToString & ".log")
                End While
                ' Only this branch test-opens the log before use; failure to open, or a Nothing
                ' stream, resets the button and ends the run before anything else happens.
                Try
                    LogStream = OpenStreamWriter(LogFile, True, True, True)
                Catch ex2 As Exception
                    MsgBox("Could not save TARP.log to " & LogFile)
                    IsRunning = False
                    _SetToMakeXL()
                    Exit Sub
                End Try
                If IsNothing(LogStream) = True Then
                    MsgBox("Error Opening TextStream for TARP.log file")
                    IsRunning = False
                    _SetToMakeXL()
                    Exit Sub
                End If
                LogStream.Close()
                LogStream = Nothing
            End If

            'SAVE CURRENT INFORMATION TO LOG FILE
            SavedSessionFilename = SessionFilename
            ' SaveSession writes the session description into the log. The save and restore around
            ' it keep SessionFilename unchanged, whatever SaveSession does to it.
            SaveSession(LogFile)
            SessionFilename = SavedSessionFilename
            ' The log is opened as the diagnostic stream only after SaveSession has finished with
            ' the file. The marker lines close the session section and start the preferences copy.
            LogStream = New StreamWriterPlus(LogFile, True)
            LogStream.WriteLine("")
            LogStream.WriteLine("End of Session Information..")
            LogStream.WriteLine("")
            LogStream.WriteLine("Start of Preferences..")
            ' Copies the preference file into the log line by line until ReadLine returns Nothing
            ' at end of file.
            Pw2 = OpenStreamReader(tarpPreferences.PreferenceFile, True, True, True)
            While (True)
                TempString = Pw2.ReadLine
                If IsNothing(TempString) Then Exit While
                LogStream.WriteLine(TempString)
            End While
            Pw2.Close()
            LogStream.WriteLine("")
            LogStream.WriteLine("End of Preferences..")
            LogStream.WriteLine("")
            If TarpGovt = True Then LogStream.WriteLine("** Government User **")
            LogStream.WriteLine("Start of Run-Time Diagnostics..")
            LogStream.WriteLine("")

            ' A result starting with "FATAL:" stops the run here. The log is closed without the
            ' DONE line and is not subject to the delete-on-success rule in Finish.
            TempString = CheckDefinitions()
            If TempString Like "FATAL:*" Then
                IsRunning = False
                LogStream.Close()
                LogStream = Nothing
                _SetToMakeXL()
                Exit Sub
            End If


            'CHECK UNIT SYSTEM
            TempString = CheckDefinitions()
            ' Same abort rule as the check above.
            If TempString Like "FATAL:*" Then
                IsRunning = False
                LogStream.Close()
                LogStream = Nothing
                _SetToMakeXL()
                Exit Sub
            End If

            LogStream.WriteLine("DATA CHECK OK..PROCEED")
            LogStream.WriteLine("")


            'CHECK FOR SESSION CHANGED
            LogStream.WriteLine("Prompting for Session Save")
            ' Asks to save a changed session. If the current session file does not exist yet, a
            ' Save dialog asks for a name.
            SaveDialog = New SaveFileDialog
            If SessionChanged Then
                If MsgBox("Do you wish to save this session?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    If Fso2.FileExists(SessionFilename) = False Then
                        With SaveDialog
                            .FileName = "" : .Filter = "All Files (*.*)|*.*|TARP Session Files (*.trp)|*.trp" : .Title = "Please Select TARP Session File to Save Current Configuration" : .FilterIndex = 2
                            .ShowDialog()
                            ' Cancelling the dialog leaves FileName empty and abandons the whole
                            ' run through Finish.
                            If .FileName = "" Then GoTo Finish
                            MainFrm.SessionFilename = .FileName
                        End With
                    End If
                    ' SaveSession is called only when a file already exists at
                    ' MainFrm.SessionFilename.
                    If Fso2.FileExists(MainFrm.SessionFilename) = True Then
                        SaveSession(MainFrm.SessionFilename)
                    Else
                    End If
                End If
                ' Cleared on both the Yes and No answers, so the question is not asked again on
                ' the next run.
                SessionChanged = False
            End If

            'KILL OLD XL FILE
            LogStream.WriteLine("Deleting Excel Output file if it exists")
            ' With no dataset, plot, table, graphical table, Radk compare or static heatmap there
            ' is nothing to put in a workbook. Heatmap modes and binary heatmaps force it back on.
            If tarpDataSets.Count + tarpPlots.Count + tarpTables.Count + tarpGraphicalTables.Count + tarpRadkCompares.Count + tarpStaticHeatmaps.Count = 0 Then DoDataSheets = False

            If (tarpWorkBookProperties.HeatMap Or tarpWorkBookProperties.CompareHeatMap) Then DoDataSheets = True
            If tarpBinaryHeatmaps.Count > 0 Then DoDataSheets = True

            'CHECK IF A LIN/RAD CSV NEEDS TO BE MADE
            ' ... INCLUDES LIST BACKLOADS
            If DoDataSheets = False Then
                ' Without other sheets, a Radk manipulation with a ListToExcel action, or a
                ' backload sending sinks or backload data to Excel, still needs a workbook. The
                ' inner Exit For is followed by an outer check, so the scan stops at the first
                ' hit.
                For J = 0 To tarpRadkManipulations.Count - 1
                    For K = 0 To tarpRadkManipulations(J).Action.GetUpperBound(0)
                        If tarpRadkManipulations(J).Action(K) = tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToExcel Then DoDataSheets = True : Exit For
                    Next
                    If DoDataSheets Then Exit For
                Next
                For J = 0 To tarpBackloads.Count - 1
                    If tarpBackloads(J).OutputSinksToExcel Or tarpBackloads(J).OutputBackloadToExcel Then DoDataSheets = True : Exit For
                Next
            End If

            If DoDataSheets Then
                ' An existing output file is either kept, which ends the run, or deleted before
                ' Excel starts.
                If Fso2.FileExists(AdditionalFiles.ExcelOutputFile) = True Then
                    If MsgBox(AdditionalFiles.ExcelOutputFile & " already exists." & vbCrLf & "Do you wish to overwrite this file?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        GoTo Finish
                    Else
                        ' Retries the delete for as long as the user answers Yes, which covers a
                        ' file held open in Excel. Answering No ends the run through Finish.
                        While (True)
                            Try
                                Kill(AdditionalFiles.ExcelOutputFile)
                                Exit While
                            Catch ex3 As Exception
                                If MsgBox(AdditionalFiles.ExcelOutputFile & " cannot be deleted." & vbCrLf & "Please make sure the file is not currently open.  Do you wish to try again?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    GoTo Finish
                                End If
                            End Try
                        End While
                    End If
                End If

                'CREATE EXCEL OBJECT
                LogStream.WriteLine("Creating XL Object")
                ' Copies the row and column characters from the preferences into the class fields
                ' before any writer runs.
                ColChar = tarpSession.tarpPreference.ColChar
                RowChar = tarpSession.tarpPreference.RowChar
                ' Starts a new Excel instance owned by this run; every exit path quits it.
                xlApp = New Excel.Application
                LogStream.WriteLine("XL Version: " & xlApp.Version & IIf(xlApp.Version.ToString.Trim = "9.0", " (2000)", IIf(xlApp.Version.ToString.Trim = "11.0", " (2003)", IIf(xlApp.Version.ToString.Trim = "12.0", " (2007)", IIf(xlApp.Version.ToString.Trim = "14.0", " (2010)", " (Unknown)")))).ToString)
                ' The version string is turned into a number for the template choice, for example
                ' "14.0" gives 14. At 12 or above the templates and scratch copies get the ".xlsm"
                ' suffix.
                ExcelVer = CInt(xlApp.Version)

                'CREATE WORKBOOK OBJECT
                LogStream.WriteLine("Opening XL WorkBook")
                ' Any backload that writes sinks with UseT4Average set forces the TARP template
                ' below.
                SinksUseT4Average = False
                If tarpBackloads.Count <> 0 Then
                    For J = 0 To tarpBackloads.Count - 1
                        If tarpBackloads(J).OutputSinksToExcel = True And tarpBackloads(J).UseT4Average = True Then SinksUseT4Average = True : Exit For
                    Next J
                End If

                ' OPEN THE WORKBOOK TEMPLATE
                Dim TemplateFile As String = ""
                ' Heatmap runs always use the HeatMap template. Only slot 0 of TempSheets is
                ' allocated, so no template sheet is deleted later.
                If (tarpWorkBookProperties.HeatMap Or tarpWorkBookProperties.CompareHeatMap) OrElse tarpBinaryHeatmaps.Count <> 0 Then
                    ReDim TempSheets(0)
                    'THIS IS HANDLED DIFFERENTLY THAN NORMAL TARP.XLS
                    Try
                        ' The template is read from the fixed subfolder of the application-data
                        ' folder.
                        TemplateFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                        TemplateFile = Path.Combine(TemplateFile, "BRIRENEX")
                        TemplateFile = TemplateFile & "\HeatMap.xls" & IIf(ExcelVer >= 12, "m", "")
                        XSPg2 = TARPScratchDirectory & "\HeatMap.xls" & IIf(ExcelVer >= 12, "m", "")
                        FileCounter = 0
                        ' Picks the first unused scratch name, HeatMap.xlsm, then HeatMap1.xlsm
                        ' and so on. CopyFile is called with overwrite False and so depends on
                        ' that free name. The template file itself is never opened.
                        While Fso2.FileExists(XSPg2)
                            FileCounter += 1
                            XSPg2 = TARPScratchDirectory & "\HeatMap" & CStr(FileCounter) & ".xls" & IIf(ExcelVer >= 12, "m", "")
                        End While
                        Fso2.CopyFile(TemplateFile, XSPg2, False)
                        xlBook = xlApp.Workbooks.Open(XSPg2)
                    Catch ex22 As Exception
                        ' For Excel version 9.0 the End statement terminates the whole application
                        ' after the message. Other versions show the exception text and leave
                        ' through GetOut.
                        If xlApp.Version.ToString.Trim = "9.0" Then
                            MsgBox("Problems exist opening the HeatMap template in Excel 2000." & vbCrLf & "Please contact CalteBex at support@vendor.example")
                            End
                        End If
                        MsgBox(ex22.Message)
                        MsgBox("Error opening HeatMap.xls template.  Please make sure file is in application directory")
                        GoTo GetOut
                    End Try
                ElseIf tarpWorkBookProperties.UpdateExistingWorkbook Then
                    ' Update mode opens the output workbook in place. A missing file or an open
                    ' failure leaves through GetOut, which quits Excel.
                    If Fso2.FileExists(AdditionalFiles.ExcelOutputFile) = False Then
                        MsgBox(AdditionalFiles.ExcelOutputFile & " not found..Unable to continue")
                        GoTo GetOut
                    End If
                    Try
                        xlBook = xlApp.Workbooks.Open(AdditionalFiles.ExcelOutputFile)
                    Catch ex23 As Exception
                        MsgBox("Error opening " & AdditionalFiles.ExcelOutputFile & vbCrLf & "Please make sure file exists and is not in use.")
                        GoTo GetOut
                    End Try
                Else
                    ' Groups, parameters, in-Excel group editing or T4-averaged sinks need the
                    ' TARP template. Any one of them selects it, through the same copy-to-scratch
                    ' pattern as the heatmap template.
                    If CBool(tarpGroups.Count) Or CBool(tarpParameters.Count) Or CBool(tarpPreference.AllowGroupModificationsWithinExcel) Or SinksUseT4Average Then
                        'BUILD TARP.XLS
                        ReDim TempSheets(0)
                        Try
                            TemplateFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                            TemplateFile = Path.Combine(TemplateFile, "BRIRENEX")
                            TemplateFile = TemplateFile & "\TARP.xls" & IIf(ExcelVer >= 12, "m", "")
                            XSPg2 = TARPScratchDirectory & "\TARP.xls" & IIf(ExcelVer >= 12, "m", "")
                            FileCounter = 0
                            While Fso2.FileExists(XSPg2)
                                FileCounter += 1
                                XSPg2 = TARPScratchDirectory & "\TARP" & CStr(FileCounter) & ".xls" & IIf(ExcelVer >= 12, "m", "")
                            End While
                            Fso2.CopyFile(TemplateFile, XSPg2, False)
                            xlBook = xlApp.Workbooks.Open(XSPg2)
                        Catch ex21 As Exception
                            TemplateFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                            TemplateFile = Path.Combine(TemplateFile, "BRIRENEX")
                            MsgBox("Error opening TARP.xls template.  Please make sure file is in the " & TemplateFile & " directory")
                            GoTo GetOut
                        End Try
                    Else
                        ' With none of those, a blank workbook is added and its default sheet
                        ' names are recorded in slots 1 and up. They are deleted only after real
                        ' sheets exist, because a workbook cannot be left with no sheets.
                        xlBook = xlApp.Workbooks.Add()
                        ReDim TempSheets(xlBook.Sheets.Count)
                        For J = 1 To xlBook.Sheets.Count
                            TempSheets(J) = xlBook.Sheets(J).name
                        Next
                    End If
                End If

                'SET WORKBOOK PROPERTIES 
                LogStream.WriteLine("Setting Workbook Properties")
                ' Forcing "." and "," makes Excel parse the numbers written by this program the
                ' same way whatever the regional settings. Errors here are ignored and the run
                ' continues with Excel's own settings.
                Try
                    Start_UseSystemSeparators = xlApp.UseSystemSeparators
                    Start_DecimalSeparator = xlApp.DecimalSeparator
                    Start_ThousandsSeparator = xlApp.ThousandsSeparator
                    LogStream.WriteLine("Setting Separators")
                    xlApp.UseSystemSeparators = False
                    xlApp.DecimalSeparator = "."
                    xlApp.ThousandsSeparator = ","
                    LogStream.WriteLine("Setting Calculation")
                    ' Automatic calculation stays on while data is written; it is switched to
                    ' manual only before the tables step.
                    xlApp.MaxChange = 0.001
                    xlApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
                    LogStream.WriteLine("Set Separators and Calculation")
                Catch ex1 As Exception
                End Try
                LogStream.WriteLine("Setting Display Alerts")
                ' Turns off alerts so SaveAs over an existing name and sheet deletions run without
                ' prompts. Every exit turns alerts back on.
                xlApp.DisplayAlerts = False
                LogStream.WriteLine("Setting Ref Style")
                xlApp.ReferenceStyle = Excel.XlReferenceStyle.xlA1
                LogStream.WriteLine("Setting Visible")
                ' The preference only hides the window. Screen updating is turned off either way
                ' to speed up the writes.
                xlApp.Visible = IIf(CBool(tarpPreference.HideExcelWorkbook), False, True)
                LogStream.WriteLine("Setting Screen Updating")
                xlApp.ScreenUpdating = False
                ' Moves the current directory to the session's folder, or to the log's folder if
                ' that folder is gone, so a relative output name is resolved there.
                If SessionFilename <> "" Then
                    If Fso2.FolderExists(Fso2.GetParentFolderName(SessionFilename)) Then
                        ChDir(Fso2.GetParentFolderName(SessionFilename))
                    Else
                        ChDir(Fso2.GetParentFolderName(LogFile))
                    End If
                End If
                'SAVE XLBOOK OBJECT
                If Not CStr(AdditionalFiles.ExcelOutputFile).ToString Like "*.xls*" Then
                    AdditionalFiles.ExcelOutputFile = CStr(AdditionalFiles.ExcelOutputFile).ToString & ".xls"
                End If
                ' A name with a backslash before ".xls" is used as is. Otherwise it is joined to
                ' CurDir, for example "C:\work" and "out.xls" give "C:\work\out.xls".
                If CStr(AdditionalFiles.ExcelOutputFile).ToString Like "*\*.xls*" Then
                    XSPg = CStr(AdditionalFiles.ExcelOutputFile).ToString
                Else
                    XSPg = CStr(IIf(CurDir() Like "*\", CurDir(), CurDir() & "\")).ToString & CStr(AdditionalFiles.ExcelOutputFile).ToString
                End If
                LogStream.WriteLine("Saving Filename:" & XSPg)
                If IsNothing(xlBook) = False Then
                    ' After SaveAs the open workbook lives at the output path, so later Save calls
                    ' write there and the scratch template copy can be deleted.
                    xlBook.SaveAs(XSPg)
                End If
            End If


            ' Result is passed to every dataset and sheet writer below.
            Result = True
            ' Node descriptions are loaded into ThermModelA only when a fresh workbook with data
            ' sheets is built; the NodeInfo sheet and the heatmap conductor lists read this model
            ' later.
            If (tarpWorkBookProperties.UpdateExistingWorkbook = False) AndAlso DoDataSheets Then
                ThermModelA = New ThermalModel

                ' For "ESABLK" or "ESATBL" sources, a throwaway dataset rereads the first source
                ' file as "ESATBL" with parameter "L". Its node list becomes ThermModelA's nodes,
                ' and its file becomes InputFileA.
                If (tarpDataSets.Count > 0) AndAlso (tarpWorkBookProperties.IncludeDescription) AndAlso (tarpDataSets(0).SourceFormat = "ESABLK" OrElse (tarpDataSets(0).SourceFormat = "ESATBL")) Then
                    LogStream.WriteLine("Reading ESATAN Descriptions/Node Pairings")

                    Ds = New tarpDataSetCollection.tarpDataSet
                    With Ds
                        .SourceFormat = "ESATBL"
                        .SourceParameter = "L"
                        .SourceFile = tarpDataSets(0).SourceFile
                        MainFrm.Status.Panels.Item(0).Text = "Getting Node Descriptions from " & tarpDataSets(0).SheetName
                        .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, True, Nothing, MainFrm.Progress, False, "")
                        MainFrm.Status.Panels.Item(0).Text = ""
                    End With
                    For I = 0 To Ds.NoNodes - 1
                        ThermModelA.tmmNodes.Add(Ds.NodeList(I))
                    Next I
                    AdditionalFiles.InputFileA = Ds.SourceFile

                    LogStream.WriteLine("ESATAN Descriptions/Node Pairings read")
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish

                Else
                    'RUN FOR SINDA/TAK
                    LogStream.WriteLine("Reading SINDA/TAK Descriptions/Node Pairings")
                    ' Heatmap runs read the model from InputFileA. An empty FileType takes the
                    ' first dataset's format, or else the first binary heatmap's format.
                    If (tarpWorkBookProperties.HeatMap Or tarpWorkBookProperties.CompareHeatMap) Then
                        ThermModelA.FileName = AdditionalFiles.InputFileA
                        If ThermModelA.FileType = "" Then
                            If tarpDataSets.Count > 0 Then
                                ThermModelA.FileType = tarpDataSets.item(0).SourceFormat
                            ElseIf tarpBinaryHeatmaps.Count > 0 Then
                                ThermModelA.FileType = tarpBinaryHeatmaps.item(0).TMMFormat
                            End If
                        End If
                        If tarpBinaryHeatmaps.Count > 0 Then
                            ' ReadModel's second argument is False when binary heatmaps exist and
                            ' True otherwise; the other arguments are the same in both calls.
                            ThermModelA.ReadModel(True, False, False, True, MainFrm.Status, MainFrm.Progress)
                        Else
                            ThermModelA.ReadModel(True, True, False, True, MainFrm.Status, MainFrm.Progress)
                        End If
                        ' Model B takes its format from dataset index 3 when more than three
                        ' datasets exist, otherwise from the second binary heatmap.
                        If tarpWorkBookProperties.CompareHeatMap Then
                            ThermModelB = New ThermalModel
                            ThermModelB.FileName = AdditionalFiles.InputFileB
                            If ThermModelB.FileType = "" Then
                                If tarpDataSets.Count > 3 Then
                                    ThermModelB.FileType = tarpDataSets.item(3).SourceFormat
                                ElseIf tarpBinaryHeatmaps.Count > 1 Then
                                    ThermModelB.FileType = tarpBinaryHeatmaps.item(1).TMMFormat
                                End If
                            End If
                            If tarpBinaryHeatmaps.Count > 0 Then
                                ThermModelB.ReadModel(True, False, False, True, MainFrm.Status, MainFrm.Progress)
                            Else
                                ThermModelB.ReadModel(True, True, False, True, MainFrm.Status, MainFrm.Progress)
                            End If
                        End If
                    Else
                        ' Outside heatmap mode the model is read only when descriptions are
                        ' wanted, and always with the binary-heatmap argument set.
                        If tarpWorkBookProperties.IncludeDescription Then
                            ThermModelA.FileName = AdditionalFiles.InputFileA
                            If ThermModelA.FileType = "" Then
                                If tarpDataSets.Count > 0 Then
                                    ThermModelA.FileType = tarpDataSets.item(0).SourceFormat
                                ElseIf tarpBinaryHeatmaps.Count > 0 Then
                                    ThermModelA.FileType = tarpBinaryHeatmaps.item(0).TMMFormat
                                End If
                            End If
                            ThermModelA.ReadModel(True, False, False, True, MainFrm.Status, MainFrm.Progress)
                        End If
                    End If
                    LogStream.WriteLine("SINDA/TAK Descriptions/Node Pairings read")
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish
                End If
            End If

            Application.DoEvents()
            If IsRunning = False Then GoTo Finish

            ' AllNodes collects every node name the outputs refer to, growing by 1000 slots
            ' whenever NoNodes passes its upper bound. CheckBLSogs holds submodel prefixes in a
            ' fixed array of 0 to 200 that is never grown.
            Dim AllNodes(10000) As String
            Dim CheckBLSogs(200) As String
            NoNodes = 0
            ' Group members are taken trimmed, starting at index 1, with no duplicate check.
            For I = 0 To tarpGroups.Count - 1
                For J = 1 To tarpGroups(I).NodesInGroup.GetUpperBound(0)
                    AllNodes(NoNodes) = tarpGroups(I).NodesInGroup(J).Trim
                    NoNodes = NoNodes + 1
                    If NoNodes > AllNodes.GetUpperBound(0) Then ReDim Preserve AllNodes(NoNodes + 1000)
                Next J
            Next I


            ' Parameter members are added only when they are not the name of a group or parameter
            ' (both compared trimmed) and not already listed (compared exactly), so nested group
            ' and parameter references do not count as nodes.
            For I = 0 To tarpParameters.Count - 1
                For J = 1 To tarpParameters(I).NodesInParameter.GetUpperBound(0)
                    Dim NewNode As Boolean = True
                    Dim NodeName As String = tarpParameters(I).NodesInParameter(J).ToString
                    For K = 0 To tarpGroups.Count - 1
                        If NodeName.Trim = tarpGroups(K).GroupName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To tarpParameters.Count - 1
                        If NodeName.Trim = tarpParameters(K).ParameterName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To NoNodes - 1
                        If NodeName = AllNodes(K) Then NewNode = False : Exit For
                    Next K
                    If NewNode = True Then
                        AllNodes(NoNodes) = NodeName
                        NoNodes = NoNodes + 1
                        If NoNodes > AllNodes.GetUpperBound(0) Then ReDim Preserve AllNodes(NoNodes + 1000)
                    End If
                Next J
            Next I

            ' Plots, strip charts, tables, graphical tables and backloads use the same filter as
            ' parameters, each starting at index 1 of its node array.
            For I = 0 To tarpPlots.Count - 1
                For J = 1 To tarpPlots(I).SeriesData.GetUpperBound(0)
                    Dim NewNode As Boolean = True
                    Dim NodeName As String = tarpPlots(I).SeriesData(J).NodeNo.ToString
                    For K = 0 To tarpGroups.Count - 1
                        If NodeName.Trim = tarpGroups(K).GroupName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To tarpParameters.Count - 1
                        If NodeName.Trim = tarpParameters(K).ParameterName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To NoNodes - 1
                        If NodeName = AllNodes(K) Then NewNode = False : Exit For
                    Next K
                    If NewNode = True Then
                        AllNodes(NoNodes) = NodeName
                        NoNodes = NoNodes + 1
                        If NoNodes > AllNodes.GetUpperBound(0) Then ReDim Preserve AllNodes(NoNodes + 1000)
                    End If
                Next J
            Next I

            For I = 0 To tarpStripCharts.Count - 1
                For J = 1 To tarpStripCharts(I).SeriesData.GetUpperBound(0)
                    Dim NewNode As Boolean = True
                    Dim NodeName As String = tarpStripCharts(I).SeriesData(J).NodeNo.ToString
                    For K = 0 To tarpGroups.Count - 1
                        If NodeName.Trim = tarpGroups(K).GroupName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To tarpParameters.Count - 1
                        If NodeName.Trim = tarpParameters(K).ParameterName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To NoNodes - 1
                        If NodeName = AllNodes(K) Then NewNode = False : Exit For
                    Next K
                    If NewNode = True Then
                        AllNodes(NoNodes) = NodeName
                        NoNodes = NoNodes + 1
                        If NoNodes > AllNodes.GetUpperBound(0) Then ReDim Preserve AllNodes(NoNodes + 1000)
                    End If
                Next J
            Next I

            For I = 0 To tarpTables.Count - 1
                For J = 1 To tarpTables(I).NodeNos.GetUpperBound(0)
                    Dim NewNode As Boolean = True
                    Dim NodeName As String = tarpTables(I).NodeNos(J).ToString
                    For K = 0 To tarpGroups.Count - 1
                        If NodeName.Trim = tarpGroups(K).GroupName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To tarpParameters.Count - 1
                        If NodeName.Trim = tarpParameters(K).ParameterName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To NoNodes - 1
                        If NodeName = AllNodes(K) Then NewNode = False : Exit For
                    Next K
                    If NewNode = True Then
                        AllNodes(NoNodes) = NodeName
                        NoNodes = NoNodes + 1
                        If NoNodes > AllNodes.GetUpperBound(0) Then ReDim Preserve AllNodes(NoNodes + 1000)
                    End If
                Next J
            Next I

            For I = 0 To tarpGraphicalTables.Count - 1
                For J = 1 To tarpGraphicalTables(I).NodeNos.GetUpperBound(0)
                    Dim NewNode As Boolean = True
                    Dim NodeName As String = tarpGraphicalTables(I).NodeNos(J).ToString
                    For K = 0 To tarpGroups.Count - 1
                        If NodeName.Trim = tarpGroups(K).GroupName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To tarpParameters.Count - 1
                        If NodeName.Trim = tarpParameters(K).ParameterName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To NoNodes - 1
                        If NodeName = AllNodes(K) Then NewNode = False : Exit For
                    Next K
                    If NewNode = True Then
                        AllNodes(NoNodes) = NodeName
                        NoNodes = NoNodes + 1
                        If NoNodes > AllNodes.GetUpperBound(0) Then ReDim Preserve AllNodes(NoNodes + 1000)
                    End If
                Next J
            Next I

            For I = 0 To tarpBackloads.Count - 1
                For J = 1 To tarpBackloads(I).BLNodes.GetUpperBound(0)
                    Dim NewNode As Boolean = True
                    Dim NodeName As String = tarpBackloads(I).BLNodes(J).ToString
                    For K = 0 To tarpGroups.Count - 1
                        If NodeName.Trim = tarpGroups(K).GroupName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To tarpParameters.Count - 1
                        If NodeName.Trim = tarpParameters(K).ParameterName.Trim Then NewNode = False : Exit For
                    Next K
                    For K = 0 To NoNodes - 1
                        If NodeName = AllNodes(K) Then NewNode = False : Exit For
                    Next K
                    If NewNode = True Then
                        AllNodes(NoNodes) = NodeName
                        NoNodes = NoNodes + 1
                        If NoNodes > AllNodes.GetUpperBound(0) Then ReDim Preserve AllNodes(NoNodes + 1000)
                    End If
                Next J
            Next I

            Dim RadkNodesString As String
            Dim TempRadk1 As String
            RadkNodesString = "" : TempRadk1 = ""
            ' RadkNodesString joins all collected names with commas, for example "A.1,A.2,B.5". It
            ' becomes the temporary filter for datasets marked ReferencedNodesOnly.
            For I = 0 To NoNodes - 1
                If I = 0 Then
                    RadkNodesString = AllNodes(0)
                Else
                    RadkNodesString = RadkNodesString & "," & AllNodes(I)
                End If
                ' A name with a dot adds its prefix before the first dot to CheckBLSogs if it is
                ' new. The search runs from slot 0, so the first prefix lands in slot 1 and
                ' BLCount counts the prefixes.
                If AllNodes(I).IndexOf(".") <> -1 Then
                    TempRadk1 = AllNodes(I).Substring(0, AllNodes(I).IndexOf("."))
                    For J = 0 To BLCount
                        If TempRadk1 = CheckBLSogs(J) Then Exit For
                    Next J
                    If J = BLCount + 1 Then
                        CheckBLSogs(J) = TempRadk1 : BLCount = BLCount + 1
                    End If
                End If
            Next I
            ' Joins slots 0 to BLCount. Slot 0 is never filled, so for "A.1", "A.2" and "B.5" the
            ' result is ",A,B".
            For I = 0 To BLCount
                If I = 0 Then
                    TempRadk1 = CheckBLSogs(0)
                Else
                    TempRadk1 = TempRadk1 & "," & CheckBLSogs(I)
                End If
            Next I


            ' Dataset filter criteria add their own submodel prefixes to TempRadk1. ParseString
            ' reports the number of fields through NoRows.
            For I = 0 To tarpDataSets.Count - 1
                If IsNothing(tarpDataSets(I).FilterCriteria) Then Continue For
                If tarpDataSets(I).FilterCriteria = "" Then Continue For
                Dim tmp_values() As String = Common.ParseString(tarpDataSets(I).FilterCriteria, ",", NoRows, True)
                For J = 0 To NoRows - 1
                    If tmp_values(J).IndexOf(".") <> -1 Then
                        TempRadk2 = tmp_values(J).Substring(0, tmp_values(J).IndexOf("."))
                        For K = 0 To BLCount
                            If TempRadk2 = CheckBLSogs(K) Then Exit For
                        Next K
                        If K = BLCount + 1 Then
                            CheckBLSogs(K) = TempRadk2 : BLCount = BLCount + 1
                            TempRadk1 = TempRadk1 & "," & TempRadk2
                        End If
                    Else
                        ' One criterion without a dot empties TempRadk1 and ends that dataset's
                        ' scan; later datasets may still append to it.
                        TempRadk1 = "" : Exit For
                    End If
                Next J
            Next I

            'WEIGHTING FILE 
            ReDim AdditionalFiles.WeightingNodes(10000)
            ReDim AdditionalFiles.WeightingValues(10000)
            If (Trim(AdditionalFiles.WeightingFile) <> "") And (Fso2.FileExists(AdditionalFiles.WeightingFile)) Then
                If Fso2.FileExists(AdditionalFiles.WeightingFile) Then
                    TempString2 = Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Opening TextStream (Weighting)"
                    LogStream.WriteLine(TempString2)
                    If tarpPreference.DebugExcel Then MsgBox(TempString2)
                    Pw2 = OpenStreamReader(AdditionalFiles.WeightingFile, True, True, True)
                    TempString2 = Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": TextStream Opened (Weighting)"
                    LogStream.WriteLine(TempString2)
                    If tarpPreference.DebugExcel Then MsgBox(TempString2)
                Else
                    Pw2 = Nothing
                End If

                ' Lines are skipped until the first one containing a comma; that line is the
                ' header and its fields are not used.
                TempString = Pw2.ReadLine()
                TempString2 = Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Entering Main Weighting Loop"
                LogStream.WriteLine(TempString2)
                If tarpPreference.DebugExcel Then MsgBox(TempString2)
                While (True)
                    If IsNothing(TempString) = False Then
                        If TempString.IndexOf(",") <> -1 Then
                            SplitStrings = Common.ParseString(TempString, ",", TempCount, True)
                            Exit While
                        Else
                            TempString = Pw2.ReadLine()
                        End If
                    Else
                        Exit While
                    End If
                End While
                If IsNothing(TempString) = True Then
                    MsgBox("Weighting File " & AdditionalFiles.WeightingFile & " does not contain any valid headers or data")
                Else
                    ' Each later line with a comma stores its first field as the node and its
                    ' second as the weight. Negative or non-numeric weights become 0, for example
                    ' "N1,-2" gives 0 and "N1,0.5" gives 0.5. Lines without a comma are skipped.
                    NoNodes = 0
                    TempString = Pw2.ReadLine()
                    While (True)
                        If IsNothing(TempString) = False Then
                            If TempString.IndexOf(",") <> -1 Then
                                SplitStrings = Common.ParseString(TempString, ",", TempCount, True)
                                AdditionalFiles.WeightingNodes(NoNodes) = SplitStrings(0)

                                If IsNumeric(SplitStrings(1)) Then
                                    If CSng(SplitStrings(1)) < 0 Then
                                        AdditionalFiles.WeightingValues(NoNodes) = 0
                                    Else
                                        AdditionalFiles.WeightingValues(NoNodes) = CSng(SplitStrings(1))
                                    End If
                                Else
                                    AdditionalFiles.WeightingValues(NoNodes) = 0
                                End If
                                NoNodes = NoNodes + 1
                                ' Both parallel arrays grow together by 500, so node and weight
                                ' stay at the same index.
                                If NoNodes > AdditionalFiles.WeightingNodes.GetUpperBound(0) Then
                                    ReDim Preserve AdditionalFiles.WeightingNodes(NoNodes + 500)
                                    ReDim Preserve AdditionalFiles.WeightingValues(NoNodes + 500)
                                End If
                            End If
                            TempString = Pw2.ReadLine()
                            Application.DoEvents()
                            If IsRunning = False Then GoTo Finish
                        Else
                            Exit While
                        End If
                    End While
                End If
                Pw2.Close()
                ' Sorts across the whole array, including unused slots, and keeps each weight
                ' beside its node.
                Common.QuickSort(AdditionalFiles.WeightingNodes, 0, AdditionalFiles.WeightingNodes.GetUpperBound(0), True, 0, AdditionalFiles.WeightingValues, Nothing, Nothing, Nothing, -1, False, "Unknown")
            Else
                ' Cut to a single slot and filled with the wildcard default.
                ReDim Preserve AdditionalFiles.WeightingNodes(0)
                ReDim Preserve AdditionalFiles.WeightingValues(0)
                AdditionalFiles.WeightingNodes(0) = "*"
                AdditionalFiles.WeightingValues(0) = 1
            End If

            'DESCRIPTION FILE 
            ReDim AdditionalFiles.DescriptionNodes(10000)
            ReDim AdditionalFiles.DescriptionValues(10000)
            If (Trim(AdditionalFiles.DescriptionFile) <> "") And (Fso2.FileExists(AdditionalFiles.DescriptionFile)) Then
                If Fso2.FileExists(AdditionalFiles.DescriptionFile) Then
                    TempString2 = Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Opening TextStream (Description)"
                    LogStream.WriteLine(TempString2)
                    If tarpPreference.DebugExcel Then MsgBox(TempString2)
                    PW = OpenStreamReader(AdditionalFiles.DescriptionFile, True, True, True)
                    TempString2 = Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": TextStream Opened (Description)"
                    LogStream.WriteLine(TempString2)
                    If tarpPreference.DebugExcel Then MsgBox(TempString2)
                Else
                    PW = Nothing
                End If

                TempString = PW.ReadLine()
                TempString2 = Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Entering Main Description Loop"
                LogStream.WriteLine(TempString2)
                If tarpPreference.DebugExcel Then MsgBox(TempString2)
                While (True)
                    If IsNothing(TempString) = False Then
                        If TempString.IndexOf(",") <> -1 Then
                            SplitStrings = Common.ParseString(TempString, ",", TempCount, True)
                            Exit While
                        Else
                            TempString = PW.ReadLine()
                        End If
                    Else
                        Exit While
                    End If
                End While

                If IsNothing(TempString) = True Then
                    MsgBox("Description File " & AdditionalFiles.DescriptionFile & " does not contain any valid headers or data")
                Else
                    NoNodes = 0
                    TempString = PW.ReadLine()
                    While (True)
                        If IsNothing(TempString) = False Then
                            If TempString.IndexOf(",") <> -1 Then
                                ReDim SplitStrings(1)
                                ' Splits only at the first comma. The node is the text before it,
                                ' and everything from that comma on, trimmed, is the second part.
                                SplitStrings(0) = TempString.Substring(0, TempString.IndexOf(","))
                                SplitStrings(1) = TempString.Substring(TempString.IndexOf(",")).Trim
                                AdditionalFiles.DescriptionNodes(NoNodes) = SplitStrings(0)

                                ' A numeric, non-negative second part is stored as a number;
                                ' anything else stores an empty description.
                                If IsNumeric(SplitStrings(1)) Then
                                    If CSng(SplitStrings(1)) < 0 Then
                                        AdditionalFiles.DescriptionValues(NoNodes) = ""
                                    Else
                                        AdditionalFiles.DescriptionValues(NoNodes) = CSng(SplitStrings(1))
                                    End If
                                Else
                                    AdditionalFiles.DescriptionValues(NoNodes) = ""
                                End If
                                NoNodes = NoNodes + 1
                                If NoNodes > AdditionalFiles.DescriptionNodes.GetUpperBound(0) Then
                                    ReDim Preserve AdditionalFiles.DescriptionNodes(NoNodes + 500)
                                    ReDim Preserve AdditionalFiles.DescriptionValues(NoNodes + 500)
                                End If
                            End If
                            TempString = PW.ReadLine()
                            Application.DoEvents()
                            If IsRunning = False Then GoTo Finish
                        Else
                            Exit While
                        End If
                    End While
                End If
                PW.Close()
                ' Sorted on node name with the descriptions kept in step, like the weighting list.
                Common.QuickSort(AdditionalFiles.DescriptionNodes, 0, AdditionalFiles.DescriptionNodes.GetUpperBound(0), True, 0, AdditionalFiles.DescriptionValues, Nothing, Nothing, Nothing, -1, False, "Unknown")
            Else
                ReDim Preserve AdditionalFiles.DescriptionNodes(0)
                ReDim Preserve AdditionalFiles.DescriptionValues(0)
                AdditionalFiles.DescriptionNodes(0) = "*"
                AdditionalFiles.DescriptionValues(0) = ""
            End If

            'READ AND WRITE ALL DATA SETS                                               
            LogStream.WriteLine("")
            LogStream.WriteLine("PROCESSING ALL DATASETS..")

            WarningsEncountered = False
            StartTime = Now
            LogStream.WriteLine(Microsoft.VisualBasic.Format(StartTime, "hh:mm:ss"))
            Dim DatasetCounter As Integer
            ' Reads and writes every dataset in list order. Datasets whose SourceFormat is "TARP"
            ' are skipped, because the backload step builds its "TARP" datasets itself later on.
            For DatasetCounter = 0 To tarpDataSets.Count - 1
                If tarpDataSets(DatasetCounter).SourceFormat = "TARP" Then GoTo Go_On
                StartTime = Now
                LogStream.WriteLine("**DATASET " & DatasetCounter & ", FILE:" & tarpDataSets(DatasetCounter).SourceFile)
                tarpDataSets(DatasetCounter).DebugDataset = CBool(tarpPreference.DebugDataset)
                LogStream.WriteLine(Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Reading Data from DataSet")

                ' Datasets set to FilterOutput or ReferencedNodesOnly read with the submodel
                ' prefix list TempRadk1; the others read with an empty filter string.
                If CBool(tarpDataSets(DatasetCounter).FilterOutput) Or CBool(tarpDataSets(DatasetCounter).ReferencedNodesOnly) Then
                    tarpDataSets(DatasetCounter).GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, True, MainFrm.Status, MainFrm.Progress, True, TempRadk1)
                Else
                    tarpDataSets(DatasetCounter).GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, True, MainFrm.Status, MainFrm.Progress, True, "")
                End If

                LogStream.WriteLine(Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Data read successfully from DataSet")
                Application.DoEvents()
                If IsRunning = False Then GoTo Finish


                LogStream.WriteLine(Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Determining LastCycleStart/End Indexes for DataSet")
                ' Maps the raw indices of the steady-state, last-cycle-start and last-cycle-end
                ' timesteps to their positions among the timesteps chosen for output. Example:
                ' flags T,F,T,T with start 2 and end 3 give 1 and 2.
                With tarpDataSets(DatasetCounter)
                    FilteredCount = 0
                    For J = 0 To .NoTimesteps - 1
                        If .OutputTimeStepsBool(J) Then
                            If J = .SSIndex Then .SSIndexFiltered = FilteredCount
                            If J = .LastCycleStart Then .LastCycleStartFiltered = FilteredCount
                            If J = .LastCycleEnd Then .LastCycleEndFiltered = FilteredCount
                            FilteredCount += 1
                        End If
                    Next
                    ' When the end step is excluded but the start was found, the end becomes the
                    ' last output position, FilteredCount - 1. For flags T,T,F with start 1 and
                    ' end 2, the end becomes 1. This depends on indices that were not found
                    ' staying at -1.
                    If .LastCycleEndFiltered = -1 And .LastCycleStartFiltered <> -1 Then
                        For J = .NoTimesteps - 1 To 0 Step -1
                            If .OutputTimeStepsBool(J) Then
                                .LastCycleEndFiltered = FilteredCount - 1
                                Exit For
                            End If
                        Next
                    End If
                End With

                LogStream.WriteLine(Microsoft.VisualBasic.Format(Now, "hh:mm:ss") & ": Compressing Non-Varying Conductor Data for DataSet")
                LogStream.WriteLine("Time to load DataSet " & DatasetCounter & ": " & CStr(DateDiff(DateInterval.Second, StartTime, Now)) & " seconds")
                Application.DoEvents()
                If IsRunning = False Then GoTo Finish

                If DoDataSheets Then


                    StartTime = Now
                    If tarpDataSets.Count > 0 Then
                        ' For ReferencedNodesOnly, filtering by RadkNodesString is switched on
                        ' only for this write. Afterwards FilterOutput is False and FilterCriteria
                        ' is empty, whatever they held before.
                        If CBool(tarpDataSets(DatasetCounter).ReferencedNodesOnly) Then
                            tarpDataSets(DatasetCounter).FilterOutput = True
                            tarpDataSets(DatasetCounter).FilterCriteria = RadkNodesString
                        End If
                        LogStream.WriteLine("WRITING DATA TO WORKSHEET FOR DataSet " & DatasetCounter & "," & tarpDataSets(DatasetCounter).SourceFile)
                        ' Writes the dataset sheet with the data starting below the group header
                        ' rows.
                        tarpDataSets(DatasetCounter).WriteDataToExcel(xlBook, 0, TotalNoRows + 1, True, Result, True, MainFrm.Status, MainFrm.Progress)
                        LogStream.WriteLine("Time to output DataSet " & DatasetCounter & ": " & CStr(DateDiff(DateInterval.Second, StartTime, Now)) & " seconds")
                        If CBool(tarpDataSets(DatasetCounter).ReferencedNodesOnly) Then
                            tarpDataSets(DatasetCounter).FilterOutput = False
                            tarpDataSets(DatasetCounter).FilterCriteria = ""
                        End If
                    End If
                End If

                ' Each dataset gets a clone of the groups; the parameters are assigned directly.
                tarpDataSets(DatasetCounter).LocalGroups = tarpGroups.Clone
                tarpDataSets(DatasetCounter).LocalParameters = tarpParameters
                ' Max/min over the last cycle is computed only for SourceParameter starting with
                ' T, Q or C. An empty SourceParameter makes Substring throw into the outer Catch.
                If tarpDataSets(DatasetCounter).SourceParameter.Substring(0, 1) = "T" Or tarpDataSets(DatasetCounter).SourceParameter.Substring(0, 1) = "Q" Or tarpDataSets(DatasetCounter).SourceParameter.Substring(0, 1) = "C" Then tarpDataSets(DatasetCounter).CalculateMaxMinOverLastCycle()
                ' Forces a collection between datasets so large data arrays are released before
                ' the next file is read.
                GC.Collect()
Go_On:
            Next

            If tarpWorkBookProperties.UpdateExistingWorkbook = False Then
                'CREATE NodeInfo SHEET
                LogStream.WriteLine("")
                LogStream.WriteLine("CREATING NODE INFO SHEET")
                If IsNothing(xlBook) = False Then
                    StartTime = Now
                    ' NodeInfo is built from ThermModelA. The plot step below selects this sheet.
                    CreateNodeInfoSheet(xlBook, ThermModelA, True, MainFrm.Status, MainFrm.Progress)
                    LogStream.WriteLine("Time to create NodeInfo sheet: " & CStr(DateDiff(DateInterval.Second, StartTime, Now)) & " seconds")
                    LogStream.WriteLine("NodeInfo Sheet Created")
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish
                End If
                If tarpBackloads.Count > 0 Then
                    LogStream.WriteLine("")
                    LogStream.WriteLine("CREATING ALL BACKLOADS")
                    DataSetIndex = tarpDataSets.Count
                    'DO ALL OUTPUTS FOR THIS BACKLOAD
                    If tarpBackloads.Count > 0 Then
                        ' Each backload is calculated and its backload and equivalent-sink outputs
                        ' are written before any of them is read back as a dataset.
                        For I = 0 To tarpBackloads.Count - 1
                            With tarpBackloads(I)
                                .Calculate(True, MainFrm.Status, MainFrm.Progress)
                                .OutputBackload()
                                .OutputEqSinks()
                            End With
                        Next I
                    End If
                End If

                ' Mixes Boolean and Integer: True acts as -1, so for example True And 3 gives 3,
                ' which is above 0; False gives 0. The block therefore runs only with data sheets
                ' on and at least one dataset or backload.
                If (DoDataSheets And tarpDataSets.Count + tarpBackloads.Count) > 0 Then
                    LogStream.WriteLine("")
                    LogStream.WriteLine("OUTPUTTING BACKLOADS TO XL SHEETS")
                    ' Remembers how many datasets existed before the temporary sink and backload
                    ' datasets are appended, so they can be removed afterwards.
                    DataSetIndex2 = tarpDataSets.Count
                    'DO THE BACKLOADS FIRST
                    If tarpBackloads.Count > 0 Then
                        For I = 0 To tarpBackloads.Count - 1
                            With tarpBackloads(I)
                                Ds2 = New tarpDataSetCollection.tarpDataSet
                                If .OutputSinksToExcel Then
                                    ' _AddDataset runs on the tree control's thread, and the new
                                    ' dataset is taken as the last entry of tarpDataSets.
                                    TempObject2 = TreeViewControl.Invoke(_AddDataset, New Object() {tarpBackloads(I).SheetName & "_Snk"})
                                    With tarpDataSets(tarpDataSets.Count - 1)
                                        ' The sink dataset reads the backload output file's ".snk"
                                        ' file in the same folder, using the "TARP" format with
                                        ' parameter "Sink".
                                        .SourceFile = Fso2.GetParentFolderName(tarpBackloads(I).OutputFilename) & "\" & Fso2.GetBaseName(tarpBackloads(I).OutputFilename) & ".snk"
                                        .SourceParameter = "Sink"
                                        .SourceFormat = "TARP"
                                        .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                                        LogStream.WriteLine("Determining LastCycleStart/End Indexes for DataSet")
                                        FilteredCount = 0
                                        For J = 0 To .NoTimesteps - 1
                                            If .OutputTimeStepsBool(J) Then
                                                If J = .SSIndex Then .SSIndexFiltered = FilteredCount
                                                If J = .LastCycleStart Then .LastCycleStartFiltered = FilteredCount
                                                If J = .LastCycleEnd Then .LastCycleEndFiltered = FilteredCount
                                                FilteredCount += 1
                                            End If
                                        Next
                                        ' Without a workbook, data goes to a scratch CSV capped at
                                        ' 256 columns and 65536 rows, the .xls sheet limits.
                                        If IsNothing(xlBook) = False Then
                                            .WriteDataToExcel(xlBook, 0, TotalNoRows + 1, True, Result, True, MainFrm.Status, MainFrm.Progress)
                                        Else
                                            .WriteDataToCSVFile(TARPScratchDirectory & "\" & tarpBackloads(I).SheetName & "_Snk.csv_TARP", False, True, 256, 65536)
                                        End If
                                        .LocalGroups = tarpGroups.Clone
                                    End With
                                    'CREATE GROUPS AND PARAMETERS
                                    tarpDataSets(tarpDataSets.Count - 1).CreateGroupsOnBLSinkDataSetSheetsSinks(xlBook, tarpDataSets.Count - 1, Result, True, MainFrm.Status, MainFrm.Progress, TotalNoRows + 1)
                                    Application.DoEvents()
                                    If IsRunning = False Then GoTo Finish
                                End If
                                'NOW DO THE OUTPUT BACKLOAD
                                If .OutputBackloadToExcel Then
                                    ' The backload dataset reads the ".bl" file beside the output
                                    ' and takes an explicit "_BL" sheet name.
                                    I_Thread = TreeViewControl.Invoke(_AddDataset, New Object() {tarpBackloads(I).SheetName & "_BL"})
                                    With tarpDataSets(tarpDataSets.Count - 1)
                                        .SourceFile = Fso2.GetParentFolderName(tarpBackloads(I).OutputFilename) & "\" & Fso2.GetBaseName(tarpBackloads(I).OutputFilename) & ".bl"
                                        .SourceParameter = "BL"
                                        .SourceFormat = "TARP"
                                        .SheetName = tarpBackloads(I).SheetName & "_BL"
                                        .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                                        LogStream.WriteLine("Determining LastCycleStart/End Indexes for DataSet")
                                        With tarpDataSets(tarpDataSets.Count - 1)
                                            FilteredCount = 0
                                            For J = 0 To .NoTimesteps - 1
                                                ' Every timestep is marked for output first, so the
                                                ' filtered indices equal the raw ones, for example a
                                                ' cycle start of 40 stays 40.
                                                .OutputTimeStepsBool(J) = True
                                                If .OutputTimeStepsBool(J) Then
                                                    If J = .SSIndex Then .SSIndexFiltered = FilteredCount
                                                    If J = .LastCycleStart Then .LastCycleStartFiltered = FilteredCount
                                                    If J = .LastCycleEnd Then .LastCycleEndFiltered = FilteredCount
                                                    FilteredCount += 1
                                                End If
                                            Next
                                        End With
                                        If IsNothing(xlBook) = False Then
                                            .WriteDataToExcel(xlBook, 0, TotalNoRows + 1, True, Result, True, MainFrm.Status, MainFrm.Progress)
                                        Else
                                            .WriteDataToCSVFile(TARPScratchDirectory & "\" & tarpBackloads(I).SheetName & "_BL.csv_TARP", False, True, 256, 65536)
                                        End If
                                        .LocalGroups = tarpGroups.Clone
                                    End With
                                    'CREATE GROUPS AND PARAMETERS
                                    tarpDataSets(tarpDataSets.Count - 1).CreateGroupsOnBLSinkDataSetSheetsBL(xlBook, tarpDataSets.Count - 1, Result, True, MainFrm.Status, MainFrm.Progress, TotalNoRows + 1)

                                End If
                            End With
                        Next I
                    End If

                    ' Removes datasets from the end until the count is back to its earlier value.
                    ' The loop ends only if each _RemoveDataset call removes one dataset.
                    If tarpDataSets.Count <> DataSetIndex2 Then
                        While (tarpDataSets.Count <> DataSetIndex2)
                            J_Thread = TreeViewControl.Invoke(_RemoveDataset, New Object() {tarpDataSets(tarpDataSets.Count - 1).SheetName})
                        End While
                    End If
                    Application.DoEvents()

                    ' Adds group rows to every remaining dataset sheet, which excludes the
                    ' temporary sink and backload datasets.
                    For J = 0 To tarpDataSets.Count - 1
                        LogStream.WriteLine("")
                        LogStream.WriteLine("ADDING GROUPS TO DataSet: " & tarpDataSets(J).SheetName)
                        CreateGroupsOnDataSetSheets(xlBook, J, Result, True, MainFrm.Status, MainFrm.Progress, TotalNoRows + 1)
                    Next
                    If IsRunning = False Then GoTo Finish
                    LogStream.WriteLine("")
                    LogStream.WriteLine("CREATING ALL PLOTS")
                    ' Makes NodeInfo the active sheet with a fixed selection before plotting. A
                    ' workbook without a NodeInfo sheet throws here into the outer Catch.
                    xlBook.Worksheets("NodeInfo").select()
                    xlBook.Worksheets("NodeInfo").RANGE("C2:C3").select()
                    If tarpPlots.Count > 0 Then CreateXLPlots(xlBook, Result, True, MainFrm.Status, MainFrm.Progress, TotalNoRows + 1)
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish

                    'CREATE STRIPCHARTS
                    LogStream.WriteLine("")
                    LogStream.WriteLine("CREATING ALL STRIPCHARTS")
                    If tarpStripCharts.Count > 0 Then CreateXLStripCharts(xlBook, Result, True, MainFrm.Status, MainFrm.Progress, TotalNoRows + 1)
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish

                    'CREATE GRAPHICALTABLES
                    LogStream.WriteLine("")
                    LogStream.WriteLine("CREATING ALL GRAPHICALTABLES")
                    If tarpGraphicalTables.Count > 0 Then CreateXLGraphicalTables(xlBook, Result, True, MainFrm.Status, MainFrm.Progress, TotalNoRows + 1)
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish

                    'CREATE TABLE                                                  
                    LogStream.WriteLine("")
                    LogStream.WriteLine("CREATING ALL TABLES")
                    If tarpTables.Count > 0 Then
                        ' Switching to manual calculation before tables stops Excel from
                        ' recalculating after each formula. Every exit path sets calculation back
                        ' to automatic.
                        xlApp.Calculation = Excel.XlCalculation.xlCalculationManual
                        CreateXLTables(xlBook, Result, True, MainFrm.Status, MainFrm.Progress, TotalNoRows + 1)
                    End If

                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish
                    'CLEAR OUT THE TEMPFILES FROM STARTUP
                    For I = 1 To TempSheets.GetUpperBound(0)
                        For K = 1 To xlBook.Sheets.Count
                            If xlBook.Sheets(K).name = TempSheets(I) Then
                                xlBook.Sheets(K).delete()
                                Exit For
                            End If
                        Next
                    Next

                    'MANIPULATE CONDUCTOR ESATAN FILE
                    If (tarpDataSets.Count > 0 AndAlso tarpDataSets(0).SourceFormat = "ESABLK") AndAlso tarpBinaryHeatmaps.Count = 0 AndAlso (tarpWorkBookProperties.HeatMap Or tarpWorkBookProperties.CompareHeatMap) Then
                        LogStream.WriteLine("")
                        LogStream.WriteLine("MANIPULATING ESATAN CONDUCTOR OUTPUT FOR HEATMAPS")
                        With tarpDataSets(2)
                            For I = 0 To .NoNodes - 1
                                ThermModelA.tmmConductors.Add(.NodeList(I))
                                ThermModelA.tmmConductors(I).CondType = .NodeTypeList(I)
                                ThermModelA.tmmConductors(I).CondNo = 0
                                ' The node i part is the text before the first ";", with "-(" and
                                ' "(" removed. SubmodelI keeps the text up to and including the
                                ' dot. Example: "(A.12;B.7)" gives "A." and 12.
                                Dim TmpStr As String = .NodeList(I).Substring(0, .NodeList(I).IndexOf(";")).Replace("-(", "").Replace("(", "")
                                ThermModelA.tmmConductors(I).SubmodelI = TmpStr.Substring(0, TmpStr.IndexOf(".") + 1)
                                ThermModelA.tmmConductors(I).NodeI = CType(TmpStr.Substring(TmpStr.IndexOf(".") + 1), Integer)
                                ' The node j part is the text after the first ";" with ")"
                                ' removed, cut at any further ";". The same example gives "B." and
                                ' 7.
                                TmpStr = .NodeList(I).Substring(.NodeList(I).IndexOf(";") + 1).Replace(")", "")
                                If TmpStr.IndexOf(";") <> -1 Then TmpStr = TmpStr.Substring(0, TmpStr.IndexOf(";"))
                                ThermModelA.tmmConductors(I).SubmodelJ = TmpStr.Substring(0, TmpStr.IndexOf(".") + 1)
                                ThermModelA.tmmConductors(I).NodeJ = CType(TmpStr.Substring(TmpStr.IndexOf(".") + 1), Integer)
                                ThermModelA.tmmConductors(I).Submodel = .NodeList(I)
                                Application.DoEvents()
                                If IsRunning = False Then GoTo Finish
                            Next I
                        End With
                        If tarpWorkBookProperties.CompareHeatMap Then
                            With tarpDataSets(5)
                                For I = 0 To .NoNodes - 1
                                    ThermModelB.tmmConductors.Add(.NodeList(I))
                                    ThermModelB.tmmConductors(I).CondType = .NodeTypeList(I)
                                    ThermModelB.tmmConductors(I).CondNo = 0
                                    Dim TmpStr As String = .NodeList(I).Substring(0, .NodeList(I).IndexOf(";")).Replace("-(", "").Replace("(", "")
                                    ThermModelB.tmmConductors(I).SubmodelI = TmpStr.Substring(0, TmpStr.IndexOf(".") + 1)
                                    ThermModelB.tmmConductors(I).NodeI = CType(TmpStr.Substring(TmpStr.IndexOf(".") + 1), Integer)
                                    TmpStr = .NodeList(I).Substring(.NodeList(I).IndexOf(";") + 1).Replace(")", "")
                                    If TmpStr.IndexOf(";") <> -1 Then TmpStr = TmpStr.Substring(0, TmpStr.IndexOf(";"))
                                    ThermModelB.tmmConductors(I).SubmodelJ = TmpStr.Substring(0, TmpStr.IndexOf(".") + 1)
                                    ThermModelB.tmmConductors(I).NodeJ = CType(TmpStr.Substring(TmpStr.IndexOf(".") + 1), Integer)
                                    ThermModelB.tmmConductors(I).Submodel = .NodeList(I)
                                    Application.DoEvents()
                                    If IsRunning = False Then GoTo Finish
                                Next I
                            End With
                        End If
                    End If


                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish

                    If (tarpWorkBookProperties.HeatMap Or tarpWorkBookProperties.CompareHeatMap) AndAlso tarpBinaryHeatmaps.Count = 0 Then
                        MainFrm.Status.Panels(0).Text = "Creating HeatMap Lin Sheet(s)"
                        LogStream.WriteLine("")
                        LogStream.WriteLine("CREATING HEATMAP LIN/RAD SHEETS FOR HEATMAPS")
                        ' One Lin sheet is made, or LinA and LinB for a comparison. J selects
                        ' ThermModelA or ThermModelB.
                        For J = 0 To IIf(tarpWorkBookProperties.CompareHeatMap, 1, 0)
                            LogStream.WriteLine("Creating Lin Worksheet")
                            xlSheet = xlBook.Worksheets.Add()
                            If J = 1 Then
                                xlSheet.Name = "LinB"
                            Else
                                If tarpWorkBookProperties.CompareHeatMap Then
                                    xlSheet.Name = "LinA"
                                Else
                                    xlSheet.Name = "Lin"
                                End If
                            End If
                            LogStream.WriteLine("Created Worksheet " & xlSheet.Name)
                            ' The temporary CSV sits in the output folder, named from the sheet
                            ' name and the log's base name with the ".csv_TARP" extension.
                            TempString1 = Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile)
                            If Not TempString1.Substring(TempString1.Length - 1, 1) = "\" Then TempString1 = TempString1 & "\"
                            TempString1 = TempString1 & xlSheet.Name & Fso2.GetBaseName(LogFile) & ".csv_TARP"
                            objStreamWriter = OpenStreamWriter(TempString1, True, True, True)
                            ' Rows are built in memory, with slot 1 for the header and data
                            ' starting at slot 2. Each conductor appends four fields to its row:
                            ' cond, node i, node j and a blank separator.
                            ReDim SplitStrings(65536)
                            RowIndex = 2
                            ColIndex = 1
                            Application.DoEvents()
                            If IsRunning = False Then GoTo Finish
                            LogStream.WriteLine("Storing Linear Conductors")

                            Dim CurrentModel As Object
                            ' Bound as Object, so the members below resolve at run time on
                            ' whichever ThermalModel was chosen.
                            CurrentModel = IIf(J = 0, ThermModelA, ThermModelB)
                            With CurrentModel
                                For I = 0 To CType(.tmmConductors.Count - 1, Integer)
                                    If .tmmConductors(I).CondType = "L" Then
                                        ' A negative node number is made positive and its sign
                                        ' moved onto the submodel text, for example "A." with -5
                                        ' becomes "-A." with 5.
                                        If .tmmConductors(I).NodeI < 0 Then
                                            .tmmConductors(I).SubmodelI = "-" & .tmmConductors(I).SubmodelI
                                            .tmmConductors(I).NodeI = -.tmmConductors(I).NodeI
                                        End If
                                        If .tmmConductors(I).NodeJ < 0 Then
                                            .tmmConductors(I).SubmodelJ = "-" & .tmmConductors(I).SubmodelJ
                                            .tmmConductors(I).NodeJ = -.tmmConductors(I).NodeJ
                                        End If

                                        ' A conductor number of 0 writes only the full entry text
                                        ' in the cond column; otherwise the number is appended to
                                        ' it.
                                        If .tmmConductors(I).condno = 0 Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).Submodel & "," 'PART NO. & NOT NODE NO.
                                        Else
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).Submodel & .tmmConductors(I).CondNo & "," 'PART NO. & NOT NODE NO.
                                        End If
                                        If .tmmConductors(I).SubmodelI.trim = "" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).SubmodelI & .tmmConductors(I).NodeI & ","
                                        ' Entries that start with "-" are wrapped in single
                                        ' quotes. The import uses the single quote as text
                                        ' qualifier, so the quotes are dropped there, for example
                                        ' '-A.5'.
                                        ElseIf .tmmConductors(I).SubmodelI.Substring(0, 1) = "-" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & "'" & .tmmConductors(I).SubmodelI & .tmmConductors(I).NodeI & "',"
                                        Else
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).SubmodelI & .tmmConductors(I).NodeI & ","
                                        End If
                                        If .tmmConductors(I).Submodelj.trim = "" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).Submodelj & .tmmConductors(I).Nodej & ",,"
                                        ElseIf .tmmConductors(I).SubmodelJ.Substring(0, 1) = "-" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & "'" & .tmmConductors(I).SubmodelJ & .tmmConductors(I).NodeJ & "',,"
                                        Else
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).SubmodelJ & .tmmConductors(I).NodeJ & ",,"
                                        End If

                                        ' After row 65536 is filled, writing returns to row 2 and
                                        ' later conductors form a new block of four columns on the
                                        ' same rows.
                                        If RowIndex = 65536 Then RowIndex = 2 : ColIndex += 4 Else RowIndex += 1
                                    End If
                                    Application.DoEvents()
                                    If IsRunning = False Then GoTo Finish
                                Next I
                            End With

                            LogStream.WriteLine("Writing Linear Conductors")
                            ' One header group is written per column block. The count is the
                            ' commas in row 2 divided by 4, for example 8 commas give 2 blocks, so
                            ' one more header group is appended.
                            SplitStrings(1) = "Cond,Node i,Node j,,"
                            For I = 2 To Int(Common.SubstringCount(SplitStrings(2), ",") / 4) : SplitStrings(1) = SplitStrings(1) & "Cond,Node i,Node j,," : Next
                            ' Writes rows until the first unused slot and skips rows that hold
                            ' only spaces.
                            For I = 1 To 65536
                                If IsNothing(SplitStrings(I)) Then Exit For
                                If SplitStrings(I).Trim <> "" Then objStreamWriter.WriteLine(SplitStrings(I))
                                Application.DoEvents()
                                If IsRunning = False Then GoTo Finish
                            Next I

                            objStreamWriter.Close()
                            LogStream.WriteLine("Importing Linear Conductors into Excel")

                            ' Imports the CSV through a text QueryTable with comma delimiters
                            ' starting at row 1 and overwriting cells in place.
                            With xlSheet.QueryTables.Add("TEXT;" & TempString1, xlSheet.Cells(1, 1))
                                .Name = "Data1"
                                .FieldNames = True
                                .RowNumbers = False
                                .FillAdjacentFormulas = False
                                .PreserveFormatting = True
                                .RefreshOnFileOpen = False
                                .RefreshStyle = Excel.XlCellInsertionMode.xlOverwriteCells
                                .SavePassword = False
                                .SaveData = True
                                .AdjustColumnWidth = False
                                .RefreshPeriod = 0
                                .TextFilePromptOnRefresh = False
                                .TextFilePlatform = 2
                                .TextFileStartRow = 1
                                .TextFileParseType = Excel.XlTextParsingType.xlDelimited
                                .TextFileTextQualifier = Excel.XlTextQualifier.xlTextQualifierSingleQuote
                                .TextFileConsecutiveDelimiter = False
                                .TextFileTabDelimiter = False
                                .TextFileSemicolonDelimiter = False
                                .TextFileCommaDelimiter = True
                                .TextFileSpaceDelimiter = False
                                .Refresh(False)
                            End With
                            ' Deleting the query table leaves the imported values as plain cells,
                            ' so the temporary file can be removed without breaking the sheet.
                            xlSheet.QueryTables.Item(1).Delete()

                            xlSheet.Columns("A:IV").EntireColumn.Autofit()
                            Kill(TempString1)

                            Application.DoEvents()
                            If IsRunning = False Then GoTo Finish
                        Next J
                        MainFrm.Status.Panels(0).Text = "Creating HeatMap Rad Sheet(s)"
                        For J = 0 To IIf(tarpWorkBookProperties.CompareHeatMap, 1, 0)
                            LogStream.WriteLine("Creating Rad Worksheet")
                            xlSheet = xlBook.Worksheets.Add()
                            If J = 1 Then
                                xlSheet.Name = "RadB"
                            Else
                                If tarpWorkBookProperties.CompareHeatMap Then
                                    xlSheet.Name = "RadA"
                                Else
                                    xlSheet.Name = "Rad"
                                End If
                            End If
                            LogStream.WriteLine("Created Worksheet " & xlSheet.Name)
                            TempString1 = Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile)
                            If Not TempString1.Substring(TempString1.Length - 1, 1) = "\" Then TempString1 = TempString1 & "\"
                            ' Rad sheets follow the Lin procedure for "R" conductors but always
                            ' use the fixed temporary name Rad.csv_TARP.
                            TempString1 = TempString1 & "Rad.csv_TARP"
                            objStreamWriter = OpenStreamWriter(TempString1, True, True, True)
                            ReDim SplitStrings(65536)
                            RowIndex = 2
                            ColIndex = 1
                            Application.DoEvents()
                            If IsRunning = False Then GoTo Finish
                            LogStream.WriteLine("Storing Radiative Conductors")
                            Dim CurrentModel As Object
                            CurrentModel = IIf(J = 0, ThermModelA, ThermModelB)
                            With CurrentModel
                                For I = 0 To .tmmConductors.Count - 1
                                    If .tmmConductors(I).CondType = "R" Then
                                        If .tmmConductors(I).NodeI < 0 Then .tmmConductors(I).SubmodelI = "-" & .tmmConductors(I).SubmodelI : .tmmConductors(I).NodeI = -.tmmConductors(I).NodeI
                                        If .tmmConductors(I).NodeJ < 0 Then .tmmConductors(I).SubmodelJ = "-" & .tmmConductors(I).SubmodelJ : .tmmConductors(I).NodeJ = -.tmmConductors(I).NodeJ
                                        If .tmmConductors(I).condno = 0 Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).Submodel & ","    'PART NO. & NOT NODE NO.
                                        Else
                                            ' A negative conductor number has its minus sign
                                            ' removed before being appended, for example -14 is
                                            ' written as 14.
                                            If .tmmConductors(I).CondNo.ToString.Substring(0, 1) = "-" Then
                                                SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).Submodel & .tmmConductors(I).CondNo.ToString.Substring(1) & ","    'PART NO. & NOT NODE NO.
                                            Else
                                                SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).Submodel & .tmmConductors(I).CondNo.ToString & ","    'PART NO. & NOT NODE NO.
                                            End If
                                        End If
                                        If .tmmConductors(I).SubmodelI.trim = "" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).SubmodelI & .tmmConductors(I).NodeI & ","
                                        ElseIf .tmmConductors(I).SubmodelI.Substring(0, 1) = "-" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & "'" & .tmmConductors(I).SubmodelI & .tmmConductors(I).NodeI & "',"
                                        Else
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).SubmodelI & .tmmConductors(I).NodeI & ","
                                        End If
                                        If .tmmConductors(I).Submodelj.trim = "" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).Submodelj & .tmmConductors(I).Nodej & ",,"
                                        ElseIf .tmmConductors(I).SubmodelJ.Substring(0, 1) = "-" Then
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & "'" & .tmmConductors(I).SubmodelJ & .tmmConductors(I).NodeJ & "',,"
                                        Else
                                            SplitStrings(RowIndex) = SplitStrings(CInt(RowIndex)) & .tmmConductors(I).SubmodelJ & .tmmConductors(I).NodeJ & ",,"
                                        End If
                                        If RowIndex = 65536 Then RowIndex = 2 : ColIndex += 4 Else RowIndex += 1
                                    End If

                                    Application.DoEvents()
                                    If IsRunning = False Then GoTo Finish
                                Next I
                            End With

                            LogStream.WriteLine("Writing Radiative Conductors")
                            SplitStrings(1) = "Cond,Node i,Node j,,"
                            For I = 2 To CInt(Int(Common.SubstringCount(SplitStrings(2), ",")) / 4) : SplitStrings(1) = SplitStrings(1) & "Cond,Node i,Node j,," : Next
                            For I = 1 To 65536
                                If IsNothing(SplitStrings(I)) Then Exit For
                                If SplitStrings(I).Trim <> "" Then objStreamWriter.WriteLine(SplitStrings(I))
                                Application.DoEvents()
                                If IsRunning = False Then GoTo Finish
                            Next I
                            objStreamWriter.Close()
                            LogStream.WriteLine("Importing Radiative Conductors into Excel")

                            With xlSheet.QueryTables.Add("TEXT;" & TempString1, xlSheet.Cells(1, 1))
                                .Name = "Data1"
                                .FieldNames = True
                                .RowNumbers = False
                                .FillAdjacentFormulas = False
                                .PreserveFormatting = True
                                .RefreshOnFileOpen = False
                                .RefreshStyle = Excel.XlCellInsertionMode.xlOverwriteCells
                                .SavePassword = False
                                .SaveData = True
                                .AdjustColumnWidth = False
                                .RefreshPeriod = 0
                                .TextFilePromptOnRefresh = False
                                .TextFilePlatform = 2
                                .TextFileStartRow = 1
                                .TextFileParseType = Excel.XlTextParsingType.xlDelimited
                                .TextFileTextQualifier = Excel.XlTextQualifier.xlTextQualifierSingleQuote
                                .TextFileConsecutiveDelimiter = False
                                .TextFileTabDelimiter = False
                                .TextFileSemicolonDelimiter = False
                                .TextFileCommaDelimiter = True
                                .TextFileSpaceDelimiter = False
                                .Refresh(False)
                            End With

                            xlSheet.QueryTables.Item(1).Delete()

                            xlSheet.Columns("A:IV").EntireColumn.Autofit()
                            Kill(TempString1)

                            Application.DoEvents()
                            If IsRunning = False Then GoTo Finish
                        Next J

                        ' Writes an empty value to A1 of the template's Map1 and Map2 sheets.
                        ' Either sheet being absent throws into the outer Catch.
                        xlBook.Worksheets("Map1").cells(1, 1).value = ""
                        xlBook.Worksheets("Map2").cells(1, 1).value = ""
                    End If
                End If
            End If

            LogStream.WriteLine("")
            LogStream.WriteLine("CREATING ALL RADKCOMPARES")
            ' Radk compares and manipulations write into xlBook, which is the open workbook when
            ' data sheets were made.
            If tarpRadkCompares.Count > 0 Then
                For I = 0 To tarpRadkCompares.Count - 1
                    tarpRadkCompares(I).OutputRadkCompare(xlBook, True, MainFrm.Status, MainFrm.Progress)
                Next
                Application.DoEvents()
                If IsRunning = False Then GoTo Finish
            End If

            LogStream.WriteLine("")
            LogStream.WriteLine("CREATING ALL RADKMANIPULATIONS")
            If tarpRadkManipulations.Count > 0 Then CreateXLRadkManipulations(xlBook, True, MainFrm.Status, MainFrm.Progress)
            Application.DoEvents()
            If IsRunning = False Then GoTo Finish
            'BINARY HEATMAP
            LogStream.WriteLine("")
            LogStream.WriteLine("CREATING ALL BINARY HEATMAP FILES")
            ' The thermal models are released once the heatmap sheets no longer need them.
            ThermModelA = Nothing
            ThermModelB = Nothing
            If tarpBinaryHeatmaps.Count > 0 Then
                For I = 0 To tarpBinaryHeatmaps.Count - 1
                    ' Heatmap file names: in single mode the first file is the output base name
                    ' plus ".bhf"; in compare mode the first two are base plus "A.bhf" and
                    ' "B.bhf". Any other heatmap sits beside its TMMOutputFile. Example:
                    ' "C:\r\out.xls" in compare mode gives "C:\r\outA.bhf".
                    If (tarpWorkBookProperties.HeatMap = True) AndAlso (I = 0) Then
                        tarpBinaryHeatmaps(I).FileName = Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile) & IIf(Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile) Like "*\", "", "\").ToString & Fso2.GetBaseName(AdditionalFiles.ExcelOutputFile) & ".bhf"
                    ElseIf (tarpWorkBookProperties.CompareHeatMap = True) AndAlso (I = 0) Then
                        tarpBinaryHeatmaps(I).FileName = Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile) & IIf(Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile) Like "*\", "", "\").ToString & Fso2.GetBaseName(AdditionalFiles.ExcelOutputFile) & "A.bhf"
                    ElseIf (tarpWorkBookProperties.CompareHeatMap = True) AndAlso (I = 1) Then
                        tarpBinaryHeatmaps(I).FileName = Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile) & IIf(Fso2.GetParentFolderName(AdditionalFiles.ExcelOutputFile) Like "*\", "", "\").ToString & Fso2.GetBaseName(AdditionalFiles.ExcelOutputFile) & "B.bhf"
                    Else
                        tarpBinaryHeatmaps(I).FileName = Fso2.GetParentFolderName(tarpBinaryHeatmaps(I).TMMOutputFile) & IIf(Fso2.GetParentFolderName(tarpBinaryHeatmaps(I).TMMOutputFile) Like "*\", "", "\").ToString & Fso2.GetBaseName(tarpBinaryHeatmaps(I).TMMOutputFile) & ".bhf"
                    End If
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish
                    tarpBinaryHeatmaps(I).MakeBinaryHeatmap(True, MainFrm.Status, MainFrm.Progress, Nothing)
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish
                Next I
                ' As in the Lin/Rad step, A1 of Map1 and Map2 is cleared; both sheets must exist.
                xlBook.Worksheets("Map1").cells(1, 1).value = ""
                xlBook.Worksheets("Map2").cells(1, 1).value = ""
            End If


            LogStream.WriteLine("")
            LogStream.WriteLine("CREATING ALL STATIC HEATMAP FILES")
            ThermModelA = Nothing
            ThermModelB = Nothing
            If tarpStaticHeatmaps.Count <> 0 Then
                For I = 0 To tarpStaticHeatmaps.Count - 1
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish
                    tarpStaticHeatmaps(I).MakeStaticHeatMap(xlBook, True, MainFrm.Status, MainFrm.Progress)
                    Application.DoEvents()
                    If IsRunning = False Then GoTo Finish
                Next I
            End If

            ' Normal completion goes to Go_On_Esatan, which either runs the save block or skips to
            ' the end of the Try.
            GoTo Go_On_Esatan

' Save block: restores Excel's settings and alerts, saves and closes the workbook and deletes the
' scratch template copy.
Kill_File:

            LogStream.WriteLine("")
            LogStream.WriteLine("Saving Excel Workbook")
            MainFrm.Status.Panels.Item(0).Text = "Saving Excel File"
            ' Separators and calculation are restored before saving, so the saved file carries the
            ' user's own settings.
            If Not IsNothing(xlApp) Then
                xlApp.DisplayAlerts = True
                Try
                    xlApp.UseSystemSeparators = Start_UseSystemSeparators
                    xlApp.DecimalSeparator = Start_DecimalSeparator
                    xlApp.ThousandsSeparator = Start_ThousandsSeparator
                    xlApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
                Catch ex As Exception
                End Try
            End If
            Try
                If SessionFilename <> "" Then
                    If Fso2.FolderExists(Fso2.GetParentFolderName(SessionFilename)) Then
                        ChDir(Fso2.GetParentFolderName(SessionFilename))
                    Else
                        ChDir(Fso2.GetParentFolderName(LogFile))
                    End If
                End If
                If Not CStr(AdditionalFiles.ExcelOutputFile).ToString Like "*.xls*" Then
                    AdditionalFiles.ExcelOutputFile = CStr(AdditionalFiles.ExcelOutputFile).ToString & ".xls"
                End If
                If CStr(AdditionalFiles.ExcelOutputFile).ToString Like "*\*.xls*" Then
                    XSPg = CStr(AdditionalFiles.ExcelOutputFile).ToString
                Else
                    XSPg = CStr(IIf(CurDir() Like "*\", CurDir(), CurDir() & "\")).ToString & CStr(AdditionalFiles.ExcelOutputFile).ToString
                End If
                ' Save writes to the path given to SaveAs earlier. The book is closed and released
                ' so the later cleanup blocks do not close it again.
                xlBook.Save()
                xlBook.Close(False)
                xlBook = Nothing
                If Not IsNothing(XSPg2) AndAlso Fso2.FileExists(XSPg2) Then
                    Kill(XSPg2)
                End If
                LogStream.WriteLine("Excel Workbook Saved")
                GoTo Save_File
            Catch ex As Exception
                ' This particular interop null-reference error is reported as a version mismatch
                ' and treated as saved.
                If ex.Message = "Object reference not set to an instance of an object." And ex.Source = "Interop.Excel" Then
                    MsgBox("Incompatible SaveAs function with this version of Microsoft.Office.Interop.Excel." & vbCrLf & _
                           "Excel Version " & IIf(xlApp.Version.ToString.Trim = "9.0", "2003", "2000") & " expected, but Excel Version " & IIf(xlApp.Version.ToString.Trim = "11.0", "2003", "2000") & " detected." & vbCrLf & _
                           "Excel file may still be saved, but may not open automatically.")
                    GoTo Save_File
                End If
                ' Answering No continues without a save. Answering Yes falls through to
                ' Go_On_Esatan, which jumps back to Kill_File and tries the save again.
                If MsgBox("Error saving Excel file.  Please make sure the file is not open." & vbCrLf & "Do you wish to try and save again?", MsgBoxStyle.YesNo, "Error Saving..") = MsgBoxResult.No Then GoTo Save_File
            End Try

Go_On_Esatan:
            ' MakeExcel never changes, so only DoDataSheets decides whether the save block runs.
            If CBool(MakeExcel) And DoDataSheets Then GoTo Kill_File
Save_File:

        Catch ex As Exception
            ' Handles any failure of the run. An aborted thread cleans up and returns at once;
            ' every other error is shown, logged and marked so GetOut reports it.
            If Err.Number <> 0 Then
                ' On abort, Excel is restored and quit, and a workbook already on disk is opened
                ' unless NoOpen is set. The method then returns without passing through GetOut or
                ' Finish.
                If ex.Message = "Thread was being aborted." Then
                    If IsNothing(LogStream) = False Then
                        LogStream.WriteLine("User Aborted.")
                    End If
                    Err.Clear()
                    If IsNothing(LogStream) = False Then
                        LogStream.WriteLine("Cleaning up Interface and Closing Excel")
                    End If
                    If Not IsNothing(xlApp) Then
                        xlApp.DisplayAlerts = True
                        Try
                            xlApp.UseSystemSeparators = Start_UseSystemSeparators
                            xlApp.DecimalSeparator = Start_DecimalSeparator
                            xlApp.ThousandsSeparator = Start_ThousandsSeparator
                            xlApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
                        Catch ex4 As Exception
                        End Try
                    End If
                    If Not IsNothing(xlBook) Then
                        xlBook.Close(False)
                        xlBook = Nothing
                    End If
                    If Not IsNothing(xlApp) Then
                        xlApp.Quit()
                        xlApp = Nothing
                    End If
                    If Fso2.FileExists(XSPg) AndAlso (MainFrm.NoOpen = False) Then
                        LogStream.WriteLine("Opening TARP Generated Workbook")
                        Common.OpenInProgram(XSPg, tarpPreference.ExcelPath, "")
                    End If
                    IsRunning = False
                    _SetToMakeXL()

                    Exit Sub
                End If
                ' A failed text import is reported with a hint about write access, since the
                ' temporary CSVs are written to the output folder.
                If ex.Message Like "Excel cannot find the text file to refresh this external data range.*" Then
                    MsgBox("Error in MakeXL: " & ex.Message & vbCrLf & vbCrLf & "It is likely that you do not have write permissions to a necessary directory.")
                    If IsNothing(LogStream) = False Then LogStream.WriteLine("Error in MakeXL: " & ex.Message & vbCrLf & vbCrLf & "It is likely that you do not have write permissions to a necessary directory.")
                    ErrorEncountered = True
                Else
                    MsgBox("Error in MakeXL: " & ex.Message)
                    If IsNothing(LogStream) = False Then LogStream.WriteLine("Error in MakeXL: " & ex.Message)
                    ErrorEncountered = True
                End If
            End If
        End Try

' Reached after normal completion, after handled errors, and directly from template or workbook
' open failures.
GetOut:
        'CREATE NEW THREAD TO DISPLAY ERROR/WARNING MESSAGEBOX
        MessageBoxDialog = New Common.MsgBoxThread("")
        If WarningsEncountered Or ErrorEncountered Then
            If WarningsEncountered Then
                MessageBoxDialog = New Common.MsgBoxThread("Warnings encountered in output files during processing." & vbCrLf & "Please check log file: " & LogStream.Filename)
            End If
            ' When both flags are set, the error message replaces the warning message. Only a
            ' non-empty message starts the thread.
            If ErrorEncountered Then
                MessageBoxDialog = New Common.MsgBoxThread("Error encountered during processing." & vbCrLf & "Please check log file: " & LogFile)
            End If
            WBThread = New Thread(AddressOf MessageBoxDialog.Display)
            WBThread.IsBackground = True
            If MessageBoxDialog.Msg <> "" Then WBThread.Start()
        End If

        Application.DoEvents()
        If IsNothing(LogStream) = False Then
            LogStream.WriteLine("Cleaning up Interface and Closing Excel")
        End If
        ' Restores Excel's alerts, separators and calculation before quitting, because the
        ' settings belong to the user's Excel instance.
        If Not IsNothing(xlApp) Then
            xlApp.DisplayAlerts = True
            Try
                xlApp.UseSystemSeparators = Start_UseSystemSeparators
                xlApp.DecimalSeparator = Start_DecimalSeparator
                xlApp.ThousandsSeparator = Start_ThousandsSeparator
                xlApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            Catch ex4 As Exception
            End Try
        End If
        ' Removes the scratch template copy; Excel has already saved the workbook at its own path.
        If XSPg2 <> "" AndAlso Fso2.FileExists(XSPg2) Then
            Kill(XSPg2)
        End If
        ' Closes without saving. After a normal save xlBook is already Nothing, so this matters
        ' only for paths that skipped the save block.
        If Not IsNothing(xlBook) Then
            xlBook.Close(False)
            xlBook = Nothing
        End If
        If Not IsNothing(xlApp) Then
            xlApp.Quit()
            xlApp = Nothing
        End If
        ' Opens the finished workbook in the Excel program set in the preferences unless
        ' MainFrm.NoOpen is set.
        If Fso2.FileExists(XSPg) AndAlso (MainFrm.NoOpen = False) Then
            LogStream.WriteLine("Opening TARP Generated Workbook")
            Common.OpenInProgram(XSPg, tarpPreference.ExcelPath, "")
        End If

' Cancel checks jump straight here. This closes any open temporary CSV writer and Excel, resets
' the interface and closes the log. The log is
' deleted only when the preference asks for it and there were no errors or warnings.
Finish:

        ' Finish repeats the Excel cleanup, so a cancel that jumps here from any step still
        ' releases Excel and the temporary writer.
        If Not IsNothing(objStreamWriter) Then objStreamWriter.Close()
        If Not IsNothing(xlApp) Then
            xlApp.DisplayAlerts = True
            Try
                xlApp.UseSystemSeparators = Start_UseSystemSeparators
                xlApp.DecimalSeparator = Start_DecimalSeparator
                xlApp.ThousandsSeparator = Start_ThousandsSeparator
                xlApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            Catch ex5 As Exception
            End Try
            If Not IsNothing(xlBook) Then
                xlBook.Close(False)
                xlBook = Nothing
            End If
            xlApp.Quit()
            xlApp = Nothing
        End If
        ' An unset XSPg2 is Nothing, which compares equal to "", so no delete is attempted.
        If XSPg2 <> "" AndAlso Fso2.FileExists(XSPg2) Then
            Kill(XSPg2)
        End If
        IsRunning = False
        _SetToMakeXL()
        MainFrm.Status.Panels.Item(0).Text = ""
        MainFrm.Status.Panels.Item(1).Text = ""
        MainFrm.Status.Panels.Item(2).Text = ""
        MainFrm.Progress.Visible = False

        ' The log is closed before the optional Kill, because an open writer would keep the file
        ' in use.
        If IsNothing(LogStream) = False Then
            LogStream.WriteLine("DONE")
            LogStream.Close()
            LogStream = Nothing
            If tarpPreference.DeleteLogFile And Not (ErrorEncountered Or WarningsEncountered) Then
                Kill(LogFile)
            End If
        End If
    End Sub


End Class
