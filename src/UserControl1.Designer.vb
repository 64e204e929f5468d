<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UserControl1
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblFind = New System.Windows.Forms.Label()
        Me.cboFind = New System.Windows.Forms.ComboBox()
        Me.lblReplace = New System.Windows.Forms.Label()
        Me.cboReplace = New System.Windows.Forms.ComboBox()
        Me.grpEngine = New System.Windows.Forms.GroupBox()
        Me.optNet = New System.Windows.Forms.RadioButton()
        Me.optOng = New System.Windows.Forms.RadioButton()
        Me.chkCase = New System.Windows.Forms.CheckBox()
        Me.chkAsk = New System.Windows.Forms.CheckBox()
        Me.chkBook = New System.Windows.Forms.CheckBox()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.btnReplace = New System.Windows.Forms.Button()
        Me.lblFolder = New System.Windows.Forms.Label()
        Me.cboFolder = New System.Windows.Forms.ComboBox()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.txtFilter = New System.Windows.Forms.TextBox()
        Me.chkSub = New System.Windows.Forms.CheckBox()
        Me.btnGrep = New System.Windows.Forms.Button()
        Me.lstResult = New System.Windows.Forms.ListBox()
        Me.grpEngine.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblFind
        '
        Me.lblFind.AutoSize = False
        Me.lblFind.Location = New System.Drawing.Point(8, 8)
        Me.lblFind.Name = "lblFind"
        Me.lblFind.Size = New System.Drawing.Size(270, 16)
        Me.lblFind.Text = "Find text"
        '
        'cboFind
        '
        Me.cboFind.Location = New System.Drawing.Point(8, 24)
        Me.cboFind.Name = "cboFind"
        Me.cboFind.Size = New System.Drawing.Size(270, 21)
        '
        'lblReplace
        '
        Me.lblReplace.AutoSize = False
        Me.lblReplace.Location = New System.Drawing.Point(8, 52)
        Me.lblReplace.Name = "lblReplace"
        Me.lblReplace.Size = New System.Drawing.Size(270, 16)
        Me.lblReplace.Text = "Replace text"
        '
        'cboReplace
        '
        Me.cboReplace.Location = New System.Drawing.Point(8, 68)
        Me.cboReplace.Name = "cboReplace"
        Me.cboReplace.Size = New System.Drawing.Size(270, 21)
        '
        'grpEngine
        '
        Me.grpEngine.Location = New System.Drawing.Point(8, 96)
        Me.grpEngine.Name = "grpEngine"
        Me.grpEngine.Size = New System.Drawing.Size(270, 44)
        Me.grpEngine.Text = "Engine"
        '
        'optNet
        '
        Me.optNet.AutoSize = False
        Me.optNet.Location = New System.Drawing.Point(8, 16)
        Me.optNet.Name = "optNet"
        Me.optNet.Size = New System.Drawing.Size(100, 20)
        Me.optNet.Text = ".NET"
        '
        'optOng
        '
        Me.optOng.AutoSize = False
        Me.optOng.Location = New System.Drawing.Point(120, 16)
        Me.optOng.Name = "optOng"
        Me.optOng.Size = New System.Drawing.Size(120, 20)
        Me.optOng.Text = "Oniguruma"
        '
        'chkCase
        '
        Me.chkCase.AutoSize = False
        Me.chkCase.Location = New System.Drawing.Point(8, 146)
        Me.chkCase.Name = "chkCase"
        Me.chkCase.Size = New System.Drawing.Size(270, 20)
        Me.chkCase.Text = "Match case"
        '
        'chkAsk
        '
        Me.chkAsk.AutoSize = False
        Me.chkAsk.Location = New System.Drawing.Point(8, 168)
        Me.chkAsk.Name = "chkAsk"
        Me.chkAsk.Size = New System.Drawing.Size(270, 20)
        Me.chkAsk.Text = "Ask before each replacement"
        '
        'chkBook
        '
        Me.chkBook.AutoSize = False
        Me.chkBook.Location = New System.Drawing.Point(8, 190)
        Me.chkBook.Name = "chkBook"
        Me.chkBook.Size = New System.Drawing.Size(270, 20)
        Me.chkBook.Text = "Whole workbook"
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(8, 214)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(80, 24)
        Me.btnFind.Text = "Find"
        '
        'btnReplace
        '
        Me.btnReplace.Location = New System.Drawing.Point(96, 214)
        Me.btnReplace.Name = "btnReplace"
        Me.btnReplace.Size = New System.Drawing.Size(80, 24)
        Me.btnReplace.Text = "Replace"
        '
        'lblFolder
        '
        Me.lblFolder.AutoSize = False
        Me.lblFolder.Location = New System.Drawing.Point(8, 248)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.Size = New System.Drawing.Size(270, 16)
        Me.lblFolder.Text = "Folder"
        '
        'cboFolder
        '
        Me.cboFolder.Location = New System.Drawing.Point(8, 264)
        Me.cboFolder.Name = "cboFolder"
        Me.cboFolder.Size = New System.Drawing.Size(270, 21)
        '
        'lblFilter
        '
        Me.lblFilter.AutoSize = False
        Me.lblFilter.Location = New System.Drawing.Point(8, 294)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(50, 16)
        Me.lblFilter.Text = "Files"
        '
        'txtFilter
        '
        Me.txtFilter.Location = New System.Drawing.Point(60, 292)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(100, 20)
        '
        'chkSub
        '
        Me.chkSub.AutoSize = False
        Me.chkSub.Location = New System.Drawing.Point(170, 292)
        Me.chkSub.Name = "chkSub"
        Me.chkSub.Size = New System.Drawing.Size(110, 20)
        Me.chkSub.Text = "Subfolders"
        '
        'btnGrep
        '
        Me.btnGrep.Location = New System.Drawing.Point(8, 318)
        Me.btnGrep.Name = "btnGrep"
        Me.btnGrep.Size = New System.Drawing.Size(80, 24)
        Me.btnGrep.Text = "Grep"
        '
        'lstResult
        '
        Me.lstResult.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstResult.HorizontalScrollbar = True
        Me.lstResult.Location = New System.Drawing.Point(8, 350)
        Me.lstResult.Name = "lstResult"
        Me.lstResult.Size = New System.Drawing.Size(270, 250)
        Me.grpEngine.Controls.Add(Me.optNet)
        Me.grpEngine.Controls.Add(Me.optOng)
        '
        'UserControl1
        '
        Me.Controls.Add(Me.lblFind)
        Me.Controls.Add(Me.cboFind)
        Me.Controls.Add(Me.lblReplace)
        Me.Controls.Add(Me.cboReplace)
        Me.Controls.Add(Me.grpEngine)
        Me.Controls.Add(Me.chkCase)
        Me.Controls.Add(Me.chkAsk)
        Me.Controls.Add(Me.chkBook)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.btnReplace)
        Me.Controls.Add(Me.lblFolder)
        Me.Controls.Add(Me.cboFolder)
        Me.Controls.Add(Me.lblFilter)
        Me.Controls.Add(Me.txtFilter)
        Me.Controls.Add(Me.chkSub)
        Me.Controls.Add(Me.btnGrep)
        Me.Controls.Add(Me.lstResult)
        Me.Name = "UserControl1"
        Me.Size = New System.Drawing.Size(290, 610)
        Me.grpEngine.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblFind As System.Windows.Forms.Label
    Friend WithEvents cboFind As System.Windows.Forms.ComboBox
    Friend WithEvents lblReplace As System.Windows.Forms.Label
    Friend WithEvents cboReplace As System.Windows.Forms.ComboBox
    Friend WithEvents grpEngine As System.Windows.Forms.GroupBox
    Friend WithEvents optNet As System.Windows.Forms.RadioButton
    Friend WithEvents optOng As System.Windows.Forms.RadioButton
    Friend WithEvents chkCase As System.Windows.Forms.CheckBox
    Friend WithEvents chkAsk As System.Windows.Forms.CheckBox
    Friend WithEvents chkBook As System.Windows.Forms.CheckBox
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents btnReplace As System.Windows.Forms.Button
    Friend WithEvents lblFolder As System.Windows.Forms.Label
    Friend WithEvents cboFolder As System.Windows.Forms.ComboBox
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents chkSub As System.Windows.Forms.CheckBox
    Friend WithEvents btnGrep As System.Windows.Forms.Button
    Friend WithEvents lstResult As System.Windows.Forms.ListBox

End Class
