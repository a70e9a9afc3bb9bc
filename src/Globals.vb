''' <summary>
''' Holds application-wide state as module members: the shared Server and Logging instances plus
''' player and configuration values. Every property is a plain get and set with no validation or
''' parsing. FTPService reads ConnectionID to pick the tblPlayers row it updates and LocalVideoPath
''' to find the folder it cleans.
''' </summary>
Module Globals

    ''' <summary>
    ''' Nothing until assigned. FTPService calls myServer.LogAudit and myLogging.LogMessageToFile,
    ''' so both must be set before sync or CleanUpFiles runs.
    ''' </summary>
    Friend myServer As Server
    Friend myLogging As Logging

    Private _ConnectionID As String
    Private _CustomerID As String
    Private _PlayerID As String
    ''' <summary>
    ''' Separate from FTPService's shared _SyncInProgress. Inside FTPService the name SyncInProgress
    ''' resolves to the class member, so setting this property does not stop a cleanup there.
    ''' </summary>
    Private _SyncInProgress As Boolean
    Private _LocalVideoPath As String
    Private _LocalThumbnailPath As String
    Private _RemotePath As String
    Private _BackGroundColor As String
    ''' <summary>
    ''' The interval settings are kept as strings, so any conversion to a number is left to the code
    ''' that reads them.
    ''' </summary>
    Private _IntervalKeepAlive As String
    Private _IntervalThumbnailUpload As String
    Private _IntervalLicenseCheck As String
    Private _MediaID As String
    Private _IsDebugging As Boolean

    ''' <summary>
    ''' Used by FTPService.sync inside its SQL text, with each single quote doubled.
    ''' </summary>
    Property ConnectionID() As String
        Get
            Return _ConnectionID
        End Get
        Set(ByVal value As String)
            _ConnectionID = value
        End Set
    End Property


    Property PlayerID() As String
        Get
            Return _PlayerID
        End Get
        Set(ByVal value As String)
            _PlayerID = value
        End Set
    End Property

    Property CustomerID() As String
        Get
            Return _CustomerID
        End Get
        Set(ByVal value As String)
            _CustomerID = value
        End Set
    End Property

    Property MediaID() As String
        Get
            Return _MediaID
        End Get
        Set(ByVal value As String)
            _MediaID = value
        End Set
    End Property

    Property SyncInProgress() As Boolean
        Get
            Return _SyncInProgress
        End Get
        Set(ByVal value As Boolean)
            _SyncInProgress = value
        End Set
    End Property

    ''' <summary>
    ''' CleanUpFiles appends \playlist.xml to this value and deletes unlisted files directly inside
    ''' this folder, not in subfolders.
    ''' </summary>
    Property LocalVideoPath() As String
        Get
            Return _LocalVideoPath
        End Get
        Set(ByVal value As String)
            _LocalVideoPath = value
        End Set
    End Property

    Property LocalThumbnailPath() As String
        Get
            Return _LocalThumbnailPath
        End Get
        Set(ByVal value As String)
            _LocalThumbnailPath = value
        End Set
    End Property


    Property RemotePath() As String
        Get
            Return _RemotePath
        End Get
        Set(ByVal value As String)
            _RemotePath = value
        End Set
    End Property

    Property BackGroundColor() As String
        Get
            Return _BackGroundColor
        End Get
        Set(ByVal value As String)
            _BackGroundColor = value
        End Set
    End Property

    Property IntervalKeepAlive() As String
        Get
            Return _IntervalKeepAlive
        End Get
        Set(ByVal value As String)
            _IntervalKeepAlive = value
        End Set
    End Property

    Property IntervalThumbnailUpload() As String
        Get
            Return _IntervalThumbnailUpload
        End Get
        Set(ByVal value As String)
            _IntervalThumbnailUpload = value
        End Set
    End Property

    Property IntervalLicenseCheck() As String
        Get
            Return _IntervalLicenseCheck
        End Get
        Set(ByVal value As String)
            _IntervalLicenseCheck = value
        End Set
    End Property


    Property IsDebugging() As Boolean
        Get
            Return _IsDebugging
        End Get
        Set(ByVal value As Boolean)
            _IsDebugging = value
        End Set
    End Property


End Module
