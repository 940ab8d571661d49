Imports Evdavia.NET.ReportTreeInterfaces

Namespace Global.Evdavia.NET.ReportingTrees

    ''' <summary>
    ''' Finds the worksheet rows whose accounts belong to a reporting tree unit.
    ''' </summary>
    Public Class MatchFinder

        ''' <summary>
        ''' Tests the account in matchCol of each row from firstRow to lastRow against the unit and,
        ''' unless noRollup, its descendant units: the unit's rule must match, and its company code,
        ''' unless empty, @ANY or @@ANY, must equal the row's company (the treeInfo column
        ''' ColumnToSimpleFilterForValue, where one is named), ignoring case. For each matching row
        ''' the values of returnCols are added to matches; the matching accounts are returned.
        ''' </summary>
        Public Shared Function FindWorksheetMatches(ByVal sheet As Object, ByVal matchCol As Long, ByVal firstRow As Long, ByVal lastRow As Long,
                                                    ByVal unit As ReportTreeEntity, ByVal returnCols As Integer(), ByVal matches As List(Of String()),
                                                    ByVal noRollup As Boolean, ByVal treeInfo As Global.Evdavia.XLBI.ReportTreeInfo) As List(Of String)
            Dim lstUnits As New List(Of ReportTreeEntity)
            Dim lstAccounts As New List(Of String)
            Dim lngCompanyCol As Long = If(treeInfo.ColumnToSimpleFilterForValue = "", 0, sheet.Range(treeInfo.ColumnToSimpleFilterForValue).Column)

            AddUnits(unit, noRollup, lstUnits)

            For lngRow As Long = firstRow To lastRow
                Dim strAccount As String = CStr(sheet.Cells(lngRow, matchCol).Value)
                Dim strCompany As String = If(lngCompanyCol = 0, Nothing, CStr(sheet.Cells(lngRow, lngCompanyCol).Value))
                For Each objUnit As ReportTreeEntity In lstUnits
                    If IsUnitMatch(objUnit, strAccount, strCompany, lngCompanyCol = 0) Then
                        Dim arrValues(returnCols.Length - 1) As String
                        For i As Integer = 0 To returnCols.Length - 1
                            arrValues(i) = CStr(sheet.Cells(lngRow, returnCols(i)).Value)
                        Next
                        matches.Add(arrValues)
                        lstAccounts.Add(strAccount)
                        Exit For
                    End If
                Next
            Next

            Return lstAccounts
        End Function

        Private Shared Sub AddUnits(ByVal unit As ReportTreeEntity, ByVal noRollup As Boolean, ByVal lstUnits As List(Of ReportTreeEntity))
            lstUnits.Add(unit)
            If noRollup OrElse unit.Children Is Nothing Then Return
            For Each objChild As ReportTreeEntity In unit.Children
                AddUnits(objChild, False, lstUnits)
            Next
        End Sub

        Private Shared Function IsUnitMatch(ByVal unit As ReportTreeEntity, ByVal account As String, ByVal company As String, ByVal noCompany As Boolean) As Boolean
            If Not unit.MatchRule.IsMatch(account) Then Return False
            If noCompany OrElse String.IsNullOrEmpty(unit.CompanyCode) OrElse unit.CompanyCode = "@ANY" OrElse unit.CompanyCode = "@@ANY" Then Return True
            Return String.Equals(unit.CompanyCode, company, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
