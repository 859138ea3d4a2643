Partial Public Class ThermalModel

    ''' <summary>
    ''' Reads the radk file FileName, whatever FileType says, as tarpBackload.Calculate reads it:
    ''' "C" and "*" lines are comments, text from "$" on is dropped, a HEADER card names the block
    ''' and its submodel ("HEADER CONDUCTOR DATA, A"), NODE DATA lines go to GetNode and lines
    ''' with three commas to GetConductor, with I and J kept as written. CapValue and CondValue
    ''' are the expressions when numeric. Every conductor end not given in node data is added as a
    ''' node with CapValue 0, so the node list covers all the conductors.
    ''' </summary>
    Public Sub ReadRadkFile(Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing)
        Dim fstream As StreamReaderPlus = OpenStreamReader(FileName, True, True, True)
        Dim InputStr As String, Header As String = "", SubModel As String = ""
        Do
            InputStr = fstream.ReadLine
            If IsNothing(InputStr) Then Exit Do
            If InputStr.IndexOf("$") <> -1 Then InputStr = InputStr.Substring(0, InputStr.IndexOf("$"))
            If InputStr.Trim = "" OrElse InputStr.ToUpper.StartsWith("C") OrElse InputStr.StartsWith("*") Then
                'Comment or blank line
            ElseIf InputStr.ToUpper.StartsWith("HEADER") Then
                Dim Card() As String = InputStr.Substring(6).Split(","c)
                Header = Card(0).Trim.ToUpper
                SubModel = If(Card.Length > 1, Card(1).Trim.ToUpper, "")
            ElseIf Header = "NODE DATA" Then
                GetNode(InputStr, fstream, SubModel, "")
            ElseIf SubstringCount(InputStr, ",") = 3 Then
                GetConductor(InputStr, fstream, SubModel, "")
            End If
        Loop
        fstream.Close()

        Dim Listed As New Collections.Generic.HashSet(Of String)
        For i As Integer = 0 To tmmNodes.Count - 1
            Listed.Add(tmmNodes(i).NodeID)
            If IsNumericPlus(tmmNodes(i).CapExpression) Then tmmNodes(i).CapValue = CSng(tmmNodes(i).CapExpression)
        Next
        For Each Cond As tmmConductorsCollection.tmmConductor In tmmConductors
            If IsNumericPlus(Cond.CondExpression) Then Cond.CondValue = CSng(Cond.CondExpression)
            For Side As Integer = 0 To 1
                Dim Sm As String = If(Side = 0, Cond.SubmodelI, Cond.SubmodelJ)
                Dim No As Integer = If(Side = 0, Cond.NodeI, Cond.NodeJ)
                If Listed.Add(Sm & No) Then
                    tmmNodes.Add(Sm & No)
                    tmmNodes(tmmNodes.Count - 1).Submodel = Sm
                    tmmNodes(tmmNodes.Count - 1).NodeNo = No
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets each conductor's IndexForNodeI (when SortNodeI) and IndexForNodeJ (when SortNodeJ) to
    ''' its rank, 0 to Count - 1, in LongThenString order of its node name SubmodelI &amp; NodeI (or
    ''' SubmodelJ &amp; NodeJ). Conductors keep their place and their I and J; equal names take
    ''' adjacent ranks. The merge with the radks in ToCVR.main searches names placed at these ranks,
    ''' and WriteToBinaryFile writes the conductors in IndexForNodeI order.
    ''' </summary>
    Public Sub SortOnNodeIJ(Optional ByVal SortNodeI As Boolean = True, Optional ByVal SortNodeJ As Boolean = True)
        Dim Names(tmmConductors.Count - 1) As String
        Dim Order(tmmConductors.Count - 1) As Integer
        For Side As Integer = 0 To 1
            If Not If(Side = 0, SortNodeI, SortNodeJ) Then Continue For
            For i As Integer = 0 To tmmConductors.Count - 1
                With tmmConductors(i)
                    Names(i) = If(Side = 0, .SubmodelI.Trim & .NodeI, .SubmodelJ.Trim & .NodeJ)
                End With
                Order(i) = i
            Next
            QuickSort(Names, 0, tmmConductors.Count - 1, True, CompareOptions.LongThenString, Order)
            For i As Integer = 0 To tmmConductors.Count - 1
                If Side = 0 Then tmmConductors(Order(i)).IndexForNodeI = i Else tmmConductors(Order(i)).IndexForNodeJ = i
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the model as a component network block (16) into the existing FileName at byte
    ''' Location without truncating it, and returns the block size. The layout is block 11 of
    ''' MakeBinaryHeatmap with the counts, nodes and values added, so ReadFromBinaryFile reads both:
    '''   Byte 16, Byte number of submodel names, Int32 conductor count, Int32 node count;
    '''   each name padded to 256 characters (a BinaryWriter string of 258 bytes);
    '''   per node (9 bytes): Byte name index, Int32 NodeNo, Single capacitance;
    '''   per conductor (24 bytes), in IndexForNodeI order: Byte name index of Submodel, Int32
    '''   CondNo, Byte name index of SubmodelI, Int32 NodeI, the same for J, Single conductance,
    '''   Byte CondType as tmmBaseObject.CondTypes (L 0, R 5, Rk 10), Int32 IndexForNodeJ.
    ''' A value is CapValue or CondValue or, when that is 0, the expression if it is numeric.
    ''' SortOnNodeIJ must have run. Subsets are taken before the ranks (CompressSubNetwork), so
    ''' NodesToOutput and CondsToOutput are not used, nor Arg8 and Arg9: the only caller passes
    ''' Nothing and False.
    ''' </summary>
    Public Function WriteToBinaryFile(ByVal FileName As String, Optional ByVal Location As Long = 1, Optional ByVal NodesToOutput() As String = Nothing, Optional ByVal CondsToOutput() As String = Nothing, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal Arg8 As Boolean = False, Optional ByVal Arg9 As Boolean = False) As Long
        Dim Submodels As New Collections.Generic.List(Of String)
        Dim Order(tmmConductors.Count - 1) As tmmConductorsCollection.tmmConductor
        For i As Integer = 0 To tmmNodes.Count - 1
            If Not Submodels.Contains(tmmNodes(i).Submodel) Then Submodels.Add(tmmNodes(i).Submodel)
        Next
        For i As Integer = 0 To tmmConductors.Count - 1
            Order(tmmConductors(i).IndexForNodeI) = tmmConductors(i)
            For Each Name As String In {tmmConductors(i).Submodel, tmmConductors(i).SubmodelI, tmmConductors(i).SubmodelJ}
                If Not Submodels.Contains(Name) Then Submodels.Add(Name)
            Next
        Next

        Dim FS As New FileStream(FileName, FileMode.OpenOrCreate)
        Dim BW As New BinaryWriter(FS)
        FS.Position = Location
        BW.Write(CByte(tarpSession.tarpFileUnitID.Network_Component))
        BW.Write(CByte(Submodels.Count))
        BW.Write(tmmConductors.Count)
        BW.Write(tmmNodes.Count)
        For Each Name As String In Submodels
            BW.Write((Name & "").PadRight(256).Substring(0, 256))
        Next
        For i As Integer = 0 To tmmNodes.Count - 1
            With tmmNodes(i)
                BW.Write(CByte(Submodels.IndexOf(.Submodel)))
                BW.Write(.NodeNo)
                BW.Write(If(.CapValue = 0 AndAlso IsNumericPlus(.CapExpression), CSng(.CapExpression), .CapValue))
            End With
        Next
        For Each Cond As tmmConductorsCollection.tmmConductor In Order
            With Cond
                BW.Write(CByte(Submodels.IndexOf(.Submodel)))
                BW.Write(.CondNo)
                BW.Write(CByte(Submodels.IndexOf(.SubmodelI)))
                BW.Write(.NodeI)
                BW.Write(CByte(Submodels.IndexOf(.SubmodelJ)))
                BW.Write(.NodeJ)
                BW.Write(If(.CondValue = 0 AndAlso IsNumericPlus(.CondExpression), CSng(.CondExpression), .CondValue))
                BW.Write(CByte(5 * Array.IndexOf({"L", "R", "Rk"}, .CondType)))
                BW.Write(.IndexForNodeJ)
            End With
        Next
        WriteToBinaryFile = FS.Position - Location
        BW.Close()
        FS.Close()
    End Function

    ''' <summary>
    ''' Reads the network block at Location into the emptied model: block 16 as WriteToBinaryFile
    ''' writes it, or block 11 as MakeBinaryHeatmap does (negated conductor count, no nodes,
    ''' conductor records ending after node J). Conductors keep the written order, and
    ''' IndexForNodeI is their position. Returns the block size, as the header readers of the
    ''' other sections do.
    ''' </summary>
    Public Function ReadFromBinaryFile(ByVal FileName As String, Optional ByVal Location As Long = 1, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing) As Long
        Dim FS As New FileStream(FileName, FileMode.Open, FileAccess.Read)
        Dim BR As New BinaryReader(FS)
        tmmNodes.Clear()
        tmmConductors.Clear()
        FS.Position = Location
        Dim Component As Boolean = (BR.ReadByte = tarpSession.tarpFileUnitID.Network_Component)
        Dim Submodels(BR.ReadByte - 1) As String
        Dim CondCount As Integer = Math.Abs(BR.ReadInt32)
        Dim NodeCount As Integer = If(Component, BR.ReadInt32, 0)
        For i As Integer = 0 To Submodels.GetUpperBound(0)
            Submodels(i) = BR.ReadString.Trim
        Next
        For i As Integer = 0 To NodeCount - 1
            tmmNodes.Add("")
            With tmmNodes(i)
                .Submodel = Submodels(BR.ReadByte)
                .NodeNo = BR.ReadInt32
                .NodeID = .Submodel & .NodeNo
                .CapValue = BR.ReadSingle
            End With
        Next
        For i As Integer = 0 To CondCount - 1
            tmmConductors.Add((i + 1).ToString)
            With tmmConductors(i)
                .Submodel = Submodels(BR.ReadByte)
                .CondNo = BR.ReadInt32
                .SubmodelI = Submodels(BR.ReadByte)
                .NodeI = BR.ReadInt32
                .SubmodelJ = Submodels(BR.ReadByte)
                .NodeJ = BR.ReadInt32
                .IndexForNodeI = i
                If Component Then
                    .CondValue = BR.ReadSingle
                    .CondType = {"L", "R", "Rk"}(BR.ReadByte \ 5)
                    .IndexForNodeJ = BR.ReadInt32
                End If
            End With
        Next
        ReadFromBinaryFile = FS.Position - Location
        BR.Close()
        FS.Close()
    End Function
End Class

''' <summary>
''' Holds the conductor types of the heat flow tables. Each value is the first of the five
''' columns that a type takes in their heading arrays ("L", "R" and "Rk", five each).
''' </summary>
Public Class tmmBaseObject
    Public Enum CondTypes As Byte
        Capacitive = 0
        Resistive = 5
        Admittive = 10
    End Enum
End Class
