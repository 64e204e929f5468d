Public Class OngRETests
    Private ReadOnly re As Object = NewRE()

    <Fact> Sub VerNamesOniguruma()
        Assert.Contains("Oniguruma", re.OngREVer())
    End Sub

    <Fact> Sub TestFindsAMatch()
        re.Pattern = "a(b)"
        Assert.True(re.OngRETest("xab"))
        Assert.False(re.OngRETest("xba"))
    End Sub

    <Fact> Sub ExeListsIndexAndLength()
        re.Pattern = "a(b)"
        Assert.Equal("1" & vbTab & "2" & vbCrLf & "3" & vbTab & "2", re.OngREExe("xabab"))
    End Sub

    <Fact> Sub Test2AndExe2TakeTheGroupOfTheMatch()
        re.Pattern = "a(\d)"
        Assert.True(re.OngRETest2("a1 a2", 2, 1))
        Assert.False(re.OngRETest2("a1 a2", 3, 1))
        Assert.Equal("2", re.OngREExe2("a1 a2", 2, 1))
        Assert.Equal("", re.OngREExe2("a1 a2", 2, 2))
    End Sub

    <Fact> Sub ReplaceSubstitutesEveryMatch()
        re.Pattern = "a(b)"
        Assert.Equal("x[b][b]", re.OngREReplace("xabab", "[$1]"))
    End Sub

    <Fact> Sub ResultJoinsEachMatchsResult()
        re.Pattern = "a(\d)"
        Assert.Equal("<1>" & ChrW(1) & "<2>", re.OngREResult("a1 a2", "<$1>"))
    End Sub

    <Fact> Sub IgnoreCaseMatchesOtherCase()
        re.Pattern = "ab"
        Assert.False(re.OngRETest("AB"))
        re.IgnoreCase = True
        Assert.Equal("1" & vbTab & "2", re.OngREExe("xAB"))
    End Sub

    <Fact> Sub ZeroLengthMatchAdvancesAndEnds()
        re.Pattern = "x*"
        Assert.Equal("0" & vbTab & "0" & vbCrLf & "1" & vbTab & "0" & vbCrLf & "2" & vbTab & "0", re.OngREExe("ab"))
        Assert.Equal("-a-b-", re.OngREReplace("ab", "-"))
    End Sub

    <Fact> Sub EmptyReplacementRemovesMatches()
        re.Pattern = "b"
        Assert.Equal("aa", re.OngREReplace("abab", ""))
        Assert.Equal("", re.OngREReplace("bb", ""))
    End Sub

    <Fact> Sub InvalidPatternGivesFalseAndEmpty()
        re.Pattern = "("
        Assert.False(re.OngRETest("x"))
        Assert.Equal("", re.OngREExe("x"))
        Assert.False(re.OngRETest2("x", 1, 0))
        Assert.Equal("", re.OngREResult("x", "y"))
    End Sub
End Class
