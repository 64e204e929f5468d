''' <summary>
''' Checks the .NET-engine functions. Matches are reported by 0-based index and length. Test2 and
''' Exe2 pick a match counted from 1 and a group, and give False or an empty string when either is
''' out of range. An invalid pattern throws.
''' </summary>
Public Class NetRETests
    Private ReadOnly re As Object = NewRE()

    <Fact> Sub TestFindsAMatch()
        re.Pattern = "a(b)"
        Assert.True(re.NetRETest("xab"))
        Assert.False(re.NetRETest("xba"))
    End Sub

    <Fact> Sub ExeListsIndexAndLength()
        re.Pattern = "a(b)"
        ' a(b) in xabab matches at index 1 and at index 3, each two characters long.
        Assert.Equal("1" & vbTab & "2" & vbCrLf & "3" & vbTab & "2", re.NetREExe("xabab"))
    End Sub

    <Fact> Sub Test2ChecksMatchAndGroup()
        re.Pattern = "a(b)"
        Assert.True(re.NetRETest2("xabab", 2, 1))
    End Sub

    <Fact> Sub Exe2ReturnsTheGroupOfTheMatch()
        re.Pattern = "a(\d)"
        Assert.Equal("2", re.NetREExe2("a1 a2", 2, 1))
    End Sub

    <Fact> Sub ReplaceSubstitutesGroups()
        re.Pattern = "a(b)"
        Assert.Equal("x[b][b]", re.NetREReplace("xabab", "[$1]"))
    End Sub

    <Fact> Sub ResultJoinsEachMatchsResult()
        re.Pattern = "a(\d)"
        ' Each match's replacement, <1> and then <2>, joined by the character with code 1.
        Assert.Equal("<1>" & ChrW(1) & "<2>", re.NetREResult("a1 a2", "<$1>"))
    End Sub

    <Fact> Sub IgnoreCaseMatchesOtherCase()
        re.Pattern = "ab"
        Assert.False(re.NetRETest("AB"))
        re.IgnoreCase = True
        Assert.True(re.NetRETest("AB"))
    End Sub

    <Fact> Sub InvalidPatternThrowsArgumentException()
        re.Pattern = "("
        Assert.Throws(Of ArgumentException)(Sub() re.NetRETest("x"))
    End Sub

    <Fact> Sub MatchOrGroupOutOfRangeGivesFalseAndEmpty()
        re.Pattern = "a(b)"
        Assert.False(re.NetRETest2("xab", 2, 1))
        Assert.Equal("", re.NetREExe2("xab", 2, 1))
        Assert.False(re.NetRETest2("xab", 1, 2))
        Assert.Equal("", re.NetREExe2("xab", 1, 2))
        Assert.False(re.NetRETest2("xab", 0, 0))
    End Sub
End Class
