' Holds program-wide settings as public module fields. The ini_info structure groups directory
' paths, file locations and Boolean option flags, and cur_ini holds the current set of them.
Partial Module Common

   Public thermal_model_no_conds As Integer
   ''' <summary>
   ''' Both names are declared As Object, because the As clause applies to every name in the list.
   ''' </summary>
   Public text_editor_loc, file_loc As Object
   ''' <summary>
   ''' A Structure is a value type, so assigning cur_ini to another variable copies it; changes made
   ''' to the copy do not reach cur_ini.
   ''' </summary>
   Public Structure ini_info
      Public GeoMainDir As String, GeoSubDir As String, OptMainDir As String, OptSubDir As String, ExcelDir As String
      Public WordPadDir As String, RadkDir As String
      Public HRDir As String 'houused directory
      Public TempInpDir As String
      Public TempInpFile1 As String
      Public TempInpFile2 As String
      Public TempInpFile3 As String
      Public TempInpFile4 As String
      Public TempInpFile5 As String
      Public TempInpFile6 As String
      Public TempInpFile7 As String
      Public TempInpFile8 As String
      Public TempInpFile9 As String

      Public TempOutDir As String
      Public CSVDir As String
      Public BLFileLoc As String
      Public IrDir As String
      Public UvDir As String
      Public BLDir As String
      Public GeoInfoFileLoc As String
      Public MODPRFileLoc As String
      Public RadkFuncFileLoc As String
      Public ReadOutputFileLoc As String
      Public initprompt As Boolean
      Public desiredmode As String
      Public SessionFileLoc As String
      Public LicenseAgreed As Boolean
      Public IncludeSINDA85 As Boolean
      Public IncludeSINDAG As Boolean
      Public IncludeESATAN As Boolean
      Public IncludeTMG As Boolean
      Public IncludeTSS As Boolean
      Public IncludeTAK2000 As Boolean
      Public IncludeMisc As Boolean
      Public SheetsEqFiles As Boolean
      Public ShowFullPath As Boolean
      Public RemoveAfterGroup As Boolean
      Public RemoveAfterTable As Boolean
      Public RemoveAfterPlot As Boolean
      Public DoNotOutputGroups As Boolean 'added for sinda-g 10/10/07
      Public PromoteSubGroupOnDelete As Boolean 'added for sinda-g 5/13/08
      Public RenOpticsFileLoc As String
      Public ReplAssyFileLoc As String
      Public BatDir As String
      Public TSSConvFileLoc As String
      Public TSSFuncFileLoc As String

   End Structure
   Public timed_ok As Boolean
   Public msgbox_duration As Integer
   ''' <summary>
   ''' Until it is assigned, its String fields are Nothing and its Boolean flags are False.
   ''' </summary>
   Public cur_ini As ini_info

   Public thermal_ini_loc As String

End Module
