' Does the host's part: starts the Excel stand-in as the running Excel, creates the class by its
' ProgId as the add-in's VBA does, and runs the calls read from standard input, one a line, on the
' thread of the WinForms message loop:
'   Pattern<TAB>text, IgnoreCase<TAB>True|False, or a method's name and its arguments.
Module Program

    Private ReadOnly excelApp As New Excel.Application
    Private ReadOnly obj As Object = CreateObject("NetRE")
    Private ReadOnly ui As New Control
    Private inputEnded As Boolean
    Private pane As Control

    Sub Main()
        ui.CreateControl()
        Dim reader As New Thread(
            Sub()
                Dim strLine As String = Console.ReadLine()
                Do While strLine IsNot Nothing
                    Dim fields() As String = strLine.Split(ControlChars.Tab)
                    ui.Invoke(Sub() Run(fields))
                    strLine = Console.ReadLine()
                Loop
                ui.BeginInvoke(Sub()
                                   inputEnded = True
                                   EndWhenDone()
                               End Sub)
            End Sub)
        reader.IsBackground = True
        reader.Start()
        Application.Run()
    End Sub

    Private Sub Run(fields() As String)
        Try
            Dim args() As Object = fields.Skip(1).ToArray()
            If fields(0) = "Pattern" OrElse fields(0) = "IgnoreCase" Then
                CallByName(obj, fields(0), CallType.Let, args)
            Else
                Dim result As Object = CallByName(obj, fields(0), CallType.Method, args)
                If result IsNot Nothing Then Console.WriteLine(result)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.GetBaseException().Message)
        End Try

        ' Closing the pane's window ends the program, as closing Excel would.
        If obj.uc IsNot Nothing AndAlso obj.uc IsNot pane Then
            pane = obj.uc
            AddHandler pane.FindForm().FormClosed, Sub() Application.ExitThread()
        End If
        EndWhenDone()
    End Sub

    Private Sub EndWhenDone()
        Dim ctp = NetRE.NetRE.InterfaceFunctions.ctp
        If inputEnded AndAlso (ctp Is Nothing OrElse Not ctp.Visible) Then Application.ExitThread()
    End Sub

End Module
