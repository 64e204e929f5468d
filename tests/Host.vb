' What the tests share: the running Excel stand-in, the class made as the example makes it,
' and waits for what runs on a task or behind a message box.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Host
    Public ReadOnly App As New Excel.Application

    Public Function NewRE() As Object
        Return CreateObject("NetRE")
    End Function

    ' A new folder holding the given files, each name followed by its text.
    Public Function Folder(ParamArray files() As String) As String
        Dim strDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For i = 0 To files.Length - 1 Step 2
            Dim strFile = Path.Combine(strDir, files(i))
            Directory.CreateDirectory(Path.GetDirectoryName(strFile))
            File.WriteAllText(strFile, files(i + 1))
        Next
        Return strDir
    End Function

    Public Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            Try
                If condition() Then Return True
            Catch ex As Exception
            End Try
            Threading.Thread.Sleep(50)
        Next
        Return False
    End Function

    ' Waits on another thread for a message box with the title and answers it.
    Public Function CloseBox(strTitle As String) As Task(Of Boolean)
        Return Task.Run(Function()
                            Dim box As Form = Nothing
                            If Not WaitFor(Function()
                                               box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Text = strTitle)
                                               Return box IsNot Nothing
                                           End Function) Then Return False
                            box.Invoke(Sub() box.Close())
                            Return True
                        End Function)
    End Function
End Module
