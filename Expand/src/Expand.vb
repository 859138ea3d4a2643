' Expands a text input file in place by splicing in the contents of each file named on its include
' directives, but only after a license file validates. Main finds or asks for the license and
' calls ValidateLicenseFile, which reads the license through ReadBinaryLine and sets the module's
' edition flags. Main then passes the command line to ExpandFile. ExpandFile copies the input to a
' backup and reads from the backup plus a stack of readers for nested includes. It rewrites the
' original path, wrapping each inserted file in banner comment lines, and on any error it closes
' every stream and copies the backup back over the input.
Option Explicit On
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Holds the entry point and the module-wide state that the license check and the expansion share.
''' </summary>
Module Expand

    ''' <summary>
    ''' Edition flag that ValidateLicenseFile resets and reassigns from the codes field near its
    ''' end; the function's early exits leave its previous value in place.
    ''' </summary>
    Public TarpPro As Boolean = False
    ''' <summary>
    ''' Set, together with TarpPro, only when the codes field holds the combined codes string.
    ''' </summary>
    Public TarpCover As Boolean = False
    ''' <summary>
    ''' Set to True by ExpandFile's error handler before it restores the input; nothing in this
    ''' module clears it.
    ''' </summary>
    Public ErrorEncountered As Boolean

    ''' <summary>
    ''' Requires a license before expanding. It tries the stored per-user license first, falls back
    ''' to a file picked in a dialog, and stores a newly accepted license for later runs. If none
    ''' validates, it ends the process with End.
    ''' </summary>
    Sub Main()

        ' Command() is the raw argument string; an -ND anywhere in it, in any case, turns off the
        ' near-expiry warning.
        Dim ts As String = Command()
        Dim ResultVar As Boolean
        Dim LicPath As String
        Dim OpenDialog1 As OpenFileDialog

        OpenDialog1 = New OpenFileDialog

        ' The stored license sits under the current user's roaming application-data folder.
        LicPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\TARP\TARP.lic")
        If File.Exists(LicPath) Then
            ' An -ND argument changes only the warning flag; PrintInfo stays False either way.
            If ts.ToUpper.IndexOf("-ND") <> -1 Then
                ResultVar = ValidateLicenseFile(LicPath, , False)
            Else
                ResultVar = ValidateLicenseFile(LicPath, , True)
            End If
            If Not ResultVar Then
                OpenDialog1.Title = "The current TARP.lic file is invalid...Please specify valid License file"
                OpenDialog1.Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
                OpenDialog1.FilterIndex = 2
                OpenDialog1.FileName = ""
                ' If the dialog is cancelled, FileName stays empty, so the File.Exists test below
                ' fails and the run ends at the license message.
                OpenDialog1.ShowDialog()
                LicPath = OpenDialog1.FileName
            End If
        Else
            OpenDialog1.Title = "Please specify valid License file"
            OpenDialog1.Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
            OpenDialog1.FilterIndex = 2
            OpenDialog1.FileName = ""
            OpenDialog1.ShowDialog()
            LicPath = OpenDialog1.FileName
        End If

        ' ResultVar is False here when the stored file failed or did not exist; in both cases
        ' LicPath now holds the dialog's choice.
        If Not ResultVar Then
            If IO.File.Exists(LicPath) Then
                ts = CStr(ts)
                If ts.ToUpper.IndexOf("-ND") <> -1 Then
                    ResultVar = ValidateLicenseFile(LicPath, , False)
                Else
                    ' Without -ND this call relies on the defaults: no info box, and the
                    ' near-expiry warning on.
                    ResultVar = ValidateLicenseFile(LicPath)
                End If
                If ResultVar Then
                    ' Overwrites the stored license so the next run finds it at the path checked
                    ' above.
                    IO.File.Copy(LicPath, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\tarp\TARP.lic"), True)
                Else
                    MsgBox("Opening TARP in Demo Mode")
                End If
            End If
        End If

        ' End stops the whole process at once, so ExpandFile is never reached without a valid
        ' license.
        If Not ResultVar Then
            Console.WriteLine("This function is only avaiable for licensed installations of TARP")
            Console.WriteLine("Please contact Example Vendor at support@vendor.example for a license file")
            End
        End If

        ' The full argument string is passed again, so ExpandFile treats everything on the command
        ' line as the file path.
        ExpandFile(Command())
    End Sub

    ''' <summary>
    ''' The work behind the license check: expands the file that CommandLine names.
    ''' </summary>
    Public Sub ExpandFile(ByVal CommandLine As String)
        Dim ts As String
        Dim TxtLine As String
        Dim NumLines As Long
        Dim CurrentFmt As String

        Dim FSO As New FSO2
        Dim OrigFile As String
        Dim TempFile As String
        Dim LineNum As Long
        Dim SI() As StreamReader

        ' Any runtime error from here on jumps to ErrHandler, which restores the input from its
        ' backup. This includes the deliberate Err.Raise for a missing include.
        On Error GoTo ErrHandler

        ' Parse Command line arguments
        ts = CommandLine.ToString.Trim.ToUpper
        ' Quotes are dropped and the path is upper-cased. Windows paths are case-insensitive, so
        ' the upper-cased name still opens the same file.
        ts = ts.Replace("""", "")

        If ts.Trim = "" Then
            Console.WriteLine("EXPAND.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("No Input File or Format Specified")
            Console.WriteLine("Usage: Expand.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If

        If ts.Trim = "/?" Or ts.Trim = "-?" Or ts.Trim = "/H" Or ts.Trim = "-H" Or ts.Trim = "/HELP" Or ts.Trim = "-HELP" Then
            Console.WriteLine("EXPAND.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("Usage: Expand.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If

        On Error GoTo ErrHandler

        CurrentFmt = ""

        OrigFile = ts.Replace("""", "").Trim
        If Not FSO.FileExists(OrigFile) Then
            Console.WriteLine("EXPAND.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("Input File not found: " & OrigFile)
            Console.WriteLine("Usage: Expand.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If

        ' The backup is named after the input's base name plus .orig.bak. It goes beside the
        ' input, or into the working directory when the path has no folder part.
        If FSO.GetParentFolderName(OrigFile) = "" Then
            TempFile = FSO.GetBaseName(OrigFile) & ".orig.bak"
        Else
            TempFile = FSO.GetParentFolderName(OrigFile) & "\" & FSO.GetBaseName(ts) & ".orig.bak"
        End If
        ' The backup must exist before the writer below opens OrigFile, because StreamWriter
        ' truncates an existing file. All reading then comes from the backup.
        FSO.CopyFile(ts, TempFile, True)
        ' SI works as a stack of readers. Slot 0 is the backup and each found include pushes one
        ' more, so nesting deeper than slots 1 to 10 raises an index error that reaches
        ' ErrHandler.
        ReDim SI(10) ' Stream Input  Array
        ' Only slot 0 is ever written; all expanded text goes to the one writer on the original
        ' path.
        Dim SO(10) As StreamWriter ' Stream Output Array
        Dim Index As Byte = 0   ' Stream Input  Array Index
        Dim OIndex As Byte = 0 ' Stream Output Array Index
        Dim g As Long
        Dim NextInclude As String
        Dim StartVal As String
        Dim StartLine As Long

        SI(Index) = New StreamReader(TempFile)

        SO(OIndex) = New StreamWriter(OrigFile)

        Dim EndPos As String
        Dim Increment As String
        ' Each pass reads one logical line from the reader on top of the stack and either writes
        ' it out or opens the file its directive names.
        Do
            TxtLine = SI(Index).ReadLine
            ' End of the current reader. At the bottom level the run is done. Otherwise an end
            ' banner is written and the stack pops back to the including file, which resumes after
            ' its directive line.
            If IsNothing(TxtLine) Then
                If Index = 0 Then
                    Exit Do
                End If
                SO(OIndex).WriteLine("C " & "***TARP***")
                SO(OIndex).WriteLine("C " & "***TARP*** +--------------------------------+ Do Not Remove This Line")
                SO(OIndex).WriteLine("C " & "***TARP*** | End Included File Expansion... | Do Not Remove This Line")
                SO(OIndex).WriteLine("C " & "***TARP*** +--------------------------------+ Do Not Remove This Line")
                SO(OIndex).WriteLine("C " & "***TARP***")
                Index = Index - 1
            Else
                TxtLine = TxtLine.Replace(vbTab, "       ")
                ' Parse if this is a continuation line
                Do While TxtLine.Trim Like "*\"
                    TxtLine = TxtLine.TrimEnd
                    If Not IsNothing(TxtLine) Then
                        TxtLine = TxtLine.Substring(0, Len(TxtLine) - 1) & SI(Index).ReadLine
                    Else
                        MsgBox("Error in Expand.Main.  Unable to process line" & vbCrLf & TxtLine)
                        Stop
                    End If
                Loop
            End If

            ' The first directive line seen, in any file, fixes the syntax for the rest of the
            ' run. A $ADD or $INCLUDE line selects the dollar form and an INCLUDE or INSERT line
            ' the bare form; until then the format stays empty.
            If CurrentFmt = "" And Not IsNothing(TxtLine) Then
                If TxtLine.ToUpper.Trim Like "$ADD*" Or TxtLine.ToUpper.Trim Like "$INCLUDE*" Then
                    CurrentFmt = "SINDA/G"
                ElseIf TxtLine.ToUpper.Trim Like "INCLUDE*" Or TxtLine.ToUpper.Trim Like "INSERT*" Then
                    CurrentFmt = "SINDA85"
                End If
            End If
            If IsNothing(TxtLine) Then
                TxtLine = TxtLine
            Else
                ' Set the amount to increment the line number in the Include file to the amount actually included
                If TxtLine.ToUpper.Trim Like "INCLUDE*" Or TxtLine.ToUpper.Trim Like "INSERT*" Or _
                     TxtLine.ToUpper.Trim Like "$ADD*" Or TxtLine.ToUpper.Trim Like "$INCLUDE*" Then
                    ' Strip Out Comments
                    If TxtLine.IndexOf("$", 1) <> -1 Then
                        ' The search starts at index 1, so the directive's own leading $ is kept
                        ' and any later $ begins a trailing comment. For a line starting in its
                        ' first column, "$INCLUDE f.inc $ note" becomes "$INCLUDE f.inc ".
                        TxtLine = TxtLine.Substring(0, TxtLine.IndexOf("$", 1))
                    End If

                    TxtLine = TxtLine.Trim

                    ' Get the file name from the command string
                    NextInclude = TxtLine.Substring(TxtLine.IndexOf(" ") + 1).Trim
                    NextInclude.Replace("/", "\")

                    StartLine = 0
                    Increment = 0

                    ' The bare form takes the range after the last comma. "INCLUDE a.inc, 10:20"
                    ' gives file a.inc, StartLine 10 and Increment 20, and "INCLUDE a.inc, 5"
                    ' gives StartLine 1 and Increment 5. A non-numeric tail, as in "INCLUDE a,b",
                    ' is rejoined so the comma stays part of the name.
                    If CurrentFmt = "SINDA85" And NextInclude.LastIndexOf(",") <> -1 Then
                        StartVal = NextInclude.Substring(NextInclude.LastIndexOf(",") + 1).Trim
                        NextInclude = NextInclude.Substring(0, NextInclude.LastIndexOf(","))
                        If StartVal.IndexOf(":") = -1 Then
                            StartLine = 1
                            If IsNumeric(StartVal) Then
                                Increment = CLng(StartVal)
                            Else
                                NextInclude = NextInclude & "," & StartVal
                            End If
                        Else
                            EndPos = StartVal.Substring(0, StartVal.LastIndexOf(":")).Trim
                            If IsNumeric(EndPos) Then
                                StartLine = CLng(EndPos)
                            Else
                                ' A part that is not a number only shows a message; parsing goes
                                ' on with that value left at 0.
                                MsgBox("Unable to parse Include string" & vbCrLf & TxtLine)
                            End If
                            EndPos = StartVal.Substring(StartVal.LastIndexOf(":") + 1).Trim
                            If IsNumeric(EndPos) Then
                                Increment = CLng(EndPos)
                            Else
                                MsgBox("Unable to parse Include string" & vbCrLf & TxtLine)
                            End If
                        End If

                        ' The directive echoed into the banner is cut back to end at the file
                        ' name, which drops the range text.
                        TxtLine = TxtLine.Substring(0, TxtLine.IndexOf(NextInclude)) & NextInclude

                    ElseIf CurrentFmt = "SINDA/G" And NextInclude.LastIndexOf(" ") <> -1 Then
                        ' The dollar form takes the number after the last space: "$INCLUDE a.inc
                        ' 5" gives file a.inc, StartLine 1 and Increment 5.
                        EndPos = NextInclude.Substring(NextInclude.LastIndexOf(" ") + 1)

                        NextInclude = NextInclude.Substring(0, NextInclude.IndexOf(" ")).Trim

                        If EndPos.IndexOf(" ") = -1 Then
                            StartLine = 1
                            Increment = CLng(EndPos)
                        Else
                            StartLine = CLng(EndPos.Substring(1, EndPos.IndexOf(" ") - 1))
                            Increment = CLng(EndPos.Substring(EndPos.IndexOf(" ") + 1))
                        End If

                        TxtLine = TxtLine.Substring(0, TxtLine.IndexOf(NextInclude)) & NextInclude
                    End If
                    ' A "./" or ".\" prefix is resolved against the backup's folder, which is the
                    ' input file's folder, only now, so the echo above keeps the name as written.
                    If NextInclude Like "[.]\*" Or NextInclude Like "[.]/*" Then
                        NextInclude = FSO.GetParentFolderName(TempFile) & NextInclude.Substring(1)
                    End If
                    ' Lookup order is the name as written (absolute or relative to the working
                    ' directory), then the backup's folder joined directly, then the folder joined
                    ' with a backslash. The first match becomes the new top reader.
                    If FSO.FileExists(NextInclude) Then
                        Index = Index + 1
                        SI(Index) = New StreamReader(NextInclude)

                        ' The begin banner and the original directive are written as comment lines
                        ' starting with "C ", so the expanded file shows where each insertion
                        ' begins.
                        SO(OIndex).WriteLine("C " & "***TARP***")
                        SO(OIndex).WriteLine("C " & "***TARP*** +----------------------------------+ Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP*** | Begin Included File Expansion... | Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP*** +----------------------------------+ Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP***")
                        SO(OIndex).WriteLine("C " & "***TARP*** " & TxtLine)
                        SO(OIndex).WriteLine("C " & "***TARP***")
                        Console.WriteLine("Expanding " & NextInclude & "...")
                    ElseIf FSO.FileExists(FSO.GetParentFolderName(TempFile) & NextInclude) Then
                        Index = Index + 1
                        SI(Index) = New StreamReader(FSO.GetParentFolderName(TempFile) & NextInclude)

                        SO(OIndex).WriteLine("C " & "***TARP***")
                        SO(OIndex).WriteLine("C " & "***TARP*** +----------------------------------+ Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP*** | Begin Included File Expansion... | Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP*** +----------------------------------+ Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP***")
                        SO(OIndex).WriteLine("C " & "***TARP*** " & TxtLine)
                        SO(OIndex).WriteLine("C " & "***TARP***")
                        Console.WriteLine("Expanding " & NextInclude & "...")
                    ElseIf FSO.FileExists(FSO.GetParentFolderName(TempFile) & "\" & NextInclude) Then
                        Index = Index + 1
                        SI(Index) = New StreamReader(FSO.GetParentFolderName(TempFile) & "\" & NextInclude)

                        SO(OIndex).WriteLine("C " & "***TARP***")
                        SO(OIndex).WriteLine("C " & "***TARP*** +----------------------------------+ Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP*** | Begin Included File Expansion... | Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP*** +----------------------------------+ Do Not Remove This Line")
                        SO(OIndex).WriteLine("C " & "***TARP***")
                        SO(OIndex).WriteLine("C " & "***TARP*** " & TxtLine)
                        SO(OIndex).WriteLine("C " & "***TARP***")
                        Console.WriteLine("Expanding " & NextInclude & "...")
                    Else
                        ' A missing include ends the run through ErrHandler, which restores the input.
                        Console.WriteLine("Include File " & NextInclude & " not found")
                        ' Error 53 is the runtime's file-not-found code.
                        Err.Raise(53)
                    End If
                Else
                    If Not IsNothing(TxtLine) Then
                        SO(OIndex).WriteLine(TxtLine)
                    End If
                End If
            End If
        Loop

        ' Each end of file pops exactly one level, so both indexes should be back at slot 0 once
        ' the bottom reader is exhausted.
        If Index <> 0 Then
            MsgBox("Stream Input Index is not Zero at end of all files")
            Stop
        End If
        If OIndex <> 0 Then
            MsgBox("Stream Output Index is not Zero at end of all files")
            Stop
        End If

        ' Closing the writer flushes the expanded text to the original path.
        SI(0).Close()
        SO(0).Close()
        Exit Sub

ErrHandler:

        ' Records the failure for the rest of the program before cleanup.
        ErrorEncountered = True
        ' Breaks into an attached debugger so the failing state can be inspected.
        If Debugger.IsAttached Then Stop
        Console.WriteLine("Error encountered...Restoring original files")
        ' Error encountered, close all files
        If Not SI Is Nothing Then
            ' Every reader and writer slot is closed so the original file is no longer held open
            ' when the backup is copied over it.
            For g = 0 To SI.GetUpperBound(0)
                If Not SI(g) Is Nothing Then SI(g).Close()
            Next
        End If
        ' Error encountered, close all files
        If Not SO Is Nothing Then
            For g = 0 To SO.GetUpperBound(0)
                If Not SO(g) Is Nothing Then SO(g).Close()
            Next
        End If
        ' Copies the backup over the input, undoing any partial output; the backup file itself
        ' stays in place.
        FSO.CopyFile(TempFile, OrigFile, True)

        ' Restore original file

        Exit Sub

        Resume
    End Sub

    Private AppPath As String
    Private HomePath As String

    ''' <summary>
    ''' Reads a license file of encrypted lines and returns True when every field decrypts to usable
    ''' values and the end date has not passed. A stand-alone license must also match the machine
    ''' name and install location. Each failure shows its own message box; PrintInfo adds a summary
    ''' box and DisplayNearEndDateWarning controls the four-week warning.
    ''' </summary>
    Public Function ValidateLicenseFile(ByVal LicenseFile As String, Optional ByVal PrintInfo As Boolean = False, Optional ByVal DisplayNearEndDateWarning As Boolean = True) As Boolean

        Dim CompName As String
        Dim EndDate As String
        Dim Level As String
        Dim Ver As String
        Dim LicType As String

        Dim FSO As New FSO2
        Dim FileNum As Long
        Dim Index As Long
        Dim MyLine As String
        Dim WaitCount As Byte = 0
        Dim WaitStart As Date
        Dim LicVersion As Byte
        Dim LicPath As String
        Dim HardDrives As System.IO.DriveInfo
        Dim TarpVersion As String
        Dim OldError As Boolean
        Dim TarpCodes As String

        On Error GoTo ErrorHandler

        If Not FSO.FileExists(LicenseFile) Then
            MsgBox("License file not found...Opening in Demo Mode.")
            ValidateLicenseFile = False
            Exit Function
        End If

        ' Legacy file-number I/O in binary mode lets ReadBinaryLine pull raw bytes.
        FileNum = FreeFile()

        FileOpen(FileNum, LicenseFile, OpenMode.Binary)
        MyLine = ReadBinaryLine(FileNum)
        ' The first line tells the two layouts apart. If it decrypts to the version-2 marker, five
        ' field lines follow; otherwise it is itself field 1 of a four-field layout.
        TarpVersion = DecryptStr(MyLine, "LICENSE_KEY_1")
        If TarpVersion = "TARP v2.x" Then
            Ver = TarpVersion
            LicVersion = 5
            MyLine = ReadBinaryLine(FileNum)
        Else
            Ver = "TARP v1.x"
            LicVersion = 4
            TarpCodes = ""
        End If


        ' Fields must be read in this fixed order because later keys depend on earlier values.
        ' Field 3's key is the upper-cased computer name, with the end date appended in the
        ' five-field layout.
        For Index = 1 To LicVersion
            If Index <> 1 Then
                MyLine = ReadBinaryLine(FileNum)
            End If
            ' Every field before the last must be followed by more data; the last field may end
            ' exactly at end of file.
            If Index < LicVersion And EOF(FileNum) Then
                MsgBox("Premature end of License file reached...Please contact Technical Supoprt at support@vendor.example")
                ValidateLicenseFile = False
                Exit Function
            End If
            Select Case Index
                Case 1
                    If Ver = "TARP v1.x" Then CompName = DecryptStr(MyLine, "LICENSE_KEY_1")
                    ' In the five-field layout, two literal names are recognised under the first
                    ' key; any other name is decrypted again with the second key.
                    If Ver = "TARP v2.x" And DecryptStr(MyLine, "LICENSE_KEY_1") = "GENERAL" Then
                        CompName = "GENERAL"
                    ElseIf Ver = "TARP v2.x" And DecryptStr(MyLine, "LICENSE_KEY_1") = "GOVERNMENT" Then
                        CompName = "GOVERNMENT"
                    Else
                        If Ver = "TARP v2.x" Then CompName = DecryptStr(MyLine, "LICENSE_KEY_2")
                    End If
                Case 2
                    If Ver = "TARP v1.x" Then EndDate = DecryptStr(MyLine, "LICENSE_KEY_1")
                    If Ver = "TARP v2.x" Then EndDate = DecryptStr(MyLine, "LICENSE_KEY_2")
                Case 3
                    If Ver = "TARP v1.x" Then Level = DecryptStr(MyLine, UCase(CompName))
                    If Ver = "TARP v2.x" Then Level = DecryptStr(MyLine, UCase(CompName) & EndDate)
                Case 4
                    If Ver = "TARP v1.x" Then MyLine = DecryptStr(MyLine, "LICENSE_KEY_1")
                    ' Only the five-field layout carries edition codes; the four-field layout
                    ' leaves TarpCodes empty.
                    If Ver = "TARP v2.x" Then TarpCodes = DecryptStr(MyLine, "LICENSE_KEY_2")
                Case 5
                    If Ver = "TARP v2.x" Then MyLine = DecryptStr(MyLine, "LICENSE_KEY_2")
            End Select
        Next
        FileClose(FileNum)


        ' A field that was never assigned is still Nothing here.
        If IsNothing(CompName) Then
            MsgBox("Computer name could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        If IsNothing(EndDate) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        If IsNothing(Level) Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        ' Level serves as the license type and must be exactly one of the two accepted strings.
        If Not (Level = "Stand-Alone Version" Or Level = "Network Version") Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If


        ' From here the result starts True and later checks can only clear it, except the location
        ' block below, which rebuilds it. After one check fails, the remaining checks still run
        ' and can show their own messages.
        ValidateLicenseFile = True

        ' A value ending in -DATE is cut to the text before that suffix, so IsDate parses only the
        ' date part.
        If EndDate.ToString Like "*[-]DATE" Then EndDate = Mid(EndDate, 1, InStr(1, EndDate, "-DATE", CompareMethod.Text) - 1)

        If Not IsDate(EndDate) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        ' A stand-alone license is bound to one machine: the stored name must equal the
        ' COMPUTERNAME environment variable, ignoring case.
        If Level = "Stand-Alone Version" And UCase(CompName) <> UCase(Environ("COMPUTERNAME")) Then
            MsgBox("Computer name does not match current machine." & vbCrLf & _
                    "Please contact Technical Support at support@vendor.example" & vbCrLf & _
                    "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        End If

        If Date.Now > CDate(EndDate) Then
            MsgBox("License has expired.  Please contact Example Vendor at support@vendor.example" & vbCrLf & _
                   "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        ElseIf DateDiff("d", Date.Now, CDate(EndDate)) <= 28 And DisplayNearEndDateWarning Then
            MsgBox("Within last 4 weeks of valid license." & vbCrLf & _
                   "Please contact Technical Support at support@vendor.example")
        End If

        ' For a stand-alone license that is still valid, the result is reset and set again only if
        ' the application's base directory starts with a fixed drive's letter and colon, or is a
        ' UNC path under this machine's own name. Each mapped network drive shows a message and
        ' clears the result.
        If Level = "Stand-Alone Version" And ValidateLicenseFile Then
            ValidateLicenseFile = False
            For Each HardDrives In FSO.Drives
                If HardDrives.DriveType = DriveType.Network Then
                    MsgBox("Mapped Drives not supported")
                    ValidateLicenseFile = False
                ElseIf HardDrives.DriveType = DriveType.Fixed Then
                    ' Drive names take the form of a letter, a colon and a backslash, so the
                    ' pattern is that first letter, a colon, then anything.
                    If System.AppDomain.CurrentDomain.BaseDirectory Like HardDrives.Name.Substring(0, 1) & ":*" Then ValidateLicenseFile = True
                ElseIf HardDrives.DriveType = DriveType.CDRom Or HardDrives.DriveType = DriveType.Removable Then
                End If
            Next
            If UCase(System.AppDomain.CurrentDomain.BaseDirectory) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then ValidateLicenseFile = True
            If Not ValidateLicenseFile Then
                MsgBox("The application path is not resident on this computer." & vbCrLf & _
                       "TARP must be installed on a local machine.")
                ' This exit skips the edition flags below, so they keep their previous values.
                Exit Function
            End If
        End If

        ' Both flags are reset first, so unrecognised codes leave both False; the combined codes
        ' string sets both.
        TarpPro = False
        TarpCover = False
        If TarpCodes = "TARP Pro Version" Then
            TarpPro = True
        End If
        If TarpCodes = "CoVER+TARP Pro Version" Then
            TarpPro = True
            TarpCover = True
        End If

        If PrintInfo Then
            MsgBox("App Path: " & System.AppDomain.CurrentDomain.BaseDirectory & vbCrLf & _
                    "Computer: " & CompName & vbCrLf & _
                    "License : " & Level & vbCrLf & _
                    "Version : " & IIf(TarpCover, "CoVER+Tarp Pro", IIf(TarpPro, "TARP Pro", "TARP")) & vbCrLf & _
                    "End Date: " & EndDate)
        End If

        Exit Function

ErrorHandler:
        ' Each error waits two seconds in a busy loop, and Resume retries the failing statement.
        ' WaitCount is never reset, so the ten retries are shared by the whole call.
        If WaitCount < 10 Then    ' If there was an error, pause 2 seconds and try again.
            WaitStart = Now
            Do Until DateDiff(DateInterval.Second, WaitStart, Now) >= 2
                ' This is a delay loop.
            Loop
            WaitCount = WaitCount + 1
            Resume
        End If

        ' After ten retries the function gives up, and its result is whatever was last assigned,
        ' or False if nothing was.
        MsgBox("Error in validate_license_file." & vbCrLf & _
        "Please contact Example Vendor at support@vendor.example")
        FileClose(FileNum)
        Exit Function
        Stop
        Resume

    End Function

    ''' <summary>
    ''' Reads one line from a file opened in binary mode, one byte at a time through FileGet,
    ''' turning each byte into a character with Chr. The line ends at a CR LF pair, which is
    ''' removed, or at end of file, where the bytes read are returned as they are. For bytes A, B,
    ''' CR, LF it returns "AB" and leaves the position just after the LF.
    ''' </summary>
    Public Function ReadBinaryLine(ByVal FileSpec As Integer) As String

        Dim bytByte As Byte
        Dim strLine As String


        strLine = ""

        Do While True
            ' Read a byte and add it to the string.
            FileGet(FileSpec, bytByte)
            strLine = strLine & Chr(bytByte)
            ' The whole string is tested for a CR LF ending, so a CR not followed by LF stays in
            ' the line.
            If strLine Like "*" & Chr(13) & Chr(10) Then    ' Strip CR and LF.
                strLine = Mid(strLine, 1, Len(strLine) - 2)
                Exit Do
            End If
            If EOF(FileSpec) Then                           ' EOF reached without CR/LF.
                Exit Do
            End If
        Loop

        Return strLine

    End Function

End Module
