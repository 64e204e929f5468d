' Stand-in for Excel, a host that can't run here: only the members the class and its pane call.
' A workbook is a file in the stand-in's own plain format: tab-separated text, one row a line,
' read as one worksheet named after the file. Add-ins are only registered: loading one is Excel's.
Imports System.IO

Namespace Excel

    <ProgId("Excel.Application")> Public Class Application
        ' Every instance made; the first is the running Excel that GetObject returns.
        Public Shared ReadOnly Instances As New List(Of Application)

        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As New Workbooks
        Public ReadOnly Property Addins As New AddIns

        Public Sub New()
            SyncLock Instances
                Instances.Add(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                ' The book added or opened last counts as active here; in Excel, activating
                ' another window changes it.
                Return Workbooks.LastOrDefault()
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                ' Always the first sheet, where Excel gives whichever sheet is selected.
                Return ActiveWorkbook?.Worksheets(0)
            End Get
        End Property
    End Class

    Public Class Workbooks
        Inherits List(Of Workbook)

        Public Overloads Function Add() As Workbook
            Dim bk As New Workbook(Me, "Book" & (Count + 1), {New Worksheet("Sheet1", {})})
            MyBase.Add(bk)
            Return bk
        End Function

        ''' <summary>
        ''' UpdateLinks and ReadOnly are ignored, while Excel honours ReadOnly.
        ''' </summary>
        Public Function Open(path As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing) As Workbook
            Dim bk As New Workbook(Me, IO.Path.GetFileName(path),
                                   {New Worksheet(IO.Path.GetFileNameWithoutExtension(path), File.ReadAllLines(path))})
            MyBase.Add(bk)
            Return bk
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly owner As Workbooks
        Public ReadOnly Property Name As String
        Public ReadOnly Property Worksheets As New List(Of Worksheet)

        Friend Sub New(books As Workbooks, bookName As String, sheets As IEnumerable(Of Worksheet))
            owner = books
            Name = bookName
            Worksheets.AddRange(sheets)
        End Sub

        ''' <summary>
        ''' SaveChanges is ignored and nothing is ever written, while Excel saves when it is True.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            owner.Remove(Me)
        End Sub
    End Class

    Public Class Worksheet
        Public ReadOnly Property Name As String
        Friend ReadOnly Rows As New List(Of Object())

        Public Sub New(sheetName As String, lines As IEnumerable(Of String))
            Name = sheetName
            For Each line In lines
                Rows.Add(line.Split(ControlChars.Tab))
            Next
        End Sub

        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(Me, -1, -1)
            End Get
        End Property
    End Class

    ' One cell, or with row -1 every used cell of the sheet.
    Public Class Range
        Private ReadOnly sheet As Worksheet
        Private ReadOnly row, col As Integer

        Friend Sub New(ws As Worksheet, r As Integer, c As Integer)
            sheet = ws : row = r : col = c
        End Sub

        ''' <summary>
        ''' A 0-based list of every cell of the sheet, whatever the range; Excel's Cells is a Range
        ''' indexed from 1.
        ''' </summary>
        Public ReadOnly Property Cells As List(Of Range)
            Get
                Dim list As New List(Of Range)
                For r = 0 To sheet.Rows.Count - 1
                    For c = 0 To sheet.Rows(r).Length - 1
                        list.Add(New Range(sheet, r, c))
                    Next
                Next
                Return list
            End Get
        End Property

        Public Property Value As Object
            Get
                Return sheet.Rows(row)(col)
            End Get
            Set(v As Object)
                sheet.Rows(row)(col) = v
            End Set
        End Property

        Public ReadOnly Property Address As String
            Get
                Dim letters As String = ""
                Dim n = col + 1
                Do While n > 0
                    letters = ChrW(65 + (n - 1) Mod 26) & letters
                    n = (n - 1) \ 26
                Loop
                Return "$" & letters & "$" & (row + 1)
            End Get
        End Property
    End Class

    Public Class AddIns
        Private ReadOnly list As New List(Of AddIn)

        Public Function Add(path As String) As AddIn
            If Not File.Exists(path) Then Throw New FileNotFoundException("Add-in not found.", path)
            Dim ad As New AddIn With {.FullName = IO.Path.GetFullPath(path)}
            SyncLock list
                list.Add(ad)
            End SyncLock
            Return ad
        End Function

        Default Public ReadOnly Property Item(name As String) As AddIn
            Get
                ' The add-in registered last under that name.
                SyncLock list
                    For i = list.Count - 1 To 0 Step -1
                        If String.Equals(IO.Path.GetFileNameWithoutExtension(list(i).FullName), name, StringComparison.OrdinalIgnoreCase) Then Return list(i)
                    Next
                End SyncLock
                Throw New ArgumentException("No add-in named " & name & ".")
            End Get
        End Property
    End Class

    Public Class AddIn
        Public Property FullName As String
        ' Only records the switch.
        Public Property Installed As Boolean

        Public ReadOnly Property Path As String
            Get
                Return IO.Path.GetDirectoryName(FullName)
            End Get
        End Property
    End Class

End Namespace
