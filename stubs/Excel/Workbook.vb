' Stand-in for Excel's Workbook, Sheets, Names/Name and custom DocumentProperties objects (Excel's
' COM object model) over a ClosedXML workbook. ClosedXML keeps the defined names and the custom
' document properties in the .xlsx file; the custom XML parts are kept by CustomXMLParts.
Public Class Workbook
    Friend ReadOnly XL As XLWorkbook
    Private mFullName As String

    Friend Sub New(app As Application, book As XLWorkbook, fullName As String)
        Me.Application = app
        XL = book
        mFullName = fullName
        Worksheets = New Sheets(Me)
        Names = New Names(Me)
        CustomDocumentProperties = New DocumentProperties(Me)
    End Sub

    Public ReadOnly Property Application As Application
    Public ReadOnly Property Worksheets As Sheets

    Public ReadOnly Property Parent As Application
        Get
            Return Application
        End Get
    End Property

    Public ReadOnly Property Names As Names
    Public ReadOnly Property CustomDocumentProperties As DocumentProperties
    Public ReadOnly Property CustomXMLParts As New CustomXMLParts()

    ''' <summary>The part at 1-based Index; 004 asks for it through Type.InvokeMember.</summary>
    Public ReadOnly Property CustomXMLParts(Index As Integer) As CustomXMLPart
        Get
            Return _CustomXMLParts.Item(Index)
        End Get
    End Property

    Public ReadOnly Property Sheets As Sheets
        Get
            Return Worksheets
        End Get
    End Property

    ''' <summary>The path of the file, or "Book1" and so on before the first SaveAs.</summary>
    Public ReadOnly Property FullName As String
        Get
            Return mFullName
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(mFullName)
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return New Worksheet(Me, If(XL.Worksheets.FirstOrDefault(Function(s) s.TabActive), XL.Worksheet(1)))
        End Get
    End Property

    Public Sub Activate()
        Application.SetActive(Me)
    End Sub

    Public Sub Save()
        SaveAs(mFullName)
    End Sub

    Public Sub SaveAs(Filename As String)
        XL.SaveAs(Filename)
        Using package = SpreadsheetDocument.Open(Filename, True)
            CustomXMLParts.Save(package)
            CustomDocumentProperties.Save(package)
        End Using
        mFullName = IO.Path.GetFullPath(Filename)
    End Sub
End Class

Public Class Sheets
    Implements IEnumerable

    Private ReadOnly mBook As Workbook

    Friend Sub New(book As Workbook)
        mBook = book
    End Sub

    ''' <summary>By 1-based position or by name; an unknown one is Excel's error 9.</summary>
    Default Public ReadOnly Property Item(Index As Object) As Worksheet
        Get
            Dim sheet As IXLWorksheet = Nothing
            If TypeOf Index Is String Then
                mBook.XL.Worksheets.TryGetWorksheet(Index, sheet)
            ElseIf Index >= 1 AndAlso Index <= Count Then
                sheet = mBook.XL.Worksheet(CInt(Index))
            End If
            If sheet Is Nothing Then Throw New IndexOutOfRangeException("Subscript out of range: " & Index)
            Return New Worksheet(mBook, sheet)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return mBook.XL.Worksheets.Count
        End Get
    End Property

    ''' <summary>Adds a sheet named SheetN before Before, or after After, or before the active sheet.</summary>
    Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
        Dim position As Integer = DirectCast(If(After, If(Before, mBook.ActiveSheet)), Worksheet).XL.Position + If(After Is Nothing, 0, 1)
        Dim n As Integer = Count + 1
        Do While mBook.XL.Worksheets.Contains("Sheet" & n)
            n += 1
        Loop
        Return New Worksheet(mBook, mBook.XL.Worksheets.Add("Sheet" & n, position))
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mBook.XL.Worksheets.Select(Function(s) New Worksheet(mBook, s)).ToList().GetEnumerator()
    End Function
End Class

''' <summary>A workbook's names, its sheets' own ones included, or one sheet's own names.</summary>
Public Class Names
    Implements IEnumerable

    Private ReadOnly mBook As Workbook
    Private ReadOnly mSheet As IXLWorksheet

    Friend Sub New(book As Workbook, Optional sheet As IXLWorksheet = Nothing)
        mBook = book
        mSheet = sheet
    End Sub

    ''' <summary>
    ''' A workbook name, or a sheet's own name written "Sheet!Name"; on a sheet, one of its own names.
    ''' An unknown one throws.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As String) As Name
        Get
            Dim found As IXLDefinedName = Nothing
            Dim bang As Integer = Index.LastIndexOf("!"c)
            Dim sheet As IXLWorksheet = mSheet
            If sheet IsNot Nothing Then
                sheet.DefinedNames.TryGetValue(Index, found)
            ElseIf bang < 0 Then
                mBook.XL.DefinedNames.TryGetValue(Index, found)
            ElseIf mBook.XL.Worksheets.TryGetWorksheet(Index.Substring(0, bang).Trim("'"c), sheet) Then
                sheet.DefinedNames.TryGetValue(Index.Substring(bang + 1), found)
            End If
            If found Is Nothing Then Throw New ArgumentException("No name " & Index & " in the workbook.")
            Return New Name(mBook, found, sheet)
        End Get
    End Property

    ''' <summary>A name of the workbook, or of the sheet, for what RefersToR1C1 gives, such as ="text".</summary>
    Public Function Add(Name As String, RefersToR1C1 As String) As Name
        Dim names = If(mSheet Is Nothing, mBook.XL.DefinedNames, mSheet.DefinedNames)
        Return New Name(mBook, names.Add(Name, ClosedXML.Parser.FormulaConverter.ToA1(RefersToR1C1.TrimStart("="c), 1, 1)), mSheet)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim sheets = If(mSheet Is Nothing, mBook.XL.Worksheets.ToList(), {mSheet}.ToList())
        Dim found = sheets.SelectMany(Function(s) s.DefinedNames.Select(Function(n) New Name(mBook, n, s)))
        If mSheet Is Nothing Then found = mBook.XL.DefinedNames.Select(Function(n) New Name(mBook, n, Nothing)).Concat(found)
        Return found.ToList().GetEnumerator()
    End Function

    ''' <summary>The name, sheet names first, whose range is exactly rng, or Nothing.</summary>
    Friend Function Find(rng As IXLRange) As Name
        For Each definedName In rng.Worksheet.DefinedNames.Concat(mBook.XL.DefinedNames)
            If definedName.Ranges.Count = 1 AndAlso definedName.Ranges.First().RangeAddress.ToString(XLReferenceStyle.A1, True) =
                    rng.RangeAddress.ToString(XLReferenceStyle.A1, True) Then
                Return New Name(mBook, definedName, If(definedName.Scope = XLNamedRangeScope.Worksheet, rng.Worksheet, Nothing))
            End If
        Next
        Return Nothing
    End Function
