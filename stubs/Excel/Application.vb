' Stand-in for Excel's Application and Workbooks objects (Excel's COM object model), which cannot
' run here. Workbooks are ClosedXML workbooks read from and written to .xlsx files. The ProgId lets
' VB's CreateObject("Excel.Application") make it without COM.
<Runtime.InteropServices.ProgId("Excel.Application")>
Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks(Me)
    Public ReadOnly Property ActiveWorkbook As Workbook
    ''' <summary>The range that Range.Select chose last.</summary>
    Public ReadOnly Property Selection As Range
    ''' <summary>
    ''' -4105 automatic, -4135 manual. ClosedXML computes a formula whenever its value is read, so
    ''' the mode changes no result.
    ''' </summary>
    Public Property Calculation As Integer = -4105
    ''' <summary>The version of Excel whose behaviour this follows (IFERROR, sort fields).</summary>
    Public ReadOnly Property Version As String = "16.0"
    ''' <summary>The range that Range.Copy put on the clipboard, for Paste and Insert.</summary>
    Friend Property Copied As Range

    Friend Sub SetActive(book As Workbook)
        _ActiveWorkbook = book
    End Sub

    Friend Sub SetSelection(rng As Range)
        _Selection = rng
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly mApp As Application
    Private mAdded As Integer

    Friend Sub New(app As Application)
        mApp = app
    End Sub

    ''' <summary>A new book with one sheet, named Book1, Book2, ... until it is saved.</summary>
    Public Function Add() As Workbook
        Dim xl As New XLWorkbook()
        xl.Worksheets.Add("Sheet1")
        mAdded += 1
        Return Activated(New Workbook(mApp, xl, "Book" & mAdded))
    End Function

    Public Function Open(Filename As String) As Workbook
        Dim book As New Workbook(mApp, New XLWorkbook(Filename), IO.Path.GetFullPath(Filename))
        book.CustomXMLParts.Load(Filename)
        Return Activated(book)
    End Function

    Private Function Activated(book As Workbook) As Workbook
        mApp.SetActive(book)
        Return book
    End Function
End Class
