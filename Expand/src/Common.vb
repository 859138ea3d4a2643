Partial Module Common

Public Function ParseString(ByRef InputStr As String, ByVal Separator As Object, _
       ByRef NoEntries As Integer, Optional ByRef TrimValues As Boolean = True) _
       As String()

'  Purpose: This routine takes a string, parses it and returns the
'           individual strings as an array of strings.
'           The delimiters can be of two types, 1) a character string or a
'           field width or 2) an array containing either the field widths
'           or the delimiter characters.
'
'           Type 1) delimiters (i.e. Separator is a string or integer)
'                    A string separator splits the input at each occurrence of
'                    the separator; an integer separator splits the input into
'                    fields of that width.
'
'           Type 2) delimiters (i.e. Separator is an array)
'                    An array of numbers gives the width of each field; an
'                    array of strings gives the delimiter characters.
'                    NoEntries returns the number of entries
'
'                    Variable Types:
'                    InputStr          String
'                    Separator         String, Integer or Array
'                    NoEntries         Integer
'                    Returns           Array(x) of strings

       Dim TempArray() As String
       Dim TempInt As Integer, TempCount As Integer
       Dim [Char] As String
       Dim iii As Integer
       Dim jjj As Integer

       If Not IsArray(Separator) Then

'         If Separator is not an array then we are using delimiters

          If TypeName(Separator) = "Byte" Or TypeName(Separator) = "Integer" _
               Or TypeName(Separator) = "Long" Then

             TempInt = CShort(Separator)
             NoEntries = Int(Len(InputStr) / TempInt) + _
                IIf(Len(InputStr) Mod TempInt <> 0, 1, 0)
             ReDim TempArray(NoEntries - 1)
             For iii = 0 To NoEntries - 1
                TempArray(iii) = Mid(InputStr, iii * TempInt + 1, TempInt)
                If TrimValues Then
                   TempArray(iii) = Trim(TempArray(iii))
                End If
             Next iii
             ParseString = TempArray

          ElseIf TypeName(Separator) = "String" Then

             TempArray = Split(InputStr, Separator)
             NoEntries = UBound(TempArray) + 1
             If TrimValues Then
                For iii = 0 To NoEntries - 1
                   TempArray(iii) = Trim(TempArray(iii))
                Next iii
             End If
             ParseString = TempArray

          Else
             MsgBox("Illegal delimiter type entered")
             ParseString = Nothing
             NoEntries = -1
          End If

       Else

          If TypeName(Separator(0)) = "Byte" Or TypeName(Separator(0)) = "Integer" _
           Or TypeName(Separator(0)) = "Long" Then

'        ******The array contains the width of each field
             NoEntries = UBound(Separator) + 1
             ReDim TempArray(NoEntries - 1)
             TempCount = 1

             For iii = 0 To NoEntries - 1
                If Not IsNumeric(Separator(iii)) Then
                   MsgBox("Illegal value entered in Field Width Array")
                   ParseString = Nothing
                   NoEntries = -1
                   Exit Function
                End If
                TempArray(iii) = Mid(InputStr, TempCount, CShort(Separator(iii)))

                TempCount = TempCount + Separator(iii)
             Next iii
             ParseString = TempArray
          ElseIf TypeName(Separator(0)) = "String" Then
             ReDim TempArray(20)
             TempCount = 1
             NoEntries = 0

             For iii = 1 To Len(InputStr)
                [Char] = Mid(InputStr, iii, 1)
                For jjj = 0 To UBound(Separator)
                   If TypeName(Separator(jjj)) = "String" Then
                      If [Char] = Separator(jjj) Then
                         TempArray(NoEntries) = Mid(InputStr, TempCount, iii - TempCount)
                         If TrimValues Then
                            TempArray(NoEntries) = Trim(TempArray(NoEntries))
                         End If
                         TempCount = iii + 1
                         NoEntries = NoEntries + 1
                         GoTo NextIteration
                      End If
                      If iii = Len(InputStr) Then
                         TempArray(NoEntries) = Mid(InputStr, TempCount, iii - TempCount + 1)
                         If TrimValues Then
                            TempArray(NoEntries) = Trim(TempArray(NoEntries))
                         End If
                      End If
                      If NoEntries > UBound(TempArray) Then
                         ReDim Preserve TempArray(NoEntries + 20)
                      End If
                   End If
                Next jjj
