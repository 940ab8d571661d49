''' <summary>
''' Holds shared late-bound workbook and sheet references. It finds the workbook custom XML part
''' whose root element has an ID attribute equal to the given id, ignoring case, and returns Nothing
''' when none matches.
''' </summary>
Public Module modXLBI
    Public gBIWorkbook As Object
    Public gDataSheet, gStorageSheet As Object
    Public Function GetCustomXMLPartForSerialisedXLBIObject(ByVal workbook As Object, ByVal id As String) As Object
        Dim found As Boolean = False
        Dim retobj As Object
        Dim xmlPart As Object = Nothing
        retobj = Nothing
        For i = 1 To workbook.CustomXMLParts.Count
            xmlPart = workbook.CustomXMLParts(i)
            If xmlPart.DocumentElement.Attributes.Count > 0 Then
                For j = 1 To xmlPart.DocumentElement.Attributes.Count
                    If xmlPart.DocumentElement.Attributes(j).BaseName.ToString.ToUpper = "ID" Then
                        ' Exit For leaves only the attribute loop, so the part loop keeps running
                        ' and a later matching part replaces an earlier one; the last match is
                        ' returned.
                        If xmlPart.DocumentElement.Attributes(j).Text.ToString.ToUpper = id.ToUpper Then
                            found = True
                            retobj = xmlPart
                            Exit For
                        End If
                    End If
                Next
            End If
        Next
        Return retobj
    End Function
End Module
