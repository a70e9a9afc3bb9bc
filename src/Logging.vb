Option Explicit On

Imports Microsoft.Win32
Imports System.Globalization

''' <summary>
''' Writes one log file per day under ApplicationData\Company\ProgramName and prunes files older
''' than LogDeleteThreshold days.
''' </summary>
Public Class Logging

    
#Region "Declarations"
    Private Const LogfileName As String = "Logfile "

    Private _logdeletethreshold As Integer = 15
    Private _Company As String
    Private _ProgramName As String
    Private _Version As String = "Unknown version number"
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new Logging object
    ''' </summary>
    ''' <param name="Company">The company name (used for the folder name for the log file).</param>
    ''' <param name="ProgramName">The program name (used for the name of the subfolder in the company folder for the log file).</param>
    ''' <param name="Version">The version number of the application.</param>
    ''' <remarks></remarks>
    Sub New(ByVal Company As String, ByVal ProgramName As String, ByVal Version As String)
        _Company = Company
        _ProgramName = ProgramName
        _Version = Version
    End Sub

#End Region

#Region "Property Procedures"

    ''' <summary>
    ''' The number of days' log files to keep before deleting old files.
    ''' Defaults to 15.
    ''' </summary>
    ''' <value>An Integer representing the number of days' log files to keep before deleting old files.</value>
    ''' <returns>An Integer representing the number of days' log files to keep before deleting old files.</returns>
    ''' <remarks></remarks>
    Property LogDeleteThreshold() As Integer
        Get
            Return _logdeletethreshold
        End Get
        Set(ByVal Value As Integer)
            ' Zero is accepted, and then every log file dated before today is deleted.
            If Value < 0 Then
                Throw New Exception("LogDeleteThreshold must be greater than 0.")
            End If
            _logdeletethreshold = Value
        End Set
    End Property

    ''' <summary>
    ''' The fully-qualified log folder name.
    ''' </summary>
    ''' <returns>A String representing the fully-qualified log folder name.</returns>
    ''' <remarks></remarks>
    Function LogFolder() As String
        ' The trailing backslash is required because LogFile appends the file name directly.
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\" + _Company + "\" + _ProgramName + "\"
    End Function

    ''' <summary>
    ''' The fully qualified log file name, with extension.
    ''' </summary>
    ''' <returns>A String representing the fully-qualified log file name, with extension.</returns>
    ''' <remarks></remarks>
    Function LogFile() As String
        ' Month and day are zero-padded, giving "Logfile yyyyMMdd", so string order matches date
        ' order. The name is recomputed on each call, so logging moves to a new file when the day
        ' changes.
        Return LogFolder() & LogfileName & Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00") & ".log"
    End Function

#End Region

