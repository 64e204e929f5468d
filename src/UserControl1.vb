''' <summary>
''' The "RegEx Search" pane that OpenCTP shows, filled from the settings ReadIni read from the
''' INI file. It searches the running Excel through this class's own regex functions, with the
''' engine chosen in the pane.
''' </summary>
Public Class UserControl1

    Private ReadOnly re As New InterfaceFunctions
    Private ReadOnly strTitle As String = "RegEx Search"

    Public Sub New()
        InitializeComponent()

        If InterfaceFunctions.swEnglish = False Then
            strTitle = "正規表現検索"
            lblFind.Text = "検索文字列"
            lblReplace.Text = "置換文字列"
            grpEngine.Text = "検索エンジン"
            chkCase.Text = "大文字と小文字を区別する"
            chkAsk.Text = "置換ごとに確認する"
            chkBook.Text = "ブック全体"
            btnFind.Text = "検索"
            btnReplace.Text = "置換"
            lblFolder.Text = "フォルダ"
            lblFilter.Text = "ファイル"
            chkSub.Text = "サブフォルダ"
        End If

        Fill(cboFind, InterfaceFunctions.arFtxt)
        Fill(cboReplace, InterfaceFunctions.arRtxt)
        Fill(cboFolder, InterfaceFunctions.arDtxt)
        optOng.Checked = InterfaceFunctions.swORE
        optNet.Checked = Not InterfaceFunctions.swORE
        chkCase.Checked = InterfaceFunctions.swUpLow
        chkAsk.Checked = InterfaceFunctions.swAsk
        chkBook.Checked = InterfaceFunctions.swBook
        txtFilter.Text = InterfaceFunctions.strGrepFl
        chkSub.Checked = InterfaceFunctions.swGrepSub
    End Sub

    ' Lists the non-empty entries and shows the first.
    Private Shared Sub Fill(cbo As ComboBox, entries() As String)
        For Each s In entries
            If s <> "" Then cbo.Items.Add(s)
        Next
        If cbo.Items.Count > 0 Then cbo.SelectedIndex = 0
    End Sub

    ' Sets the pattern and case from the pane; an empty Find text is refused with a message.
    Private Function Ready() As Boolean
        If cboFind.Text = "" Then
            If InterfaceFunctions.swEnglish Then
                MsgBox("Enter the text to find.", vbOKOnly, strTitle)
            Else
                MsgBox("検索文字列を入力してください。", vbOKOnly, strTitle)
            End If
            Return False
        End If
        re.Pattern = cboFind.Text
        re.IgnoreCase = Not chkCase.Checked
        lstResult.Items.Clear()
        Return True
    End Function

    ' The active sheet, or every sheet of the active workbook.
    Private Function Sheets() As IEnumerable
        Dim app As Object = GetObject(Nothing, "Excel.Application")
        If chkBook.Checked Then Return app.ActiveWorkbook.Worksheets
        Return {app.ActiveSheet}
    End Function

    ' Lists each hit of a sheet as sheet!address and value; with blnReplace the cell's value
    ' becomes the Replace result first. False when the user cancels.
    Private Function Search(ws As Object, strBook As String, blnReplace As Boolean) As Boolean
        For Each c In ws.UsedRange.Cells
            Dim strValue As String = CStr(c.Value)
            If strValue = "" OrElse Not If(optOng.Checked, re.OngRETest(strValue), re.NetRETest(strValue)) Then Continue For
            Dim strWhere As String = strBook & ws.Name & "!" & c.Address
            If blnReplace Then
                If chkAsk.Checked Then
                    Select Case MsgBox(strWhere & vbCrLf & strValue, vbYesNoCancel, strTitle)
                        Case vbCancel : Return False
                        Case vbNo : Continue For
                    End Select
                End If
                If optOng.Checked Then
                    strValue = re.OngREReplace(strValue, cboReplace.Text)
                Else
                    strValue = re.NetREReplace(strValue, cboReplace.Text)
                End If
                c.Value = strValue
            End If
            lstResult.Items.Add(strWhere & "  " & strValue)
        Next
        Return True
    End Function

    Private Sub btnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click
        If Not Ready() Then Return
        For Each ws In Sheets()
            Search(ws, "", False)
        Next
    End Sub

    Private Sub btnReplace_Click(sender As Object, e As EventArgs) Handles btnReplace.Click
        If Not Ready() Then Return
        For Each ws In Sheets()
            If Not Search(ws, "", True) Then Exit For
        Next
    End Sub

    ' Opens each file that fits read-only, lists the hits of its sheets and closes it.
    Private Sub btnGrep_Click(sender As Object, e As EventArgs) Handles btnGrep.Click
        If Not Ready() Then Return
        Dim app As Object = GetObject(Nothing, "Excel.Application")
        Dim opt = If(chkSub.Checked, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
        For Each strFile In Directory.GetFiles(cboFolder.Text, txtFilter.Text, opt)
            Dim bk As Object = app.Workbooks.Open(strFile, False, True)
            For Each ws In bk.Worksheets
                Search(ws, "[" & bk.Name & "]", False)
            Next
            bk.Close(False)
        Next
    End Sub

End Class
