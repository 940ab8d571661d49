Imports System.Xml.Serialization

''' <summary>
''' A Report Modify Row is a class which allows you to modify a Report XML template based on the assumption that the template
''' represents a list of rows. A modify row instruction uses a &quot;where&quot; paradigm, whereby it will search for a data field to modify
''' that has a particular value, and then set the column(s) to the value in the modify instruction. For instance, if dealing with a list of BSBs,
''' and we want to override the account type for a particular BSB &quot;XXXXXX&quot;, then using the modify row, we will set the column &quot;Account Type&quot;
''' to the value "C" where "BSB"="XXXXXX"
''' </summary>
''' <remarks>When applying a modify row instruction, each row in the template is read until it is 'faulted' by not meeting the stated behaviour against a column (ie column
''' name not being in the template). If the template row satisfies the where conditions, it will apply the modifications.
''' Modifying is only done once - so you cannot have a column value "A" equal "B", and then the next modify instruction set column value "B" equal to "C", unless you have a column
''' currently hidden but you unhide it to enable the second modify instruction to work (this is a real-life example).</remarks>
''' <seealso cref="ReportModifyColumn"></seealso>
Public Class ReportModifyRow

    ''' <summary>
    ''' Written as the "wherecolumn" and "wherecolumnvalue" attributes. Both are held as plain
    ''' strings.
    ''' </summary>
    Private mstrWhereColumn As String
    Private mstrWhereColumnValue As String
    ''' <summary>
    ''' Created with the instance so that AddModifyColumn works straight after New and after
    ''' deserialization.
    ''' </summary>
    Private mlstModifyColumns As New List(Of ReportModifyColumn)

    ''' <summary>
    ''' The column to match for this modify column instruction
    ''' </summary>
    ''' <value>The name of a column in the report template</value>
    ''' <remarks>This column must exist in the report template IF:
    ''' 1. the application will generate an error if it doesn't; and
    ''' 2. the column value will be tested against <c>WhereColumnValue</c></remarks>
    ''' <seealso cref="WhereColumnValue"></seealso>
    <XmlAttribute("wherecolumn")> _
        Public Property WhereColumnName() As String
        Get
            Return mstrWhereColumn
        End Get
        Set(ByVal value As String)
            mstrWhereColumn = value
        End Set
    End Property
    ''' <summary>
    ''' The value to compare the <c>WhereColumn</c> field against
    ''' </summary>
    ''' <value>String (cast type-independent)</value>
    ''' <remarks>If numbers need to be compared, then cast them to strings (the easy way to do this is with a CWriteValue path in the template). 
    ''' If they need to be treated as numbers, write your own modify row instruction that explicitly creates Number values for the template</remarks>
    ''' <seealso cref="WhereColumnName"></seealso>
    <XmlAttribute("wherecolumnvalue")> _
        Public Property WhereColumnValue() As String
        Get
            Return mstrWhereColumnValue
        End Get
        Set(ByVal value As String)
            mstrWhereColumnValue = value
        End Set
    End Property
    ''' <summary>
    ''' The list of modify column instructions which will be used to set the template columns to a value 
    ''' </summary>
    ''' <value>Array of ReportModifyColumn instructions</value>
    ''' <remarks></remarks>

    <XmlArray("modifycolumns"), XmlArrayItem("modifycolumn")> _
    Public Property ModifyColumns() As ReportModifyColumn()
        Get
            ' ToArray returns a new array, so adding to or removing from it leaves the row
            ' unchanged. Its elements are the same ReportModifyColumn objects, so editing them
            ' edits the row.
            Return mlstModifyColumns.ToArray
        End Get
        Set(ByVal value As ReportModifyColumn())

            ' The setter replaces the whole list and does not keep the passed array. Passing
            ' Nothing throws in the loop after the list has already been cleared.
            mlstModifyColumns.Clear()

            For Each col As ReportModifyColumn In value
                mlstModifyColumns.Add(col)
            Next

        End Set
    End Property
    ''' <summary>
    ''' Adds the specified modify column instruction to the set of columns to set values for when the Modify Row is run
    ''' </summary>
    ''' <param name="modifyColumn">The modify colum instruction to add to the Modify Row instruction</param>
    ''' <remarks></remarks>
    ''' <seealso cref="ModifyColumns"></seealso>
    ''' <example>
    ''' customerAccountRow.AddModifyColumn(New XLBI.ReportModifyColumn With _
    '''             {.ColumnNameToModify = "Account BSB", .Value = Left(custAccount.BSB, 3) & "-" & Right(custAccount.BSB, 3)})
    ''' customerAccountRow.AddModifyColumn(New XLBI.ReportModifyColumn With _
    '''             {.ColumnNameToModify = "Account Number", .Value = custAccount.AccountNumber})
    ''' If custAccount.IndividualOrCompany = CustomerDetails.CompanyOrIndividual.Individual Then
    '''     customerAccountRow.AddModifyColumn( _
    '''             New XLBI.ReportModifyColumn With {.ColumnNameToModify = "Account Name", .Value = custAccount.AccountName})
    ''' Else
    '''     customerAccountRow.AddModifyColumn(New XLBI.ReportModifyColumn With _
    '''          {.ColumnNameToModify = "Account Type", .Value = "N"})
    ''' End If</example>

    Public Sub AddModifyColumn(ByVal modifyColumn As ReportModifyColumn)
        ' There is no duplicate or Nothing check, so the same instance can be added twice.
        mlstModifyColumns.Add(modifyColumn)
    End Sub

    ''' <summary>
    ''' Deletes the specified modify column instruction from the set of columns to set values for (only valid on the next run of a Modify Row instruction)
    ''' </summary>
    ''' <param name="modifyColumn">The column to delete</param>
    ''' <remarks></remarks>
    ''' <seealso cref="ModifyColumns"></seealso>

    Public Sub DeleteModifyColumn(ByVal modifyColumn As ReportModifyColumn)
        ' ReportModifyColumn does not override Equals, so this removes by reference and only the
        ' first occurrence. An instance that is not in the list is ignored.
        mlstModifyColumns.Remove(modifyColumn)
    End Sub

End Class
