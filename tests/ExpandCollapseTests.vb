''' <summary>
''' Checks the round trip between Expand.ExpandFile and Collapse.CollapseFile. Expand rewrites a
''' model file in place: each include statement becomes a "C ***TARP***" marker line, followed by
''' the included text between begin and end banners, and the input is kept as name.orig.bak.
''' Collapse turns that text back into the statement and recreates the included file. Each test
''' writes its inputs into the temporary folder from TestFolder, runs one or both tools, then
''' compares the files read back and the captured console text.
''' </summary>
Public Class ExpandCollapseTests
    Inherits TestFolder

    Private ReadOnly Model() As String = {"HEADER NODE DATA, SUB1", "INCLUDE PART1.INP", "END OF DATA"}
    Private ReadOnly Part() As String = {"      1, 20.0, 1.0", "      2, 30.0, 2.0"}

    <Fact>
    Public Sub ExpandReplacesIncludeByTextBetweenBanners()
        Write("MODEL.INP", Model)
        Write("PART1.INP", Part)
        Expand.Expand.ExpandFile("MODEL.INP")
        Dim Lines = Read("MODEL.INP")
        Dim First = Array.FindIndex(Lines, Function(l) l.Contains("| Begin Included File Expansion... |"))
        Dim Last = Array.FindIndex(Lines, Function(l) l.Contains("| End Included File Expansion... |"))
        Assert.True(First > 0 And Last > First)
        Assert.Contains("C ***TARP*** INCLUDE PART1.INP", Lines)
        Assert.Equal(Part, Lines.Skip(First + 4).Take(Last - First - 5).Where(Function(l) Not l.StartsWith("C ***TARP***")).ToArray())
        Assert.Equal(Model, Read("MODEL.orig.bak"))
    End Sub

    <Fact>
    Public Sub CollapseRestoresExpandedFiles()
        Write("MODEL.INP", Model)
        Write("PART1.INP", Part)
        Expand.Expand.ExpandFile("MODEL.INP")
        ' Deleting the part proves that Collapse rebuilds it from the expanded text rather than
        ' reading it from disk.
        File.Delete("PART1.INP")
        Collapse.Collapse.CollapseFile("MODEL.INP")
        Assert.Equal(Model, Read("MODEL.INP"))
        Assert.Equal(Part, Read("PART1.INP"))
    End Sub

    <Fact>
    Public Sub MissingInputAndHelpPrintToConsole()
        Expand.Expand.ExpandFile("NONE.INP")
        Collapse.Collapse.CollapseFile("NONE.INP")
        ' Split gives one more piece than there are matches, so 2 means exactly one message from
        ' each tool.
        Assert.Equal(2, Output.ToString.Split({"Input File not found: NONE.INP"}, StringSplitOptions.None).Length - 1)
        Output.GetStringBuilder.Clear()
        For Each Help In {"/?", "-H", "/h", "-help", "/HELP"}
            Expand.Expand.ExpandFile(Help)
            Collapse.Collapse.CollapseFile(Help)
        Next
        ' Five help spellings times two tools gives ten usage messages.
        Assert.Equal(10, Output.ToString.Split({"Usage:"}, StringSplitOptions.None).Length - 1)
        Assert.DoesNotContain("not found", Output.ToString)
        ' An include that is not found leaves the input as it was.
        Write("MISS.INP", Model)
        Expand.Expand.ExpandFile("MISS.INP")
        Assert.Equal(Model, Read("MISS.INP"))
    End Sub

    <Fact>
    Public Sub CollapseRestoresStatementsWithCommentOrDotFolder()
        Write("MODEL.INP", "HEADER NODE DATA, SUB1", "INCLUDE PART1.INP $ FIRST PART", "INCLUDE ./SUB/PART4.INP,2", "END OF DATA")
        Write("PART1.INP", Part)
        Directory.CreateDirectory("SUB")
        Write("SUB/PART4.INP", Part)
        Expand.Expand.ExpandFile("MODEL.INP")
        ' Assert.Contains matches whole lines, so the marker line keeps the statement but drops
        ' the "$" comment and the ",2" range.
        Assert.Contains("C ***TARP*** INCLUDE PART1.INP", Read("MODEL.INP"))
        Assert.Contains("C ***TARP*** INCLUDE ./SUB/PART4.INP", Read("MODEL.INP"))
        File.Delete("PART1.INP")
        File.Delete("SUB/PART4.INP")
        Collapse.Collapse.CollapseFile("MODEL.INP")
        ' The restored statements lose their comment and range as well.
        Assert.Equal({"HEADER NODE DATA, SUB1", "INCLUDE PART1.INP", "INCLUDE ./SUB/PART4.INP", "END OF DATA"}, Read("MODEL.INP"))
        Assert.Equal(Part, Read("PART1.INP"))
        Assert.Equal(Part, Read("SUB/PART4.INP"))
        Assert.DoesNotContain("Error", Output.ToString)
    End Sub

    <Fact>
    Public Sub ExpandTakesRangesInSindaGAndLowerCaseStatements()
        Write("PART1.INP", Part)
        Write("part1.inp", Part)
        Write("SINDAG.INP", "$ADD PART1.INP 2", "$INCLUDE PART1.INP 2 1")
        Write("LOWER.INP", "header node data, sub1", "include part1.inp,3")
        Expand.Expand.ExpandFile("SINDAG.INP")
        Expand.Expand.ExpandFile("LOWER.INP")
        Dim Lines = Read("SINDAG.INP").Concat(Read("LOWER.INP")).ToArray()
        Assert.Contains("C ***TARP*** $ADD PART1.INP", Lines)
        Assert.Contains("C ***TARP*** $INCLUDE PART1.INP", Lines)
        Assert.Contains("C ***TARP*** include part1.inp", Lines)
        Assert.Equal(3, Lines.Count(Function(l) l = Part(1)))
        Assert.DoesNotContain("Error", Output.ToString)
        Assert.DoesNotContain("not found", Output.ToString)
    End Sub
End Class
