Imports System

''' <summary>
''' Builds an identifier of only ASCII letters, digits and underscores from any string, adding a
''' leading underscore when the string starts with a digit.
''' </summary>
Public Class SafeIDMaker
    Public Shared Function GetSafeID(ByVal originalID As String) As String
        'given an original ID, return a valid ID

        Dim strID As String = ""

        If IsNumeric(Microsoft.VisualBasic.Left$(originalID, 1)) Then
            'checking length is important
            strID = "_"
        End If

        Dim i As Integer
        Dim strAsc As String
        ' Every other character becomes one underscore, so "2 a" yields "_2_a".
        For i = 0 To Len(originalID) - 1
            strAsc = originalID(i)
            If (Asc(strAsc) >= 97 And Asc(strAsc) <= 122) Or (Asc(strAsc) >= 65 And Asc(strAsc) <= 90) Or (Asc(strAsc) >= 48 And Asc(strAsc) <= 57) Then
                strID &= strAsc
            Else
                strID &= "_"
            End If
        Next

        Return strID

    End Function
End Class