End Class

Public Class Name
    Private ReadOnly mBook As Workbook
    Private ReadOnly mName As IXLDefinedName
    Private ReadOnly mSheet As IXLWorksheet

    Friend Sub New(book As Workbook, definedName As IXLDefinedName, sheet As IXLWorksheet)
        mBook = book
        mName = definedName
        mSheet = sheet
    End Sub

    ''' <summary>"Name" for a workbook name, "Sheet!Name" for a sheet's own name.</summary>
    Public ReadOnly Property Name As String
        Get
            Return If(mSheet Is Nothing, "", mSheet.Name & "!") & mName.Name
        End Get
    End Property

    ''' <summary>What the name refers to, as a formula: "=Sheet1!$A:$A" or "=""text""".</summary>
    Public ReadOnly Property Value As String
        Get
            Return "=" & mName.RefersTo.TrimStart("="c)
        End Get
    End Property

    ''' <summary>Sets what the name refers to, written in R1C1 style: =R1C2:R9C2 or ="text".</summary>
    Public WriteOnly Property RefersToR1C1 As String
        Set(value As String)
            mName.RefersTo = ClosedXML.Parser.FormulaConverter.ToA1(value.TrimStart("="c), 1, 1)
        End Set
    End Property

    ''' <summary>The range the name refers to; a name that refers to no single range throws.</summary>
    Public ReadOnly Property RefersToRange As Range
        Get
            Return New Range(mBook, mName.Ranges.Single())
        End Get
    End Property

    Public Sub Delete()
        mName.Delete()
    End Sub
End Class

Public Class DocumentProperties
    Implements IEnumerable

    Private ReadOnly mBook As Workbook

    Friend Sub New(book As Workbook)
        mBook = book
    End Sub

    Default Public ReadOnly Property Item(Index As String) As DocumentProperty
        Get
            Dim found = mBook.XL.CustomProperties.FirstOrDefault(Function(p) p.Name = Index)
            If found Is Nothing Then Throw New ArgumentException("No document property " & Index & ".")
            Return New DocumentProperty(mBook, found)
        End Get
    End Property

    ''' <summary>Type 4 is Office's string property type; other values keep their own type.</summary>
    Public Function Add(Name As String, LinkToContent As Boolean, Type As Integer, Value As Object) As DocumentProperty
        mBook.XL.CustomProperties.Add(Name, If(Type = 4, CStr(Value), Value))
        Return Item(Name)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mBook.XL.CustomProperties.Select(Function(p) New DocumentProperty(mBook, p)).ToList().GetEnumerator()
    End Function

    ''' <summary>
    ''' Writes the text properties of the saved package again, each carriage return as the
    ''' reference &amp;#xD;, which reading keeps; ClosedXML writes a bare line end, read back as vbLf.
    ''' </summary>
    Friend Sub Save(package As SpreadsheetDocument)
        Dim part = package.CustomFilePropertiesPart
        If part Is Nothing Then Return
        Dim doc As New XmlDocument()
        Using stream = part.GetStream()
            doc.Load(stream)
        End Using
        For Each text As XmlElement In doc.GetElementsByTagName("lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
            text.InnerText = Item(text.ParentNode.Attributes("name").Value).Value
        Next
        Using stream = part.GetStream(IO.FileMode.Create), writer = XmlWriter.Create(stream, New XmlWriterSettings With {.NewLineHandling = NewLineHandling.Entitize})
            doc.Save(writer)
        End Using
    End Sub
End Class

Public Class DocumentProperty
    Private ReadOnly mBook As Workbook
    Private ReadOnly mProperty As IXLCustomProperty

    Friend Sub New(book As Workbook, prop As IXLCustomProperty)
        mBook = book
        mProperty = prop
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return mProperty.Name
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            Return mProperty.Value
        End Get
    End Property

    Public Sub Delete()
        mBook.XL.CustomProperties.Delete(mProperty.Name)
    End Sub
End Class