#Region "Sub routines"

    ''' <summary>
    ''' Creates an entry in a specified event log.
    ''' </summary>
    ''' <param name="Entry">The text for the entry.</param>
    ''' <param name="AppName">The application name (source name) to use when writing to the event log.</param>
    ''' <param name="EventType">One of the event type values.</param>
    ''' <param name="LogName">The name of the log the source's entries are written to. Possible values include: Application, Security, System, or a custom event log.</param>
    ''' <remarks>Messages written with this sub routine will be displayed in the Event Viewer with an identifier. The built-in event types are:
    ''' <list type="bullet">
    ''' <item>Error</item>
    ''' <item>FailureAudit</item>
    ''' <item>Information</item>
    ''' <item>SuccessAudit</item>
    ''' <item>Warning</item>
    ''' </list>
    ''' </remarks>
    Function WriteToEventLog(ByVal Entry As String, ByVal AppName As String, ByVal EventType As EventLogEntryType, ByVal LogName As String) As Boolean
        Dim objEventLog As New EventLog()
        'Register the app as an event source if not already registered.
        Static IsInitialized As Boolean = False
        Try
            If Not IsInitialized Then
                IsInitialized = True
                If Not EventLog.SourceExists(AppName) Then
                    EventLog.CreateEventSource(AppName, LogName)
                    objEventLog.Source = AppName
                    'Set the overflow behaviour to Overwrite As Needed
                    objEventLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 7) 'Default retention value
                End If
            End If
            objEventLog.Source = AppName
            objEventLog.WriteEntry(Entry, EventType)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' LogMsg is passed ByRef but is never modified.
    ''' </summary>
    Sub LogMessageToFile(ByRef LogMsg As String)
        Try
            'Immediately exit if logging disabled (registry value NoLogFiles set to 1)
            Static CheckedRegistryForControlValue As Boolean = False
            Static NoLogFiles As Boolean = False
            ' The registry is read once per instance, so a changed NoLogFiles value takes effect
            ' only in a new instance. A value of "1" under any of the three keys disables logging.
            If CheckedRegistryForControlValue = False Then
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\ValneRio", "NoLogFiles", "0") = "1" Then NoLogFiles = True
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\ValneRio", "NoLogFiles", "0") = "1" Then NoLogFiles = True
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\ValneRio\" & _ProgramName, "NoLogFiles", "0") = "1" Then NoLogFiles = True
                CheckedRegistryForControlValue = True
            End If
            'Exit sub if NoLogFiles set to 1
            If NoLogFiles Then Exit Sub

            Dim s As String = LogFolder()
            Dim intFF As Integer
            ' Starts at the first call's time, so pruning runs on the first message and then at
            ' most once every 24 hours.
            Static NextDeleteDate As Date = Now
            If IO.Directory.Exists(s) = False Then
                IO.Directory.CreateDirectory(s)
            End If

            Static bIsFirstMessage As Boolean = True
            ' The initial value lies in the past, so the first message of each instance writes the
            ' header.
            Static LastLogDate As Date = New DateTime(2000, 1, 1)

            intFF = FreeFile()

            ' Append creates the file if it is missing. Shared access lets other processes read
            ' the log while it is open.
            FileOpen(intFF, LogFile, OpenMode.Append, OpenAccess.Default, OpenShare.Shared)

            'Log check '
            ' If it's a new day then log system information again '
            ' If it's the start of the app, then log system information '
            If LastLogDate <> DateAndTime.Today Then
                bIsFirstMessage = True
                LastLogDate = Today
            End If

            If bIsFirstMessage Then

                'Log an initial header to the log file, similar to MS Registration Monitoring

                Dim ci As CultureInfo = New CultureInfo(CultureInfo.CurrentCulture.Name)
                Dim tz As System.TimeZone = System.TimeZone.CurrentTimeZone
                PrintLine(intFF, "")
                PrintLine(intFF, "+-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------")
                PrintLine(intFF, "|   ")
                PrintLine(intFF, "|   Current time:              " & Now.ToString() & " (" & ci.DateTimeFormat.ShortDatePattern & " " & tz.StandardName & " " & tz.DaylightName & ") ")
                PrintLine(intFF, "|   Current time (UTC):        " & (DateTime.UtcNow.ToString()))
                PrintLine(intFF, "|   Computer name:             " & My.Computer.Name)
                PrintLine(intFF, "|   Operating system:          " & My.Computer.Info.OSFullName)
                PrintLine(intFF, "|   Total physical memory:     " & Format(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024, "0.00") & " MB")
                PrintLine(intFF, "|   Available physical memory: " & Format(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024, "0.00") & " MB")
                PrintLine(intFF, "|   Culture:                   " & ci.Name)
                PrintLine(intFF, "|   Company name:              " & _Company)
                PrintLine(intFF, "|   Product name:              " & _ProgramName)
                PrintLine(intFF, "|   Version:                   " & _Version)
                PrintLine(intFF, "|   Logfile name:              " & LogFile)
                PrintLine(intFF, "|   ")
                PrintLine(intFF, "+-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------")
                PrintLine(intFF, "")

            End If

            'Write the message
            PrintLine(intFF, Now & vbTab & LogMsg)

            FileClose(intFF)

            'Delete older log files
            Dim ThresholdFileName As String
            'Delete older log files — just once a day rather than every time (tomorrow!)
            If NextDeleteDate < Now Then
                NextDeleteDate = Now.AddDays(1)
                Dim d2 As Date = Now.AddDays(-_logdeletethreshold)
                ThresholdFileName = LogfileName & d2.Year & Format(d2.Month, "00") & Format(d2.Day, "00")
                ThresholdFileName = ThresholdFileName.ToLower

                For Each strFile As String In IO.Directory.GetFiles(s)
                    Dim compareFileName As String = IO.Path.GetFileNameWithoutExtension(strFile.ToLower)
                    'Check that the filename starts like a log file to ensure that only log files are automatically deleted
                    If compareFileName.StartsWith(LogfileName.ToLower) Then
                        ' Both names share the lower-cased prefix, so binary string order is date
                        ' order. With a threshold of 15, files older than 15 days are deleted and
                        ' the file dated exactly 15 days back is kept.
                        If compareFileName < ThresholdFileName Then
                            IO.File.Delete(strFile)
                        End If
                    End If
                Next

            End If

            If bIsFirstMessage Then
                bIsFirstMessage = False
            End If

        Catch ex As Exception
            ' An exception thrown here is not caught and reaches the caller.
            EventLog.WriteEntry(_ProgramName, "Failed to write to file " & LogFile() & ". Error returned = " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
#End Region

End Class
