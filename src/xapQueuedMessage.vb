''' <summary>
''' Holds five strings for a message (target, class, section, data and subaddress), each kept in a
''' private field and read or replaced through its own property with no checks, so any value,
''' Nothing included, passes through unchanged.
''' </summary>
Class xapQueuedMessage
    ''' <summary>
    ''' Each field stays Nothing until its property is set, so a reader of an unset property gets
    ''' Nothing, not an empty string.
    ''' </summary>
    Private sTarget As String
    Private sClass As String
    Private sSection As String
    Private sData As String
    Private sSubaddress As String
    Public Property msgTarget() As String
        Get
            Return sTarget
        End Get
        Set(ByVal Value As String)
            sTarget = Value
        End Set
    End Property
    Public Property msgClass() As String
        Get
            Return sClass
        End Get
        Set(ByVal Value As String)
            sClass = Value
        End Set
    End Property
    Public Property msgSection() As String
        Get
            Return sSection
        End Get
        Set(ByVal Value As String)
            sSection = Value
        End Set
    End Property
    Public Property MsgData() As String
        Get
            Return sData
        End Get
        Set(ByVal Value As String)
            sData = Value
        End Set
    End Property
    ''' <summary>
    ''' The subaddress is stored apart from the target; nothing here joins or compares them.
    ''' </summary>
    Public Property MsgSubAddress() As String
        Get
            Return sSubaddress
        End Get
        Set(ByVal Value As String)
            sSubaddress = Value
        End Set
    End Property
End Class
