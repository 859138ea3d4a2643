Imports ToCVR.tarpSession.tarpDataSetCollection

' -N, -N with -R and -R alone: the model and radk blocks that follow the -T sections of the .cvr.
Public Class ToCVRModelTests
    Inherits TestFolder

    Private Shared ReadOnly Sinda85() As String = {"                 Cullimore and Ring Technologies, Inc.", " FWDBCK",
        " PROBLEM TIME =   0.00000    VS. TIMEND = 200.0", " SUBMODEL NAME = A", " T     1=  20.0      T     2=  30.0",
        " SUBMODEL NAME = B", " T     7=  5.0"}

    ' Node 12's line starts in column 1 and ends in a "$" comment; node 7's line is shorter than 10 characters.
    Private Shared ReadOnly Model() As String = {"HEADER NODE DATA, A", " 1, 20.0, 5.0", "12, 30.0, 6.0 $ top",
        "HEADER NODE DATA, B", "7,5,2", " 8, 5.0, 1.0E-1", "C conductors", "HEADER CONDUCTOR DATA, A", " 1, 1, 12, 0.5",
        " -2, 12, B.7, 1.0", "HEADER CONDUCTOR DATA, B", " -4, 7, 8, 2.0", " 5, 8, A.1, 0.25"}

    Private Shared ReadOnly Radks() As String = {"C radks", "HEADER CONDUCTOR DATA, A", " -2, 12, B.7, 2.5E-3 $ view",
        "HEADER CONDUCTOR DATA, B", " -4, 7, 8, 1.5E-3"}

    ' Runs the command line and returns the .cvr's block after the -T section as nodes and conductors.
    Private Function Block(ByVal CommandLine As String, ByVal Component As Boolean, Optional ByVal ModelLines() As String = Nothing) As String()
        Write("X.OUT", Sinda85)
        Write("X.INP", If(ModelLines, Model))
        Write("X.RDK", Radks)
        ToCVR.ToCVR.ConvertToCVR(CommandLine)
        Dim Location As Integer = New tarpDataSet().ReadHeaderFromBINFile("X.cvr", 0, True)
        Dim TM As New ToCVR.ThermalModel
        If Component Then
            Assert.Equal(New FileInfo("X.cvr").Length, Location + TM.ReadFromBinaryFile("X.cvr", Location))
        Else
            ToCVR.ToCVR.IsRunning = True
            TM.ReadRadksFromBinaryFile("X.cvr", Location)
            ToCVR.ToCVR.IsRunning = False
        End If
        Dim Lines As New List(Of String)
        For i As Integer = 0 To TM.tmmNodes.Count - 1
            Lines.Add(TM.tmmNodes(i).Submodel & TM.tmmNodes(i).NodeNo & " " & TM.tmmNodes(i).CapValue)
        Next
        For i As Integer = 0 To TM.tmmConductors.Count - 1
            With TM.tmmConductors(i)
                Lines.Add(.Submodel & .CondNo & " " & .SubmodelI & .NodeI & "-" & .SubmodelJ & .NodeJ & " " & .CondValue & .CondType & " " & .IndexForNodeJ)
            End With
        Next
        Return Lines.ToArray
    End Function

    <Fact>
    Public Sub ModelBlockReadsBack()
        Assert.Equal({"A.1 5", "A.12 6", "B.7 2", "B.8 0.1",
                      "A.1 A.1-A.12 0.5L 1", "A.-2 A.12-B.7 1R 2", "B.-4 B.7-B.8 2R 3", "B.5 B.8-A.1 0.25L 0"},
                     Block("-T X.OUT -N X.INP", True))
    End Sub

    ' Register N must not be replaced inside GEN, nor G inside GEN or 12.
    <Fact>
    Public Sub RegistersStandInForTheirValues()
        Assert.Equal({"A.1 2", "A.12 6", "A.11 A.1-A.12 0.5L 0", "A.10 A.1-A.12 0.5L 1"},
                     Block("-T X.OUT -N X.INP", True, {"HEADER REGISTER DATA", "N = 2 $ count", "G = 0.5", "HEADER NODE DATA, A",
                           " 1, 20.0, N", "12, 30.0, 6.0", "HEADER CONDUCTOR DATA, A", "GEN 10, N, 1, 1, 0, 12, 0, G"}))
    End Sub

    ' An include with a range gives only those lines; BIV's optional third field and BIM's fifth are the capacitance.
    <Fact>
    Public Sub IncludeRangesAndBoundaryNodeCapacitances()
        Write("PART.INP", " 1, 20.0, 1.0", " 2, 20.0, 2.0", " 3, 20.0, 3.0", " 4, 20.0, 4.0")
        Assert.Equal({"A.6 7", "A.8 9", "A.10 9", "A.2 2", "A.3 3", "A.2 A.2-A.3 0.5L 0"},
                     Block("-T X.OUT -N X.INP", True, {"HEADER NODE DATA, A", "BIV 6, 20.0, 7.0", "BIM 8, 2, 2, 20.0, 9.0", "INCLUDE PART.INP,2:3",
                           "HEADER CONDUCTOR DATA, A", " 2, 2, 3, 0.5"}))
    End Sub

    <Fact>
    Public Sub RadksMergeIntoModel()
        Assert.Equal({"A.12 0", "B.7 0", "B.8 0",
                      "A.1 A.1-A.12 0.5L 1", "A.-2 A.12-B.7 0.0025Rk 2", "B.-4 B.7-B.8 0.0015Rk 3", "B.5 B.8-A.1 0.25L 0"},
                     Block("-T X.OUT -N X.INP -R X.RDK", True))
    End Sub

    <Fact>
    Public Sub RadksAloneReadBack()
        Assert.Equal({"A.12 0", "B.7 0", "B.8 0", "-2 A.12-B.7 0.0025 0", "-4 B.7-B.8 0.0015 1"},
                     Block("-T X.OUT -R X.RDK", False))
    End Sub

    ' The merge places each conductor's node-I name at IndexForNodeI in an array one slot longer
    ' than the conductors, and binary-searches it up to Count - 1.
    <Fact>
    Public Sub SortRanksPlaceSharedNamesTogether()
        Dim Pairs(,) As Object = {{"A.", 10, "B.", 1}, {"A.", 2, "A.", 10}, {"B.", 1, "A.", 2}, {"A.", 10, "A.", 2}, {"A.", 2, "B.", 1}, {"A.", 2, "A.", 2}}
        Dim TM As New ToCVR.ThermalModel
        For i As Integer = 0 To 5
            TM.tmmConductors.Add("")
            With TM.tmmConductors(i)
                .SubmodelI = Pairs(i, 0) : .NodeI = Pairs(i, 1) : .SubmodelJ = Pairs(i, 2) : .NodeJ = Pairs(i, 3)
            End With
        Next
        TM.SortOnNodeIJ(True, True)
        Dim PlacedI(6), PlacedJ(6) As String
        For i As Integer = 0 To 5
            With TM.tmmConductors(i)
                PlacedI(.IndexForNodeI) = .SubmodelI & .NodeI
                PlacedJ(.IndexForNodeJ) = .SubmodelJ & .NodeJ
            End With
        Next
        Assert.Equal({"A.2", "A.2", "A.2", "A.10", "A.10", "B.1", Nothing}, PlacedI)
        Assert.Equal({"A.2", "A.2", "A.2", "A.10", "B.1", "B.1", Nothing}, PlacedJ)
        For Each Key As String In {"A.2", "A.10", "B.1"}
            Assert.Equal(Key, PlacedI(ToCVR.Common.BinarySearch(Key, PlacedI, , -1, 5)))
        Next
    End Sub
End Class
