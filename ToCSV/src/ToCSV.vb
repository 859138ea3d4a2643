Imports System.IO

''' <summary>
''' Main checks a license file and then hands the raw command line to ConvertFile. ConvertFile
''' detects the input format, has the data set parse the file and writes a CSV beside it.
''' </summary>
Module ToCSV
    Public ErrorEncountered As Boolean
    ''' <summary>
    ''' ValidateLicenseFile sets this from the decrypted keyword line. TarpCover is only ever set to
    ''' True together with TarpPro.
    ''' </summary>
    Public TarpPro As Boolean = False
    Public TarpCover As Boolean
    Private AppPath As String
    Private HomePath As String

    ''' <summary>
    ''' When no license validates, End exits the process, so ConvertFile runs only after a passing
    ''' check.
    ''' </summary>
    Sub Main()

        Dim OD1 As New System.Windows.Forms.OpenFileDialog

        Dim SourceCommandLine As String = Command()
        Dim LicensePassed As Boolean
        Dim LicenseFile As String

        ' This starts True so the check block below always runs, and the file checks then
        ' overwrite it.
        LicensePassed = True


        If LicensePassed Then
            'Check if license file exists
            LicenseFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\TARP\TARP.lic")
            ' The stored license, at a fixed path under the roaming application data folder, is
            ' tried first.
            LicensePassed = IO.File.Exists(LicenseFile)

            If LicensePassed Then

                ' "-ND" is matched anywhere in the uppercased raw command line, not only as a
                ' separate switch.
                If SourceCommandLine.ToUpper.IndexOf("-ND") <> -1 Then

                    LicensePassed = ValidateLicenseFile(LicenseFile, False, True)
                Else
                    LicensePassed = ValidateLicenseFile(LicenseFile, False)
                End If

                ' When the stored file fails, the user is asked for another one. Cancelling leaves
                ' FileName empty, so the existence test below fails and the run ends.
                If LicensePassed = False Then
                    OD1.Title = "The current TARP.lic file is invalid...Please specify valid License file"
                    OD1.Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
                    OD1.FilterIndex = 2
                    OD1.FileName = ""
                    OD1.ShowDialog()
                    LicenseFile = OD1.FileName
                    'Raise Licens file selection dialog

                End If
            Else
                OD1.Title = "Please specify valid License file"
                OD1.Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
                OD1.FilterIndex = 2
                OD1.FileName = ""
                OD1.ShowDialog()
                LicenseFile = OD1.FileName
                'Raise Licens file selection dialog
            End If

            ' This second chance applies both when the stored file was missing and when it was
            ' invalid. The picked file is validated the same way and, if it passes, copied over
            ' the stored path with overwrite on, so later runs accept it at the first step.
            If LicensePassed = False Then
                'Check if license file exists
                LicensePassed = IO.File.Exists(LicenseFile)

                If LicensePassed Then
                    If SourceCommandLine.ToUpper.IndexOf("-ND") <> -1 Then

                        LicensePassed = ValidateLicenseFile(LicenseFile, False, True)
                    Else
                        LicensePassed = ValidateLicenseFile(LicenseFile, False)
                    End If
                    If LicensePassed Then
                        'Copy LicenseFile to the application data folder
                        IO.File.Copy(LicenseFile, IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\TARP\TARP.lic"), True)

                    End If
                End If
            End If

        End If


        ' End stops the whole process here, so no conversion happens.
        If LicensePassed = False Then
            Console.WriteLine("This function is only avaiable for licensed installations of TARP")
            Console.WriteLine("Please contact Northwind Analysis Group at support@vendor.example for a license file")
            End
        End If

        ' Command() is passed unchanged, and ConvertFile does its own trimming, uppercasing and
        ' quote removal.
        ConvertFile(Command())
    End Sub

    ''' <summary>
    ''' The work behind the license check: converts the output file that CommandLine names.
    ''' </summary>
    Public Sub ConvertFile(ByVal CommandLine As String)
        Dim FSO2 As New Common.FSO2
        Dim lngID As Long
        Dim strLine As String
        Dim j As Integer
        Dim s As IO.StreamWriter

        Dim SourceCommandLine As String
        Dim SourceParameter As String

        ' Uppercasing applies to the whole line, so the source path and the derived CSV name are
        ' uppercased as well.
        SourceCommandLine = CommandLine.ToString.Trim.ToUpper


        ' Removing quotes lets a quoted path through, but the split below still happens at the
        ' first space.
        SourceCommandLine = SourceCommandLine.Replace("""", "")

        If SourceCommandLine.Trim = "" Then
            Console.WriteLine("TOCSV.EXE")
            Console.WriteLine("-------------------------------------------------------")
            Console.WriteLine("No Input File or Format Specified")
            Console.WriteLine("Usage: ToCSV.exe -parameter filename")
            Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
            Console.WriteLine("       filename = Valid output file including path")
            Console.WriteLine("-------------------------------------------------------")

        ElseIf SourceCommandLine.Trim = "/?" Or SourceCommandLine.Trim = "-?" Or SourceCommandLine.Trim = "/H" Or SourceCommandLine.Trim = "-H" Or SourceCommandLine.Trim = "/HELP" Or SourceCommandLine.Trim = "-HELP" Then
            Console.WriteLine("TOCSV.EXE")
            Console.WriteLine("-------------------------------------------------------")
            Console.WriteLine("Usage: ToCSV.exe -parameter filename")
            Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
            Console.WriteLine("       filename = Valid output file including path")
            Console.WriteLine("-------------------------------------------------------")

        Else

            ' Each call builds a fresh data set, so nothing carries over between conversions.
            Dim s1 As New tarpDataSet
            With s1
                ' The parameter is the text before the first space. For example, "-QS
                ' C:\RUNS\CASE1.OUT" gives "-QS", which becomes "QS" once the dash is removed.
                If SourceCommandLine.IndexOf(" ") = -1 Then SourceParameter = SourceCommandLine Else SourceParameter = SourceCommandLine.Substring(0, SourceCommandLine.IndexOf(" "))
                ' Only a leading "-" is removed, so a "/T" style switch stays "/T" and the Select
                ' below rejects it.
                If SourceParameter.Substring(0, 1) = "-" Then SourceParameter = SourceParameter.Substring(1)

                Select Case SourceParameter
                    Case "T", "Q", "QS", "QE", "QA", "QI", "QR", "Q""", "G", "GL", "GR", "C"
                        Console.WriteLine("SourceParameter:" & SourceParameter)
                    Case Else
                        Console.WriteLine("SourceParameter:" & SourceParameter & " not recognized")
                        Exit Sub
                End Select

                ' Everything after the first space is the path. With no space, IndexOf returns -1,
                ' so Substring(0) makes the whole line the path as well.
                .SourceFile = SourceCommandLine.Substring(SourceCommandLine.IndexOf(" ") + 1).Trim

                If (FSO2.FileExists(.SourceFile)) Then
                    Console.WriteLine("SourceFile:" & .SourceFile)
                    .SheetName = "Temp"
                    ' The first lines are read only to recognise, from its banner text, the
                    ' program that wrote the file.
                    Dim s2 As New IO.StreamReader(.SourceFile)
                    j = 1
                    While True
                        strLine = s2.ReadLine()
                        If IsNothing(strLine) Then
                            Exit While
                        End If

                        ' Each branch sets SourceFormat and a default SourceParameter, and the
                        ' scan stops at the first match. The Like ... = False guards skip a branch
                        ' when SourceFormat already holds a variant of that format.
                        If strLine Like "*EUROPEAN  SPACE  AGENCY*" And .SourceFormat Like "ESA*" = False Then
                            .SourceFormat = "ESABLK"
                            .SourceParameter = "T"
                            Exit While
                        ElseIf Trim(strLine) Like "*'85 (SINDA '85)*" And .SourceFormat Like "SINDA85*" = False Then
                            .SourceFormat = "SINDA85"
                            .SourceParameter = "T"
                            Exit While
                        ElseIf Trim(strLine) Like "*Cullimore and Ring Technologies, Inc.*" And .SourceFormat Like "SINDA85*" = False Then
                            .SourceFormat = "SINDA85"
                            .SourceParameter = "T"
                            Exit While
                        ElseIf (strLine Like "*J.D.GASKI SINDA/G*" _
                          Or strLine Like "*GASKI SINDA/G*") And .SourceFormat Like "SINDA/G*" = False Then
                            .SourceFormat = "SINDA/G"
                            .SourceParameter = "T"
                            Exit While
                        ElseIf Trim(strLine) Like "-99999*" And .SourceFormat Like "TMG-T*" = False _
                          And .SourceFormat Like "TMG-Q QNODEF*" = False Then
                            .SourceFormat = "TMG"
                            .SourceParameter = "T"
                            Exit While
                        ElseIf Trim(strLine) Like "Options for run:*" And .SourceFormat Like "TMG-G*" = False _
                          And .SourceFormat Like "TMG-Q REPF*" = False Then
                            .SourceFormat = "TMG"
                            .SourceParameter = "G"
                            Exit While
                        ElseIf Trim(strLine) Like "TAK*" And .SourceFormat Like "TAK-*" = False Then
                            .SourceFormat = "TAK"
                            .SourceParameter = "T"
                            Exit While
                        ElseIf Trim(strLine) = "C ***************** HEATRATE ARRAY DATA *****************" And .SourceFormat Like "TSS-*" = False Then
                            .SourceFormat = "TSS"
                            .SourceParameter = "Q"
                            Exit While
                        End If

                        ' At most 500 lines are examined. A file with no recognised banner leaves
                        ' SourceFormat as the data set initialised it.
                        j += 1
                        If j > 500 Then
                            Exit While
                        End If
                    End While

                    s2.Close()

                    ' The command-line parameter replaces the one the banner scan chose, so only
                    ' SourceFormat survives from the scan.
                    .SourceParameter = SourceParameter
                    Console.WriteLine("Reading File " & .SourceFile & "...")
                    ' This fills the data set, and the header and rows below read NoTimesteps,
                    ' TimeSteps, NoNodes, NodeList and CSVData from it.
                    .GetCSVData()
                    ' The CSV path is the parent folder, a backslash, the base name and ".csv".
                    ' When there is no parent folder, the name is relative to the current
                    ' directory.
                    If FSO2.GetParentFolderName(.SourceFile) = "" Then
                        Console.WriteLine(FSO2.GetBaseName(.SourceFile) & ".csv...")
                        s = New IO.StreamWriter(FSO2.GetBaseName(.SourceFile) & ".csv")
                    Else
                        Console.WriteLine(FSO2.GetParentFolderName(.SourceFile) & "\" & FSO2.GetBaseName(.SourceFile) & ".csv...")
                        s = New IO.StreamWriter(FSO2.GetParentFolderName(.SourceFile) & "\" & FSO2.GetBaseName(.SourceFile) & ".csv")
                    End If

                    If Not IsNothing(s) Then
                        ' The first header cell is "Cond#" for the G parameter and "Node#"
                        ' otherwise, followed by one column per time step.
                        strLine = "Node#"
                        If .SourceParameter = "G" Then
                            strLine = "Cond#"
                        End If
                        For lngID = 0 To s1.NoTimesteps - 1
                            strLine = strLine & "," & s1.TimeSteps(lngID).ToString
                        Next
                        s.WriteLine(strLine)
                        ' Each row is the node label, a comma, then that node's CSVData entry
                        ' written as a single string.
                        For lngID = 0 To s1.NoNodes - 1
                            s.WriteLine(s1.NodeList(lngID) & "," & s1.CSVData(lngID))
                        Next
                        s.Close()
                    Else
                        Console.WriteLine("Error opening text stream")
                    End If

                    Console.WriteLine("Done")

                Else
                    ' This prints the uppercased, quote-free command line so the user sees the
                    ' exact path that was looked for.
                    Console.WriteLine("TOCSV.EXE")
                    Console.WriteLine("-------------------------------------------------------")
                    Console.WriteLine("Input File not found")
                    Console.WriteLine(SourceCommandLine)
                    Console.WriteLine("Usage: ToCSV.exe -parameter filename")
                    Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
                    Console.WriteLine("       filename = Valid output file including path")
                    Console.WriteLine("-------------------------------------------------------")
                End If

            End With
        End If


    End Sub

    ''' <summary>
    ''' This returns True only when the file decodes to a known layout with every field present, the
    ''' license type is one of the two accepted values, the end date parses and, for a stand-alone
    ''' license, the application runs from this machine. Before a normal return it also sets TarpPro
    ''' and TarpCover.
    ''' </summary>
    Public Function ValidateLicenseFile(ByVal LicenseFile As String, Optional ByVal PrintInfo As Boolean = False, Optional ByVal DisplayNearEndDateWarning As Boolean = True) As Boolean
        Dim intFileNum As Long
        Dim ComputerName As String
        Dim strEndDate As String
        Dim FSO2 As New Common.FSO2
        Dim FileLine As Long
        Dim Line As String
        Dim Disk As System.IO.DriveInfo
        Dim strLicenseVersion As String
        Dim ErrorCount As Byte
        Dim LicenseVersion, RS As String
        Dim NumberofLines As Byte
        Dim tstamp1 As Date
        Dim Keyword As String
        Dim ValidateApp As Boolean

        On Error GoTo Validate_license_file_err

        If Not FSO2.FileExists(LicenseFile) Then
            MsgBox("License file not found...Opening in Demo Mode.")
            ValidateLicenseFile = False
            Exit Function
        End If

        ' The file is opened in binary mode so that ReadBinaryLine can pull bytes and split lines
        ' on CR LF itself.
        intFileNum = FreeFile()
        FileOpen(intFileNum, LicenseFile, OpenMode.Binary)
        Line = ReadBinaryLine(intFileNum)
        LicenseVersion = Common.DecryptStr(Line, "LICENSE_KEY_V1")
        If LicenseVersion = "TARP v2.x" Then
            NumberofLines = 5
            Line = ReadBinaryLine(intFileNum)
        Else
            LicenseVersion = "TARP v1.x"
            NumberofLines = 4
            Keyword = ""
        End If

        For FileLine = 1 To NumberofLines
            If FileLine <> 1 Then Line = ReadBinaryLine(intFileNum)

            ' Running out before the last data line fails the check, but the last line may end
            ' without CR LF.
            If FileLine < NumberofLines And EOF(intFileNum) Then
                MsgBox("Premature end of License file reached...Please contact Technical Supoprt at support@vendor.example")
                ValidateLicenseFile = False
                Exit Function
            End If
            ' Each data line is decrypted with its own key. The code keeps the computer name, end
            ' date, license type and, for v2, the edition keyword.
            Select Case FileLine
                Case 1
                    If LicenseVersion = "TARP v1.x" Then
                        ComputerName = Common.DecryptStr(Line, "LICENSE_KEY_V1")
                    End If
                    ' For v2, two reserved names are recognised under the first key, and any other
                    ' value is decrypted again with the second key.
                    If LicenseVersion = "TARP v2.x" And Common.DecryptStr(Line, "LICENSE_KEY_V1") = "GENERAL" Then
                        ComputerName = "GENERAL"
                    ElseIf LicenseVersion = "TARP v2.x" And Common.DecryptStr(Line, "LICENSE_KEY_V1") = "GOVERNMENT" Then
                        ComputerName = "GOVERNMENT"
                    Else
                        If LicenseVersion = "TARP v2.x" Then
                            ComputerName = Common.DecryptStr(Line, "LICENSE_KEY_V2")
                        End If
                    End If
                Case 2
                    If LicenseVersion = "TARP v1.x" Then
                        strEndDate = Common.DecryptStr(Line, "LICENSE_KEY_V1")
                    End If
                    If LicenseVersion = "TARP v2.x" Then
                        strEndDate = Common.DecryptStr(Line, "LICENSE_KEY_V2")
                    End If
                Case 3
                    If LicenseVersion = "TARP v1.x" Then
                        ' The key for the license type line is built from earlier fields: the
                        ' uppercased computer name for v1, or that name followed by the decrypted
                        ' end date for v2. This line therefore depends on both lines before it.
                        strLicenseVersion = Common.DecryptStr(Line, UCase(ComputerName))
                    End If
                    If LicenseVersion = "TARP v2.x" Then
                        strLicenseVersion = Common.DecryptStr(Line, UCase(ComputerName) & strEndDate)
                    End If
                Case 4
                    If LicenseVersion = "TARP v1.x" Then
                        Line = Common.DecryptStr(Line, "LICENSE_KEY_V1")
                    End If
                    If LicenseVersion = "TARP v2.x" Then
                        Keyword = Common.DecryptStr(Line, "LICENSE_KEY_V2")
                    End If
                Case 5
                    If LicenseVersion = "TARP v2.x" Then
                        Line = Common.DecryptStr(Line, "LICENSE_KEY_V2")
                    End If
            End Select
        Next

        FileClose(intFileNum)

        ' Each required field is checked in turn, and a missing one shows a message and returns
        ' False.
        If IsNothing(ComputerName) Then
            MsgBox("Computer name could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        If IsNothing(strEndDate) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        If IsNothing(strLicenseVersion) Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        ' Only the two known license types are accepted, and any other decrypted text is reported
        ' as unreadable.
        If Not (strLicenseVersion = "Stand-Alone Version" Or strLicenseVersion = "Network Version") Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        ValidateApp = True

        ' A trailing "-DATE" is cut off before the date test. For "ABC-DATE", InStr returns 4, so
        ' Mid keeps 3 characters, giving "ABC".
        If strEndDate.ToString Like "*[-]DATE" Then strEndDate = Mid(strEndDate, 1, InStr(1, strEndDate, "-DATE", CompareMethod.Text) - 1)

        If Not IsDate(strEndDate) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        ' The computer name comparison ignores case and applies only to stand-alone licenses.
        If (strLicenseVersion = "Stand-Alone Version") And UCase(ComputerName) <> UCase(Environ("COMPUTERNAME")) Then
            MsgBox("Computer name does not match current machine." & vbCrLf & "Please contact Technical Support at support@vendor.example" & vbCrLf & "Opening TARP in Demo Mode")
            ValidateApp = False
        End If

        ' If the license has not expired, a warning appears when 28 days or fewer remain. For
        ' example, 10 days left gives a DateDiff of 10 and shows the message unless
        ' DisplayNearEndDateWarning is False.
        If Now > CDate(strEndDate) Then
            MsgBox("License has expired.  Please contact Northwind Analysis Group at support@vendor.example" & vbCrLf & "Opening TARP in Demo Mode")
            ValidateApp = False
        Else
            If DateDiff("d", Now, CDate(strEndDate)) <= 28 And DisplayNearEndDateWarning Then
                MsgBox("Within last 4 weeks of valid license." & vbCrLf & "Please contact Technical Support at support@vendor.example")
            End If
        End If

        ' Here ValidateApp starts False and becomes True only when the application folder is on a
        ' local fixed drive or on a UNC share named after this computer.
        If strLicenseVersion = "Stand-Alone Version" Then
            ValidateApp = False
            For Each Disk In FSO2.Drives
                If Disk.DriveType = IO.DriveType.Network Then
                    MsgBox("Mapped Drives not supported")
                    ValidateApp = False
                ElseIf Disk.DriveType = IO.DriveType.Fixed Then

                    ' For example, a base directory of "C:\APP\" and a fixed drive "C:\" give the
                    ' pattern "C:*", which matches. Each mapped network drive shows its own
                    ' message but does not prevent a later fixed-drive match.
                    If AppDomain.CurrentDomain.BaseDirectory Like Disk.Name.Substring(0, 1) & ":*" Then
                        ValidateApp = True
                    End If
                ElseIf Disk.DriveType = IO.DriveType.CDRom Or Disk.DriveType = IO.DriveType.Removable Then
                End If
            Next

            ' A UNC base path is accepted when it starts with \\ followed by this machine's
            ' COMPUTERNAME.
            If UCase(AppDomain.CurrentDomain.BaseDirectory) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then ValidateApp = True

            If ValidateApp = False Then
                MsgBox("The application path is not resident on this computer." & vbCrLf & "TARP must be installed on a local machine.")
                ValidateLicenseFile = False
                Exit Function
            End If
        End If

        ' Both edition flags are reset before being set, so a v1 file, whose keyword stays empty,
        ' leaves both False.
        TarpPro = False
        TarpCover = False
        If Keyword = "TARP Pro Version" Then TarpPro = True
        If Keyword = "CoVER+TARP Pro Version" Then
            TarpPro = True
            TarpCover = True
        End If

        ' PrintInfo shows a summary of the decoded fields, with the edition label checking
        ' TarpCover first and then TarpPro.
        If PrintInfo Then
            MsgBox("App Path: " & AppDomain.CurrentDomain.BaseDirectory & vbCrLf & _
                           "Computer: " & ComputerName & vbCrLf & _
                           "License : " & strLicenseVersion & vbCrLf & _
                           "Version : " & IIf(TarpCover, "CoVER+Tarp Pro", IIf(TarpPro, "TARP Pro", "TARP")) & vbCrLf & _
                            "End Date: " & strEndDate)
        End If

        ValidateLicenseFile = ValidateApp
        Exit Function
' Any runtime error retries the failing statement after a two-second busy wait. After ten errors
' in one call, the file is closed and False is returned.
Validate_license_file_err:
        If ErrorCount < 10 Then
            tstamp1 = Now
            Do While DateDiff(DateInterval.Second, tstamp1, Now) < 2
            Loop
            ErrorCount = ErrorCount + 1
            Resume
        Else
            MsgBox("Error in validate_license_file." & vbCrLf & "Please contact Northwind Analysis Group at support@vendor.example")
            FileClose(intFileNum)
            ValidateLicenseFile = False
            Exit Function
        End If
        Stop
        Resume


    End Function

    ''' <summary>
    ''' This reads one line from a file opened in binary mode, one byte at a time from the current
    ''' position, so successive calls return successive lines.
    ''' </summary>
    Public Function ReadBinaryLine(ByVal FileSpec As Integer) As String
        Dim MyByte As Byte
        Dim Line As String

        Line = ""
        Do While True
            FileGet(FileSpec, MyByte)
            Line = Line & Chr(MyByte)
            ' The line ends at CR LF, which is removed, so bytes A, B, 13, 10 give "AB". At end of
            ' file, the text read so far is returned unchanged.
            If Line Like "*" & Chr(13) & Chr(10) Then
                Line = Mid(Line, 1, Len(Line) - 2)
                Exit Do
            ElseIf EOF(FileSpec) Then
                Exit Do
            End If
        Loop

        ReadBinaryLine = Line

    End Function

End Module
