' Converts a thermal model's text output files into one binary .cvr file, after checking a license
' file. main finds and validates the license, offering a file dialog when needed, and copies a
' valid chosen file into the per-user application-data folder before passing the raw command line
' to ConvertToCVR. ConvertToCVR pulls a file path out of the line for each switch and names the
' .cvr after the output file. It then appends sections in a fixed order: temperatures, heat loads,
' conductances and capacitances from the output file; the input model, with radiation couplings
' merged in when both are given; environmental heating; stand-alone radiation couplings; and, when
' asked, backloads and sinks built in a scratch folder. Module fields such as CoverData,
' CoverFilename and FileWritten carry state between these steps, and ValidateLicenseFile reads its
' encrypted lines through ReadBinaryLine.
Imports ToCVR.Common
Imports ToCVR.tarpSession
Imports ToCVR.tarpSession.tarpBackloadCollection
Imports ToCVR.tarpSession.tarpDataSetCollection
Imports ToCVR.ThermalModel
Imports ToCVR.ThermalModel.tmmNodesCollection

Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms

Module ToCVR
    Public tarpDebug As Boolean = False
    ''' <summary>
    ''' TarpCover and TarpPro are set by ValidateLicenseFile from the decrypted tier line, and are
    ''' reset to False on its success path before being set.
    ''' </summary>
    Public TarpCover As Boolean = False
    Public TarpPro As Boolean = False
    Public TarpGovt As Boolean = False
    Public IsCover As Boolean = False
    Public Major As Byte = 4
    Public Minor As Byte = 1
    Public Revision As Byte = 3
    ''' <summary>
    ''' Read by ConvertToCVR when the output file is larger than 750,000,000 bytes: when True the
    ''' memory prompt is skipped and memory optimisation stays off.
    ''' </summary>
    Public CompileAs64Bit As Boolean = False
    Public StartGetCSVData As Long
    Public SessionChanged As Boolean = False
    Public ErrorEncountered As Boolean = False
    Public WarningsEncountered As Boolean = False
    Public CurSession As tarpSession
    Public LogFile As String
    Public RowChar As String = "R"
    Public ColChar As String = "C"
    Public ValidLicense As Boolean
    Public BetaTest As Boolean = False
    Public SplashShown As Boolean
    Public LogStream As StreamWriterPlus
    Public BetaTesters() As String
    Public GUIGroupList() As String
    Public NodeList() As String
    Public HomePath As String
    Public AppPath As String
    Public OnlyCalculateGroups As Boolean = False
    ''' <summary>
    ''' Set True just before each long read or write call in ConvertToCVR and set back to False
    ''' after it.
    ''' </summary>
    Public IsRunning As Boolean
    Public SessionLocalPath As String
    Public TARPScratchDirectory As String
    ''' <summary>
    ''' Set by ConvertToCVR to the TEMP folder it creates under the application-data area; the
    ''' backload and sink files are written there and read back from there.
    ''' </summary>
    Public COVeRScratchDirectory As String
    ''' <summary>
    ''' Path of the .cvr being built: the output file's folder and base name with a .cvr extension.
    ''' Every section is written into this one file.
    ''' </summary>
    Public CoverFilename As String
    ''' <summary>
    ''' False until the first section that has nodes is written, then True. It is passed to each
    ''' WriteDataToBINFile call, so each call is told whether the .cvr already holds a section.
    ''' </summary>
    Public FileWritten As Boolean
    Public CoverLogStream As StreamWriterPlus
    ''' <summary>
    ''' Holds one dataset per section (Temps, Heats, Conds, Caps, EnvHeats, Backloads, EqSinks) plus
    ''' Radks and BHF. ConvertToCVR creates a new instance for each conversion.
    ''' </summary>
    Public CoverData As coverObjects
    Public SigmaVal As Single
    Public SigmaMultiplier As Single
    Public Toffset As Single
    Public ShowTemperatures As Boolean
    Public ShowConductances As Boolean
    Public ShowHeatFlows As Boolean
    Public CoverGroups As tarpGroupCollection

    ''' <summary>
    ''' Pairs a conductor number with integer indexes for its two nodes and for itself, plus a
    ''' one-byte type code.
    ''' </summary>
    Public Structure CondLink
        Public CondNo As String
        Public NodeIIndex As Integer
        Public NodeJIndex As Integer
        Public CondIndex As Integer
        Public CondType As Byte
    End Structure

    ''' <summary>
    ''' The entry point. The conversion runs only when a license validates; without one the process
    ''' ends after printing a notice.
    ''' </summary>
    Sub main()
        Dim cmdText, LicenseFile As String
        Dim ofSIGMA As New OpenFileDialog
        Dim ok As Boolean
        ' Command() returns the raw argument text. It is trimmed, uppercased and stripped of
        ' double quotes, so the "-ND" test is case-insensitive and quoted paths arrive as plain
        ' words.
        cmdText = Command().ToString.Trim.ToUpper
        cmdText = cmdText.Replace("""", "")
        Console.WriteLine(cmdText)
        If True Then
            ' Has a valid license file been located.
            LicenseFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\TARP\TARP.lic")
            If File.Exists(LicenseFile) Then
                ' Check if valid license file using default settings
                If cmdText.ToUpper.IndexOf("-ND") <> -1 Then
                    ok = ValidateLicenseFile(LicenseFile, False, True)
                Else
                    ok = ValidateLicenseFile(LicenseFile, False, True)
                End If
                ' A default file that exists but is rejected leads to the same dialog as a missing
                ' one. ok stays False, so the file chosen there is checked in the block below.
                If ok = False Then
                    ' Attempt to locate local license files.
                    With ofSIGMA
                        .Title = "The current TARP.lic file is invalid...Please specify valid License file"
                        .Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
                        .FilterIndex = 2
                        .FileName = ""
                        ' The dialog result is not checked. A cancelled dialog leaves FileName
                        ' empty, File.Exists("") is False, and ok therefore stays False.
                        .ShowDialog()
                        LicenseFile = .FileName
                    End With
                End If
            Else
                ' Locate the license file.
                With ofSIGMA
                    .Title = "Please specify valid License file"
                    .Filter = "All Files (*.*)|*.*|License Files (*.lic)|*.lic"
                    .FilterIndex = 2
                    .FileName = ""
                    .ShowDialog()
                    LicenseFile = .FileName
                End With
            End If
            ' Reached with ok False only, which means the default file was missing or was
            ' rejected.
            If ok = False Then
                ' Check if valid license file 
                If File.Exists(LicenseFile) Then
                    ' Check if valid license file using default settings
                    If cmdText.ToUpper.IndexOf("-ND") <> -1 Then
                        ok = ValidateLicenseFile(LicenseFile, False, True)
                    Else
                        ok = ValidateLicenseFile(LicenseFile, False, True)
                    End If
                    If ok = True Then
                        ' Copy license file to approproate path
                        File.Copy(LicenseFile, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIRENEX\TARP\TARP.lic"), True)
                    Else
                        MsgBox("Opening TARP in Demo Mode")
                    End If
                End If
            End If
        End If

        ' End stops the whole process at once, so an unlicensed run never reaches ConvertToCVR.
        If ok = False Then
            Console.WriteLine("This function is only avaiable for licensed installations of TARP")
            Console.WriteLine("Please contact Sample Vendor at licensing@vendor.example for a license file")
            End
        End If

        ' The raw command line is passed, not cmdText. ConvertToCVR repeats the trim, uppercase
        ' and quote removal on its own copy.
        ConvertToCVR(Command())
        End
    End Sub

    ''' <summary>
    ''' The work behind the licence check: converts the files that CommandLine names.
    ''' </summary>
    Public Sub ConvertToCVR(ByVal CommandLine As String)
        ' These shared storage preferences are read by the dataset and model classes. They are
        ' fixed here, before any file is read.
        tarpPreference.OptimizeDataStorage = 1
        tarpPreference.MaxAllowableGroupLevel = 5
        tarpPreference.CompressNonVaryingConds = 1

        Dim TargetDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        TargetDir = Path.Combine(TargetDir, "BRIRENEX")
        TargetDir = Path.Combine(TargetDir, "COVeR")
        ' Builds the scratch folder two levels below the application-data vendor folder, creating
        ' each level only when it is missing.
        If Directory.Exists(TargetDir) = False Then
            Directory.CreateDirectory(TargetDir)
        End If
        TargetDir = Path.Combine(TargetDir, "TEMP")
        If Directory.Exists(TargetDir) = False Then
            Directory.CreateDirectory(TargetDir)
        End If
        COVeRScratchDirectory = TargetDir
        HomePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        HomePath = Path.Combine(HomePath, "BRIRENEX")

        Dim tempData As New tarpDataSet
        Dim FSO As New FSO2
        Dim SubNetNodes(), CompressList() As String
        Dim cmdText, TempFile, BinaryFile, KHeatsFile, FileList, RadkFile, SourceFormat As String
        Dim OptimizeForMemory As Boolean
        cmdText = CommandLine.ToString.Trim.ToUpper
        cmdText = cmdText.Replace("""", "")
        Console.WriteLine("Valid License Found")

        ' An empty command line prints usage and returns before any file or folder is opened for
        ' conversion. The help switches below do the same.
        If cmdText.Trim = "" Then
            ' No parameter specified
            Console.WriteLine("TOCVR.EXE")
            Console.WriteLine("--------------------------------------------------------------------------------")
            Console.WriteLine("ERROR: No Parameters or Input Files Specified")
            Console.WriteLine("")
            Console.WriteLine("Usage: ToCSV.exe -parameter1 filename1 [-parameter2 filename2] ...")
            Console.WriteLine("Where: parameter = [T,Q,G,C] or combinations for TMM Output file")
            Console.WriteLine("       parameter = [N] for TMM Input File")
            Console.WriteLine("       parameter = [H] for Environmental Heating File")
            Console.WriteLine("       parameter = [R] for Radiation Coupling File")
            Console.WriteLine("       parameter = [B,S,BS] Sigma Toffest")
            Console.WriteLine("                   B, S, or BS option must include H and R options with files specified")
            Console.WriteLine("       filename = Valid output file including path")
            Console.WriteLine("Example: ToCSV.exe -TQ TMM.out -H TMM.hrt -R TMM.rdk -BS")
            Console.WriteLine("       Temp and Heat Output, Heat Rates, Radks, and Backloads and Sinks")
            Console.WriteLine("--------------------------------------------------------------------------------")
            Exit Sub
        End If
        If cmdText.Trim = "/?" Or cmdText.Trim = "-?" Or cmdText.Trim = "/H" Or cmdText.Trim = "-H" Or cmdText.Trim = "/HELP" Or cmdText.Trim = "-HELP" Then
            Console.WriteLine("TOCVR.EXE")
            Console.WriteLine("--------------------------------------------------------------------------------")
            Console.WriteLine("Usage: ToCSV.exe -parameter1 filename1 [-parameter2 filename2] ...")
            Console.WriteLine("Where: parameter = [T,Q,G,C] or combinations for TMM Output file")
            Console.WriteLine("       parameter = [N] for TMM Input File")
            Console.WriteLine("       parameter = [H] for Environmental Heating File")
            Console.WriteLine("       parameter = [R] for Radiation Coupling File")
            Console.WriteLine("       parameter = [B,S,BS] Sigma Toffest")
            Console.WriteLine("                   B, S, or BS option must include H and R options with files specified")
            Console.WriteLine("       filename = Valid output file including path")
            Console.WriteLine("Example: ToCSV.exe -TQ TMM.out -H TMM.hrt -R TMM.rdk -BS 5.67E-8 273.15")
            Console.WriteLine("       Temp and Heat Output, Heat Rates, Radks, and Backloads and Sinks")
            Console.WriteLine("--------------------------------------------------------------------------------")
            Exit Sub
        End If

        ' Every switch pattern below needs a space before the dash. Prefixing the program name
        ' supplies that space for a switch that starts the line, so "-T A.OUT" becomes "TOCVR -T
        ' A.OUT" and matches "* [-][TQGC] *".
        If cmdText.ToUpper Like ("TOCVR*") = False Then
            cmdText = "TOCVR " & cmdText
        End If
        Dim i, D As Integer
        Dim BLFile As String
        FileList = ""
        ' The four patterns accept one to four letters from T, Q, G and C after one dash, with a
        ' space on each side, so a combined switch such as -TQ is recognised as well as a single
        ' letter.
        If cmdText Like ("* [-][TQGC][TQGC][TQGC][TQGC] *") Or cmdText Like ("* [-][TQGC][TQGC][TQGC] *") Or cmdText Like ("* [-][TQGC][TQGC] *") Or cmdText Like ("* [-][TQGC] *") Then
            ' The first of " -T", " -Q", " -G" or " -C" found marks the switch. Adding 2 moves i
            ' from the space to the switch's first letter, and the next space ends the switch
            ' word.
            i = cmdText.IndexOf(" -T")
            If i = -1 Then i = cmdText.IndexOf(" -Q")
            If i = -1 Then i = cmdText.IndexOf(" -G")
            If i = -1 Then i = cmdText.IndexOf(" -C")
            i += 2
            i = cmdText.IndexOf(" ", i)
            D = cmdText.IndexOf(" ", i + 1)
            ' When everything after the switch is one existing file, D jumps to the end. Otherwise
            ' the loop adds one word at a time until the words form an existing file, which lets
            ' paths contain spaces. For example, with "-T C:\MY RUN\A.OUT -H X", "C:\MY" does not
            ' exist, so D moves on and "C:\MY RUN\A.OUT" is taken. The uppercased path still
            ' resolves because Windows paths are case-insensitive.
            If FSO.FileExists(cmdText.Substring(i + 1)) Then D = cmdText.Length
            While D <> -1 AndAlso FSO.FileExists(cmdText.Substring(i + 1, D - i - 1)) = False
                D = cmdText.IndexOf(" ", D + 1)
                If D = -1 Then
                    If FSO.FileExists(cmdText.Substring(i + 1)) Then
                        D = cmdText.Length
                    Else
                        Exit While
                    End If
                End If
            End While
            ' D is -1 only when no run of words after the switch names an existing file. The path
            ' is then Nothing, and the output-file test further down ends the conversion.
            If D <> -1 Then
                BinaryFile = cmdText.Substring(i + 1, D - i - 1)
            Else
                BinaryFile = Nothing
            End If
        End If
        ' -N, -H and -R repeat the same word-by-word search for the input model, the environmental
        ' heating file and the radiation coupling file.
        If cmdText Like ("* [-]N *") Then
            i = cmdText.IndexOf(" -N") + 2
            i = cmdText.IndexOf(" ", i)
            D = cmdText.IndexOf(" ", i + 1)
            If FSO.FileExists(cmdText.Substring(i + 1)) Then D = cmdText.Length
            While D <> -1 AndAlso FSO.FileExists(cmdText.Substring(i + 1, D - i - 1)) = False
                D = cmdText.IndexOf(" ", D + 1)
                If D = -1 Then
                    If FSO.FileExists(cmdText.Substring(i + 1)) Then
                        D = cmdText.Length
                    Else
                        Exit While
                    End If
                End If
            End While
            If D <> -1 Then
                KHeatsFile = cmdText.Substring(i + 1, D - i - 1)
            Else
                KHeatsFile = Nothing
            End If
        End If
        ' The -H path is kept in TempFile and is read later as the environmental heating source,
        ' with parameter Q.
        If cmdText Like ("* [-]H *") Then
            i = cmdText.IndexOf(" -H") + 2
            i = cmdText.IndexOf(" ", i)
            D = cmdText.IndexOf(" ", i + 1)
            If FSO.FileExists(cmdText.Substring(i + 1)) Then D = cmdText.Length
            While D <> -1 AndAlso FSO.FileExists(cmdText.Substring(i + 1, D - i - 1)) = False
                D = cmdText.IndexOf(" ", D + 1)
                If D = -1 Then
                    If FSO.FileExists(cmdText.Substring(i + 1)) Then
                        D = cmdText.Length
                    Else
                        Exit While
                    End If
                End If
            End While
            If D <> -1 Then
                TempFile = cmdText.Substring(i + 1, D - i - 1)
            Else
                TempFile = Nothing
            End If
        End If
        If cmdText Like ("* [-]R *") Then
            i = cmdText.IndexOf(" -R") + 2
            i = cmdText.IndexOf(" ", i)
            D = cmdText.IndexOf(" ", i + 1)
            If FSO.FileExists(cmdText.Substring(i + 1)) Then D = cmdText.Length
            While D <> -1 AndAlso FSO.FileExists(cmdText.Substring(i + 1, D - i - 1)) = False
                D = cmdText.IndexOf(" ", D + 1)
                If D = -1 Then
                    If FSO.FileExists(cmdText.Substring(i + 1)) Then
                        D = cmdText.Length
                    Else
                        Exit While
                    End If
                End If
            End While
            If D <> -1 Then
                RadkFile = cmdText.Substring(i + 1, D - i - 1)
            Else
                RadkFile = Nothing
            End If
        End If
        Dim SigmaText, ToffsetText As String
        Dim SpecifySigma As Boolean = False
        Dim SpecifyToffset As Boolean = False
        ' "-S", "-B", "-BS" or "-SB" may appear last with no values. When followed by text, the
        ' word after the switch is sigma and the rest of the line is the offset; a single word
        ' leaves the offset at its default. For example, "-BS 5.67E-8 273.15" gives "5.67E-8"
        ' and "273.15".
        If cmdText Like ("* [-]S") Or cmdText Like ("* [-]S *") Then
            SpecifySigma = True
            If cmdText Like ("* [-]S *") Then
                BLFile = cmdText.Substring(cmdText.LastIndexOf(" -S ") + 4).Trim & " "
                SigmaText = BLFile.Substring(0, BLFile.IndexOf(" ")).Trim
                ToffsetText = BLFile.Substring(BLFile.IndexOf(" ") + 1).Trim
            End If
        End If
        If cmdText Like ("* [-]B") Or cmdText Like ("* [-]B *") Then
            SpecifyToffset = True
            If cmdText Like ("* [-]B *") Then
                BLFile = cmdText.Substring(cmdText.LastIndexOf(" -B ") + 4).Trim & " "
                SigmaText = BLFile.Substring(0, BLFile.IndexOf(" ")).Trim
                ToffsetText = BLFile.Substring(BLFile.IndexOf(" ") + 1).Trim
            End If
        End If
        ' The blocks run in the order -S, -B, -BS, -SB, and each one rewrites SigmaText and
        ' ToffsetText. When more than one switch carries values, the last block to match sets
        ' them; the two Specify flags only accumulate.
        If cmdText Like ("* [-]BS") Or cmdText Like ("* [-]BS *") Then
            SpecifySigma = True
            SpecifyToffset = True
            If cmdText Like ("* [-]BS *") Then
                ' " -BS " is five characters long, so adding 4 lands on its trailing space, which
                ' Trim then removes. The same holds for -SB.
                BLFile = cmdText.Substring(cmdText.LastIndexOf(" -BS ") + 4).Trim & " "
                SigmaText = BLFile.Substring(0, BLFile.IndexOf(" ")).Trim
                ToffsetText = BLFile.Substring(BLFile.IndexOf(" ") + 1).Trim
            End If
        End If
        If cmdText Like ("* [-]SB") Or cmdText Like ("* [-]SB *") Then
            SpecifySigma = True
            SpecifyToffset = True
            If cmdText Like ("* [-]SB *") Then
                BLFile = cmdText.Substring(cmdText.LastIndexOf(" -SB ") + 4).Trim & " "
                SigmaText = BLFile.Substring(0, BLFile.IndexOf(" ")).Trim
                ToffsetText = BLFile.Substring(BLFile.IndexOf(" ") + 1).Trim
            End If
        End If

        OptimizeForMemory = False
        Dim tmmFile As ThermalModel
        tmmFile = Nothing
        tarpPreference.OptimizeDataStorage = 1

        ' In VB, Nothing compares equal to "", so a missing or unfound -T file skips this block
        ' and ends the run at its Else, before anything is written.
        If BinaryFile <> "" AndAlso FSO.FileExists(BinaryFile) = True Then
            ' FileList was set to "" above, so the .cvr is named after the output file:
            ' "C:\RUN\MODEL.OUT" gives "C:\RUN\MODEL.cvr".
            If FileList.Trim = "" Then
                CoverFilename = FSO.GetParentFolderName(BinaryFile) & "\" & FSO.GetBaseName(BinaryFile) & ".cvr"
                If FSO.FileExists(CoverFilename) = True Then
                    ' Declining the deletion ends the process, so an existing .cvr is not appended
                    ' to.
                    If MsgBox("File exists.  Do you wish to delete?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Kill(CoverFilename)
                    Else
                        CoverFilename = ""
                        End
                    End If
                End If
            Else
                If FSO.FolderExists(FileList) = True Then
                    CoverFilename = FileList
                Else
                    CoverFilename = FSO.GetParentFolderName(BinaryFile) & "\" & FSO.GetBaseName(BinaryFile) & ".cvr"
                End If
                If FSO.FileExists(CoverFilename) = True Then
                    If MsgBox("File exists.  Do you wish to delete?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Kill(CoverFilename)
                    Else
                        CoverFilename = ""
                        End
                    End If
                End If
            End If
            FileList = CoverFilename
            ' Above 750,000,000 bytes a 32-bit build asks whether to favour memory over speed. A
            ' 64-bit build keeps speed without asking.
            If FSO.GetFile(BinaryFile).Size > 750000000 Then
                If CompileAs64Bit Then
                    OptimizeForMemory = False
                Else
                    If MsgBox("Large file size detected (>750 MB).  This may cause issues with an" & vbCrLf _
                              & "OutOfMemoryException.  Do you wish to Optimize for Memory instead" & vbCrLf _
                              & "of Performance when processing Conductors?  It is recommended to first" & vbCrLf _
                              & "try with Performance Optimized and if it fails, retry with Memory Optimized." & vbCrLf _
                              & vbCrLf & "Yes to Optimize for Memory, No to Optimize for Performance.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        OptimizeForMemory = True
                    Else
                        OptimizeForMemory = False
                    End If
                End If
            End If
            ' A fresh session and CoverData are made for each conversion, so no section data from
            ' earlier use of the module is carried into this file.
            CurSession = New tarpSession("")
            CoverData = New coverObjects
            tarpPreference.OptimizeForMemory = 0

            Console.WriteLine("COVeR File:" & CoverFilename)
            If IsNothing(BinaryFile) = False Then
                Console.WriteLine("Output File:" & BinaryFile)
                With CoverData.Temps
                    SourceFormat = ""
                    .SourceFile = BinaryFile
                    Dim f As StreamReaderPlus = OpenStreamReader(.SourceFile, True, True, True)
                    Dim line As String
                    Dim LineCount As Integer
                    ' Up to 500 lines are scanned for a known program banner. The first line that
                    ' matches sets SourceFormat and ends the scan, so the order of the tests
                    ' decides the winner when a line matches several.
                    For LineCount = 1 To 500
                        line = f.ReadLine
                        If IsNothing(line) Then Exit For
                        ' SourceFormat was cleared just above, so each "Like ... = False" guard in
                        ' this chain holds on this first scan.
                        If line Like ("*EUROPEAN  SPACE  AGENCY*") And SourceFormat Like ("ESA*") = False Then
                            SourceFormat = "ESABLK"
                            .SourceParameter = "T"
                            Exit For
                        ElseIf Trim(line) Like ("*'85 (SINDA '85)*") And SourceFormat Like ("SINDA85*") = False Then
                            SourceFormat = "SINDA85"
                            .SourceParameter = "T"
                            Exit For
                        ElseIf Trim(line) Like ("*S I N D A / F L U I N T*") And SourceFormat Like ("SINDA85*") = False Then
                            SourceFormat = "SINDA85"
                            .SourceParameter = "T"
                            Exit For
                        ElseIf Trim(line) Like ("*Cullimore and Ring Technologies, Inc.*") And SourceFormat Like ("SINDA85*") = False Then
                            SourceFormat = "SINDA85"
                            .SourceParameter = "T"
                            Exit For
                        ElseIf (line Like ("*J.D.GASKI SINDA/G*") Or line Like ("*GASKI SINDA/G*")) And SourceFormat Like ("SINDA/G*") = False Then
                            SourceFormat = "SINDA/G"
                            .SourceParameter = "T"
                            Exit For
                        ElseIf Trim(line) Like ("-99999*") And (SourceFormat Like ("TMG-T*") Or SourceFormat Like ("TMG-Q QNODEF*")) = False Then
                            SourceFormat = "TMG"
                            .SourceParameter = "T"
                            Exit For
                        ElseIf Trim(line) Like ("Options for run:*") And (SourceFormat Like ("TMG-G*") Or SourceFormat Like ("TMG-Q REPF*")) = False Then
                            SourceFormat = "TMG"
                            .SourceParameter = "G"
                            Exit For
                        ElseIf Trim(line) Like ("Thermal Analysis Kit*") And SourceFormat Like ("TAK-*") = False Then
                            SourceFormat = "TAK"
                            .SourceParameter = "T"
                            Exit For
                        ElseIf (Trim(line) = "C ***************** HEATRATE ARRAY DATA *****************" And SourceFormat Like ("TSS-*") = False) Then
                            SourceFormat = "TSS"
                            .SourceParameter = "Q"
                            Exit For
                        ElseIf Trim(line) Like ("C SINDA/FLUINT data created with Thermal Desktop*") And SourceFormat Like ("DESKTOP-*") = False Then
                            SourceFormat = "Desktop"
                            .SourceParameter = "Q"
                            Exit For
                        End If
                    Next
                    ' LineCount reaches 501 only when all 500 lines were read without a match.
                    ' Reaching end of file earlier leaves a smaller count and shows no message; in
                    ' both cases SourceFormat stays empty.
                    If LineCount = 501 Then
                        MsgBox("Format could not be identified")
                    End If
                    f.Close()
                    FileWritten = False
                    .NoNodes = 0
                    .NoTimesteps = 0
                    ' The output file is read four times, with parameters T, Q, G and C, and each
                    ' pass writes its own sheet into the .cvr.
                    .SourceParameter = "T"
                    .SourceFile = BinaryFile
                    .SourceFormat = SourceFormat
                    .SheetName = "Temperatures"
                    IsRunning = True
                    ' AllData asks for node names, timesteps and values in one pass, which fills
                    ' NoNodes and NoTimesteps for the checks below.
                    .GetCSVData(tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                    IsRunning = False
                    ' The mask has NoTimesteps + 1 slots and slot 0 stays False. With 3 timesteps
                    ' it holds {False, True, True, True}, so every real timestep is written.
                    Dim ValidTimesteps(.NoTimesteps) As Boolean
                    For i = 1 To .NoTimesteps
                        ValidTimesteps(i) = True
                    Next
                    ' A section with no nodes is skipped and FileWritten keeps its value, so the
                    ' first section that does have nodes becomes the first one written.
                    If .NoNodes <> 0 Then
                        .WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, True, ValidTimesteps)
                        FileWritten = True
                    End If
                End With
            End If
            tarpPreference.OptimizeForMemory = 0

            If IsNothing(BinaryFile) = False Then
                With CoverData.Heats
                    .NoNodes = 0
                    .NoTimesteps = 0
                    .SourceParameter = "Q"
                    .SourceFile = BinaryFile
                    .SourceFormat = SourceFormat
                    .SheetName = "Heat Loads"
                    IsRunning = True
                    .GetCSVData(tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                    IsRunning = False
                    Dim ValidTimesteps(.NoTimesteps) As Boolean
                    For i = 1 To .NoTimesteps
                        ValidTimesteps(i) = True
                    Next
                    ' ReDim without Preserve gives NodeListSorted as many empty slots as NodeList
                    ' has and discards whatever it held before.
                    ReDim .NodeListSorted(.NodeList.GetUpperBound(0))
                    If .NoNodes <> 0 Then
                        .WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, True, ValidTimesteps)
                        FileWritten = True
                    End If
                End With
            End If
            If OptimizeForMemory Then
                tarpPreference.OptimizeForMemory = 1
            Else
                tarpPreference.OptimizeForMemory = 1
                GC.Collect()
            End If
            If IsNothing(BinaryFile) = False Then
                ' Conductances are read with the memory preference set to 1, which the dataset
                ' class reads during GetCSVData.
                With CoverData.Conds
                    .NoNodes = 0
                    .NoTimesteps = 0
                    .SourceParameter = "G"
                    .SourceFile = BinaryFile
                    .SourceFormat = SourceFormat
                    .SheetName = "Conductances"
                    IsRunning = True
                    .GetCSVData(tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                    IsRunning = False
                    Dim ValidTimesteps(.NoTimesteps) As Boolean
                    For i = 1 To .NoTimesteps
                        ValidTimesteps(i) = True
                    Next
                    If .NoNodes <> 0 Then
                        .WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, True, ValidTimesteps)
                        FileWritten = True
                    End If
                End With
            End If
            ' Cap is placed last so we can flush the memory stores after processing
            tarpPreference.OptimizeForMemory = 0
            If IsNothing(BinaryFile) = False Then
                With CoverData.Caps
                    .NoNodes = 0
                    .NoTimesteps = 0
                    .SourceParameter = "C"
                    .SourceFile = BinaryFile
                    .SourceFormat = SourceFormat
                    .SheetName = "Capacitances"
                    IsRunning = True
                    .GetCSVData(tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                    IsRunning = False
                    Dim ValidTimesteps(.NoTimesteps) As Boolean
                    For i = 1 To .NoTimesteps
                        ValidTimesteps(i) = True
                    Next
                    If .NoNodes <> 0 Then
                        .WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, True, ValidTimesteps)
                        FileWritten = True
                    End If
                End With
            End If
        Else
            ' Every later section goes into the .cvr that the output file starts.
            Console.WriteLine("ERROR: No TMM Output file found")
            Exit Sub
        End If

        If IsNothing(KHeatsFile) = False Then
            ' Both a non-empty name and an existing file are needed. The model is read with the
            ' format tag found in the output file, not a tag detected from this file.
            If KHeatsFile <> "" AndAlso FSO.FileExists(KHeatsFile) = True Then
                Console.WriteLine("Input File:" & KHeatsFile)
                tmmFile = New ThermalModel
                tmmFile.FileName = KHeatsFile
                tmmFile.FileType = SourceFormat
                tmmFile.ReadModel(True, True, True, False, Nothing, Nothing)
                IsRunning = True
                ' FindSubNetwork works from the boundary and sub-network data held in
                ' CoverData.BHF and fills SubNetNodes and CompressList.
                tmmFile.FindSubNetwork(CoverData.BHF.NodeSubNetwork, CoverData.BHF.SubNetworkLevels, CoverData.BHF.BoundaryNodes, SubNetNodes, CompressList, CoverData.Groups, False, Nothing, Nothing)
                ' An upper bound of 0 means a one-slot list, so compression runs only when
                ' CompressList has two or more slots.
                If CompressList.GetUpperBound(0) <> 0 Then tmmFile.CompressSubNetwork(CompressList)
                IsRunning = True
                If IsNothing(KHeatsFile) = False Then
                    GC.Collect()
                    ' The sort comes before the merge because each conductor is placed at its
                    ' IndexForNodeI position below and that order is then binary-searched.
                    tmmFile.SortOnNodeIJ(True, True)
                    If RadkFile <> "" AndAlso FSO.FileExists(RadkFile) = True Then
                        Console.WriteLine("Radk File:" & RadkFile)
                        CoverData.Radks = New ThermalModel
                        CoverData.Radks.FileName = RadkFile
                        CoverData.Radks.FileType = SourceFormat
                        CoverData.Radks.ReadRadkFile(False, Nothing, Nothing)

                        If CoverData.Radks.tmmConductors.Count > 0 Then
                            ' These arrays have Count + 1 slots because VB array bounds are upper
                            ' bounds. CInew maps a sorted position back to the conductor's place
                            ' in tmmConductors.
                            Dim CIsplaceString() As String = New String(tmmFile.tmmConductors.Count) {}
                            Dim CJsplaceString() As String = New String(tmmFile.tmmConductors.Count) {}
                            Dim ConNoString() As String = New String(tmmFile.tmmConductors.Count) {}
                            Dim CInew() As Integer = New Integer(tmmFile.tmmConductors.Count) {}
                            Dim CapValue() As Single = New Single(CoverData.Radks.tmmNodes.Count - 1) {}
                            Dim CapNames() As String = New String(CoverData.Radks.tmmNodes.Count - 1) {}

                            'Link tmmFile.tmmConductors to tmmFile.tmmNodes including repeates and self couplings
                            For i = 0 To tmmFile.tmmConductors.Count - 1
                                D = tmmFile.tmmConductors.Item(i).IndexForNodeI
                                CIsplaceString(D) = tmmFile.tmmConductors.Item(i).SubmodelI.Trim & tmmFile.tmmConductors.Item(i).NodeI
                                CJsplaceString(D) = tmmFile.tmmConductors.Item(i).SubmodelJ.Trim & tmmFile.tmmConductors.Item(i).NodeJ
                                ConNoString(D) = tmmFile.tmmConductors.Item(i).CondNo
                                CInew(D) = i
                            Next

                            For i = 0 To CoverData.Radks.tmmNodes.Count - 1
                                CapValue(i) = CoverData.Radks.tmmNodes.Item(i).CapValue
                                CapNames(i) = CoverData.Radks.tmmNodes.Item(i).Submodel.Trim & CoverData.Radks.tmmNodes.Item(i).NodeNo
                            Next
                            ' CapValue is passed as a companion array and is reordered with
                            ' CapNames, so each capacitance stays beside its node name.
                            QuickSort(CapNames, 0, CoverData.Radks.tmmNodes.Count - 1, True, CompareOptions.LongThenString, CapValue, Nothing, Nothing, Nothing, -1, False, "CoverDataSelection.ButtonCreate")
                            ' The model's node list is rebuilt from the radiation file's nodes in
                            ' sorted name order, replacing the nodes read from the input file.
                            tmmFile.tmmNodes.Clear()
                            For i = 0 To CoverData.Radks.tmmNodes.Count - 1
                                tmmFile.tmmNodes.Add(CapNames(i))
                                With tmmFile.tmmNodes.Item(i)
                                    .NodeID = CapNames(i)
                                    ' The text up to and including the first dot becomes Submodel
                                    ' and the rest becomes NodeNo. "MAIN.12" gives "MAIN." and 12;
                                    ' a name with no dot gives an empty Submodel, and the whole
                                    ' name is converted by CInt.
                                    .Submodel = CapNames(i).Substring(0, CapNames(i).IndexOf(".") + 1)
                                    .NodeNo = CInt(CapNames(i).Substring(CapNames(i).IndexOf(".") + 1))
                                    .CapValue = CapValue(i)
                                End With
                            Next
                            Dim NewSubmodel, NewNodeNo As String
                            Dim TMMindex As Integer
                            For i = 0 To CoverData.Radks.tmmConductors.Count - 1
                                NewSubmodel = CoverData.Radks.tmmConductors.Item(i).SubmodelI.Trim & CoverData.Radks.tmmConductors.Item(i).NodeI
                                NewNodeNo = CoverData.Radks.tmmConductors.Item(i).SubmodelJ.Trim & CoverData.Radks.tmmConductors.Item(i).NodeJ
                                ' TMMindex is pointer to CVRindex. The arrays' last slot stays empty (ranks run
                                ' 0 to Count - 1), so the search stops before it.
                                TMMindex = BinarySearch(NewSubmodel, CIsplaceString, , -1, tmmFile.tmmConductors.Count - 1)
                                If TMMindex = -1 Then Stop
                                If TMMindex > 0 Then
                                    While CIsplaceString(TMMindex - 1) = CIsplaceString(TMMindex)
                                        TMMindex -= 1
                                        If TMMindex < 1 Then Exit While
                                    End While
                                End If

                                While CIsplaceString(TMMindex) <> NewSubmodel OrElse CJsplaceString(TMMindex) <> NewNodeNo OrElse CInt(ConNoString(TMMindex)) <> CoverData.Radks.tmmConductors.Item(i).CondNo
                                    If CIsplaceString(TMMindex) <> NewSubmodel Then Exit While
                                    TMMindex += 1
                                    If TMMindex > tmmFile.tmmConductors.Count Then Exit While
                                End While
                                ' Now we have a TMMindex which points to the correct Radks location
                                If CIsplaceString(TMMindex) = NewSubmodel AndAlso CJsplaceString(TMMindex) = NewNodeNo And CInt(ConNoString(TMMindex)) = CoverData.Radks.tmmConductors.Item(i).CondNo Then
                                    ' Matches.  Place data into .tmm.  No variation between temps for radks.
                                    tmmFile.tmmConductors.Item(CInew(TMMindex)).CondType = "Rk"
                                    tmmFile.tmmConductors.Item(CInew(TMMindex)).CondValue = CoverData.Radks.tmmConductors.Item(i).CondValue
                                End If
                            Next
                        End If
                    End If
                Else
                    GC.Collect()
                    tmmFile.SortOnNodeIJ(True, True)
                End If

                ' The .cvr's size is read here, after the output-file sections have been written,
                ' and is passed along with its name.
                tmmFile.WriteToBinaryFile(CoverFilename, FSO.GetFile(CoverFilename).Size, Nothing, Nothing, False, Nothing, Nothing, False, False)
                IsRunning = False
            End If
        End If
        ' The heating file is scanned for a banner the same way, with SourceFormat still holding
        ' the tag found in the output file.
        If TempFile <> "" AndAlso FSO.FileExists(TempFile) = True Then
            Console.WriteLine("Environment File:" & TempFile)
            If IsNothing(CoverData.EnvHeats) Then
                CoverData.EnvHeats = New tarpDataSet
            End If
            With CoverData.EnvHeats
                .SourceFile = TempFile
                Dim f As StreamReaderPlus = OpenStreamReader(.SourceFile, True, True, True)
                Dim line As String
                Dim LineCount As Integer
                For LineCount = 1 To 500
                    line = f.ReadLine
                    If IsNothing(line) Then Exit For
                    ' On this second scan, a guard that matches the tag carried over from the
                    ' output file makes its banner line be passed by, so the scan runs on and that
                    ' tag is kept unless another banner matches.
                    If line Like ("*EUROPEAN  SPACE  AGENCY*") And SourceFormat Like ("ESA*") = False Then
                        SourceFormat = "ESABLK"
                        .SourceParameter = "T"
                        Exit For
                    ElseIf Trim(line) Like ("*'85 (SINDA '85)*") And SourceFormat Like ("SINDA85*") = False Then
                        SourceFormat = "SINDA85"
                        .SourceParameter = "T"
                        Exit For
                    ElseIf Trim(line) Like ("*S I N D A / F L U I N T*") And SourceFormat Like ("SINDA85*") = False Then
                        SourceFormat = "SINDA85"
                        .SourceParameter = "T"
                        Exit For
                    ElseIf Trim(line) Like ("*Cullimore and Ring Technologies, Inc.*") And SourceFormat Like ("SINDA85*") = False Then
                        SourceFormat = "SINDA85"
                        .SourceParameter = "T"
                        Exit For
                    ElseIf (line Like ("*J.D.GASKI SINDA/G*") Or line Like ("*GASKI SINDA/G*")) And SourceFormat Like ("SINDA/G*") = False Then
                        SourceFormat = "SINDA/G"
                        .SourceParameter = "T"
                        Exit For
                    ElseIf Trim(line) Like ("-99999*") And (SourceFormat Like ("TMG-T*") Or SourceFormat Like ("TMG-Q QNODEF*")) = False Then
                        SourceFormat = "TMG"
                        .SourceParameter = "T"
                        Exit For
                    ElseIf Trim(line) Like ("Options for run:*") And (SourceFormat Like ("TMG-G*") Or SourceFormat Like ("TMG-Q REPF*")) = False Then
                        SourceFormat = "TMG"
                        .SourceParameter = "G"
                        Exit For
                    ElseIf Trim(line) Like ("Thermal Analysis Kit*") And SourceFormat Like ("TAK-*") = False Then
                        SourceFormat = "TAK"
                        .SourceParameter = "T"
                        Exit For
                    ElseIf (Trim(line) = "C ***************** HEATRATE ARRAY DATA *****************" And SourceFormat Like ("TSS-*") = False) Then
                        SourceFormat = "TSS"
                        .SourceParameter = "Q"
                        Exit For
                    ElseIf Trim(line) Like ("C SINDA/FLUINT data created with Thermal Desktop*") And SourceFormat Like ("DESKTOP-*") = False Then
                        SourceFormat = "Desktop"
                        .SourceParameter = "Q"
                        Exit For
                    End If
                Next
                If LineCount = 501 Then
                    MsgBox("Format could not be identified")
                End If
                f.Close()
                .NoNodes = 0
                .NoTimesteps = 0
                ' The heating data is always read as parameter Q, whatever letter the scan set.
                .SourceParameter = "Q"
                .SourceFile = TempFile
                .SourceFormat = SourceFormat
                IsRunning = True
                .GetCSVData(tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                IsRunning = False
                If .NoNodes <> 0 Then
                    ' Unlike the output-file sections, no timestep mask is passed here.
                    .WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, False, Nothing)
                    FileWritten = True
                End If
            End With
        End If
        ' Radiation couplings get a section of their own only when no input model was used. With a
        ' model, they were merged into its conductors above.
        If RadkFile <> "" AndAlso FSO.FileExists(RadkFile) = True AndAlso Not (KHeatsFile <> "" AndAlso FSO.FileExists(KHeatsFile) = True) Then
            Console.WriteLine("Radk File:" & RadkFile)
            CoverData.Radks = New ThermalModel
            CoverData.Radks.FileName = RadkFile
            CoverData.Radks.FileType = SourceFormat
            CoverData.Radks.ReadRadkFile(False, Nothing, Nothing)
            IsRunning = True
            ' As with the model section, the .cvr's current size is passed along with its name.
            CoverData.Radks.WriteRadksToBinaryFile(CoverFilename, FSO.GetFile(CoverFilename).Size, False, Nothing, Nothing)
            IsRunning = False
        End If
        If SpecifyToffset Or SpecifySigma Then
            If SpecifyToffset And SpecifySigma Then
                Console.WriteLine("Calcualting BLs and Sinks:" & vbCrLf & "  Sigma:" & SigmaText & vbCrLf & "  Toffset:" & ToffsetText)
            ElseIf SpecifyToffset Then
                Console.WriteLine("Calcualting BLs:" & vbCrLf & "  Sigma:" & SigmaText & vbCrLf & "  Toffset:" & ToffsetText)
            ElseIf SpecifySigma Then
                Console.WriteLine("Calcualting Sinks:" & vbCrLf & "  Sigma:" & SigmaText & vbCrLf & "  Toffset:" & ToffsetText)
            End If
            Dim BLtarp As New tarpBackload
            Dim TempCopy As New tarpDataSet
            ' A missing or non-numeric sigma falls back to 5.67E-8. With a bare -BS switch both
            ' values fall back to their defaults.
            If IsNumeric(SigmaText) Then
                BLtarp.StefanBoltzman = CSng(SigmaText)
            Else
                BLtarp.StefanBoltzman = 0.0000000567
            End If
            If IsNumeric(ToffsetText) Then
                BLtarp.TempOffset = CSng(ToffsetText)
            Else
                BLtarp.TempOffset = 273.15
            End If
            With BLtarp
                .TempFilename = CoverData.Temps.SourceFile
                .TempFormat = CoverData.Temps.SourceFormat
                .TempDataSet.SourceFile = CoverData.Temps.SourceFile
                .TempDataSet.SourceFormat = CoverData.Temps.SourceFormat
                .TempDataSet.SourceParameter = "T"

                IsRunning = True
                ' Only node names and timesteps are loaded from the output file here; the values
                ' are not needed to build the node list.
                .TempDataSet.GetCSVData(tarpDataSet.ValidData.NodesAndTimestepsOnly, False, Nothing, Nothing, False, "")
                IsRunning = False
                ' Slot 0 of BLNodes is unused.
                ReDim .BLNodes(.TempDataSet.NoNodes)
                ' NodeListSorted starts at 0 while BLNodes starts at 1, so node i goes to slot i +
                ' 1. With 3 nodes, BLNodes fills slots 1 to 3.
                For i = 0 To .TempDataSet.NoNodes - 1
                    .BLNodes(i + 1) = .TempDataSet.NodeListSorted(i)
                Next
                .RadkFilename = RadkFile
                .RadkFormat = "Desktop"
                .HeatRateFilename1 = TempFile
                ' The detected heating format keeps only the text before its first dash, so a
                ' result such as "ABC-Q" becomes "ABC". A bare dash, or a result with no dash,
                ' stops execution instead.
                .HeatRateFormat1 = AutoDetermineFormat(.HeatRateFilename1, "")
                If .HeatRateFormat1 = "-" Then
                    Stop
                ElseIf Not -1 = .HeatRateFormat1.IndexOf("-") Then
                    .HeatRateFormat1 = .HeatRateFormat1.Substring(0, .HeatRateFormat1.IndexOf("-"))
                Else
                    Stop
                End If

                ' The calculation writes its results under this scratch name, and the backload
                ' section below reads that same path back.
                .OutputFilename = Path.Combine(COVeRScratchDirectory, "Temp.bl")
                .OutputFormat = CoverData.Temps.SourceFormat
                .IgnoreSelfView = False
                ' Always calculate BLs
                ' Calculate Sinks later
                .Calculate(False, Nothing, Nothing)
            End With
            If SpecifyToffset Then
                ' The backload results are read back as a dataset with parameter "BL" and appended
                ' to the .cvr as a separate sheet.
                BLtarp.OutputBackload()
                ' Write Backload data to TarpData.csv and COVeR file
                If IsNothing(CoverData.Backloads) Then
                    CoverData.Backloads = New tarpDataSet
                End If
                With CoverData.Backloads
                    .SourceFile = Path.Combine(COVeRScratchDirectory, "Temp.bl")
                    .SourceFormat = "TARP"
                    .SourceParameter = "BL"
                    .SheetName = "Backloads"
                    IsRunning = True
                    .GetCSVData(tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                    IsRunning = False
                    If .NoNodes <> 0 Then
                        .WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, True, Nothing)
                        FileWritten = True
                    End If
                End With
            End If
            If SpecifySigma Then
                ' Write Sink data to TarpData.csv and COVeR file
                BLtarp.OutputEqSinks()
                If IsNothing(CoverData.EqSinks) Then
                    CoverData.EqSinks = New tarpDataSet
                End If
                With CoverData.EqSinks
                    .SourceFile = Path.Combine(COVeRScratchDirectory, "Temp.snk")
                    .SourceFormat = "TARP"
                    .SourceParameter = "Sink"
                    .SheetName = "Sinks"
                    IsRunning = True
                    .GetCSVData(tarpDataSet.ValidData.AllData, False, Nothing, Nothing, True, "")
                    IsRunning = False
                    If .NoNodes <> 0 Then
                        .WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, True, Nothing)
                        FileWritten = True
                    End If
                End With
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reads four or five encrypted lines, checks that the machine name, end date and edition
    ''' decrypt to usable values, then applies the machine, expiry and local-install rules and sets
    ''' TarpPro and TarpCover from the tier line. PrintInfo shows the decoded details, and
    ''' DisplayNearEndDateWarning controls the four-week notice.
    ''' </summary>
    Public Function ValidateLicenseFile(ByVal LicenseFile As String, Optional ByVal PrintInfo As Boolean = False, Optional ByVal DisplayNearEndDateWarning As Boolean = True) As Boolean
        Dim Str, ComputerName, EndDate As String
        Dim IntD As Int32
        Dim FSO As New FSO2
        Dim Lines As Int64
        Dim NewValue As String
        Dim LicenseType, SecondLicenseType As String
        Dim version As Byte
        Dim ErrorCount As Byte = 0
        Dim line As String
        Const Pword As String = "<LICENSE_PASSWORD_1>"
        Const Pword2 As String = "<LICENSE_PASSWORD_2>"


        ' Check for valid License file.  And obtains Install Level
        On Error GoTo ErrTrap
        If FSO.FileExists(LicenseFile) = False Then
            MsgBox("License file not found...Opening in Demo Mode.")
            Return False
        End If

        ' The file is opened in binary mode so ReadBinaryLine can pull it one byte at a time.
        IntD = FreeFile()
        FileOpen(IntD, LicenseFile, OpenMode.Binary)
        ' Read 1st line
        line = ReadBinaryLine(IntD)
        SecondLicenseType = DecryptStr(line, Pword)
        If SecondLicenseType = "TARP v2.x" Then
            LicenseType = SecondLicenseType
            version = 5
            line = ReadBinaryLine(IntD)
        Else
            LicenseType = "TARP v1.x"
            version = 4
            Str = ""
        End If
        For Lines = 1 To version
            If Lines <> 1 Then
                line = ReadBinaryLine(IntD)
            End If
            ' Reaching end of file before the last expected line means the file is short, and the
            ' check fails with a message.
            If Lines < version And EOF(IntD) = True Then
                MsgBox("Premature end of License file reached...Please contact Technical Supoprt at licensing@vendor.example")
                Return False
            End If
            Select Case Lines
                Case 1
                    If LicenseType = "TARP v1.x" Then
                        ' Use 1st Password
                        ComputerName = DecryptStr(line, Pword)
                    End If
                    If LicenseType = "TARP v2.x" And DecryptStr(line, Pword) = "GENERAL" Then
                        ComputerName = "GENERAL"
                    ElseIf LicenseType = "TARP v2.x" And DecryptStr(line, Pword) = "GOVERNMENT" Then
                        ComputerName = "GOVERNMENT"
                    ElseIf LicenseType = "TARP v2.x" Then
                        ComputerName = DecryptStr(line, Pword2)
                    End If
                Case 2
                    If LicenseType = "TARP v1.x" Then
                        ' Use 1st Password
                        EndDate = DecryptStr(line, Pword)
                    End If
                    If LicenseType = "TARP v2.x" Then
                        EndDate = DecryptStr(line, Pword2)
                    End If
                Case 3
                    If LicenseType = "TARP v1.x" Then
                        NewValue = DecryptStr(line, UCase(ComputerName))
                    End If
                    If LicenseType = "TARP v2.x" Then
                        NewValue = DecryptStr(line, UCase(ComputerName) & EndDate)
                    End If
                Case 4
                    If LicenseType = "TARP v1.x" Then
                        ' Use 1st Password
                        line = DecryptStr(line, Pword)
                    End If
                    If LicenseType = "TARP v2.x" Then
                        Str = DecryptStr(line, Pword2)
                    End If
                Case 5 'Version 2.x only
                    If LicenseType = "TARP v2.x" Then
                        line = DecryptStr(line, Pword2)
                    End If
            End Select
        Next
        FileClose(IntD)
        'MsgBox any error messages
        If IsNothing(ComputerName) Then
            MsgBox("Computer name could not be read from license file")
            Return False
        ElseIf IsNothing(EndDate) Then
            MsgBox("End Date could not be read from license file")
            Return False
        ElseIf IsNothing(NewValue) Then
            MsgBox("License Version could not be read from license file")
            Return False
        ElseIf Not (NewValue = "Stand-Alone Version" Or NewValue = "Network Version") Then
            MsgBox("License Version could not be read from license file")
            Return False
        Else
            ' The result is set True here, and the later checks may clear it again.
            ValidateLicenseFile = True
            'Remove '-date' if exists
            If EndDate.ToString Like ("*[-]DATE") Then
                EndDate = Mid(EndDate, 1, InStr(1, EndDate, "-DATE", CompareMethod.Text) - 1)
            End If
            If IsDate(EndDate) = False Then
                MsgBox("End Date could not be read from license file")
                Return False
            End If
            ' Only a stand-alone license is tied to a machine, by comparing it with the
            ' COMPUTERNAME environment variable in upper case.
            If NewValue = "Stand-Alone Version" And UCase(ComputerName) <> UCase(Environ("COMPUTERNAME")) Then
                MsgBox("Computer name does not match current machine." & vbCrLf & _
                       "Please contact Technical Support at licensing@vendor.example" & vbCrLf & _
                       "Opening TARP in Demo Mode")
                ValidateLicenseFile = False
            End If
            ' Check temporary license file date not expired
            If Now > CDate(EndDate) Then
                MsgBox("License has expired.  Please contact Sample Vendor at licensing@vendor.example" & vbCrLf _
                       & "Opening TARP in Demo Mode")
                ValidateLicenseFile = False
            ElseIf DateDiff("d", Date.Now, CDate(EndDate)) <= 28 And DisplayNearEndDateWarning = True Then
                MsgBox("Within last 4 weeks of valid license." & vbCrLf & "Please contact Technical Support at licensing@vendor.example")
            End If
            If NewValue = "Stand-Alone Version" Then
                ' Check license file not located on a network drive or a CDROM
                ValidateLicenseFile = False
                For Each d As IO.DriveInfo In FSO.Drives
                    If d.DriveType = IO.DriveType.Network Then
                        MsgBox("Mapped Drives not supported")
                        ValidateLicenseFile = False
                    ElseIf d.DriveType = IO.DriveType.Fixed Then
                        If AppDomain.CurrentDomain.BaseDirectory Like d.Name.Substring(0, 1) & ":*" Then
                            ValidateLicenseFile = True
                        End If
                    ElseIf d.DriveType = IO.DriveType.CDRom Or d.DriveType = IO.DriveType.Removable Then
                    End If
                Next
                ' A UNC base directory that starts with \\ followed by this computer's own name
                ' also counts as local.
                If UCase(AppDomain.CurrentDomain.BaseDirectory) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then
                    ' Installed (vs running) on local drive
                    ValidateLicenseFile = True
                End If
                If Not ValidateLicenseFile Then
                    MsgBox("The application path is not resident on this computer." & vbCrLf & "TARP must be installed on a local machine.")
                    Exit Function
                End If
            End If
            ' The tier text must match exactly. "CoVER+TARP Pro Version" sets both flags, "TARP
            ' Pro Version" sets only TarpPro, and any other text leaves both False.
            TarpPro = False
            TarpCover = False
            If Str = "TARP Pro Version" Then TarpPro = True
            If Str = "CoVER+TARP Pro Version" Then
                TarpPro = True
                TarpCover = True
            End If
            If PrintInfo = True Then
                MsgBox("App Path: " & AppDomain.CurrentDomain.BaseDirectory & vbCrLf _
                         & "Computer: " & ComputerName & vbCrLf _
                         & "License : " & NewValue & vbCrLf _
                         & "Version : " & IIf(TarpCover, "CoVER+Tarp Pro", IIf(TarpPro, "TARP Pro", "TARP")) & vbCrLf _
                         & "End Date: " & EndDate)
            End If
            Exit Function
        End If
ErrTrap:
        ' Up to ten times, the handler busy-waits two seconds, counts the error, breaks into a
        ' debugger if one is attached with Stop, and then Resume reruns the statement that failed.
        ' After that it shows a message, closes the file and returns whatever result has been
        ' assigned so far.
        If ErrorCount < 10 Then
            Dim StartDTime As Date = Now
            Do Until DateDiff(DateInterval.Second, StartDTime, Now) >= 2
            Loop
            ErrorCount += 1
        Else
            MsgBox("Error in validate_license_file." & vbCrLf & "Please contact Sample Vendor at licensing@vendor.example")
            FileClose(IntD)
            Exit Function
        End If
        Stop
        Resume
    End Function
    ''' <summary>
    ''' Reads one line from a file opened in binary mode, one byte at a time, converting each byte
    ''' with Chr. A line ends at CR LF, which is removed, or at end of file, where the text is
    ''' returned as it stands: the bytes "AB" CR LF give "AB".
    ''' </summary>
    Function ReadBinaryLine(ByVal FileSpec As Integer) As String
        Dim Byte1 As Byte
        Dim tempstr As String = ""
        While True
            FileGet(FileSpec, Byte1)
            tempstr += Chr(Byte1)
            ' CR LF is checked before EOF, so a final line that ends in CR LF is trimmed the same
            ' way as the others.
            If tempstr Like ("*" & vbCrLf) Then
                tempstr = Mid(tempstr, 1, Len(tempstr) - 2)
                Exit While
            ElseIf EOF(FileSpec) Then
                Exit While
            End If
        End While
        Return tempstr
    End Function
End Module