NextIteration:
             Next iii
             ReDim Preserve TempArray(NoEntries)
             NoEntries = NoEntries + 1
             ParseString = TempArray
          End If
       End If

End Function


Public Function ReplaceString(ByRef InputStr As String, Find As Object, ReplaceWith As Object) As String

'   Loops thru the input string and replaces entries in the Find parameter
'   with entries in the ReplaceWith parameter.  NOTE that this routine makes
'   use of the built-in visual basic function Replace.  The Replace function
'   actually has 7 parameters, but because of the error handling that I
'   implemented in this function the user needs to use more code and
'   VB's function should be avoided where possible.  This function may be
'   modified later to exploit some of the other features of VB's Replace function

'   Variable Types:
'      InputStr    String
'      Find        String or Array(x) of Strings
'      ReplaceWith   String or Array(x) of Strings

Dim iii As Short
Dim tReplaceWith() As Object
Dim tFind() As Object

       If Not IsArray(Find) Then
          If TypeName(Find) <> "String" Then
             MsgBox("Only string expressions are valid for the Find parameter")
             Exit Function
          Else
             tFind = {CStr(Find)}
             Find = tFind
          End If
       End If

       If Not IsArray(ReplaceWith) Then
          If TypeName(ReplaceWith) <> "String" Then
             MsgBox("Only string expressions are valid for the ReplaceWith parameter")
             Exit Function
          Else
             tReplaceWith = {CStr(ReplaceWith)}
             ReplaceWith = tReplaceWith
          End If
       End If

       If UBound(ReplaceWith) <> UBound(Find) Then
          MsgBox("The Find array and the ReplaceWith array must have the same dimensions")
       Else
          ReplaceString = InputStr
          For iii = 0 To UBound(Find)

             ReplaceString = Replace(ReplaceString, Find(iii), ReplaceWith(iii))

          Next iii
       End If

End Function

Public Enum CompareOptions
      LongThenString = 0
      StringLength = 1
      CommaSeparatedHeirarchy = 2
   End Enum

Public Function CompareValues(ByVal Value1 As Object, ByVal Value2 As Object, _
   ByRef CompareType As String, ByRef CompareMethod As CompareOptions)

'   This routine can be used to compare two values using the following
'   relational operators ">=", "GE", ">", "GT", "<=", "LE", "<", "LT"
'   "=", "EQ", "<>", "NE", and "!=" .  Both numeric and string comparisons
'   can be made.

'   Input Format:
'
'      Value1         First value
'      Value2         Second value
'      CompareType    Character string containing the type of comparison to print
'                     Valid values are ">=", "GE", ">", "GT", "<=", "LE", "<", "LT",
'                             "=", "EQ", "<>", "NE", or "!="
'      CompareMethod  Determines how the comparison is made.  Valid values are:
'         CompareOptions.LongThenString  String type values are compared logically.
'         CompareOptons.CommaSeperatedHeirarchy  The same as LongThenString above but
'                        the string is divided into fields sperated by commas.
'                        comparisons start on the left side and move right.
'         CompareOptions.StringLength   Compare strings by the shortest first.
'            Numeric values are mixed in according to their numberic value

'         CompareOptions.LongThenString  If only one number expression
'      is passed to the routine then string comparisons with that string expression
'      are returned.  If two valid number strings are passed, one to
'      Value1 and the other to Value2, then a number comparison is made;
'      if either of the submitted strings are nonnumeric then a string comparison
'      is made.

