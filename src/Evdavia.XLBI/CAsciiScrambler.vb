''' <summary>
''' Encrypts and decrypts strings with clsBlowfish under the key given to the constructor, and
''' carries the cipher text as digits and semicolons. Scramble encrypts first and then encodes each
''' character as its character code plus its position. UnScramble reverses those two steps in the
''' opposite order. A null or empty input returns an empty string in both directions, so the helpers
''' never see one.
''' </summary>
Public Class CAsciiScrambler

    Private mstrKey As String
    Public Sub New(ByVal Key As String)
        mstrKey = Key
    End Sub

    Public Function Scramble(ByVal Value As String) As String
        Dim lobjBF As New clsBlowfish
        Dim lstrEncr As String

        If String.IsNullOrEmpty(Value) Then
            lstrEncr = ""
        Else
            'Blowfish Encryption
            lstrEncr = StringToASCStreamString(lobjBF.EncryptString(Value, mstrKey, False, 10))
        End If
        lobjBF = Nothing

        Return lstrEncr
    End Function

    Public Function UnScramble(ByVal Value As String) As String
        Dim lobjBF As New clsBlowfish

        Dim lstrDecr As String
        If String.IsNullOrEmpty(Value) Then
            lstrDecr = ""
        Else
            lstrDecr = lobjBF.DecryptString(ASCStreamStringToString(Value), mstrKey, False)
        End If
        lobjBF = Nothing

        Return lstrDecr
    End Function

    Private Function StringToASCStreamString(ByVal DataString As String) As String
        Dim llngIndex As Long
        Dim lintTempAsc As Integer
        Dim lstrResults As String
        lstrResults = ""

        For llngIndex = 0 To DataString.Length - 1
            lintTempAsc = Asc(DataString.Substring(llngIndex, 1))
            ' Adding the position means a repeated character gives a different number each time,
            ' so "AA" becomes "65;66".
            lintTempAsc = lintTempAsc + llngIndex
            lstrResults = lstrResults & lintTempAsc.ToString
            ' The separator goes only between codes, so the output has no trailing semicolon that
            ' would split into an extra empty item.
            If llngIndex <> DataString.Length - 1 Then
                lstrResults = lstrResults & ";"
            End If
        Next


        Return lstrResults

    End Function
    Private Function ASCStreamStringToString(ByVal DataString As String) As String
        Dim larrDataItems() As String
        Dim llngIndex As Long
        Dim llngShift As Long
        Dim lstrResults As String
        lstrResults = ""
        ' Split gives one item per code, and the counter that follows undoes the position shift.
        larrDataItems = DataString.Split(";")
        llngShift = 0
        For llngIndex = larrDataItems.GetLowerBound(0) To larrDataItems.GetUpperBound(0)
            ' Subtracting the running shift inverts the encoder, so "65;67" decodes to "A" and
            ' then "B".
            lstrResults = lstrResults & Chr(CDbl(larrDataItems(llngIndex)) - llngShift)
            llngShift += 1
        Next
        Return lstrResults


    End Function

End Class
