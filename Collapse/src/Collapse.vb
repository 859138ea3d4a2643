Imports Common
Module Collapse
    ''' <summary>
    ''' ValidateLicenseFile sets TarpPro and TarpCover from the decrypted edition record. It resets
    ''' both to False first, so each call that gets that far reflects only the current license file.
    ''' </summary>
    Public TarpPro As Boolean = False
    Public TarpCover As Boolean = False
    ''' <summary>
    ''' Set to True only by CollapseFile's error handler, just before it copies the backup back over
    ''' the input file.
    ''' </summary>
    Public ErrorEncountered As Boolean
    Dim AppPath As String, HomePath As String
    ''' <summary>
    ''' Main validates the license stored under the user's ApplicationData folder. If that license
    ''' is missing or invalid, it asks for another file, validates it and copies it over the stored
    ''' one when it passes. CollapseFile is reached only when one of these checks returns True.
    ''' </summary>
    Sub Main()
        Dim Arguement As String = ""
        Dim OpenFile As OpenFileDialog
        Dim License As Boolean
        Dim my_title As String
        OpenFile = New OpenFileDialog
        ' This is where the accepted license is kept, so later runs pass the first check without
        ' prompting.
        my_title = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\TARP\TARP.lic")
        If System.IO.File.Exists(my_title) Then
            If Arguement.ToUpper.IndexOf("-ND") <> -1 Then
                License = ValidateLicenseFile(my_title, False, True)
            Else
                License = ValidateLicenseFile(my_title, False, True)
            End If
            ' The stored license failed. The file picked in the dialog replaces my_title so that
            ' the second check below validates it.
            If License = False Then
                OpenFile.Title = "The current TARP.lic file is invalid...Please specify valid License file"
                OpenFile.Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
                OpenFile.FilterIndex = 2
                OpenFile.FileName = ""
                OpenFile.ShowDialog()
                my_title = OpenFile.FileName
            End If
        Else
            OpenFile.Title = "Please specify valid License file"
            OpenFile.Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
            OpenFile.FilterIndex = 2
            OpenFile.FileName = ""
            OpenFile.ShowDialog()
            my_title = OpenFile.FileName
        End If
        ' License is False here both when the stored file failed and when none existed. A
        ' cancelled dialog leaves FileName empty, so File.Exists fails and License stays False.
        If License = False Then
            If System.IO.File.Exists(my_title) Then
                If Arguement.ToUpper.IndexOf("-ND") <> -1 Then
                    License = ValidateLicenseFile(my_title, False, True)
                Else
                    License = ValidateLicenseFile(my_title, False, True)
                End If
                If License Then
                    ' Overwrite is True so a newly validated file replaces the invalid stored
                    ' copy.
                    System.IO.File.Copy(my_title, System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\TARP\TARP.lic"), True)
                Else
                    MsgBox("Opening TARP in Demo Mode")
                End If
            End If
        End If
        ' End stops the process at once, so CollapseFile never runs without a license that
        ' validated.
        If License = False Then
            Console.WriteLine("This function is only avaiable for licensed installations of TARP")
            Console.WriteLine("Please contact Northwind Engineering at support@vendor.example for a license file")
            End
        End If
        ' Command() returns everything after the program name as one string, so a path containing
        ' spaces arrives whole. CollapseFile strips the quotes.
        CollapseFile(Command())
    End Sub
    ''' <summary>
    ''' The work behind the license check: collapses the file that CommandLine names.
    ''' </summary>
    Public Sub CollapseFile(ByVal CommandLine As String)
        ' CollapseFile reverses an include expansion. Its input is a file in which included files
        ' were pasted between Begin and End marker lines. It rewrites the top-level file with each
        ' include directive restored and writes each pasted block back out to its own include
        ' file.
        Dim SafeFSO As New FSO2, Arguement As String = ""
        Dim IncludeFile As String
        On Error GoTo CleanUp
        ' The path is upper-cased and quotes are removed. Later comparisons and Like patterns work
        ' on this form.
        Arguement = CommandLine.ToString.Trim.ToUpper
        Arguement = Arguement.Replace(Chr(34), "")
        If Arguement.Trim = "" Then
            Console.WriteLine("COLLAPSE.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("No Input File or Format Specified")
            Console.WriteLine("Usage: Collapse.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        ElseIf Arguement.Trim = "/?" Or Arguement.Trim = "-?" Or Arguement.Trim = "/H" Or Arguement.Trim = "-H" Or Arguement.Trim = "/HELP" Or Arguement.Trim = "-HELP" Then
            Console.WriteLine("COLLAPSE.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("Usage: Collapse.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If
        On Error GoTo CleanUp
        Dim I As Long, InputFileLine As String, original_file As String
        Dim CurrentTarpFormat As String = ""
        Dim destination As String = Arguement.Replace(Chr(34), "").Trim
        If SafeFSO.FileExists(destination) = False Then
            Console.WriteLine("COLLAPSE.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("Input File not found: " & destination)
            Console.WriteLine("Usage: Collapse.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If
        ' The backup sits beside the input file and is named from its base name plus .orig.bak.
        ' When no parent folder is returned, the name is relative to the current directory.
        If SafeFSO.GetParentFolderName(destination) = "" Then
            original_file = SafeFSO.GetBaseName(destination) & ".orig.bak"
        Else
            original_file = SafeFSO.GetParentFolderName(destination) & "\" & SafeFSO.GetBaseName(Arguement) & ".orig.bak"
        End If
        ' The expanded content is copied to the backup first. Reading comes from the backup while
        ' destination is rewritten from scratch, and the error handler copies the backup back.
        SafeFSO.CopyFile(Arguement, original_file, True)
        ' Changing to the backup's folder makes relative names resolve against the input file's
        ' location.
        ChDir(SafeFSO.GetParentFolderName(original_file))
        ' The arrays have slots 0 to 10. OutputIndex moves up one slot per nested Begin marker and
        ' down one per End marker. Only slot 0 of the readers is ever opened.
        Dim IS_C(10) As System.IO.StreamReader, OS_B(10) As System.IO.StreamWriter
        Dim InputIndex As Byte = 0, OutputIndex As Byte = 0
        IS_C(InputIndex) = New System.IO.StreamReader(original_file)
        OS_B(OutputIndex) = New System.IO.StreamWriter(destination)
        Do
            '----------------------------------------
            ' Look for TARP CommandFormat Type
            '----------------------------------------
            InputFileLine = IS_C(InputIndex).ReadLine
            ' [*] in a Like pattern matches a literal asterisk. The first line that begins "C
            ' ***TARP*** $ADD" or "$INCLUDE" sets the format once, and so does one with "INCLUDE"
            ' or "INSERT".
            If CurrentTarpFormat = "" And IsNothing(InputFileLine) = False Then
                If (InputFileLine.Trim Like "C [*][*][*]TARP[*][*][*] $ADD*") Or (InputFileLine.Trim Like "C [*][*][*]TARP[*][*][*] $INCLUDE*") Then
                    CurrentTarpFormat = "SINDA/G"
                ElseIf (InputFileLine.Trim Like "C [*][*][*]TARP[*][*][*] INCLUDE*") Or (InputFileLine.Trim Like "C [*][*][*]TARP[*][*][*] INSERT*") Then
                    CurrentTarpFormat = "SINDA85"
                End If
            End If
            '----------------------------------------
            ' End of Check
            '----------------------------------------
            If IsNothing(InputFileLine) Then
                ' ReadLine returns Nothing at end of stream. The only reader is slot 0, so this is
                ' the loop's exit.
                If InputIndex = 0 Then
                    Exit Do
                End If
            ElseIf InputFileLine = "C ***TARP*** | End Included File Expansion... | Do Not Remove This Line" Then
                ' The End marker finishes the current include file. Closing it flushes its writer,
                ' and output returns to the enclosing file.
                OS_B(OutputIndex).Close()
                OutputIndex -= 1
            ElseIf InputFileLine = "C ***TARP*** | Begin Included File Expansion... | Do Not Remove This Line" Then
                ' The two lines after the Begin marker are skipped, and the third holds the
                ' original directive behind a 12-character prefix. For example, "C ***TARP***
                ' $INCLUDE sub.inp" becomes "$INCLUDE sub.inp".
                InputFileLine = IS_C(InputIndex).ReadLine
                InputFileLine = IS_C(InputIndex).ReadLine
                InputFileLine = IS_C(InputIndex).ReadLine
                InputFileLine = InputFileLine.Substring(12).Trim
                ' The patterns are tested on the upper-cased text but the substring is cut from
                ' the original text. Upper-casing keeps the length, so the offsets match. For
                ' "$INCLUDE sub.inp", Substring(8) gives " sub.inp", which trims to "sub.inp".
                If InputFileLine.ToUpper.Trim Like "$ADD*" Then
                    IncludeFile = InputFileLine.Substring(4).Trim
                ElseIf InputFileLine.ToUpper.Trim Like "$INCLUDE*" Then
                    IncludeFile = InputFileLine.Substring(8).Trim
                ElseIf InputFileLine.ToUpper.Trim Like "INCLUDE*" Then
                    IncludeFile = InputFileLine.Substring(7).Trim
                ElseIf InputFileLine.ToUpper.Trim Like "INSERT*" Then
                    IncludeFile = InputFileLine.Substring(6).Trim
                End If
                Console.WriteLine("Collapsing Included file " & IncludeFile & "...")
                ' The directive goes back into the parent output, so the collapsed file references
                ' the include file again instead of holding its text.
                OS_B(OutputIndex).WriteLine(InputFileLine)
                OutputIndex += 1
                ' Paths starting with a drive letter and a colon are used as written. Any other
                ' name is joined to the folder of the input file.
                If (IncludeFile Like "[a-z]:\*") Or (IncludeFile Like "[A-Z]:\*") Or (IncludeFile Like "[a-z]:/*") Or (IncludeFile Like "[A-Z]:/*") Then

                Else
                    IncludeFile = SafeFSO.GetParentFolderName(destination) & "\" & IncludeFile
                End If
                ' A new StreamWriter replaces the include file's contents with the lines read up
                ' to the matching End marker.
                OS_B(OutputIndex) = New System.IO.StreamWriter(IncludeFile)
            Else
                ' The length test comes first because Substring(0, 12) throws on shorter lines.
                ' Lines starting with the 12-character marker prefix are dropped, and every other
                ' line goes to the current output.
                If InputFileLine.Length < 12 Then
                    OS_B(OutputIndex).WriteLine(InputFileLine)
                ElseIf InputFileLine.Substring(0, 12) = "C ***TARP***" Then
                Else
                    OS_B(OutputIndex).WriteLine(InputFileLine)
                End If
            End If
        Loop
        ' After a balanced run every Begin marker has met its End marker, so both indexes are back
        ' at zero.
        If InputIndex <> 0 Then
            MsgBox("Stream Input Index is not Zero at end of all files")
            Stop
        End If
        If OutputIndex <> 0 Then
            MsgBox("Stream Output Index is not Zero at end of all files")
            Stop
        End If
        ' Closing slot 0 flushes the rewritten top-level file and releases the backup.
        IS_C(0).Close()
        OS_B(0).Close()
        Exit Sub
CleanUp:
        '----------------------------------------
        ' OnError code
        '----------------------------------------
        ErrorEncountered = True
        ' Every reader and writer still open is closed first, so the backup and input files are
        ' not held open when the backup is copied back over destination.
        Console.WriteLine("Error encountered...Restoring original files")
        For I = 0 To IS_C.GetUpperBound(0)
            If IsNothing(IS_C(I)) = False Then
                IS_C(I).Close()
            End If
        Next I
        For I = 0 To OS_B.GetUpperBound(0)
            If IsNothing(OS_B(I)) = False Then
                OS_B(I).Close()
            End If
        Next I
        SafeFSO.CopyFile(original_file, destination, True)
        Exit Sub
        Resume
    End Sub
    ''' <summary>
    ''' ValidateLicenseFile returns True when the license is accepted. It reads the license file
    ''' byte by byte as CR LF separated records, decrypts each record with DecryptStr, checks the
    ''' computer name, version, end date and install location, and sets the edition flags. Each
    ''' rejection shows a message box and returns False.
    ''' </summary>
    Public Function ValidateLicenseFile(ByVal LicenseFile As String, Optional ByVal PrintInfo As Boolean = False, Optional ByVal DisplayNearEndDateWarning As Boolean = True) As Boolean
        Dim fso As New FSO2
        Dim fn As Long, line_index As Long, err_ctr As Byte = 0
        On Error GoTo CleanUp
        If fso.FileExists(LicenseFile) = False Then
            MsgBox("License file not found...Opening in Demo Mode.")
            ValidateLicenseFile = False
            Exit Function
        End If
        ' FreeFile gives an unused file number. Binary mode lets ReadBinaryLine pull single bytes
        ' with FileGet.
        fn = FreeFile()
        FileOpen(fn, LicenseFile, OpenMode.Binary)
        Dim Computer As String, EndDate As String, Version As String, Edition As String
        Dim drive As System.IO.DriveInfo, InputStr As String
        Dim LicenseFileName As String, Company As String
        Dim StopDate As Date
        Dim NumRecords As Byte
        InputStr = ReadBinaryLine(fn)
        ' The first record decides the layout. If it decrypts to the v2 label, five records follow
        ' and the next line is read as record 1. Otherwise the line already read is record 1 of a
        ' four-record v1 file.
        LicenseFileName = DecryptStr(InputStr, "<LICENSE_KEY_1>")
        If LicenseFileName = "TARP v2.x" Then
            Company = LicenseFileName
            NumRecords = 5
            InputStr = ReadBinaryLine(fn)
        Else
            Company = "TARP v1.x"
            NumRecords = 4
            Edition = ""
        End If
        For line_index = 1 To NumRecords
            ' Record 1 reuses the line already in InputStr, and each later record reads a new
            ' line.
            If line_index <> 1 Then InputStr = ReadBinaryLine(fn)
            ' Reaching end of file before the last record rejects the license. For a five-record
            ' file, EOF after record 3 stops here.
            If line_index < NumRecords And EOF(fn) Then
                MsgBox("Premature end of License file reached...Please contact Technical Supoprt at support@vendor.example")
                ValidateLicenseFile = False
                Exit Function
            End If
            Select Case line_index
                Case 1
                    If Company = "TARP v1.x" Then Computer = DecryptStr(InputStr, "<LICENSE_KEY_1>")
                    ' In v2 files, a computer record that decrypts to GENERAL or GOVERNMENT under
                    ' the first key is kept as is. Any other computer record is decrypted again
                    ' with the second key.
                    If Company = "TARP v2.x" And DecryptStr(InputStr, "<LICENSE_KEY_1>") = "GENERAL" Then
                        Computer = "GENERAL"
                    ElseIf Company = "TARP v2.x" And DecryptStr(InputStr, "<LICENSE_KEY_1>") = "GOVERNMENT" Then
                        Computer = "GOVERNMENT"
                    Else
                        If Company = "TARP v2.x" Then Computer = DecryptStr(InputStr, "<LICENSE_KEY_2>")
                    End If
                Case 2
                    If Company = "TARP v1.x" Then
                        EndDate = DecryptStr(InputStr, "<LICENSE_KEY_1>")
                    End If
                    If Company = "TARP v2.x" Then
                        EndDate = DecryptStr(InputStr, "<LICENSE_KEY_2>")
                    End If
                Case 3
                    If Company = "TARP v1.x" Then
                        ' The version key is built from the decoded computer name, and for v2 also
                        ' from the end date. Records 1 and 2 must therefore be decoded before
                        ' record 3.
                        Version = DecryptStr(InputStr, UCase(Computer))
                    End If
                    If Company = "TARP v2.x" Then
                        Version = DecryptStr(InputStr, UCase(Computer) & EndDate)
                    End If
                Case 4
                    If Company = "TARP v1.x" Then
                        InputStr = DecryptStr(InputStr, "<LICENSE_KEY_1>")
                    End If
                    If Company = "TARP v2.x" Then
                        Edition = DecryptStr(InputStr, "<LICENSE_KEY_2>")
                    End If
                Case 5
                    If Company = "TARP v2.x" Then
                        InputStr = DecryptStr(InputStr, "<LICENSE_KEY_2>")
                    End If
            End Select
        Next
        FileClose(fn)
        '----------------------------------------
        ' Check for read errors
        '----------------------------------------
        If IsNothing(Computer) Then
            MsgBox("Computer name could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        If IsNothing(EndDate) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        If IsNothing(Version) Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        ' Only these two version strings pass. Anything else means the record decrypted to
        ' something unexpected.
        If Version = "Stand-Alone Version" Or Version = "Network Version" Then
        Else
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        '----------------------------------------
        ' Do validation
        '----------------------------------------
        ValidateLicenseFile = True
        ' An end date ending in "-DATE" keeps only the part before that suffix, so "X-DATE"
        ' becomes "X" before IsDate tests it.
        If EndDate.ToString Like "*[-]DATE" Then EndDate = Mid(EndDate, 1, InStr(1, EndDate, "-DATE", CompareMethod.Text) - 1)
        If IsDate(EndDate) = False Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        ' Stand-alone licenses must name this machine. The comparison is case-insensitive because
        ' both sides are upper-cased.
        If Version = "Stand-Alone Version" And UCase(Computer) <> UCase(Environ("COMPUTERNAME")) Then
            MsgBox("Computer name does not match current machine." & vbCrLf & "Please contact Technical Support at support@vendor.example" & vbCrLf & "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        End If
        If Now() > CDate(EndDate) Then
            MsgBox("License has expired.  Please contact Northwind Engineering at support@vendor.example" & vbCrLf & "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        ElseIf DateDiff("d", Now(), CDate(EndDate)) <= 28 And (DisplayNearEndDateWarning = True) Then
            MsgBox("Within last 4 weeks of valid license." & vbCrLf & "Please contact Technical Support at support@vendor.example")
        End If
        ' For stand-alone licenses the result starts at False. It becomes True only if the
        ' application directory begins with the letter of a fixed drive, or is a UNC path on this
        ' computer.
        If Version = "Stand-Alone Version" Then
            ValidateLicenseFile = False
            For Each drive In fso.Drives
                With drive
                    If .DriveType = IO.DriveType.Network Then
                        MsgBox("Mapped Drives not supported")
                        ValidateLicenseFile = False
                    ElseIf .DriveType = IO.DriveType.Fixed Then
                        ' A drive named "C:\" gives the pattern "C:*", which matches a base
                        ' directory such as "C:\Apps\TARP\".
                        If System.AppDomain.CurrentDomain.BaseDirectory Like .Name.Substring(0, 1) & ":*" Then ValidateLicenseFile = True
                    ElseIf .DriveType = IO.DriveType.CDRom Or .DriveType = IO.DriveType.Removable Then

                    End If
                End With
            Next
            ' A UNC base directory beginning with two backslashes and this machine's name also
            ' counts as local.
            If UCase(System.AppDomain.CurrentDomain.BaseDirectory) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then ValidateLicenseFile = True
            If ValidateLicenseFile = False Then
                MsgBox("The application path is not resident on this computer." & vbCrLf & "TARP must be installed on a local machine.")
                Exit Function
            End If
        End If
        TarpPro = False
        TarpCover = False
        ' The CoVER edition sets both flags, and the Pro edition sets only TarpPro. Any other
        ' edition text leaves both False.
        If Edition = "TARP Pro Version" Then
            TarpPro = True
        End If
        If Edition = "CoVER+TARP Pro Version" Then
            TarpPro = True
            TarpCover = True
        End If
        If PrintInfo = True Then
            MsgBox("App Path: " & System.AppDomain.CurrentDomain.BaseDirectory & vbCrLf & "Computer: " & Computer & vbCrLf & "License : " & Version & vbCrLf & "Version : " & IIf(TarpCover = True, "CoVER+Tarp Pro", IIf(TarpPro = True, "TARP Pro", "TARP")) & vbCrLf & "End Date: " & EndDate)
        End If
        '----------------------------------------
        ' OnError code
        '----------------------------------------
        Exit Function
CleanUp:
        ' A runtime error waits about two seconds in a busy loop, then Resume retries the failing
        ' statement. After ten retries, roughly twenty seconds in all, the function reports the
        ' error and closes the file.
        If err_ctr < 10 Then
            StopDate = Now()
            Do While DateDiff(DateInterval.Second, StopDate, Now) < 2
            Loop
            err_ctr += 1
            Resume
        End If
        MsgBox("Error in validate_license_file." & vbCrLf & "Please contact Northwind Engineering at support@vendor.example")
        FileClose(fn)
        Exit Function
        Stop
        Resume
        Exit Function
    End Function
    ''' <summary>
    ''' ReadBinaryLine reads one byte per FileGet because InChar is a Byte. It returns when the text
    ''' ends in CR LF, with those two characters removed, or at end of file, with whatever was read.
    ''' For example, the bytes "AB", CR, LF give "AB".
    ''' </summary>
    Public Function ReadBinaryLine(ByVal FileSpec As Integer) As String
        'reads in next line of binary
        Dim InChar As Byte
        Dim InStr As String = ""
        While True
            FileGet(FileSpec, InChar)
            InStr = InStr & Chr(InChar)
            If InStr Like "*" & Chr(13) & Chr(10) Then
                InStr = Mid(InStr, 1, Len(InStr) - 2)
                Exit While
            End If
            If EOF(FileSpec) Then Exit While
        End While
        ReadBinaryLine = InStr
    End Function
End Module
