Imports System.Xml, System.Xml.Linq

''' <summary>
''' The ReportManager allows you to manipulate report templates inside Excel workbooks.  Note that when this class loads,
''' it will copy all report templates in adjacent XML files (from the original Evdavia install, say) and load them into the workbook.
''' </summary>
''' <remarks>This is the equivalent of the <c>SourceFileManager</c>, working for report templates. Each Excel workbook
''' is configured to store multiple ReportTemplates, which can be treated as a serialized XML string. This class has the same familiar functionality
''' such as new report, delete report, copy report, and list reports in a workbook.</remarks>
''' <seealso cref="SourceFileManager"></seealso>
''' <seealso cref="ReportDefinition"></seealso>
Public Class ReportManager

    ''' <summary>
    ''' The workbook is held late-bound as Object, so every member call on it is resolved at run
    ''' time and a wrong member name only fails when that line runs.
    ''' </summary>
    Private mobjWB As Object
    ''' <summary>
    ''' Constructing the manager has side effects on disk: it imports matching XML files beside the
    ''' workbook and renames them.
    ''' </summary>
    Sub New(ByVal workbook As [Object])

        mobjWB = workbook
        ImportFileDefinitionsIntoWorkbook()

    End Sub

    ''' <summary>
    ''' Returns everything before the last directory separator (a backslash on Windows). Mid is
    ''' 1-based and LastIndexOf is 0-based, so the index works as the length: "C:\a\b.xlsm" gives
    ''' index 4 and "C:\a". The input must contain a separator, because with none the length is -1
    ''' and Mid throws.
    ''' </summary>
    Private Function GetPathFromFile(ByVal fileName As String) As String

        GetPathFromFile = fileName
        GetPathFromFile = Mid(GetPathFromFile, 1, GetPathFromFile.LastIndexOf(IO.Path.DirectorySeparatorChar))

    End Function
    ''' <summary>
    ''' Returns everything after the last directory separator. Adding 1 turns the 0-based index
    ''' into Mid's 1-based position, and another 1 skips the separator: "C:\a\b.xlsm" gives start 6
    ''' and "b.xlsm". With no separator the start is 1 and the whole string comes back.
    ''' </summary>
    Private Function GetFileFromPath(ByVal fileName As String) As String

        GetFileFromPath = fileName
        GetFileFromPath = Mid(GetFileFromPath, GetFileFromPath.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2)

    End Function
    ''' <summary>
    ''' Imports all definitions from full external file paths into the workbook.  When first created, all report templates from the
    ''' original Evdavia install are copied into the workbook.  Through some logic, the filenames are native to how Evdavia would store
    ''' report definitions on disk. However, it is an imperfect way of doing it BI is
    ''' better placed to store the reports this way (although this solution is still better than the current implementation of hard-coded
    ''' report templates).
    ''' </summary>
    ''' <remarks>Called when this manager is first created. It stores all files that are adjacent to the workbook path.</remarks>

    Public Sub ImportFileDefinitionsIntoWorkbook()

        Dim arrReportFiles() As String
        Dim objReportDefinition As ReportDefinition
        Dim prefix As String
        Dim strPath As String

        'If first time workbook being saved, don't attempt to import anything, as the
        'path name is undefined

        If mobjWB.FullName.ToString.IndexOf(IO.Path.DirectorySeparatorChar) = -1 Then Exit Sub

        strPath = GetPathFromFile(mobjWB.FullName)
        prefix = GetFileFromPath(mobjWB.FullName)

        objReportDefinition = Nothing
        'filename is prefix without extension
        prefix = Split(prefix, ".")(0)

        'filename is prefix_report_XXX.xml,where XXX is report name
        prefix = prefix & "_report_"
        ' Only the text before the first dot of the workbook name is kept, so "Sales.xlsm"
        ' searches for "Sales_report_*.xml".
        arrReportFiles = System.IO.Directory.GetFiles(strPath, prefix & "*.xml")

        For Each s As String In arrReportFiles

            objReportDefinition = New ReportDefinition
            objReportDefinition.LoadFromFile(s)
            ' The ID read from the file is dropped before the definition is saved into the
            ' workbook.
            objReportDefinition.ID = Nothing
            ' The report name is the file name before its first dot, with the prefix removed:
            ' "Sales_report_Monthly Bonuses.xml" becomes "Monthly Bonuses". A report name
            ' containing a dot is cut at that dot.
            objReportDefinition.Name = Replace(Split(GetFileFromPath(s), ".")(0), prefix, "")
            objReportDefinition.SaveToWorkbook(mobjWB)

            ' Renaming takes the file out of the "_report_" pattern, so the next construction does
            ' not import it again. It runs after the save, so a file that fails to load or save
            ' keeps its name and is tried again. A file renamed by an earlier import is
            ' overwritten, since its definition is in the workbook already.
            My.Computer.FileSystem.MoveFile(s, IO.Path.Combine(strPath, Replace(GetFileFromPath(s), "_report_", "_xxxreport_")), True)

        Next

    End Sub
    ''' <summary>
    ''' Returns a ReportDefinition object, which has not been added to the workbook, but is used to 
    ''' set up a new report definition.
    ''' </summary>
    ''' <param name="reportName">A new report definition with name <c>reportName</c>
    ''' </param>
    ''' <returns>An instance of a ReportDefinition object</returns>
    ''' <remarks>It is assumed that when this function returns, the report definition will be saved to the workbook. Otherwise the
    ''' report definition will be lost, until the workbook is saved and closed, when it will then be lost.</remarks>

    Public Function GetNewReport(ByVal reportName As String) As ReportDefinition

        ' The definition is not stored in the workbook until the caller saves it.
        GetNewReport = New ReportDefinition
        GetNewReport.Name = reportName

    End Function
    ''' <summary>
    ''' Returns an existing report, well it returns an instance based on an existing report. Note assert: no reference
    ''' is made back to the original in any way, and modifying the returned ReportDefinition will not modify the original, unless the
    ''' programmer calls <c>ReportDefinition.SaveToWorkbook</c>.
    ''' </summary>
    ''' <param name="reportName">The name of report to return an instance of</param>
    ''' <returns>Instance of a ReportDefinition object from that in the workbook</returns>
    ''' <remarks></remarks>
    ''' <seealso cref="ReportDefinition"></seealso>

    Public Function GetExistingReport(ByVal reportName As String) As ReportDefinition

        GetExistingReport = New ReportDefinition
        GetExistingReport.LoadFromWorkbook(mobjWB, reportName)

    End Function
    ''' <summary>
    ''' Copy an existing report in the workbook into a new report template (in the workbook)
    ''' </summary>
    ''' <param name="reportNameToCopyFrom">Name of report to copy</param>
    ''' <param name="reportNameToCopyTo">Name of copy</param>
    ''' <returns>Instance of report copied to (to save duplicate work)</returns>
    ''' <remarks>Throws exception if the source report doesn't exist, or a report to be copied to already exists.</remarks>
    ''' <exception cref="System.Exception"></exception>
    ''' <example>
    ''' Dim repman as Evdavia.XLBI.ReportManager
    ''' repman = Globals.XLBIApp.ReportManager
    ''' repman.CopyReport("Yearly Bonuses","Monthly Bonuses")
    ''' repman.DeleteReport("Yearly Bonuses")
    ''' repman.GetExistingReport("Monthly Bonuses").Renderer.Render()
    ''' </example>
    Public Function CopyReport(ByVal reportNameToCopyFrom As String, ByVal reportNameToCopyTo As String) As ReportDefinition

        ' Both checks go through DoesReportExist, so names that differ only in case count as the
        ' same report.
        If DoesReportExist(reportNameToCopyTo) Then
            Throw New Exception(reportNameToCopyTo & " already exists")
        End If

        If Not DoesReportExist(reportNameToCopyFrom) Then
            Throw New Exception(reportNameToCopyFrom & " doesn't exist")
        End If

        ' The copy exists only in memory, and the caller must save it to add it to the workbook.
        ' Clearing ID stops it from carrying the source report's ID.
        CopyReport = GetExistingReport(reportNameToCopyFrom)
        CopyReport.ID = ""
        CopyReport.Name = reportNameToCopyTo

    End Function
    ''' <summary>
    ''' Deletes a report from the workbook
    ''' </summary>
    ''' <param name="reportName">The report name to delete</param>
    ''' <remarks>Throw an exception if report <c>reportName</c> doesn't exist in the workbook</remarks>
    ''' <exception cref="System.Exception">If report <paramref name="reportName"></paramref> doesn't exist in the workbook</exception>

    Public Sub DeleteReport(ByVal reportName As String)

        Dim xmlPart As Object

        If Not DoesReportExist(reportName) Then
            Throw New Exception(reportName & " doesn't exist")
        End If
        ' The part is keyed by the fixed report prefix, a "|" separator and the report name.
        ' GetReportNameList matches on the same prefix.
        xmlPart = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, ReportDefinition.BASE_ID & "|" & reportName)
        xmlPart.Delete()

    End Sub
    ''' <summary>
    ''' Returns true/false depending on if report name <c>reportName</c> exists in the workbook
    ''' </summary>
    ''' <param name="reportName">The report name to look for</param>
    ''' <returns>True if the report exists; false if not</returns>
    ''' <remarks></remarks>

    Public Function DoesReportExist(ByVal reportName As String) As Boolean

        ' Every custom XML part is scanned again on each call, and the comparison ignores case.
        For Each rn As String In GetReportNameList()

            If rn.ToUpper = reportName.ToUpper Then
                Return True
            End If

        Next

        Return False

    End Function
    ''' <summary>
    ''' Returns as a list of strings the list of existing report names in the managed workbook
    ''' </summary>
    ''' <returns>The list of existing report names</returns>
    ''' <remarks>This is the most basic call of all - it basically gets the list of existing report names</remarks>
    ''' <example>
    ''' Private Sub ReportManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    ''' 
    ''' Dim lst As System.Collections.Generic.List(Of String)
    ''' Dim str As String
    ''' 
    ''' 'Reset screen components.
    ''' tbDefName.Text = ""
    ''' tbName.Text = ""
    ''' Me.cmbExisting.Items.Clear()
    ''' lst = Globals.XLBIApp.RepMan.GetReportNameList
    ''' 
    ''' For Each str In lst
    '''     Me.cmbExisting.Items.Add(str)
    ''' Next
    ''' 
    ''' End Sub
    ''' </example>

    Public Function GetReportNameList() As System.Collections.Generic.List(Of String)
        Dim oXMLDoc As Object
        Dim i As Object
        Dim lngNameAttrIndex As Object
        Dim lngAttrIndex As Object

        oXMLDoc = Nothing

        GetReportNameList = New System.Collections.Generic.List(Of String)

        ' These Office collections are 1-based, so parts and attributes run from 1 To Count.
        For i = 1 To mobjWB.CustomXMLParts.Count

            oXMLDoc = mobjWB.CustomXMLParts(i)

            ' Parts whose root element has no attributes cannot be report templates and are
            ' skipped.
            If oXMLDoc.DocumentElement.Attributes.Count > 0 Then

                For lngAttrIndex = 1 To oXMLDoc.DocumentElement.Attributes.Count

                    If oXMLDoc.DocumentElement.Attributes(lngAttrIndex).BaseName.ToString.ToUpper = "ID" Then

                        ' A part counts as a report when its root ID attribute starts with the
                        ' report prefix, compared without regard to case. Other parts, such as the
                        ' tree-info part, are ignored.
                        If oXMLDoc.DocumentElement.Attributes(lngAttrIndex).Text.ToString.ToUpper Like ReportDefinition.BASE_ID.ToUpper & "*" Then

                            ' The same attributes are scanned again, this time for NAME, and the
                            ' part's report name is taken from it.
                            For lngNameAttrIndex = 1 To oXMLDoc.DocumentElement.Attributes.Count

                                If oXMLDoc.DocumentElement.Attributes(lngNameAttrIndex).BaseName.ToString.ToUpper = "NAME" Then
                                    GetReportNameList.Add(oXMLDoc.DocumentElement.Attributes(lngNameAttrIndex).Text)
                                End If

                            Next
                            ' Once this part's report ID is found, no further attributes of it are
                            ' checked. A workbook with no report parts gives an empty list, not
                            ' Nothing.
                            Exit For

                        End If

                    End If

                Next

            End If

        Next

    End Function

End Class
