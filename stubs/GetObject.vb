' Stand-in for the Visual Basic runtime's GetObject, which here always throws: it returns the
' running Excel stand-in, found before Microsoft.VisualBasic's since it is in the global namespace.
Public Module RunningExcel
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        SyncLock Excel.Application.Instances
            If Excel.Application.Instances.Count = 0 Then Throw New Exception("Cannot create ActiveX component.")
            Return Excel.Application.Instances(0)
        End SyncLock
    End Function
End Module