Dim TempResult, TempArray1, TempArray2
Dim iii As Integer, iMax As Integer, NoEntries1 As Integer, NoEntries2 As Integer

       If IsNumeric(Value1) And IsNumeric(Value2) And _
          CompareMethod = CompareOptions.LongThenString Or _
          CompareMethod = CompareOptions.StringLength Then
          'EITHER WE ARE COMPARING NUMBERS OR STRINGS
          If CompareMethod = CompareOptions.StringLength Then
             'ONLY DO THIS BLOCK IF W ARE COMPARING BY STRING LENGTH
             'BUT ONLY IF WE ARE PASSING ONE AND ONLY ONE CHARACTER VALUE
             Value1 = Len(Value1)
             Value2 = Len(Value2)
          Else
             Value1 = CInt(Value1)
             Value2 = CInt(Value2)
          End If
          TempResult = False
          If (CompareType = ">=" Or CompareType = "GE") And Value1 >= Value2 Then
             TempResult = True
          ElseIf (CompareType = ">" Or CompareType = "GT") And Value1 > Value2 Then
             TempResult = True
          ElseIf (CompareType = "<=" Or CompareType = "LE") And Value1 <= Value2 Then
             TempResult = True
          ElseIf (CompareType = "<" Or CompareType = "LT") And Value1 < Value2 Then
             TempResult = True
          ElseIf (CompareType = "=" Or CompareType = "EQ") And Value1 = Value2 Then
             TempResult = True
          ElseIf (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") _
                  And Value1 <> Value2 Then
             TempResult = True
          End If
       Else

          If CompareMethod = CompareOptions.LongThenString Then
             iMax = StrComp(Value2, Value1)
             TempResult = False
             If (CompareType = ">=" Or CompareType = "GE") And iMax <= 0 Then
                TempResult = True
             ElseIf (CompareType = ">" Or CompareType = "GT") And iMax = -1 Then
                TempResult = True
             ElseIf (CompareType = "<=" Or CompareType = "LE") And iMax >= 0 Then
                TempResult = True
             ElseIf (CompareType = "<" Or CompareType = "LT") And iMax = 1 Then
                TempResult = True
             ElseIf (CompareType = "=" Or CompareType = "EQ") And iMax = 0 Then
                TempResult = True
             ElseIf (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") _
              And Not (iMax = 0) Then
                TempResult = True
             End If

          ElseIf CompareMethod = CompareOptions.CommaSeparatedHeirarchy Then
             'HERE WE NEED TO LOOK AT VALUE1 AND VALUE2 ONE COMMA SEPARATED FIELD
             'AT A TIME STARTING WITH THE LEFTMOST FIELD
             NoEntries1 = Nothing
             NoEntries2 = Nothing
             TempArray1 = ParseString(CStr(Value1), ",", NoEntries1, True)
             TempArray2 = ParseString(CStr(Value2), ",", NoEntries2, True)
             For iii = 1 To IIf(NoEntries1 > NoEntries2, NoEntries2, NoEntries1)
                ' As under LongThenString, two numbers compare by value and other fields as text.
                Value1 = TempArray1(iii - 1)
                Value2 = TempArray2(iii - 1)
                If IsNumeric(Value1) And IsNumeric(Value2) Then Value1 = CDbl(Value1) : Value2 = CDbl(Value2)
                If Value1 = Value2 Then
                   TempResult = False
                Else
                   TempResult = False
                   If (CompareType = ">=" Or CompareType = "GE") And Value1 >= _
                      Value2 Then
                      TempResult = True
                   ElseIf (CompareType = ">" Or CompareType = "GT") And Value1 > Value2 Then
                      TempResult = True
                   ElseIf (CompareType = "<=" Or CompareType = "LE") And Value1 <= Value2 Then
                      TempResult = True
                   ElseIf (CompareType = "<" Or CompareType = "LT") And Value1 < Value2 Then
                      TempResult = True
                   ElseIf (CompareType = "=" Or CompareType = "EQ") And Value1 = Value2 Then
                      TempResult = True
                   ElseIf (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And _
                    Value1 <> Value2 Then
                      TempResult = True
                   End If
                   GoTo ExitCompareHeirarchy
                End If
             Next iii
             'HERE WE WIND UP IF WE HAVE AN AMBIGUOUS SITUATION LIKE
             'COMPARE ABC,ZYZ GT ABC,ZYZ
             'ANSWER WOULD BE "GE" TRUE BUT "GT" FALSE
             'THE VALUE WITH FEWER FIELDS IS THE GREATER, AND EQUAL COUNTS ARE EQUAL
             TempResult = CompareValues(NoEntries2, NoEntries1, CompareType, CompareOptions.LongThenString)
ExitCompareHeirarchy:

          End If
       End If

       CompareValues = TempResult
   End Function

Public Function BinarySearch(ByRef TestValue As Object, ByRef LookupedArray As Object, Optional _
      ByVal CompareMethod As CompareOptions = CompareOptions.LongThenString, _
      Optional ByRef LookupIndexFor2D As Short = -1) As Integer

'   This function performs a binary search for an entry in an array and
'   returns the index of the array containing the entry.  The array must
'   be in acsending order.  If the array contains two dimensions the user
'   can specify which index contains the entries that are being searched by providing
'   a value in the LookupIndexFor2D parameter

Dim ii As Integer
Dim jj As Integer
Dim kk As Integer
Dim DivBy As Integer
Dim OutValue As Integer, FirstCall As Boolean

On Error GoTo Err_Handler

       jj = UBound(LookupedArray)
       DivBy = 1
       Do
          If jj < DivBy Then
             Exit Do
          Else
             DivBy = DivBy * 2
          End If
       Loop
       jj = UBound(LookupedArray)
       kk = CInt(DivBy / 2)
       ii = CInt(DivBy / 2)

       If LookupIndexFor2D = -1 Then
          If LookupedArray(0) = TestValue Then
             kk = 0
             FirstCall = True
             BinarySearch = 0
             Exit Function
          End If
       Else
          If LookupedArray(0, LookupIndexFor2D) = TestValue Then
             kk = 0
             FirstCall = True
             BinarySearch = 0
             Exit Function
          End If
       End If

       Do
          If LookupIndexFor2D = -1 Then
             If kk > jj Then
                kk = kk - ii / 2
                ii = ii / 2
             ElseIf CompareValues(LookupedArray(kk), TestValue, "<", CompareMethod) Then
                kk = kk + ii / 2
                ii = ii / 2
             ElseIf CompareValues(LookupedArray(kk), TestValue, ">", CompareMethod) Then
                kk = kk - ii / 2
                ii = ii / 2
             ElseIf CompareValues(LookupedArray(kk), TestValue, "=", CompareMethod) Then
                OutValue = kk
                BinarySearch = OutValue
                Exit Function
             Else
                BinarySearch = -1
                Exit Function
             End If
          Else
             If kk > jj Then
                kk = kk - ii / 2
                ii = ii / 2
             ElseIf CompareValues(LookupedArray(kk, LookupIndexFor2D), TestValue, "<", CompareMethod) Then
                kk = kk + ii / 2
                ii = ii / 2
             ElseIf CompareValues(LookupedArray(kk, LookupIndexFor2D), TestValue, ">", CompareMethod) Then
                kk = kk - ii / 2
                ii = ii / 2
             ElseIf CompareValues(LookupedArray(kk, LookupIndexFor2D), TestValue, "=", CompareMethod) Then
                OutValue = kk
                BinarySearch = OutValue
                Exit Function
             Else
                BinarySearch = -1
                Exit Function
             End If
          End If
          If ii <= 1 / 4 Then ' do this tell the remainder value reaches 0
             If Not FirstCall Then
                OutValue = -1 ' set to -1 if we can not find what we want
             Else
                Stop
             End If
             BinarySearch = OutValue
             Exit Function
          End If
       Loop
Exit Function

Err_Handler:
   MsgBox("Error in BinarySearch" & ControlChars.NewLine & _
       Err.Description & ControlChars.NewLine & _
       "at line number " & Err.Erl & _
       ControlChars.NewLine & "Please contact Northwind Software at support@northwind.example")
   BinarySearch = -1
   Exit Function

   Stop
   Resume
End Function
Public Function GetDrivesList() As String()
'
'   Purpose: Called by FindFile, this returns the letters of the drives
'            in the system that are not fixed, removable or CD-ROM drives
'            as an array of strings.
'
'   Variable Types:
'      FSO                 FSO2 object holding the drives of the system
'      MyDrives()          Array(x) into which the drive letters will
'                           be stored.

Dim MyDrives() As String
Dim FSO As FSO2
Dim kkk As Integer
Dim MyDrive1 As System.IO.DriveInfo

On Error GoTo Err_Handler

       kkk = 0

       ReDim MyDrives(100)

       FSO = New FSO2
       For Each MyDrive1 In FSO.Drives

          With MyDrive1
             If .DriveType = IO.DriveType.Fixed Or _
                .DriveType = IO.DriveType.Removable Or _
                .DriveType = IO.DriveType.CDRom Then
             Else
                MyDrives(kkk) = .Name.Substring(0, 1)
                kkk = kkk + 1
             End If
          End With

       Next
       ReDim Preserve MyDrives(kkk - 1)
       GetDrivesList = MyDrives

Exit Function

Err_Handler:
   MsgBox("Error in GetDrivesList" & ControlChars.NewLine & _
       Err.Description & ControlChars.NewLine & _
       "at line number " & Err.Erl & _
       ControlChars.NewLine & "Please contact Northwind Software at support@northwind.example")

   ReDim MyDrives(0)
   MyDrives(0) = "C"
   GetDrivesList = MyDrives

End Function


Public Sub GenericRead(ByVal FileStr As String)
   Dim FSO As New FSO2
   Dim TextLine As String
   Dim LineMarker As Single, FileSize As Single
   Dim PctInterval As Byte, iMax As Byte
   Dim strmReadFile As System.IO.StreamReader

   If Debugger.IsAttached Then Stop

   If Not FSO.FileExists(FileStr) Then
      Exit Sub
   End If

   FileSize = FSO.GetFile(FileStr).Size

   strmReadFile = New System.IO.StreamReader(FileStr)
   LineMarker = 0
   iMax = 5

   While True

      TextLine = strmReadFile.ReadLine()

      If IsNothing(TextLine) Then
         Exit While
      End If
      LineMarker = LineMarker + TextLine.Length + 2
      If CByte(LineMarker / FileSize * 100) > iMax Then
         iMax = iMax + PctInterval
      End If
   End While
   strmReadFile.Close()
   strmReadFile = Nothing
   FSO = Nothing

End Sub


Public Sub FindFile(ByRef FileName As String, Optional ByVal FileDir As String = "")
'
'   Purpose:  Checks all hard drives from C:\ to Z:\ for the presence
'     of an arbitrary file name.  If the file name is not found the
'     procedure will make use of the FileSystem object from the
'     Microsoft Corporation to evaluate subdirectories of a drive
'     and search thru each of their subdirectories for the requested
'     file.  This procedure will exit as soon as the requested file is found.
'
'   Input format:
'     FileName       +String single file no path
'     FileDir        Optional drive name to search subdirectories of
'                      if this procedure is called recursively
'
'   Note:  If the procedure is called recursively with the optional FileDir
'      filled the FileDir sting should end with a "\".
'
'   Variable Types:
'
'      FileName       +String single file no path
'      FileDir        Optional drive name to search subdirectories of
'                      if this procedure is called recursively
'      MyFso          FileSystemObject from Microsoft

       MsgBox("No longer used")
       Exit Sub

Dim Drives As String()
Dim MyFso As New FSO2
Dim iii As Integer

On Error GoTo Err_Handler

   If FileDir = "" Then
      Drives = GetDrivesList()
      For iii = 0 To UBound(Drives)
         FileDir = Drives(iii) & ":"
         If MyFso.FileExists(FileDir & "\" & FileName) Then
            FileName = FileDir & "\" & FileName
            Exit Sub
         Else
            FindFile(FileName, FileDir)
            If MyFso.FileExists(FileName) Then
               Exit Sub
            End If
         End If
      Next iii
   Else
      If MyFso.FileExists(FileDir & "\" & FileName) Then
         FileName = FileDir & "\" & FileName
         Exit Sub
      End If
   End If
   Exit Sub

Err_Handler:
   If Not FileDir = "" Then
      MsgBox("Error in FindFile" & ControlChars.NewLine & _
          Err.Description & ControlChars.NewLine & _
          "at line number " & Err.Erl & _
          ControlChars.NewLine & "Error searching for file " & FileName & _
          " in path " & ControlChars.NewLine & FileDir & ControlChars.NewLine & _
          "Please contact Northwind Software at support@northwind.example")
      Exit Sub
   Else
      Resume Next
   End If

End Sub

Public Function EncryptStr(ByRef InputStr As String, ByRef Key As String) As String
'   May 2, 2012

'   Purpose
'      To encrypt an input string based upon a key string

'   Input format
'      InputStr = String to be encrypted
'         Supports all characters including carriage returns
'      Key  String to be used as an encryption Key

Dim jjj As Integer, jj As Integer
Dim ee() As Byte, iii As Short

   ReDim ee(InputStr.Length)
   EncryptStr = ""

   For jjj = 1 To InputStr.Length

'   Convert each character into an ascii character code
      ee(jjj) = Asc(InputStr.Chars(jjj - 1))

'      Convert each character of the key string into an ascii character code
      For jj = 1 To Key.Length
         iii = Asc(Mid(Key, jj, 1)) + jjj * -1 ^ jj
         If iii > 128 Then
            iii = iii - 128
         ElseIf iii <= 0 Then
            iii = iii + 128
         End If
         ee(jjj) = ee(jjj) Xor iii

      Next jj
      ee(jjj) = ee(jjj) Xor 1
      EncryptStr = EncryptStr & Chr(ee(jjj))
   Next jjj
   Return EncryptStr & ""

End Function


Public Function DecryptStr(ByRef InputStr As String, ByRef Key As String) As String
'   May 2, 2012

'   Purpose
'      To decrypt an input string based upon a key string

'   Input format
'      InputStr = String to be decrypted
'         Supports all characters including carriage returns
'      Key  String to be used as an encryption Key

Dim OutStr As String, jjj As Integer, jj As Integer
Dim ee() As Byte, iii As Short

   ReDim ee(InputStr.Length)

   If Not InputStr Like "" Then
   Else

      OutStr = ""

      For jjj = 1 To InputStr.Length - 3
'   Convert eacn character into an ascii character code
         ee(jjj) = Asc(InputStr.Chars(jjj - 1))
         ee(jjj) = ee(jjj) Xor 1

'      Convert each character of the key string into an ascii character code
         For jj = Key.Length To 1 Step -1
            iii = Asc(Mid(Key, jj, 1)) + jjj * -1 ^ jj
            If iii > 128 Then
               iii = iii - 128
            ElseIf iii <= 0 Then
               iii = iii + 128
            End If
            ee(jjj) = ee(jjj) Xor iii

         Next jj
         OutStr = OutStr & Chr(ee(jjj))
      Next jjj
      DecryptStr = OutStr
   End If
End Function

Public Class StringCollection
   Inherits CollectionBase


End Class

Public Function SubstringCount(ByVal InputStr As String, ByVal SubString As String) As Integer
'   Purpose: This function returns the number of occurances of a subsstring
' within an input string.  This procedure searches the InputStr for the
' substring starting at the left side and continues the search until no more
' occurances of the substring are found.

'   Inputs:
'      InputStr    Input string to be searched for occurances of the
'                     substring
'      SubString   The single or multiple length substring that occurances
'                     are desired to be searched for in the InputStr

'   Returns:
'      Integer     The nmuber of occurances of the substring found in
'                     the Input Str.

       Dim LastSearchLoc As Integer = 1
       Dim OccuranceCount As Integer = 0

       Do While True
          LastSearchLoc = InStr(LastSearchLoc, InputStr, SubString) + 1
          If Not LastSearchLoc = 1 Then
             OccuranceCount = OccuranceCount + 1
          Else
             Exit Do
          End If
       Loop

       Return OccuranceCount
   End Function


Public Class FSO2

    Public File As IO.FileInfo
    Public File2 As IO.FileInfo
    Public Folder As IO.DirectoryInfo
    Public AlternateDirectories() As String
    Public CheckAlternateDirectories As Boolean = False


    Public Drives() As IO.DriveInfo

    Public Sub New()

        Drives = IO.DriveInfo.GetDrives
    End Sub

    Public Function FileExists(ByVal FileName As String) As Boolean

        Dim str As String
        On Error GoTo errorcheck

        If IsNothing(FileName) Then Return False
        If FileName = "" Then Return False

        File = New IO.FileInfo(FileName)

        FileExists = File.Exists
        If Not File.Exists And CheckAlternateDirectories Then
            For aaa As Long = 0 To AlternateDirectories.GetUpperBound(0)
                str = AlternateDirectories(aaa) & "\" & GetFileName(FileName)
                str = str.Substring(0, 1) & str.Substring(1).Replace("\\", "\")
                File = New IO.FileInfo(str)
                FileExists = File.Exists
                If FileExists Then Exit Function
            Next
        End If
        Exit Function

errorcheck:
        Return False
        Resume

    End Function

    Public Function FolderExists(ByVal FolderName As String) As Boolean

        On Error GoTo errorcheck

        If IsNothing(FolderName) Then Return False
        If FolderName = "" Then Return False

        Folder = New IO.DirectoryInfo(FolderName)

        Return Folder.Exists

errorcheck:
        Return False
        Resume

    End Function

    Public Function GetAbsolutePathName(ByVal FileName As String) As String


        File = New IO.FileInfo(FileName)

        Return File.FullName
    End Function

    Public Function GetParentFolderName(ByVal FileName As String) As String

        If FileName = "" Then Exit Function


        File = New IO.FileInfo(FileName)

        GetParentFolderName = File.DirectoryName

        If GetParentFolderName Like "?:\" Then
            GetParentFolderName = GetParentFolderName.Substring(0, 2)
        End If

    End Function

    Public Function GetFileName(ByVal filename As String) As String
Const str As String = "DoesNotExist.!!!"

        If filename.Trim = "" Then Return str
        File = New IO.FileInfo(filename)

        Return File.Name

    End Function

    Public Function GetBaseName(ByVal FileName As String) As String

        If FileName.Trim = "" Then Return "DoesNotExist"

        File = New IO.FileInfo(FileName)

        Return File.Name.Substring(0, File.Name.Length - File.Extension.Length)

    End Function

    Public Function GetExtensionName(ByVal filename As String) As String

        If filename.Trim = "" Then Return "!!!"

        File = New IO.FileInfo(filename)

        Return File.Extension.TrimStart("."c)

    End Function

    Public Function GetFile(ByVal FileName As String) As FSO_File

        Return New FSO_File(FileName)

    End Function

    Public Sub CopyFile(ByVal SourceFile As String, ByVal DestinationFile As String, ByVal OverWrite As Boolean)

        File = New IO.FileInfo(SourceFile)

        File.CopyTo(DestinationFile, OverWrite)

    End Sub

    Public Sub DeleteFile(ByVal FileName)

        File = New IO.FileInfo(FileName)

        File.Delete()

    End Sub

    Public Class FSO_File

        Public Size As Long
        Public Path As String
        Public DateLastModified As Date

        Public Sub New(ByVal FileName As String)

            Size = FileLen(FileName)

            Path = New IO.FileInfo(FileName).DirectoryName

            DateLastModified = New IO.FileInfo(FileName).LastWriteTime.ToString

        End Sub
    End Class

    Public Class FSO_Drives

        Public DriveLetter As String
        Public FSODriveType As DriveType

        Public Enum DriveType

            Unknown = IO.DriveType.Unknown
            NoRootDirectory = IO.DriveType.NoRootDirectory
            RemoveableDisk = IO.DriveType.Removable
            LocalDisk = IO.DriveType.Fixed
            NetworkDrive = IO.DriveType.Network
            CompactDisk = IO.DriveType.CDRom
            RamDisk = IO.DriveType.Ram

        End Enum
        Public Function GetDriveType(ByVal strDrive As String) As DriveType
            Dim FSODT As DriveType

            Return FSODT
        End Function

        Public Sub New(ByVal Drive As String)

            DriveLetter = Drive
            If DriveLetter.Length > 1 Then
                DriveLetter = DriveLetter.Substring(0, 1)
            End If
            FSODriveType = GetDriveType(DriveLetter)
        End Sub
    End Class

End Class

Public Sub OpenInProgram(ByVal Filename As String, _
   Optional ByVal Program As String = "", Optional ByVal Argument As String = "")

Dim str1 As String
Dim FSO As New FSO2
Dim MyI As Integer

       If Program = "" Or Not FSO.FileExists(Program) Then
          Exit Sub
       End If

       str1 = """" & Program & """ " & Argument & " """ & Filename & """"

       MyI = Shell(str1, AppWinStyle.NormalFocus)


End Sub


Public Function RedimArrayPreserve(ByVal NewIndex1 As Long, ByVal NewIndex2 As Long, _
      ByVal BaseArray(,) As Double) As Double(,)
'
'  Purpose:  Properly sets the size of a two dimensional array and preserves the values in the existing
'   array if possible
'
' Input format:
'  NewIndex1    Upper index of the first index of the new array
'  NewIndex2    Upper index of the second ondex of the new array
'  BaseArray    Base array whose values it is desired to preserve
'
'  Returns:
'   ReDIM'd output array

       Dim iii As Long, jjj As Long

       Dim iiOldMax As Long, jjOldMax As Long

       iiOldMax = BaseArray.GetUpperBound(0)
       jjOldMax = BaseArray.GetUpperBound(1)
       Dim OutArray(NewIndex1, NewIndex2) As Double
       For iii = 0 To IIf(iiOldMax > NewIndex1, NewIndex1, iiOldMax)
          For jjj = 0 To IIf(jjOldMax > NewIndex2, NewIndex2, jjOldMax)
             OutArray(iii, jjj) = BaseArray(iii, jjj)
          Next jjj
       Next iii
       Return OutArray

   End Function

Public Function FormatArray(ByVal Data() As Object, ByVal NoValues As Integer, ByVal ArrayNo As Integer, _
      ByVal ArrayComment As String) As String

'   Purpose: Build up the data to be output to the submodel file in the proper format


Dim Data2 As String, iii As Long, mmm As Integer
Dim OutStr As String

   mmm = 0
   OutStr = Space(8) & ArrayNo & " = $ " & ArrayComment & ControlChars.NewLine
   For iii = 0 To NoValues - 1
      'decide to add carriage return
      If Not (CStr(Data(iii)).Trim = "SS") Then
         If Math.Abs(CSng(Data(iii))) < 0.001 And Data(iii) <> 0.0# Then
            If CSng(Data(iii)) < 0.0# Then
               Data2 = Format(CSng(Data(iii)), "0.00###E+00")
            Else
               Data2 = Format(CSng(Data(iii)), " 0.00###E+00")
            End If
         Else
            If CSng(Data(iii)) < 0.0# Then
               Data2 = Format(CSng(Data(iii)), "0.00#####")
            Else
               Data2 = Format(CSng(Data(iii)), " 0.00#####")
            End If
         End If
         Data2 = Data2 & ","
         If Data2.Length < 15 Then Data2 = Data2 & Space(15 - Data2.Length)
         'specify type 1 while we are still a few characters away from the end of the line
         If (mmm + 1) Mod 5 = 1 Then
            If iii = NoValues - 1 Then
               OutStr = OutStr & Space(10) & Data2.Replace(",", " ")
            Else
               OutStr = OutStr & Space(10) & Data2
            End If
         ElseIf (mmm + 1) Mod 5 = 0 Then
            If iii = NoValues - 1 Then
               OutStr = OutStr & Data2.Replace(",", " ").Trim
            Else
               OutStr = OutStr & Data2.Replace(",", " ").Trim & ControlChars.NewLine
            End If
         ElseIf iii = NoValues - 1 Then
            OutStr = OutStr & " " & Data2.Replace(",", " ").Trim
         Else
            OutStr = OutStr & Data2
         End If
         mmm = mmm + 1
      End If
   Next iii

   Return OutStr

End Function

Public Function IsInteger(ByVal Expression) As Boolean
' Purpose
'   Returns true if an expression can be evaluated as an integer at runtime
'   VB6 had this function but it was not inplemented in VB.Net

       If IsNumeric(Expression) Then

          Select Case True

             Case TypeOf Expression Is String
                If Expression.Trim = CLng(Expression).ToString.Trim Then
                   Return True
                Else
                   Return False
                End If

             Case TypeOf Expression Is Short Or TypeOf Expression Is Integer Or TypeOf Expression Is Long _
                Or TypeOf Expression Is Int16 Or TypeOf Expression Is Int32 Or TypeOf Expression Is Int64
                Return True

             Case Else
                Return False

          End Select

       Else
        Return False

       End If


    End Function

End Module
