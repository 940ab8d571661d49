''' <summary>
''' Keeps settings as rows on a very hidden worksheet in gBIWorkbook, one row per record holding a
''' section, a generated ID, a key and ten string values. The shared constructor creates that sheet
''' when it is missing and caches it in gStorageSheet. Every method then scans it from row 1
''' downward, stopping at the first row with an empty section cell or after MAX_ROWS, so stored rows
''' must stay contiguous. AddSetting inserts or overwrites a row by section and key, while
''' UpdateSetting and DeleteSetting find a row by its ID alone. The two single-record getters are
''' thin wrappers over GetSectionSettings, each with one of its filters set.
''' </summary>
Class Storage
	Const STORAGESHEET As String = "BIStorage"
	''' <summary>
	''' These sentinel strings mean "do not filter" when passed as filter values, so a real key or
	''' ID equal to one of them cannot be filtered on.
	''' </summary>
	Const IGNORE_KEY_FILTER As String = "IGNOREKEYFILTER"
	Const IGNORE_ID_FILTER As String = "IGNOREIDFILTER"
	Const MAX_ROWS As Integer = 65000
	''' <summary>
	''' Each row's layout is section in column 1, ID in column 2, key in column 3, then Value1 to
	''' Value10 in columns 4 to 13.
	''' </summary>
	Const COL_SECTION As Integer = 1
	Const COL_ID As Integer = 2
	Const COL_KEY As Integer = 3
	Const COL_V1 As Integer = 4
	Const COL_V2 As Integer = 5
	Const COL_V3 As Integer = 6
	Const COL_V4 As Integer = 7
	Const COL_V5 As Integer = 8
	Const COL_V6 As Integer = 9
	Const COL_V7 As Integer = 10
	Const COL_V8 As Integer = 11
	Const COL_V9 As Integer = 12
	Const COL_V10 As Integer = 13

	''' <summary>
	''' Holds one sheet row copied into memory; a record that is never filled keeps every field
	''' Nothing, which is what the getters return when nothing matches.
	''' </summary>
	Public Structure StorageRec
		Dim ID As String
		Dim Section As String
		Dim Key As String
		Dim Value1 As String
		Dim Value2 As String
		Dim Value3 As String
		Dim Value4 As String
		Dim Value5 As String
		Dim Value6 As String
		Dim Value7 As String
		Dim Value8 As String
		Dim Value9 As String
		Dim Value10 As String
	End Structure

	Private Shared Sub CreateStorageSheetIfNotExists()

		' The sheet is created and hidden only when absent, so rows from earlier sessions are
		' kept; very hidden keeps it out of the user's sheet tabs.
		If modExcelUtilities.DoesSheetExist(gBIWorkbook, STORAGESHEET, False) = False Then
			modExcelUtilities.CreateNewSheet(gBIWorkbook, STORAGESHEET)
			modExcelUtilities.MakeSheetVeryHidden(gBIWorkbook, STORAGESHEET)
		End If

	End Sub

	''' <summary>
	''' Runs once before the first use of any shared member, so gBIWorkbook must already refer to
	''' the workbook by then; every method reuses the cached gStorageSheet.
	''' </summary>
	Shared Sub New()

		CreateStorageSheetIfNotExists()
		gStorageSheet = gBIWorkbook.Worksheets(STORAGESHEET)

	End Sub

	''' <summary>
	''' Removes only the first row whose ID matches, in any section; an unknown ID leaves the sheet
	''' unchanged.
	''' </summary>
	Public Shared Sub DeleteSetting(ID As String)
		Dim row As Integer = 1
		Dim RowRng As Object

		Do While row <= MAX_ROWS
			RowRng = gStorageSheet.Cells(row, COL_SECTION)

			' An empty section cell marks the end of the stored rows.
			If RowRng.Value = "" Then
				Exit Do
			ElseIf gStorageSheet.cells(row, COL_ID).Value = ID Then
				modExcelUtilities.RemoveRow(gBIWorkbook, STORAGESHEET, row)
				Exit Sub
			End If

			row += 1
		Loop

	End Sub

	''' <summary>
	''' Matches on ID alone, regardless of section, and rewrites all ten values, so any optional
	''' value not passed is overwritten with an empty string; an unknown ID does nothing.
	''' </summary>
	Public Shared Sub UpdateSetting(ID As String, value1 As String, Optional value2 As String = "", Optional value3 As String = "", Optional value4 As String = "", Optional value5 As String = "", Optional value6 As String = "", Optional value7 As String = "", Optional value8 As String = "", Optional value9 As String = "", Optional value10 As String = "")
		Dim row As Integer = 1
		Dim RowRng As Object

		Do While row <= MAX_ROWS
			RowRng = gStorageSheet.Cells(row, COL_SECTION)

			If RowRng.Value = "" Then
				Exit Do
			ElseIf gStorageSheet.cells(row, COL_ID).Value = ID Then
				gStorageSheet.Cells(row, COL_V1).Value = value1
				gStorageSheet.Cells(row, COL_V2).Value = value2
				gStorageSheet.Cells(row, COL_V3).Value = value3
				gStorageSheet.Cells(row, COL_V4).Value = value4
				gStorageSheet.Cells(row, COL_V5).Value = value5
				gStorageSheet.Cells(row, COL_V6).Value = value6
				gStorageSheet.Cells(row, COL_V7).Value = value7
				gStorageSheet.Cells(row, COL_V8).Value = value8
				gStorageSheet.Cells(row, COL_V9).Value = value9
				gStorageSheet.Cells(row, COL_V10).Value = value10
				Exit Sub
			End If

			row += 1
		Loop
	End Sub

	''' <summary>
	''' The first row matching both section and key gets its ten values overwritten and keeps its
	''' ID; if none matches, a new row with a fresh GUID ID is written.
	''' </summary>
	Public Shared Sub AddSetting(section As String, key As String, value1 As String, Optional value2 As String = "", Optional value3 As String = "", Optional value4 As String = "", Optional value5 As String = "", Optional value6 As String = "", Optional value7 As String = "", Optional value8 As String = "", Optional value9 As String = "", Optional value10 As String = "")
		Dim bFound As Boolean = False
		Dim lRow As Long = 1
		Dim rngRow As Object
		Dim keyRow As Object

		Do While lRow <= MAX_ROWS
			rngRow = gStorageSheet.Cells(lRow, COL_SECTION)
			If rngRow.Value = "" Then
				Exit Do
			Else
				rngRow = gStorageSheet.Cells(lRow, COL_SECTION)
				If rngRow.Value = section Then
					keyRow = gStorageSheet.Cells(lRow, COL_KEY)
					If keyRow.Value = key Then
						gStorageSheet.Cells(lRow, COL_V1).Value = value1
						gStorageSheet.Cells(lRow, COL_V2).Value = value2
						gStorageSheet.Cells(lRow, COL_V3).Value = value3
						gStorageSheet.Cells(lRow, COL_V4).Value = value4
						gStorageSheet.Cells(lRow, COL_V5).Value = value5
						gStorageSheet.Cells(lRow, COL_V6).Value = value6
						gStorageSheet.Cells(lRow, COL_V7).Value = value7
						gStorageSheet.Cells(lRow, COL_V8).Value = value8
						gStorageSheet.Cells(lRow, COL_V9).Value = value9
						gStorageSheet.Cells(lRow, COL_V10).Value = value10

						bFound = True
						Exit Do
					End If
				End If
			End If

			lRow = lRow + 1
		Loop

		' When the loop ends on an empty section cell, lRow is that first empty row, so the new
		' record goes directly under the last one; for example, with rows 1 to 3 used, it lands on
		' row 4.
		If bFound = False Then
			rngRow = gStorageSheet.Cells(lRow, COL_SECTION)
			rngRow.Value = section


			keyRow = gStorageSheet.Cells(lRow, COL_ID)
			' This GUID is the ID that UpdateSetting, DeleteSetting and GetSettingByID later match
			' against.
			keyRow.Value = Guid.NewGuid.ToString()

			keyRow = gStorageSheet.Cells(lRow, COL_KEY)
			keyRow.Value = key

			keyRow = gStorageSheet.Cells(lRow, COL_V1)
			keyRow.Value = value1

			keyRow = gStorageSheet.Cells(lRow, COL_V2)
			keyRow.Value = value2

			keyRow = gStorageSheet.Cells(lRow, COL_V3)
			keyRow.Value = value3

			keyRow = gStorageSheet.Cells(lRow, COL_V4)
			keyRow.Value = value4

			keyRow = gStorageSheet.Cells(lRow, COL_V5)
			keyRow.Value = value5

			keyRow = gStorageSheet.Cells(lRow, COL_V6)
			keyRow.Value = value6

			keyRow = gStorageSheet.Cells(lRow, COL_V7)
			keyRow.Value = value7

			keyRow = gStorageSheet.Cells(lRow, COL_V8)
			keyRow.Value = value8

			keyRow = gStorageSheet.Cells(lRow, COL_V9)
			keyRow.Value = value9

			keyRow = gStorageSheet.Cells(lRow, COL_V10)
			keyRow.Value = value10
		End If
	End Sub

	''' <summary>
	''' Passes the key sentinel so only the ID filter applies; returns an all-Nothing StorageRec
	''' when no row in the section has that ID.
	''' </summary>
	Public Shared Function GetSettingByID(section As String, ID As String) As StorageRec
		Dim lstRecs As List(Of StorageRec)
		Dim SR As New StorageRec

		lstRecs = GetSectionSettings(section, IGNORE_KEY_FILTER, ID)
		If lstRecs.Count > 0 Then
			SR = lstRecs(0)
		End If

		Return SR

	End Function

	''' <summary>
	''' Passes the ID sentinel so only the key filter applies; returns an all-Nothing StorageRec
	''' when no row in the section has that key.
	''' </summary>
	Public Shared Function GetSettingByKey(section As String, key As String) As StorageRec
		Dim lstRecs As List(Of StorageRec)
		Dim SR As New StorageRec

		lstRecs = GetSectionSettings(section, key, IGNORE_ID_FILTER)
		If lstRecs.Count > 0 Then
			SR = lstRecs(0)
		End If

		Return SR
	End Function

	''' <summary>
	''' With both filters left at their sentinels, returns every row of the section in sheet order;
	''' with either filter set, returns at most the first matching row.
	''' </summary>
	Public Shared Function GetSectionSettings(ByVal section As String, Optional keyFilter As String = IGNORE_KEY_FILTER, Optional idFilter As String = IGNORE_ID_FILTER) As List(Of StorageRec)

		Dim lstRecs As List(Of StorageRec)
		Dim SR As StorageRec
		Dim row As Integer = 1
		Dim RowRng As Object
		Dim Passed As Boolean = False

		lstRecs = New List(Of StorageRec)

		Do While row <= MAX_ROWS
			RowRng = gStorageSheet.Cells(row, COL_SECTION)
			If RowRng.Value = "" Then
				Exit Do
			Else
				If gStorageSheet.Cells(row, COL_SECTION).Value = section Then

					'If no filter specified, get everything
					Passed = False
					If keyFilter = IGNORE_KEY_FILTER And idFilter = IGNORE_ID_FILTER Then
						Passed = True
					Else
						' A row passes if its key matches a real keyFilter, or otherwise if its ID
						' matches a real idFilter; with keyFilter "A" and idFilter "X", a row with
						' key "B" and ID "X" passes.
						Dim CheckKey = (keyFilter <> IGNORE_KEY_FILTER)
						If CheckKey And gStorageSheet.Cells(row, COL_KEY).Value = keyFilter Then
							Passed = True
						Else

							'CheckID filter is secondary because there will never be more than one key named 
							'something, but it is possible to have multiple items with the same key
							Dim CheckID = (idFilter <> IGNORE_ID_FILTER)
							If CheckID And gStorageSheet.Cells(row, COL_ID).Value = idFilter Then
								Passed = True
							End If
						End If
					End If

					'Name key and Id filter are mutually exclusive parameters
					If Passed = True Then
						SR = New StorageRec
						SR.Section = gStorageSheet.Cells(row, COL_SECTION).Value
						SR.ID = gStorageSheet.Cells(row, COL_ID).Value
						SR.Key = gStorageSheet.Cells(row, COL_KEY).Value
						SR.Value1 = gStorageSheet.Cells(row, COL_V1).Value
						SR.Value2 = gStorageSheet.Cells(row, COL_V2).Value
						SR.Value3 = gStorageSheet.Cells(row, COL_V3).Value
						SR.Value4 = gStorageSheet.Cells(row, COL_V4).Value
						SR.Value5 = gStorageSheet.Cells(row, COL_V5).Value
						SR.Value6 = gStorageSheet.Cells(row, COL_V6).Value
						SR.Value7 = gStorageSheet.Cells(row, COL_V7).Value
						SR.Value8 = gStorageSheet.Cells(row, COL_V8).Value
						SR.Value9 = gStorageSheet.Cells(row, COL_V9).Value
						SR.Value10 = gStorageSheet.Cells(row, COL_V10).Value

						lstRecs.Add(SR)

						' Stops at the first hit whenever any filter is active, so filtered calls
						' return a list of zero or one records.
						If keyFilter <> IGNORE_KEY_FILTER Or idFilter <> IGNORE_ID_FILTER Then 'Looking for one
							Exit Do
						End If
					End If
				End If
			End If

			row += 1
		Loop

		Return lstRecs
	End Function

End Class
