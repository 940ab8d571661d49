''' <summary>
''' Holds shared metadata for a column: identity, name, alias, description, set order and a custom
''' tag. The XML attributes choose which of these are persisted, and how. ID can be read by anyone,
''' but it can be set only through the write-only ColumnID, by derived classes or by code in the
''' same assembly. Because both ID and ColumnID are XmlIgnore, the ID is not restored on
''' deserialization. Display names fall back in a chain: DesignDisplayName, then
''' DesignDisplayNameCalc, then Name.
''' </summary>
Public MustInherit Class ColumnBase

    Private mstrColDesc As String
    Private mstrID As String
    Private mstrAlias As String
    Private mintOrdinal As Integer
    Private mstrCustomTag As String
    Private mstrName As String
    Private mstrDesignDisplayNameCalc As String
    Private mstrDesignDisplayName As String

    <UserDisplayInvisible()> <Xml.Serialization.XmlIgnore()> Public ReadOnly Property ID As String
        Get
            Return mstrID
        End Get
    End Property

    <UserDisplayInvisible()> <Xml.Serialization.XmlIgnore()> Protected Friend WriteOnly Property ColumnID() As String
        Set(ByVal value As String)
            mstrID = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("name")> Public Property Name As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property

    ''' <summary>
    ''' When the stored value is empty, the getter returns Name. Serialization therefore writes the
    ''' current Name into "designdisplaynamecalc", and reading that back stores it as an explicit
    ''' value.
    ''' </summary>
    <Xml.Serialization.XmlAttribute("designdisplaynamecalc")> Public Property DesignDisplayNameCalc As String
        Get
            If String.IsNullOrEmpty(mstrDesignDisplayNameCalc) Then
                Return Name
            Else
                Return mstrDesignDisplayNameCalc
            End If
        End Get
        Set(value As String)
            mstrDesignDisplayNameCalc = value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> Public Property DesignDisplayName As String
        Get
            ' Worked example: with Name "Qty" and both display fields empty, this returns "Qty".
            ' After DesignDisplayNameCalc is set to "Quantity", it returns "Quantity". Any
            ' non-empty value set here takes priority over both. This value is XmlIgnore, so it is
            ' never persisted.
            If String.IsNullOrEmpty(mstrDesignDisplayName) Then
                Return DesignDisplayNameCalc
            Else
                Return mstrDesignDisplayName
            End If
        End Get
        Set(value As String)
            mstrDesignDisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' AliasName and Description have no XML attribute, so XmlSerializer writes them as child
    ''' elements rather than as attributes.
    ''' </summary>
    <UserDisplayInvisible()> Public Property AliasName As String
        Get
            Return mstrAlias
        End Get
        Set(ByVal value As String)
            mstrAlias = value
        End Set
    End Property

    <UserDisplayInvisible()> Public Property Description As String
        Get
            Return mstrColDesc
        End Get
        Set(ByVal value As String)
            mstrColDesc = value
        End Set
    End Property

    ''' <summary>
    ''' This property is persisted under the attribute name "ordinal", not under the property name.
    ''' </summary>
    <Xml.Serialization.XmlAttribute("ordinal")> <UserDisplayInvisible()> Public Property ColumnSetOrder As Integer
        Get
            Return mintOrdinal
        End Get
        Set(ByVal value As Integer)
            mintOrdinal = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("customtag")> <UserDisplayInvisible()> Public Property CustomTag As String
        Get
            Return mstrCustomTag
        End Get
        Set(ByVal value As String)
            mstrCustomTag = value
        End Set
    End Property
End Class
