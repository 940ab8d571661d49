' Saves a mapping from category items to account categories into a workbook's custom document
' properties, with the workbook reached by late binding. SetMappings gives each category item a
' new GUID and builds two sets of numbered text properties. One set holds the GUID paired with its
' category item. The other holds the GUID-to-account-category lines, joined into one text and cut
' into 255-character pieces. Properties from an earlier run are deleted before the new ones are
' added, so a rerun replaces them.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Public Class MappingHelper

    Public Sub SetMappings(ByVal TheBook As Object, ByVal MapFromColumnName As String, _
                           ByVal MapToColumnName As String, _
                           ByVal mappings As List(Of KeyValuePair(Of String, List(Of String))))

        ' Each account category becomes one line made of its item's GUID, the separator and the
        ' category, and lines are joined by CRLF. An item with an empty list adds no line but
        ' still gets its own CategoryItem property.
        Dim categoryItemString As New System.Text.StringBuilder()
        Dim CategoryItemMappingByGuid As New List(Of KeyValuePair(Of String, String))
        For Each mapping As KeyValuePair(Of String, List(Of String)) In mappings
            Dim categoryItem As String = mapping.Key
            Dim itemGuid As String = Guid.NewGuid().ToString()
            CategoryItemMappingByGuid.Add(New KeyValuePair(Of String, String)(itemGuid, categoryItem))
            Dim accountCategoriesList As List(Of String) = mapping.Value
            For Each accountCategory As String In accountCategoriesList
                If categoryItemString.Length > 0 Then
                    categoryItemString.Append(vbCrLf)
                End If
                categoryItemString.Append(itemGuid)
                categoryItemString.Append("<-!----!---!-->")
                categoryItemString.Append(accountCategory)
            Next
        Next
        Dim accountCategories As New List(Of String)

        Dim size As Short = 0

        ' Every 255th character ends a full piece made of the 255 characters up to and including
        ' it. Once fewer than 255 characters remain after a piece, the rest becomes the last
        ' piece. For 600 characters, pieces end at indexes 254 and 509, and the tail is 600-509-1
        ' = 90 characters starting at index 510.
        For i As Integer = 0 To categoryItemString.Length - 1

            size = size + 1
            If (size = 255) Then
                size = 0
                Dim piece(254) As Char
                categoryItemString.CopyTo(i - 255 + 1, piece, 0, 255)

                accountCategories.Add(New String(piece))
                If (i + 255 >= categoryItemString.Length) Then
                    size = categoryItemString.Length - i - 1
                    Dim tail(size - 1) As Char
                    categoryItemString.CopyTo(i + 1, tail, 0, size)
                    accountCategories.Add(New String(tail))
                    Exit For
                End If

            End If
        Next

        ' Text shorter than 255 characters never completes a piece, so it is stored whole. Empty
        ' text stores no piece at all.
        If accountCategories.Count = 0 AndAlso categoryItemString.Length > 0 Then
            accountCategories.Add(categoryItemString.ToString())
        End If

        'Delete any pre-existing mappings from a previous run of the 'prep' process
        'by iterating through the custom doc props and deleting those which match
        Dim found As Boolean
        ' The scan starts over after each deletion, so the collection is never enumerated again
        ' once it has changed. The loop ends after a full pass finds no matching name.
        Do
            found = False
            For Each prop As Object In TheBook.CustomDocumentProperties
                If prop.Name Like "ExcelGenieAccountCategories*" _
                Or prop.Name Like "EvdaviaMapper_CategoryItem*" _
                Or prop.Name Like "EvdaviaMapper_MapColumnName" _
                Or prop.Name Like "EvdaviaMapper_NewColumnMappedName" Then
                    TheBook.CustomDocumentProperties(prop.Name).Delete()
                    found = True
                    Exit For
                End If
            Next
        Loop Until Not found

        TheBook.CustomDocumentProperties.Add(Name:="EvdaviaMapper_MapColumnName", _
                  LinkToContent:=False, _
                  Type:=4, _
                  Value:=MapFromColumnName)

        TheBook.CustomDocumentProperties.Add(Name:="EvdaviaMapper_NewColumnMappedName", _
                  LinkToContent:=False, _
                  Type:=4, _
                  Value:=MapToColumnName)
        ' CategoryItem properties are numbered from 1, while the account-category pieces below are
        ' numbered from 0.
        Dim CustomDocPropItemIndex As Long = 1
        For Each Mapping As KeyValuePair(Of String, String) In CategoryItemMappingByGuid
            Dim itemGuid As String = Mapping.Key
            Dim categoryItem As String = Mapping.Value

            TheBook.CustomDocumentProperties.Add(Name:="EvdaviaMapper_CategoryItem" & CustomDocPropItemIndex, _
            LinkToContent:=False, _
            Type:=4, _
            Value:=itemGuid & "<|>" & categoryItem)
            CustomDocPropItemIndex += 1
        Next
        Dim customDocPropIndex As Long = 0
        For Each piece As String In accountCategories
            TheBook.CustomDocumentProperties.Add(Name:="ExcelGenieAccountCategories" & customDocPropIndex, _
            LinkToContent:=False, _
            Type:=4, _
            Value:=piece)

            customDocPropIndex += 1
        Next

    End Sub

    Private Function MapNothing(ByVal val As Object, ByVal ValueIfNothing As String) As String
        If val Is Nothing Then Return ValueIfNothing
        Return val.ToString
    End Function

    ''' <summary>
    ''' Returns the row number of the used range's last row, so empty rows above the used range are
    ''' counted too. For a used range of B3:D10, Rows.Count is 8 and Rows(8).Row gives 10.
    ''' </summary>
    Private Function GetUsedRowsIncludingUnusedFirstRows(ByVal worksheet As Object) As Object
        Dim lastRow As Object = 0
        If worksheet.UsedRange.Rows.Count > 0 Then
            lastRow = worksheet.UsedRange.Rows(worksheet.UsedRange.Rows.Count).Row
        End If
        Return lastRow
    End Function
End Class
