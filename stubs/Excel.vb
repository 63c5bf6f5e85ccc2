' Stand-in for Microsoft Excel's interop library (Excel itself can't be had here): only the members
' that olivecanw calls, working on the .xlsx file through ClosedXML. Text stays text, numbers stay numbers.
Imports ClosedXML.Excel

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Workbooks As New Workbooks()

        Public Sub Quit()
            Workbooks.CloseAll()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly opened As New List(Of Workbook)

        Public Function Open(Filename As String) As Workbook
            Dim book As New Workbook(New XLWorkbook(Filename))
            opened.Add(book)
            Return book
        End Function

        Friend Sub CloseAll()
            For Each book In opened
                book.Close()
            Next
            opened.Clear()
        End Sub
    End Class

    Public Class Workbook
        Private book As XLWorkbook

        Friend Sub New(book As XLWorkbook)
            Me.book = book
        End Sub

        Public ReadOnly Property Sheets(Index As Object) As Worksheet
            Get
                ' Index goes through CStr and is looked up as a sheet name, so Sheets(1) asks for
                ' a sheet named "1", unlike Excel, where an integer picks the first sheet by
                ' position.
                Return New Worksheet(book.Worksheet(CStr(Index)))
            End Get
        End Property

        Public Sub Save()
            book.Save()
        End Sub

        Public Sub Close()
            If book IsNot Nothing Then book.Dispose()
            book = Nothing
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly sheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            Me.sheet = sheet
        End Sub

        Public WriteOnly Property Cells(RowIndex As Integer, ColumnIndex As Integer) As Object
            Set(value As Object)
                Dim cell = sheet.Cell(RowIndex, ColumnIndex)
                If TypeOf value Is String Then
                    cell.SetValue(CStr(value))
                Else
                    cell.SetValue(CDbl(value))
                End If
            End Set
        End Property
    End Class

End Namespace
