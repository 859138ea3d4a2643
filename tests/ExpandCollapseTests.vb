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
        File.Delete("PART1.INP")
        Collapse.Collapse.CollapseFile("MODEL.INP")
        Assert.Equal(Model, Read("MODEL.INP"))
        Assert.Equal(Part, Read("PART1.INP"))
    End Sub

    <Fact>
    Public Sub MissingInputAndHelpPrintToConsole()
        Expand.Expand.ExpandFile("NONE.INP")
        Collapse.Collapse.CollapseFile("NONE.INP")
        Assert.Equal(2, Output.ToString.Split({"Input File not found: NONE.INP"}, StringSplitOptions.None).Length - 1)
        Output.GetStringBuilder.Clear()
        Expand.Expand.ExpandFile("/?")
        Collapse.Collapse.CollapseFile("/?")
        Assert.Equal(2, Output.ToString.Split({"Usage:"}, StringSplitOptions.None).Length - 1)
    End Sub
End Class
