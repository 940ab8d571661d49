''' <summary>
''' The RowGroupBase (table group in XLBI) can be thought of as a collection of items (which is a Range). This is a base class, of which item groups
''' (which encapsulate a Table range), and Sections can be created from these classes. Row groups are dissimilar to item groups in the sense that they
''' are actually collections of the other sets of groups at the one level. So you can say that a template has a set of data field groups - A, B, C, D and E,
''' but could have a row group (combination group) called "Customer Details" consisting of A, C, and D in that order.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class RowGroupBase

    ''' <summary>
    ''' Written as the "id" attribute. Nothing checks that it is a GUID or that it is unique; it is
    ''' stored exactly as given, and only concrete subclasses can be instantiated to carry it.
    ''' </summary>
    Private mstrID As String

    ''' <summary>
    ''' Gets or sets the ID (GUID) for the row group
    ''' </summary>
    ''' <value>The GUID value of the row group</value>
    ''' <remarks>This ID is used when looking up the name in the Range collection; this becomes useful because data field groups are labelled by range IDs
    ''' so they can actually be referenced to Ranges even though for end-user simplicity row groups are labelled and can be referenced by those names.</remarks>
    ''' <seealso cref="ReportDefinition"></seealso>

    <Xml.Serialization.XmlAttribute("id")> _
    Public Property ID() As String
        Get
            Return mstrID
        End Get
        Set(ByVal value As String)
            mstrID = value
        End Set
    End Property

End Class
