Public Class SecurityChecker

    Public Shared Sub AssertGenieAllowedForWorkbook(ByVal workBook As Object)
        If Not IsGenieAllowedForWorkbook(workBook) Then
            Throw New GenieWorkbookNotLicensedException("Workbook not licensed for Report Designer/Excel Genie")
        End If
    End Sub


    Public Shared Function IsGenieAllowedForWorkbook(ByVal workBook As Object) As Boolean
        'returns true if workbook has been signed to allow Report Investigator usage

        Dim strBW As String = ""

        Dim oBlowfish As New clsBlowfish()

        Dim objScrambler As CAsciiScrambler = Nothing
        Dim bIsGenieEnabled As Boolean = False

        Dim bIsNewBILicType As Boolean = False

        Dim strLicType As String

        Try
            strLicType = workBook.Names("ENG_BI_LBI").Value
        Catch ex As Exception
            Return False  'the extra security info is not there
        End Try

        Try
            strBW = workBook.Names("ENG_BI_TLA").Value
            bIsNewBILicType = True
        Catch ex As Exception
            Try
                strBW = workBook.Names("ENG_BI_TL").Value
            Catch exx As Exception
                Return False  'the extra security info is not there 
            End Try
        End Try

        Try
            'lic file removes the $ from start of the value, and ":"
            'from the end, for security it is simpler than encrypting it at this moment
            strLicType = Mid$(strLicType, 3)
            strLicType = Mid$(strLicType, 1, Len(strLicType) - 1)
            strLicType += LICTYPE_ENC_KEY_SUFFIX

            'lic file removes the '=' value and the the '==' from the end of the value, for security it is simpler than encrypting it at this moment
            strBW = Mid$(strBW, 3)
            strBW = Mid$(strBW, 1, Len(strBW) - 1)

            If Not (bIsNewBILicType) Then

                'decrypt the PNBW value
                strBW = oBlowfish.DecryptString(strBW, strLicType, False)

            Else

                objScrambler = New CAsciiScrambler(strLicType)

                strBW = objScrambler.UnScramble(strBW)

            End If

            'check the TL MUST be XLGENIELICENSED
            bIsGenieEnabled = (strBW = "XLGENIELICENSED")

        Catch ex As Exception
            'do nothing
        End Try

        Return bIsGenieEnabled

    End Function

    Private Const LICTYPE_ENC_KEY_SUFFIX As String = "<LICTYPE_ENC_KEY_SUFFIX>"   'should tally with ENCRYPT_KEY_SUFFIX in LBI DB code

    Private Shared Function IsValidDomainOrMachine() As Boolean


        Dim strValidDomain As String
        Dim arrDomains() As String = New String() {"EVDAVIA"}

        Dim strValidMachine As String
        Dim arrMachines() As String = New String() {"EVDAVIA-WS1", "DEV-PC"}

        Dim bFoundMatch As Boolean = False

        For Each strValidDomain In arrDomains
            If strValidDomain.ToUpper = Environment.UserDomainName.ToUpper Then
                bFoundMatch = True
                Exit For
            End If
        Next

        If Not (bFoundMatch) Then
            For Each strValidMachine In arrMachines
                If strValidMachine.ToUpper = Environment.MachineName.ToUpper Then
                    bFoundMatch = True
                    Exit For
                End If
            Next
        End If

        Return bFoundMatch

    End Function


End Class
