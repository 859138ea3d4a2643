Imports ToCVR.Common

''' <summary>
''' Checks the CompareValues functions of ToCVR.Common and of Expand.Common against tables of value
''' pairs, each tagged with the relation it should satisfy under one CompareOptions mode. Every
''' operator is tried on every pair, so a case passes only when the expected operator gives True and
''' all the others give False. The Expand cases use compound operators and judge them by whether the
''' operator text contains the expected symbol.
''' </summary>
Public Class CompareValuesTests

    ' Each new option orders a pair as its name says: equal, less and greater.
    <Fact>
    Public Sub NewOptionsCompareAsTheirNamesSay()
        ' As text, "A.10" sorts before "A.9" because '1' precedes '9'. Under Binary, "B" is less
        ' than "a" because uppercase letters have lower character codes, while IgnoreCase reverses
        ' that pair.
        Dim Cases = {
            ({"A.1", "A.1", "="}, CompareOptions.StringOnly), ({"A.10", "A.9", "<"}, CompareOptions.StringOnly), ({"b", "a", ">"}, CompareOptions.StringOnly),
            ({"abc", "ABC", "="}, CompareOptions.IgnoreCase), ({"a", "B", "<"}, CompareOptions.IgnoreCase), ({"b", "A", ">"}, CompareOptions.IgnoreCase),
            ({"x", "x", "="}, CompareOptions.Binary), ({"B", "a", "<"}, CompareOptions.Binary), ({"a", "B", ">"}, CompareOptions.Binary),
            ({"-A.2", "A.2", "="}, CompareOptions.AbsoluteLongThenString), ({"-A.9", "A.10", "<"}, CompareOptions.AbsoluteLongThenString), ({"A.10", "-A.9", ">"}, CompareOptions.AbsoluteLongThenString),
            ({"2.50", "2.5", "="}, CompareOptions.DoublePrecision), ({"1.00000001", "1.00000002", "<"}, CompareOptions.DoublePrecision), ({"10", "9", ">"}, CompareOptions.DoublePrecision)}
        For Each c In Cases
            For Each Op In {"<", "=", ">"}
                Assert.True(CompareValues(c.Item1(0), c.Item1(1), Op, c.Item2) = (Op = c.Item1(2)), c.Item2.ToString & ": " & c.Item1(0) & " " & Op & " " & c.Item1(1))
            Next
        Next
    End Sub

    ' Numbers compare by value, not as text, and equal levels of a hierarchy compare equal.
    <Fact>
    Public Sub NumbersAndLevelsCompareByValue()
        ' "1,10" is greater than "1,9" because the second level compares 10 with 9 by value;
        ' compared as text it would be less.
        Dim Cases = {
            ({"10", "9", ">"}, CompareOptions.LongThenString), ({"abcdefghij", "abc", ">"}, CompareOptions.StringLength),
            ({"1,10", "1,9", ">"}, CompareOptions.CommaSeparatedHeirarchy), ({"1,2", "1,2,3", ">"}, CompareOptions.CommaSeparatedHeirarchy),
            ({"1,2", "1.0,2", "="}, CompareOptions.CommaSeparatedHeirarchy)}
        For Each c In Cases
            ' The word operators LT, EQ and GT must behave exactly like <, = and >.
            For Each Op In {("<", "<"), ("=", "="), (">", ">"), ("LT", "<"), ("EQ", "="), ("GT", ">")}
                Assert.True(CompareValues(c.Item1(0), c.Item1(1), Op.Item1, c.Item2) = (Op.Item2 = c.Item1(2)), c.Item2.ToString & ": " & c.Item1(0) & " " & Op.Item1 & " " & c.Item1(1))
            Next
        Next
    End Sub

    ' Expand's hierarchy compares text fields as text and numbers by value; equal values are equal.
    <Fact>
    Public Sub ExpandHierarchyComparesTextAndEqualFields()
        For Each c In {({"ABC,ZYZ", "ABC,ZZZ", "<"}), ({"1,2", "1,2", "="}), ({"1,10", "1,9", ">"}), ({"1,2", "1,2,3", ">"})}
            For Each Op In {"<", "<=", "=", ">=", ">", "<>"}
                ' For an equal pair, <=, = and >= contain "=" and must be True, while <, > and <>
                ' must be False. For a less pair, <, <= and <> contain "<" and must be True.
                Assert.True(CBool(Expand.Common.CompareValues(c(0), c(1), Op, Expand.Common.CompareOptions.CommaSeparatedHeirarchy)) = Op.Contains(c(2)), c(0) & " " & Op & " " & c(1))
            Next
        Next
    End Sub
End Class
