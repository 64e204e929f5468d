Public Class ExcelTests
    Private ReadOnly re As Object = NewRE()
    ''' <summary>
    ''' An empty Excelre.xlam and book.txt, which holds one row with the cells ab and c.
    ''' </summary>
    Private ReadOnly strDir As String = Folder("Excelre.xlam", "", "book.txt", "ab" & vbTab & "c")

    Sub New()
        ' xUnit makes a new instance per test, so each test starts with no books open in the
        ' shared App.
        App.Workbooks.Clear()
    End Sub

    Private Function Registered() As Boolean
        Try
            Return App.Addins("Excelre").Path = strDir AndAlso App.Addins("Excelre").Installed
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    <Fact> Sub InstRegistersAndInstallsTheAddIn()
        re.NetREInst(Path.Combine(strDir, "Excelre.xlam"))
        Assert.True(WaitFor(AddressOf Registered))
        Assert.Equal(1, App.Workbooks.Count)
        ' A copy in another new folder is registered after the first, so Registered turns False
        ' while still only one workbook is open.
        re.NetREInst(Path.Combine(Folder("Excelre.xlam", ""), "Excelre.xlam"))
        Assert.True(WaitFor(Function() Not Registered()))
        Assert.Equal(1, App.Workbooks.Count)
    End Sub

    <Fact> Sub TaskOpensTheWorkbookInTheRunningOrANewExcel()
        Dim strBook = Path.Combine(strDir, "book.txt")
        re.NetRETask(strBook, False)
        Assert.True(WaitFor(Function() App.ActiveWorkbook.Name = "book.txt"))
        App.ActiveWorkbook.Close()
        Dim count = Excel.Application.Instances.Count
        ' With True the book opens in a new, hidden Excel, and the running one does not get it.
        re.NetRETask(strBook, True)
        Assert.True(WaitFor(Function() Excel.Application.Instances.Count = count + 1 AndAlso
                                Excel.Application.Instances.Last().ActiveWorkbook.Name = "book.txt"))
        Assert.False(Excel.Application.Instances.Last().Visible)
        Assert.NotEqual("book.txt", App.ActiveWorkbook?.Name)
    End Sub

    <Fact> Sub UpdtOpensTheWorkbookAndRegistersUnlessRAU()
        Dim strBook = Path.Combine(strDir, "book.txt")
        Dim strAddIn = Path.Combine(strDir, "Excelre.xlam")
        Dim box = CloseBox("Regular Expression Find")
        ' The fourth argument True leaves the add-in unregistered; False, as in the second call,
        ' registers it.
        re.NetREUpdt(strBook, strAddIn, True, True)
        Assert.True(box.Result)
        Assert.Equal("book.txt", App.ActiveWorkbook.Name)
        Assert.False(Registered())
        box = CloseBox("Regular Expression Find")
        re.NetREUpdt(strBook, strAddIn, True, False)
        Assert.True(box.Result)
        Assert.True(Registered())
    End Sub

    <Fact> Sub ReadIniReadsTheAddInsSettings()
        ' Slot 1 is set beforehand and FTEXT02 is empty, which shows that an empty INI value keeps
        ' the old entry, while FTEXT01 lands in slot 0.
        InterfaceFunctions.arFtxt(1) = "kept"
        InterfaceFunctions.swNRE = True
        Dim strIni = String.Join(vbCrLf, "ENGLISH=1", "FTEXT01=f1", "FTEXT02=", "RTEXT03=r3", "DTEXT03=d3",
                                 "NRE=2", "UPLOW=1", "GREPFL=*.csv", "GREPSUB=0")
        App.Addins.Add(Path.Combine(Folder("Excelre.xlam", "", "Excelre.ini", strIni), "Excelre.xlam"))
        InterfaceFunctions.ReadIni()
        Assert.True(InterfaceFunctions.swEnglish)
        Assert.True(InterfaceFunctions.swUpLow)
        Assert.False(InterfaceFunctions.swNRE)
        Assert.Equal("f1", InterfaceFunctions.arFtxt(0))
        Assert.Equal("kept", InterfaceFunctions.arFtxt(1))
        Assert.Equal("r3", InterfaceFunctions.arRtxt(3))
        Assert.Equal("d3", InterfaceFunctions.arDtxt(3))
        Assert.Equal("*.csv", InterfaceFunctions.strGrepFl)
    End Sub
End Class
