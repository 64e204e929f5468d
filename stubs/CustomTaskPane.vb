' Stand-in for ExcelDna.Integration.CustomUI's task pane, which lives in Excel: the pane is a
' plain window with the given title that holds the control, filling it.
Imports System.Windows.Forms

Namespace ExcelDna.Integration.CustomUI

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionRight = 2
    End Enum

    Public Class CustomTaskPane
        Private ReadOnly frm As New Form

        Friend Sub New(control As Control, title As String)
            frm.Text = title
            frm.ClientSize = control.Size
            control.Dock = DockStyle.Fill
            frm.Controls.Add(control)
        End Sub

        Public Property DockPosition As MsoCTPDockPosition

        Public Property Width As Integer
            Get
                Return frm.Width
            End Get
            Set(value As Integer)
                frm.Width = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return frm.Visible
            End Get
            Set(value As Boolean)
                frm.Visible = value
            End Set
        End Property

        ' Closes the window for good.
        Public Sub Delete()
            frm.Dispose()
        End Sub
    End Class

    Public Class CustomTaskPaneFactory
        Public Shared Function CreateCustomTaskPane(control As Object, title As String) As CustomTaskPane
            Return New CustomTaskPane(CType(control, Control), title)
        End Function
    End Class

End Namespace
