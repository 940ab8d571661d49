Imports System.Xml.Serialization

''' <summary>
''' The Report Variable works in a similar way to the User Variable allowing for setting of a 'stored' variable and use with the @@ syntax within report definitions.
''' The ReportRenderer uses a LocalVariables collection of variables which are called against; these are set for user variables by saving a user variable from the
''' Excel toolbar. However, in addition, report variables may exist in the Report Definition, and the Report Variables can be nominated to be visible in header, footer
''' or both. The primary function of a ReportVariable is to set a variable (i.e. COption("Premium Type","X")) and @@Premium Type=X to conditionally render something
''' or always in the header or footer of the report (saving the time to have to add this text to all cells of each footer and header row.
''' </summary>
''' <remarks>Note while the report variable can be set on a report definition, during rendering via the ReportRenderer object, it can also be set as a variable by
''' applying a report template (via lm_applyreport or XLBIInterface.ApplyReportTemplate). In addition, user variables can be set but then the only effect will be it will
''' reset any local variable set in the report; the next application of the report will reset the variable.</remarks>
''' <seealso cref="ReportRenderer.LocalVariables"></seealso>
Public Class ReportVariable

    Private mstrName As String
    Private mstrDescription As String
    Private mstrCalc As String

    Private mScope As VariableScope

    ''' <summary>
    ''' Stored by member name in the "scope" attribute, so renaming members breaks stored
    ''' definitions.
    ''' </summary>
    Public Enum VariableScope
        header = 1
        footer = 2
        headerandfooter = 3
        hidden = 4
    End Enum

    Public Sub New()
        ' XmlSerializer runs this constructor too, so a stored variable without a scope attribute
        ' reads back as hidden.
        Scope = VariableScope.hidden
    End Sub

    ''' <summary>
    ''' The scope of the report (hidden, header, footer, header and footer)
    ''' </summary>
    ''' <value>Report variable scope (header, footer, header and footer, hidden)</value>
    ''' <remarks>Enum of VariableScope</remarks>
    ''' <seealso cref="VariableScope"></seealso>

    <XmlAttribute("scope")> _
    Public Property Scope() As VariableScope
        Get
            Return mScope
        End Get
        Set(ByVal value As VariableScope)
            mScope = value
        End Set
    End Property
    ''' <summary>
    ''' The name of the report variable (written to the calculation being with @@)
    ''' </summary>
    ''' <value>Text string containing the variable name with @@ as the opening two characters</value>
    ''' <remarks>If the variable name does not begin with @@ the exception "Variable name must begin with @@" is thrown</remarks>
    ''' <example>Set @@Strategy = "Test". </example>
    ''' <exception cref="System.Exception">If the variable name does not begin with "@@"</exception>
    ''' <seealso cref="Calculation"></seealso>

    <XmlAttribute("name")> _
    Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            ' Left returns "" for Nothing, so Nothing is rejected as well. "@@Strategy" passes,
            ' while "Strategy" and "@Strategy" throw. XmlSerializer calls this setter, so a stored
            ' name without "@@" makes loading fail, and a missing name attribute leaves the name
            ' Nothing.
            If Left(value, 2) <> "@@" Then
                Throw New Exception("Variable name must begin with @@")
            End If
            ' The name is kept with its "@@" prefix.
            mstrName = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a String representation (in XML form) of the calculation (or value) of this variable
    ''' </summary>
    ''' <value>The value set for the variable</value>
    ''' <remarks></remarks>

    <XmlAttribute("value")> _
    Public Property Calculation() As String
        Get
            ' Written as the "value" attribute, not as "calculation".
            Return mstrCalc
        End Get
        Set(ByVal value As String)
            mstrCalc = value
        End Set
    End Property
    ''' <summary>
    ''' The description for the report variable (shown on the Report Variables form)
    ''' </summary>
    ''' <value>the short description of the report variable</value>
    ''' <remarks></remarks>
    <XmlAttribute("description")> _
    Public Property Description() As String
        Get
            Return mstrDescription
        End Get
        Set(ByVal value As String)
            mstrDescription = value
        End Set
    End Property
    ''' <summary>
    ''' For the da_ReportDef form to work, we can't have two descriptions. This shares its value with Description.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>

    <XmlAttribute("longdescription")> _
    Public Property LongDescription() As String
        Get
            ' Uses the same field as Description, so "description" and "longdescription" are both
            ' written with one value. If a stored template has different values in them, whichever
            ' is read last wins.
            Return mstrDescription
        End Get
        Set(ByVal value As String)
            mstrDescription = value
        End Set
    End Property
End Class
