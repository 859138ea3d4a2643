' Holds one dataset's source settings, conversion codes, output options and loaded node and
' time-step lists, and turns them into a binary output file. Clear restores the settings and lists
' to their defaults. GetBinDataAndWriteToFile loads the data through GetCSVData, then writes it
' with WriteDataToBINFile, but only when NoNodes is not 0. The FileWritten flag is passed to that
' write and stays True after the first write.
Imports System.Math
Imports System.IO

Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpDataSet
            Public SourceFile As String
            Public SourceFormat As String
            Public SourceParameter As String
            Public SheetName As String
            Public ConvertTimeFrom As Int16
            Public ConvertParam1From As Int16
            Public ConvertParam2From As Int16
            Public ConvertTimeTo As Int16
            Public ConvertParam1To As Int16
            Public ConvertParam2To As Int16
            Public ReferencedNodesOnly As Boolean
            Public FilterOutput As Boolean
            Public FilterCriteria As String
            Public TransposeOutput As Boolean
            Public IncludeMin As Boolean
            Public IncludeMax As Boolean
            Public IncludeAvg As Boolean
            Public IncludeTimeMin As Boolean
            Public IncludeTimeMax As Boolean
            Public IncludeDelta As Boolean
            Public TimeSteps() As String
            Public NodeList() As String
            Public OutputTimeStepsBool() As Boolean
            Public OutputTimeSteps() As String
            Public LocalGroupList() As String
            Public LocalParameterList() As String
            ''' <summary>
            ''' Clear sets NoTimesteps and NoOutputTimeSteps to -1, so after a reset they read -1
            ''' rather than 0.
            ''' </summary>
            Public NoTimesteps As Integer
            Public NoNodes As Integer
            Public NoOutputTimeSteps As Integer
            ''' <summary>
            ''' Clear resets SSIndex, LastCycleStart and LastCycleEnd, and their Filtered
            ''' counterparts, to -1 as well.
            ''' </summary>
            Public SSIndex As Integer
            Public LastCycleStart As Integer
            Public LastCycleEnd As Integer
            Public SSIndexFiltered As Integer
            Public LastCycleStartFiltered As Integer
            Public LastCycleEndFiltered As Integer

            Public Sub Clear()
                'Clear dataset and reset values to blank and defaults
                ReDim NodeList(0)
                ReDim LocalGroupList(0)
                ReDim LocalParameterList(0)
                ReDim TimeSteps(0)
                ReDim OutputTimeStepsBool(0)
                ReDim OutputTimeSteps(0)
                SourceFile = ""
                SourceFormat = ""
                SourceParameter = ""
                SheetName = ""
                ConvertTimeFrom = 0
                ConvertParam1From = 0
                ConvertParam2From = 0
                ConvertTimeTo = 0
                ConvertParam1To = 0
                ConvertParam2To = 0
                ' Five of the six summary options default to on, and IncludeDelta is the only one
                ' that defaults to off.
                IncludeMin = True
                IncludeMax = True
                IncludeAvg = True
                IncludeTimeMin = True
                IncludeTimeMax = True
                IncludeDelta = False
                ReferencedNodesOnly = False
                FilterOutput = False
                FilterCriteria = ""
                TransposeOutput = False
                NoOutputTimeSteps = -1
                NoTimesteps = -1
                SSIndex = -1
                LastCycleStart = -1
                LastCycleEnd = -1
                SSIndexFiltered = -1
                LastCycleStartFiltered = -1
                LastCycleEndFiltered = -1
            End Sub

            Public Sub GetBinDataAndWriteToFile()
                'Gets the Bin data for the dataset and writes it to file
                GetCSVData(ValidData.AllData, False, Nothing, Nothing, True, "")
                ' When NoNodes is 0 nothing is written and FileWritten keeps its previous value.
                If Not (NoNodes = 0) Then
                    ' FileWritten is passed before it is set, so the first write gets its earlier
                    ' value and every later call gets True.
                    WriteDataToBINFile(CoverFilename, FileWritten, False, Nothing, Nothing, False, Nothing)
                    FileWritten = True
                End If
            End Sub

        End Class

    End Class
End Class
