Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Module modExcel
    ''' <summary>
    ''' Public Object fields, not Const, so any code can reassign them.
    ''' </summary>
    Public xlSolid As Object = 1
    Public xlAutomatic As Object = -4105
    Public xlThemeColorLight2 As Object = 4

    ''' <summary>
    ''' Values match Excel's enumerations for late-bound calls; some share a value, e.g. xlNone and
    ''' xlLineStyleNone are both -4142.
    ''' </summary>
    Public Const xlNone As Integer = -4142
    Public Const xlFillDefault As Integer = 0
    Public Const xlSum As Integer = -4157
    Public Const xlDown As Integer = -4121
    Public Const xlOR As Integer = 2

    Public Const xlEdgeLeft As Integer = 7
    Public Const xlEdgeBottom As Integer = 9
    Public Const xlEdgeRight As Integer = 10
    Public Const xlEdgeTop As Integer = 8
    Public Const xlInsideHorizontal As Integer = 12
    Public Const xlInsideVertical As Integer = 11
    Public Const xlThick As Integer = 4
    Public Const xlThin As Integer = 2
    Public Const xlMedium As Integer = -4138
    Public Const xlHairline As Integer = 1
    Public Const xlContinuous As Integer = 1

    Public Const xlDash As Integer = -4115
    Public Const xlDashDot As Integer = 4
    Public Const xlDashDotDot As Integer = 5
    Public Const xlDot As Integer = -4118
    Public Const xlDouble As Integer = -4119
    Public Const xlLineStyleNone As Integer = -4142

    Public Const xlAscending As Integer = 1

    Public Const xlCenter As Integer = -4108
    Public Const xlBottom As Integer = -4107
    Public Const xlTop As Integer = -4160
    Public Const xlRight As Integer = -4152
    Public Const xlLeft As Integer = -4131


    Public Const xlDatabase As Integer = 1
    Public Const xlPivotTableVersion12 As Integer = 3
    Public Const xlPageField As Integer = 3
    Public Const xlValues As Integer = -4163

    Public Const xlWhole As Integer = 1
    Public Const xlPart As Integer = 2
    Public Const xlByRows As Integer = 1
    Public Const xlNext As Integer = 1
    Public Const xlValidateList As Integer = 3


    Public Const xlValidAlertStop As Integer = 1
    Public Const xlBetween As Integer = 1

    Public Const xlCalculationManual As Integer = -4135
    Public Const xlCalculationAutomatic As Integer = -4105
    Public Const xlCalculationSemiautomatic As Integer = 2

    Public Const xlSlantDashDot As Integer = 13
    Public Const xlToLeft As Integer = -4159
    Public Const xlToRight As Integer = -4161
    Public Const xlFormatFromLeftOrAbove As Integer = 0
    Public Const xlAbove As Integer = 0
    Public Const xlBelow As Integer = 1
    Public Const xlGuess As Integer = 0
    Public Const xlTopToBottom As Integer = 1
    Public Const xlSortNormal As Integer = 0
    Public Const xlFormatFromRightOrBelow As Integer = 1

    Public Const XL_PASTE_COLUMN_WIDTHS As Integer = 8
    Public Const XL_PASTE_VALUES As Integer = -4163

    Public Const xlSortColumns As Integer = 1
    Public Const xlSortRows As Integer = 2
    Public Const xlSortOnValues As Integer = 0
    Public Const xlPinYin As Integer = 1

    Public Const xlCellTypeVisible As Integer = 12

    Public Const xlSheetVisible As Integer = -1
    Public Const xlSheetHidden As Integer = 0
    Public Const xlSheetVeryHidden As Integer = 2

    Public Sub SafeSelectSheet(ByRef TheSheet)
        'If a sheet is inside a workbook, we cannot select it. This selects the containing workbook first 
        If TheSheet.Parent IsNot TheSheet.Parent.Application.ActiveWorkbook Then
            TheSheet.Parent.Activate()
        End If
        ' Select changes the user's visible sheet; callers that only read data must reselect the
        ' previous one.
        TheSheet.Select()
    End Sub

    Public Function DoesSheetExist(ByRef TheBook As Object, ByVal SheetName As String, Optional ByVal Raiserror As Boolean = False) As Boolean
        'Determine whether a given sheet exists in this workbook, without having to activate the sheet itself
        'If the second parameter is true we will raise an error if the sheet does not exist
        Dim SheetHandle As Object = Nothing
        Dim ErrNumber As Long
        Dim ErrDesc As String

        ' Errors are captured into ErrNumber instead of being thrown; error 9 is what Worksheets
        ' gives for an unknown name.
        On Error Resume Next

        'Look for the sheet name
        SheetHandle = TheBook.Worksheets(SheetName)
        ErrNumber = Err.Number
        ErrDesc = Err.Description

        'This sheet does not exist
        Select Case ErrNumber
            Case 9
                DoesSheetExist = False
                If Raiserror = True Then
                    'Get the sheet name we are searching for and raise the error manually
                    On Error GoTo 0
                    ' Only with Raiserror set does a missing sheet raise; otherwise the result is
                    ' False.
                    Err.Raise(Number:=ErrNumber, Source:="", Description:="The worksheet [" & SheetName & "] that was specified does not exist.")
                End If
            Case 0
                'Found the sheet
                DoesSheetExist = True
            Case Else
                On Error GoTo 0
                Err.Raise(Number:=ErrNumber, Description:=ErrDesc)
        End Select

        'Release 
        SheetHandle = Nothing

    End Function
    Public Function BindExistingSheet(ByRef TheBook As Object, ByVal SheetName As String) As Object
        'Attempt to bind to an existing workbook - check that the sheet is there first to avoid confusingly popping up an error
        'message box if the user probes for a sheet that we don't know exists in this workbook
        If DoesSheetExist(TheBook, SheetName, True) = True Then
            ' Raiserror is True, so a missing sheet raises error 9 here instead of returning
            ' Nothing.
            Return TheBook.Worksheets(SheetName)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetUsedRangeRowEnd(ByRef TheBook As Object, ByVal SheetName As String, Optional ByVal CheckCol As Object = "", Optional ByVal ColMayBeAlphas As Boolean = False) As Long
        'Return the final End row used on this sheet (i.e. the bottom row of the used area)
        'If there is a space in a column after this cell, the end-row will change due to a crummy Excel bug
        '(i.e. it regards bottom right cell as in some way 'further along' than space cells). To bypass this we accept
        'a parameter containing a column to check (e.g. the first data column). If specified this column is directly
        'checked to see if it is larger than the used range
        'If ColMayBeAlphas is specified, then the column is expressed as an alpha (i.e. A-IV)

        Dim SheetHandle As Object
        Dim SaveSheet As Object

        Dim RangeHandle As Object

        'Get existing sheet for the name that has been passed
        SaveSheet = TheBook.ActiveSheet
        ' Saved so it can be reselected at the end; an error before then leaves the target sheet
        ' selected.
        SheetHandle = BindExistingSheet(TheBook, SheetName)
        SafeSelectSheet(SheetHandle)

        'If a column has been specified to check, move to the bottom of that row
        If IsNumeric(CheckCol) Then
            ' CheckCol may be a number, a letter such as "C" (giving 3) with ColMayBeAlphas, or a
            ' row-1 header looked up by LocateCol.
            CheckCol = CLng(CheckCol)
        ElseIf ColMayBeAlphas = True Then
            CheckCol = SheetHandle.Columns(CheckCol & ":" & CheckCol).Column
        Else
            ' With no matching header LocateCol gives -1, and the Cells call below raises an
            ' error.
            CheckCol = LocateCol(TheBook, SheetName, CheckCol)
        End If

        RangeHandle = SheetHandle.Range(SheetHandle.Cells(1, CheckCol), SheetHandle.Cells(1, CheckCol))

        Dim RangeHandleLast As Object
        ' Each End stops at a block boundary, so with data in rows 1-5 and 8-10 the loop visits 5,
        ' 8 and 10, stopping only once End no longer moves down.
        RangeHandleLast = RangeHandle.Rows.End(xlDown)
        While RangeHandleLast.Row > RangeHandle.Row
            RangeHandle = RangeHandleLast
            RangeHandleLast = RangeHandle.Rows.End(xlDown)
        End While

        'If the bottom right cell doesn't end up at the bottom of the table / used range, 
        'go down there instead
        RangeHandleLast = RangeHandle.Rows.End(xlUp)
        GetUsedRangeRowEnd = RangeHandleLast.Row

        'Release
        SheetHandle = Nothing
        SafeSelectSheet(SaveSheet)
        SaveSheet = Nothing

    End Function

    ''' <summary>
    ''' Returns the column number as a String, or "-1" if no row-1 cell equals Title; duplicate
    ''' headers give the leftmost.
    ''' </summary>
    Public Function LocateCol(ByRef TheBook As Object, ByVal Sheet As String, ByVal Title As String) As String
        'Find the column for a given label on this sheet
        Dim i, j, MaxCol As Long
        Dim xlToRight As Long = -4161
        Dim xlSheet As Object

        xlSheet = TheBook.Worksheets(Sheet)
        LocateCol = -1

        'Find the maximum column on this sheet
        MaxCol = xlSheet.UsedRange.Column
        ' End(xlToRight) starts at the used range's top-left cell, so headers past a blank row-1
        ' cell are not searched.
        j = xlSheet.UsedRange.End(xlToRight).Column

        'Find the column name 
        For i = MaxCol To j
            If xlSheet.Cells(1, i).Value = Title Then
                LocateCol = i
                Exit For
            End If
        Next i

        'Release
        xlSheet = Nothing

    End Function

    Public Sub InsertMultipleRows(ByRef InsertAtRng As Object, ByVal RowCount As Long)
        'Insert N rows at the specified position
        Dim i As Long

        For i = 1 To RowCount
            ' Each call shifts cells down by the height of InsertAtRng: a 2-row range with
            ' RowCount 3 moves them down 6 rows.
            InsertAtRng.Insert(Shift:=xlDown, CopyOrigin:=xlFormatFromRightOrBelow)
        Next i

    End Sub

    Public Function GetXLCol(ByVal Col As Integer) As String
        ' 16384 is Excel's last column, XFD. Examples: 27 gives "AA", 703 gives "AAA".
        If Col > 16384 Then Throw New Exception("Can't handle this many columns in Excel : " & Col)

        Dim i, n As Long
        Dim ColName As String = ""

        i = Col
        n = 0
        Do Until i = 0
            If i = 26 Then
                'This is a special case: column 26 is rendered as Z on its own.
                'In the context of a recursed call this will be part of a group of columns
                If Col = 26 Then
                    ColName = ColName & "Z"
                Else
                    ColName = ColName & "A"
                End If

                Exit Do
            End If
            ' Letters have no zero digit, so remainder 0 means Z and the leading part drops by
            ' one: 52 gives n 0, i 2, hence "AZ".
            n = i Mod 26
            i = i \ 26

            'A remainder of 0 means the final character is Z, so the leading part is reduced by one
            If i > 0 Then
                If i > 26 Then
                    ' For 702, n is 0 and i is 27, giving GetXLCol(26) & "Z", which is "ZZ".
                    If n = 0 Then
                        'This is as above . However, it only occurs as part of a larger (easy to identify) string
                        ColName = ColName & GetXLCol(i - 1) & "Z"
                        GoTo GetNext
                    Else
                        ColName = ColName & GetXLCol(i)
                        ColName = ColName & Chr(65 + n - 1)
                        i = 0
                        Exit Do
                    End If
                Else
                    If n = 0 Then
                        'This is as above . However, it only occurs as part of a larger (easy to identify) string
                        ColName = ColName & Chr(65 + i - 2) & "Z"
                    Else
                        ColName = ColName & Chr(65 + i - 1)
                    End If
                End If
            End If
GetNext:
            'Handle the final column
            If n > 0 Then
                ColName = ColName & Chr(65 + n - 1)
            End If

            If n > 26 Then
                i = n Mod 26
            Else
                i = 0
            End If

        Loop

        GetXLCol = ColName

    End Function

    Public Function GetUsedRowsIncludingUnusedFirstRows(ByVal worksheet As Object)
        ' Counts blank rows above the used range: a used range of B3:D10 gives 10, not 8.
        If worksheet.UsedRange.Rows.Count > 0 Then
            Return worksheet.UsedRange.Rows(worksheet.UsedRange.Rows.Count).Row
        Else
            Return 0
        End If
    End Function

End Module
