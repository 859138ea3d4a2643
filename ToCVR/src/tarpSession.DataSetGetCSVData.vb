Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpDataSet
            Public LocalGroups As tarpGroupCollection
            Public LocalGroupLevel() As Byte
            Public LocalParameters As tarpParameterCollection
            Public LocalSubmodelGroups As tarpGroupCollection
            Public LocalSubmodelList() As String
            Public LocalSubmodelLevel() As Byte
            Public LocalSubmodelData(,) As Single
            Public LocalSubmodelParameters As tarpParameterCollection
            Public LocalSubmodelParameterList() As String
            Public LocalSubmodelParameterData(,) As Single
            Public ConversionUnits(,) As String
            Public NoOutputNodes As Integer
            Public OutputNodeIndexes() As Integer
            Public Reload As Boolean

            ''' <summary>
            ''' The first byte of each data block in a .cvr file: the ToCVRDataType that
            ''' WriteDataToBINFile writes for temperatures, heats, conductances and capacitances.
            ''' </summary>
            Public Enum UnitID As Byte
                K = 0
                W = 1
                E = 2
                F = 12
            End Enum

            ''' <summary>
            ''' Starts with the defaults of Clear and conversion tables that convert nothing: each
            ''' same-unit pair of the 7 categories scales by 1 and offsets by 0.
            ''' </summary>
            Public Sub New()
                Clear()
                ReDim ConversionArray(6, 10, 10, 1)
                ReDim ConversionUnits(6, 10)
                For i As Integer = 0 To 6
                    For j As Integer = 0 To 10
                        ConversionArray(i, j, j, 0) = 1.0!
                    Next
                Next
            End Sub

            ''' <summary>
            ''' Reads SourceFile with ToCSV's reader, for the same SourceFormat, SourceParameter and
            ''' SheetName, and stores what ValidDataSet names. Nodes: NodeList and NodeListSorted,
            ''' the submodels and node numbers, every name as SUB.number, where a name without a
            ''' submodel becomes ".number" with "" as its submodel. Timesteps: TimeSteps, the steady
            ''' state and last cycle indexes, and the timesteps to output. All data also splits the
            ''' values into constant and varying nodes, sorted as GetNodeIndex searches them. The
            ''' format "TARP" reads the backloads and sinks that this program writes itself.
            ''' </summary>
            Public Sub GetCSVData(Optional ByVal ValidDataSet As ValidData = ValidData.AllData, Optional ByRef FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByRef RemoveCase As Boolean = True, Optional ByVal RadkFile As String = "")
                Dim Reader As New Global.ToCSV.tarpDataSet
                Dim i, j, NoConstant, NoVarying As Integer
                Dim Values() As String
                Dim Row() As Single
                Dim Name As String
                Dim IsConstant As Boolean
                Dim SearchMethod As CompareOptions = CompareOptions.StringOnly

                Reader.SourceFile = SourceFile
                Reader.SourceFormat = SourceFormat
                Reader.SourceParameter = SourceParameter
                Reader.SheetName = SheetName
                Dim Sums As Dictionary(Of String, Single) = Nothing
                If SourceFormat = "TARP" Then Sums = ReadTARPFile(Reader) Else Reader.GetCSVData()

                If ValidDataSet <> ValidData.TimestepsOnly Then
                    NoNodes = Math.Max(Reader.NoNodes, 0)
                    ReDim NodeList(NoNodes - 1), NodeListSorted(NoNodes - 1), NodeTypeList(NoNodes - 1), NodeTypes(NoNodes - 1)
                    ReDim NodeNosI(NoNodes - 1), NodeSubmodelsI(NoNodes - 1)
                    ReDim SubmodelList(0)
                    For i = 0 To NoNodes - 1
                        Name = Reader.NodeList(i)
                        If Name.IndexOf(".") = -1 Then Name = "." & Name
                        NodeList(i) = Name
                        NodeListSorted(i) = Name
                        NodeTypeList(i) = "L"
                        NodeTypes(i) = 1
                        Integer.TryParse(Name.Substring(Name.IndexOf(".") + 1), NodeNosI(i))
                        ' Submodels are listed from 1 in the order first seen.
                        Name = Name.Substring(0, Name.IndexOf(".")).Replace("-", "")
                        j = Array.IndexOf(SubmodelList, Name, 1)
                        If j = -1 Then
                            ReDim Preserve SubmodelList(SubmodelList.GetUpperBound(0) + 1)
                            j = SubmodelList.GetUpperBound(0)
                            SubmodelList(j) = Name
                        End If
                        NodeSubmodelsI(i) = j
                    Next
                    If NoNodes > 1 Then QuickSort(NodeListSorted, 0, NoNodes - 1, True, CompareOptions.LongThenString, "GetCSVData")
                End If

                If ValidDataSet <> ValidData.NodesOnly Then
                    NoTimesteps = Math.Max(Reader.NoTimesteps, 0)
                    ReDim TimeSteps(NoTimesteps - 1), OutputTimeSteps(NoTimesteps - 1), OutputTimeStepsBool(NoTimesteps - 1)
                    For i = 0 To NoTimesteps - 1
                        TimeSteps(i) = Reader.TimeSteps(i)
                        OutputTimeSteps(i) = Reader.OutputTimeSteps(i)
                        OutputTimeStepsBool(i) = Reader.OutputTimeStepsBool(i)
                    Next
                    NoOutputTimeSteps = Reader.NoOutputTimeSteps
                    SSIndex = Reader.SSIndex
                    LastCycleStart = Reader.LastCycleStart
                    LastCycleEnd = Reader.LastCycleEnd
                    SSIndexFiltered = Reader.SSIndexFiltered
                    LastCycleStartFiltered = Reader.LastCycleStartFiltered
                    LastCycleEndFiltered = Reader.LastCycleEndFiltered
                End If

                If ValidDataSet <> ValidData.AllData Then Exit Sub

                ' A node is constant when every timestep holds its first value. It is then stored
                ' once, when storage is optimized and, for conductors, when they may be compressed.
                ReDim ConstantNodeList(NoNodes - 1), ConstantNodeIndexes(NoNodes - 1), ConstantData(NoNodes - 1)
                ReDim VaryingNodeList(NoNodes - 1), VaryingNodeIndexes(NoNodes - 1)
                Dim Data(NoNodes - 1, Math.Max(NoTimesteps - 1, 0)) As Single
                Dim MayBeConstant As Boolean = tarpPreference.OptimizeDataStorage <> 0 AndAlso (Not SourceParameter Like "G*" OrElse tarpPreference.CompressNonVaryingConds <> 0)
                ReDim Row(NoTimesteps - 1)
                For i = 0 To NoNodes - 1
                    Values = Reader.CSVData(i).Split(","c)
                    ' With OptimizeForMemory the reader's text is dropped once it is parsed.
                    If tarpPreference.OptimizeForMemory <> 0 Then Reader.CSVData(i) = Nothing
                    IsConstant = MayBeConstant
                    For j = 0 To NoTimesteps - 1
                        Row(j) = 0
                        If j <= Values.GetUpperBound(0) AndAlso IsNumericPlus(Values(j)) Then Row(j) = CSng(Values(j))
                        If Row(j) <> Row(0) Then IsConstant = False
                    Next
                    If IsConstant Then
                        ConstantNodeList(NoConstant) = NodeList(i)
                        ConstantData(NoConstant) = Row(0)
                        ConstantNodeIndexes(NoConstant) = NoConstant
                        NoConstant += 1
                    Else
                        VaryingNodeList(NoVarying) = NodeList(i)
                        VaryingNodeIndexes(NoVarying) = NoVarying
                        For j = 0 To NoTimesteps - 1
                            Data(NoVarying, j) = Row(j)
                        Next
                        NoVarying += 1
                    End If
                Next
                ReDim Preserve ConstantNodeList(NoConstant - 1), ConstantNodeIndexes(NoConstant - 1), ConstantData(NoConstant - 1)
                ReDim Preserve VaryingNodeList(NoVarying - 1), VaryingNodeIndexes(NoVarying - 1)
                ReDim VaryingData(NoVarying - 1, Math.Max(NoTimesteps - 1, 0))
                For i = 0 To NoVarying - 1
                    For j = 0 To NoTimesteps - 1
                        VaryingData(i, j) = Data(i, j)
                    Next
                Next

                ' ESA conductors are searched without their sign.
                If SourceFormat = "ESABLK" And SourceParameter Like "G*" Then SearchMethod = CompareOptions.AbsoluteLongThenString
                If NoConstant > 1 Then QuickSort(ConstantNodeList, 0, NoConstant - 1, True, SearchMethod, ConstantData, Nothing, Nothing, Nothing, -1, False, "GetCSVData")
                If NoVarying > 1 Then QuickSort(VaryingNodeList, 0, NoVarying - 1, True, SearchMethod, VaryingNodeIndexes, Nothing, Nothing, Nothing, -1, False, "GetCSVData")

                ' Sinks weigh each node by its conductor sum: constants first, then varying nodes.
                If IsNothing(Sums) OrElse Sums.Count = 0 Then Exit Sub
                ReDim NodeWeighting(NoNodes - 1)
                For i = 0 To NoNodes - 1
                    Name = If(i < NoConstant, ConstantNodeList(i), VaryingNodeList(i - NoConstant))
                    If Sums.ContainsKey(Name) Then NodeWeighting(i) = Sums(Name)
                Next
            End Sub

            ''' <summary>
            ''' Reads a backload file (SourceParameter "BL") or an equivalent sink file ("Sink"), as
            ''' OutputBackload and OutputEqSinks write them, into Reader's fields as ToCSV's reader
            ''' fills them: the steady state values first, as "SS", then the values of the last
            ''' cycle's arrays. Returns each sink node's conductor sum by node name.
            ''' </summary>
            Private Function ReadTARPFile(ByVal Reader As Global.ToCSV.tarpDataSet) As Dictionary(Of String, Single)
                Dim Sums As New Dictionary(Of String, Single)
                Dim SS As New Dictionary(Of String, String)
                Dim Arrays As New Dictionary(Of String, List(Of String))
                Dim Names As New List(Of String), Times As New List(Of String)
                Dim Current As List(Of String) = Nothing
                Dim Prefix As String = IIf(SourceParameter = "BL", "Backload", "Eq Sink")
                Dim Section As String = ""
                Dim Line, Name, Value As String
                Dim Fields() As String
                Dim i, j As Integer

                Using SR As New StreamReader(SourceFile)
                    Line = SR.ReadLine
                    Do Until IsNothing(Line)
                        If Line Like "C Eq Sink Conductor Sums*" Then
                            Section = "Sums"
                        ElseIf Line Like "C Eq Sink Arrays*" Or Line Like "M     ELSE*" Then
                            Section = ""
                        ElseIf Line Like "M     IF(NSOL.LE.1)*" Then
                            Section = "SS" : Current = Nothing
                        ElseIf Line Like "C*" Then
                        ElseIf Section = "Sums" Then
                            ' Sink conductor lines: number, sink node, node, conductor sum.
                            Fields = Line.Split(","c)
                            Sums(Fields(2).Trim) = CSng(Fields(3).Split("$"c)(0))
                        ElseIf Section = "SS" And Line Like "M*=*" Then
                            ' "M  SUB.Q12 = v" or "M  Q12 = v" for a backload; a remark "$ Node
                            ' name" names the node of a sink and of a heat rate, which is skipped.
                            Name = Line.Substring(1, Line.IndexOf("=") - 1).Trim
                            Value = Line.Substring(Line.IndexOf("=") + 1).Split("$"c)(0).Trim
                            If Not Name Like "HT#*" Then
                                If Line.IndexOf("$ Node ") <> -1 Then
                                    Name = Line.Substring(Line.IndexOf("$ Node ") + 7).Trim
                                ElseIf Name Like "Q*" Then
                                    Name = Name.Substring(1)
                                Else
                                    Name = ReplaceString(Name, ".Q", ".")
                                End If
                                SS(Name) = Value
                                If Not Names.Contains(Name) Then Names.Add(Name)
                            End If
                        ElseIf Line Like "*= $ " & Prefix & " Time Array" Then
                            Current = Times
                        ElseIf Line Like "*= $ " & Prefix & " Array for Node *" Then
                            Name = Line.Substring(Line.IndexOf(" Node ") + 6).Trim
                            Current = New List(Of String)
                            Arrays(Name) = Current
                            If Not Names.Contains(Name) Then Names.Add(Name)
                        ElseIf Line Like "*= $ *" Then
                            Current = Nothing
                        ElseIf Not IsNothing(Current) Then
                            Current.AddRange(Line.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries))
                        End If
                        Line = SR.ReadLine
                    Loop
                End Using

                With Reader
                    .NoNodes = Names.Count
                    .NoTimesteps = Times.Count + IIf(SS.Count > 0, 1, 0)
                    ReDim .NodeList(.NoNodes - 1), .CSVData(.NoNodes - 1)
                    ReDim .TimeSteps(.NoTimesteps - 1), .OutputTimeSteps(.NoTimesteps - 1), .OutputTimeStepsBool(.NoTimesteps - 1)
                    If SS.Count > 0 Then .TimeSteps(0) = "SS"
                    Times.CopyTo(.TimeSteps, .NoTimesteps - Times.Count)
                    For i = 0 To .NoNodes - 1
                        .NodeList(i) = Names(i)
                        If SS.Count > 0 Then .CSVData(i) = IIf(SS.ContainsKey(Names(i)), SS(Names(i)), "0")
                        For j = 0 To Times.Count - 1
                            Value = "0"
                            If Arrays.ContainsKey(Names(i)) AndAlso j < Arrays(Names(i)).Count Then Value = Arrays(Names(i))(j)
                            .CSVData(i) = IIf(IsNothing(.CSVData(i)), "", .CSVData(i) & ",") & Value
                        Next
                    Next
                    For i = 0 To .NoTimesteps - 1
                        .OutputTimeSteps(i) = .TimeSteps(i)
                        .OutputTimeStepsBool(i) = True
                    Next
                    .NoOutputTimeSteps = .NoTimesteps
                    .SSIndex = IIf(SS.Count > 0, 0, -1)
                    .LastCycleStart = IIf(Times.Count > 0, .NoTimesteps - Times.Count, -1)
                    .LastCycleEnd = IIf(Times.Count > 0, .NoTimesteps - 1, -1)
                    .SSIndexFiltered = .SSIndex
                    .LastCycleStartFiltered = .LastCycleStart
                    .LastCycleEndFiltered = .LastCycleEnd
                End With
                Return Sums
            End Function


        End Class
    End Class
End Class
