''' <summary>
''' Checks the same functions on the Oniguruma engine, which rely on bregonig, including where they
''' differ from the .NET ones. An invalid pattern gives False or an empty string instead of
''' throwing, and zero-length matches still move forward. Without the library every call still
''' returns.
''' </summary>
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
        ' There are only two matches, so asking for the third gives False.
        Assert.False(re.OngRETest2("a1 a2", 3, 1))
        Assert.Equal("2", re.OngREExe2("a1 a2", 2, 1))
        ' a(\d) has no group 2, which gives an empty string.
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
        ' x* matches empty at 0, at 1 and at 2, the end of ab, so a dash goes into each of the
        ' three gaps.
        Assert.Equal("0" & vbTab & "0" & vbCrLf & "1" & vbTab & "0" & vbCrLf & "2" & vbTab & "0", re.OngREExe("ab"))
        Assert.Equal("-a-b-", re.OngREReplace("ab", "-"))
        re.Pattern = "(?=b)"
        Assert.Equal("1" & vbTab & "0" & vbCrLf & "3" & vbTab & "0", re.OngREExe("abab"))
        ' (?=b) matches empty before each b, at 1 and 3; with only two matches, match 3 is False.
        Assert.False(re.OngRETest2("abab", 3, 0))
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

    ' Run where bregonig cannot be loaded: each call ends, and Replace gives the text back.
    <Fact> Sub MissingLibraryEndsAndKeepsTheText()
        Dim strDir = Folder()
        ' Folder with no files creates nothing, so the directory is made here.
        Directory.CreateDirectory(strDir)
        For Each strFile In {"NetRENetRE.dll", "Stubs.dll", "Tests.dll", "xunit.core.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strFile), Path.Combine(strDir, strFile))
        Next
        ' The new domain's base is that folder, which holds only the four copied assemblies.
        Dim domain = AppDomain.CreateDomain("NoLibrary", Nothing, New AppDomainSetup With {.ApplicationBase = strDir})
        ' Wait(5000) turns a call that never returns into a failure instead of a hung run.
        Assert.True(Task.Run(Sub() domain.DoCallBack(AddressOf CallWithoutLibrary)).Wait(5000))
        Assert.Equal("False|xa", domain.GetData("result"))
    End Sub

    Private Shared Sub CallWithoutLibrary()
        Dim re As New InterfaceFunctions With {.Pattern = "a"}
        ' The result comes back as one string. Exe and Exe2 give empty strings, Test2 gives False
        ' and Replace gives back xa unchanged, hence False|xa.
        AppDomain.CurrentDomain.SetData("result", re.OngREExe("xa") & re.OngREExe2("xa", 1, 0) & re.OngRETest2("xa", 1, 0) & "|" & re.OngREReplace("xa", "b"))
    End Sub
End Class
