Namespace API

    ''' <summary>
    ''' The kinds of objects. Callers spell some kinds several ways; the names of one kind share
    ''' one value.
    ''' </summary>
    Public Enum ObjectType
        ''' <summary>
        ''' Any and DataObject share 0, so a test against ObjectType.Any, as ContentQueryChain does,
        ''' also matches a value meant as DataObject, and the reverse.
        ''' </summary>
        Any = 0
        DataObject = 0
        EDocument = 1
        Document = 1
        otEDocument = 1
        Folder = 2
        otFolder = 2
        Job = 3
        otJob = 3
        Task = 4
        otTask = 4
        ReferenceRecord = 5
        ReferenceItem = 5
        Reference = 5
        otReference = 5
        ComponentToken = 6
        otComponent = 6
        User = 7
        Comment = 8
        WorkPlan = 9
        Dialog = 10
        Wizard = 11
    End Enum

    ''' <summary>
    ''' Each language has three names on one value, so a comparison by value treats them alike, but
    ''' Enum.ToString on a shared value gives back only one of the names and cannot tell which
    ''' spelling was used.
    ''' </summary>
    Public Enum ApplicationLanguage
        en = 0
        English = 0
        CONTERRA = 0
        ru = 1
        Russian = 1
        JALTAVEX = 1
    End Enum

    ''' <summary>
    ''' The cache states are separate bits and combine with Or. For example, EdocType Or Entities is
    ''' 5, and None (0) means no bit is set.
    ''' </summary>
    <Flags()>
    Public Enum ApplicationMetadataCacheState
        None = 0
        EdocType = 1
        EdocKind = 2
        Entities = 4
        CardsExtension = 8
        ReportsExtension = 16
        WorkProgramTitleType = 32
        UserCaption = 64
        UserDescription = 128
    End Enum

    Public Enum AuthenticationMethod
        Auto = 0
        Custom = 1
        Windows = 2
        Novell = 3
    End Enum

    Public Enum ContextUsage
        Desktop = 0
        Service = 1
    End Enum

    ''' <summary>
    ''' The application targets are bits and combine with Or. For example, Document Or Folder is 24.
    ''' </summary>
    <Flags()>
    Public Enum CurrentPeriodApplication
        None = 0
        Reference = 1
        ReferenceRecord = 2
        CustomWork = 4
        Document = 8
        Folder = 16
    End Enum

    Public Enum UserCurrentPeriodType
        None = 0
        SlidingPeriod = 1
        FixedPeriod = 2
    End Enum

    ''' <summary>Rights of the current user on an object, weakest first.</summary>
    Public Enum AccessRights
        ''' <summary>
        ''' rtNull at -1 orders below None and rtDeny, which share 0. A comparison such as Rights
        ''' &gt;= Read therefore treats rtNull and a denial alike as having no read right.
        ''' </summary>
        rtNull = -1
        None = 0
        rtDeny = 0
        Read = 1
        rtView = 1
        Modify = 2
        rtChange = 2
        Full = 3
        rtFull = 3
        Administrate = 4
    End Enum

    ''' <summary>
    ''' These modes are independent bits, unlike the ordered levels of AccessRights. For example,
    ''' View Or Delete is 9, and holding Delete implies nothing about Edit.
    ''' </summary>
    <Flags()>
    Public Enum RightMode
        None = 0
        View = 1
        Edit = 2
        Modify = 4
        Delete = 8
    End Enum

    Public Enum EncryptionType
        None = 0
        Password = 1
        Certificate = 2
    End Enum

    Public Enum SignType
        None = 0
        Approving = 1
        Certifying = 2
    End Enum

    Public Enum UserObjectStatus
        None = 0
        Unread = 1
        Read = 2
    End Enum

    Public Enum SortCriteria
        Name = 0
        Modified = 1
        Created = 2
    End Enum

    ''' <summary>
    ''' Descending is 0, so an unset SortDirection sorts descending. Folder.Contents names Ascending
    ''' as its default for that reason. Asc is the same value as Ascending.
    ''' </summary>
    Public Enum SortDirection
        Descending = 0
        Ascending = 1
        Asc = 1
    End Enum

    Public Enum DataObjectUsage
        Normal = 0
        Fake = 1
    End Enum

    ''' <summary>
    ''' The query flags combine with Or. For example, CheckChangesOnly Or Fake is 3.
    ''' </summary>
    <Flags()>
    Public Enum DataObjectQueryFlags
        None = 0
        CheckChangesOnly = 1
        Fake = 2
    End Enum

    Public Enum LockObjectType
        DataObject = 0
        EDocumentVersion = 1
    End Enum

    Public Enum ComponentType
        Reference = 0
        Folder = 1
        Report = 2
        Wizard = 3
        Script = 4
    End Enum

End Namespace
