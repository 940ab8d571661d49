Option Explicit On
Option Strict Off


Public Module modExcelUtilities

    ''' <summary>
    ''' Excel's enum values are written out as constants because late-bound COM gives no access to
    ''' Excel's type library. 2 is xlSheetVeryHidden and -4162 is xlUp.
    ''' </summary>
    Public Const xlVeryHidden As Integer = 2
    Public Const xlUp As Integer = -4162

    Public Function DoesSheetExist(ByRef TheBook As Object, ByVal SheetName As String, _
                            Optional ByVal Raiserror As Boolean = False) As Boolean

        Dim lngNumber As Long
        Dim strDescription As String
        Dim objTest As Object

        Dim Result As Boolean

        ' A missing sheet must set Err instead of throwing, so the lookup runs under Resume Next.
        On Error Resume Next
        objTest = TheBook.Worksheets(SheetName)
        ' Capture the error before any On Error GoTo 0, because that statement clears Err.
        lngNumber = Err.Number
        strDescription = Err.Description

        Select Case lngNumber
            ' Excel reports an unknown worksheet name as error 9, subscript out of range.
            Case 9
                'Note: This code ASSUMES specific error number!
                Result = False

                If Raiserror Then
                    On Error GoTo 0
                    Err.Raise(lngNumber, "DALBENO", "The worksheet [" & SheetName & "] that was specified does not exist.")
                End If
            Case 0
                Result = True
            ' Any other failure is raised again with its own text, even when Raiserror is False.
            Case Else
                'Assume a readable error message has been returned...
                On Error GoTo 0
                Err.Raise(lngNumber, , strDescription)
        End Select

        objTest = Nothing
        Return Result

    End Function

    '-----------

    Public Sub RemoveRow(ByRef TheBook As Object, ByVal SheetName As String, ByVal RowNumber As Long)

        ' Selecting a row needs this sheet to be active, and the rows below the deleted one move
        ' up.
        With TheBook.Worksheets(SheetName)
            'remove the extra row
            .Rows(RowNumber & ":" & RowNumber).Select()
            TheBook.Application.Selection.Delete(Shift:=xlUp)
        End With

    End Sub

    '-----------

    Public Function CreateNewSheet(ByRef TheBook As Object, ByVal SheetName As String) As Object

        Dim NewSheet As Object
        ' Adding after the last sheet puts the new sheet at the end of the tab order.
        NewSheet = TheBook.Worksheets.Add(, TheBook.Worksheets(TheBook.Worksheets.Count))
        NewSheet.Name = SheetName

        Return NewSheet

    End Function

    '-----------

    Public Sub MakeSheetVeryHidden(ByRef TheBook As Object, ByVal SheetName As String)
        'Making excel worksheet "xlVeryHidden" is the only way to prevent
        'ActiveX controls from being visible in top-left corner of sheet!
        TheBook.Worksheets(SheetName).Visible = xlVeryHidden
    End Sub

    '-----------

    Public Function LocateCol(ByRef TheBook As Object, ByVal Sheet As String, ByVal Title As String) As String
        Dim Col As Long
        Dim FirstCol As Long, LastCol As Long
        ' -4161 is xlToRight, so LastCol stops at the first blank cell to the right of the used
        ' range's top-left cell.
        Dim EndCol As Long = xlToRight
        Dim TheSheet As Object
        Dim Result As String

        TheSheet = TheBook.Worksheets(Sheet)
        ' Result is a string, so a match comes back as text such as "3" and no match comes back as
        ' "-1".
        Result = -1

        With TheSheet
            FirstCol = .UsedRange.Column
            LastCol = .UsedRange.End(EndCol).Column
            For Col = FirstCol To LastCol
                If .Cells(1, Col).Value = Title Then
                    Result = Col
                    Exit For
                End If
            Next
        End With

        TheSheet = Nothing
        Return Result

    End Function

    '-----------

    Public Function BindExistingSheet(ByRef TheBook As Object, ByVal SheetName As String) As Object

        ' With Raiserror True, a missing sheet raises error 9 instead of reaching Else.
        If DoesSheetExist(TheBook, SheetName, True) Then
            Return TheBook.Worksheets(SheetName)
        Else
            Return Nothing
        End If

    End Function

    '-----------
    Public Sub SafeSelectSheet(ByRef TheSheet As Object)

        'Make sure the right workbook is active:
        If TheSheet.Parent IsNot TheSheet.Parent.Application.ActiveWorkbook Then
            'activate the workbook with the sheet we want to select next:
            TheSheet.Parent.Activate()
        End If

        ' A sheet can only be selected in the active workbook, which is why the workbook is
        ' activated above.
        TheSheet.Select()

    End Sub

    '-----------
    Public Function GetUsedRangeRowEnd(ByRef TheBook As Object, ByVal SheetName As String, _
                    Optional ByVal CheckCol As Object = "", _
                    Optional ByVal ColMayBeAlphas As Boolean = False) As Long

        'This function returns the row number of the bottom-most used range, 

        Dim RowLast As Long
        ' -4121 is xlDown and -4162 is xlUp.
        Dim TopLastOff As Long = xlDown
        Dim TopLastOn As Long = xlUp

        Dim RestoreSheet As Object
        Dim TheSheet As Object, rngLast As Object, rngLastTest As Object

        RestoreSheet = TheBook.ActiveSheet

        'since the last row varies, get the last row of the worksheet:
        ' 1) It is always dependent on at least column 1
        ' 2) After the last row is found in column 1, it is dependent on the last row found
        '    for each following column. i.e. if column 1's last row is 100, and column 2's
        '    last row is 15, and column 3's last row is 220, we need to check every row between
        '    the max last row of 100 and 220.

        TheSheet = BindExistingSheet(TheBook, SheetName)
        'parse check column
        If IsNumeric(CheckCol) Then
            ' CheckCol may be a number, a column letter when ColMayBeAlphas is set (for example
            ' "C" gives 3), or otherwise a header title found in row 1.
            CheckCol = CLng(CheckCol)
        ElseIf ColMayBeAlphas Then
            CheckCol = TheSheet.Columns(CheckCol & ":" & CheckCol).Column
        Else
            CheckCol = LocateCol(TheBook, SheetName, CheckCol)
        End If

        rngLast = TheSheet.Range(TheSheet.Cells(1, CheckCol), TheSheet.Cells(1, CheckCol))

        'find the next row in a safer way.
        rngLastTest = rngLast.Rows.End(TopLastOff)

        While rngLastTest.Row > rngLast.Row
            rngLast = rngLastTest
            rngLastTest = rngLast.Rows.End(TopLastOff)
        End While

        'Redundant safety:
        rngLastTest = rngLast.Rows.End(TopLastOn)
        RowLast = rngLastTest.Row

        TheSheet = Nothing

        'since there was excel activate commands used above the function,
        'reselect the origin sheet to make the application behave as if unchanged.
        SafeSelectSheet(RestoreSheet)

        RestoreSheet = Nothing

        Return RowLast

    End Function

    Public Function GetDistinctRangeColumn1Values(ByRef theBook As Object, _
                            ByVal sheetName As String, _
                            ByVal rangeName As String, _
                            ByVal startingRowsToIgnore As Long) As List(Of String)

        'performs a "select distinct column 1 from [table] where row > [rows to ignore]
        'called by report splitter app and a bunch of LBI apps.

        Dim lastDataRow As Long

        Dim lstValues As List(Of String)

        Dim i As Long
        Dim objRange As Object

        lstValues = New List(Of String)

        ' Row i counts from the range's first row, while lastDataRow is a sheet row taken from
        ' column A, so the two line up when the range starts at A1.
        objRange = theBook.Worksheets(sheetName).Range(rangeName)
        lastDataRow = GetUsedRangeRowEnd(theBook, sheetName, 1, False)

        For i = startingRowsToIgnore + 1 To lastDataRow
            ' Empty cells add Nothing, which Distinct keeps as a single entry.
            lstValues.Add(objRange.Cells(i, 1).Value)
        Next

        Return lstValues.Distinct().ToList()

    End Function

    Public Function GetUsedRowsIncludingUnusedFirstRows(worksheet)

        If worksheet.UsedRange.Rows.Count > 0 Then
            ' Returns the sheet row of the last used row. For example, a used range of B5:D20 has
            ' 16 rows and returns 20.
            Return worksheet.UsedRange.Rows(worksheet.UsedRange.Rows.Count).Row
        Else
            Return 0
        End If

    End Function

End Module
