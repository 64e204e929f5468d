''' <summary>
''' Drives the search pane through its buttons and reads what it lists. It works over a sample INI
''' written beside a registered add-in, an open book with two sheets, and a folder of text files.
''' The pane and its settings are shared, so CloseCTP closes the pane after each test.
''' </summary>
Public Class PaneTests
    Implements IDisposable

    Private ReadOnly re As Object = NewRE()
    Private ReadOnly strDir As String
    Private ReadOnly pane As UserControl1

    ' The pane as OpenCTP makes it, after ReadIni of a sample INI, over an open workbook.
    Sub New()
        ' book.txt has xab and c on row 1 and AB on row 2; grep holds one.txt and, one level down,
        ' two.txt.
        strDir = Folder("Excelre.xlam", "", "grep/one.txt", "lab", "grep/sub/two.txt", "abc" & vbLf & "no",
                        "book.txt", "xab" & vbTab & "c" & vbLf & "AB")
        File.WriteAllText(Path.Combine(strDir, "Excelre.ini"), String.Join(vbCrLf,
            "ENGLISH=1", "FTEXT01=a(b)", "FTEXT03=c", "RTEXT01=[$1]", "DTEXT01=" & Path.Combine(strDir, "grep"),
            "NRE=0", "ORE=1", "UPLOW=1", "REPASK=0", "BOOK=0", "GREPFL=*.txt", "GREPSUB=0"))
        App.Addins.Add(Path.Combine(strDir, "Excelre.xlam"))
        ' The entry lists are shared, and an empty INI value keeps an old entry, so they are
        ' cleared first.
        For Each entries In {InterfaceFunctions.arFtxt, InterfaceFunctions.arRtxt, InterfaceFunctions.arDtxt}
            Array.Clear(entries, 0, entries.Length)
        Next
        App.Workbooks.Clear()
        App.Workbooks.Open(Path.Combine(strDir, "book.txt"))
        App.ActiveWorkbook.Worksheets.Add(New Excel.Worksheet("Other", {"zab"}))
        re.OpenCTP()
        pane = re.uc
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        InterfaceFunctions.CloseCTP()
    End Sub

    Private Function Listed() As String()
        Return pane.lstResult.Items.Cast(Of String).ToArray()
    End Function

    <Fact> Sub ShowsTheIniEntriesAndChecks()
        Assert.Equal({"a(b)", "c"}, pane.cboFind.Items.Cast(Of String))
        Assert.Equal("a(b)", pane.cboFind.Text)
        Assert.Equal("[$1]", pane.cboReplace.Text)
        Assert.True(pane.optOng.Checked)
        Assert.False(pane.optNet.Checked)
        Assert.True(pane.chkCase.Checked)
        Assert.False(pane.chkBook.Checked)
        Assert.Equal("*.txt", pane.txtFilter.Text)
        Assert.Equal("Find", pane.btnFind.Text)
    End Sub

    <Fact> Sub FindListsHitsOfTheSheetOrTheWorkbook()
        pane.btnFind.PerformClick()
        ' Case is matched and only the active sheet is searched, so AB on row 2 and the Other
        ' sheet are missed.
        Assert.Equal({"book!$A$1  xab"}, Listed())
        pane.chkBook.Checked = True
        pane.chkCase.Checked = False
        ' Ready clears the list, so only this search's hits remain.
        pane.btnFind.PerformClick()
        Assert.Equal({"book!$A$1  xab", "book!$A$2  AB", "Other!$A$1  zab"}, Listed())
    End Sub

    <Fact> Sub ReplaceWritesTheResults()
        pane.optNet.Checked = True
        pane.chkCase.Checked = False
        pane.btnReplace.PerformClick()
        ' With the .NET engine, case ignored and no asking, xab becomes x[b] and AB becomes [B].
        Assert.Equal({"book!$A$1  x[b]", "book!$A$2  [B]"}, Listed())
        Assert.Equal("x[b]", App.ActiveSheet.UsedRange.Cells(0).Value)
    End Sub

    <Fact> Sub GrepListsHitsAcrossFiles()
        pane.btnGrep.PerformClick()
        Assert.Equal({"[one.txt]one!$A$1  lab"}, Listed())
        pane.chkSub.Checked = True
        pane.btnGrep.PerformClick()
        ' The order of files from the folder is not fixed, so the list is sorted; the row no in
        ' two.txt is no hit.
        Assert.Equal({"[one.txt]one!$A$1  lab", "[two.txt]two!$A$1  abc"}, Listed().OrderBy(Function(s) s))
        ' Each grep book is closed again, so book.txt stays the last and active book.
        Assert.Equal("book.txt", App.ActiveWorkbook.Name)
    End Sub

    <Fact> Sub EmptyFindTextSearchesNothing()
        pane.lstResult.Items.Add("before")
        pane.cboFind.Text = ""
        Dim box = CloseBox("RegEx Search")
        pane.btnFind.PerformClick()
        Assert.True(box.Result)
        ' Ready refuses before clearing the list, so the old entry stays.
        Assert.Equal({"before"}, Listed())
    End Sub
End Class
