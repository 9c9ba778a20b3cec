Namespace Monitoring

    ''' <summary>
    ''' Of these types, Raise treats only Debug and DebugInfo specially. Every other type is always
    ''' written.
    ''' </summary>
    Public Enum EventTypes
        Debug
        DebugInfo
        Info
        Infos
        Information
        Warning
        [Error]
        CriticalError
        Exception
        Exceptions
        Failure
        MethodFailed
        SecurityAudit
    End Enum

    ''' <summary>
    ''' Raise writes the code by its enum name, for example "MethodFailed", so renaming a member
    ''' changes the text in the log.
    ''' </summary>
    Public Enum EventCodes
        General
        Information
        ExceptionError
        MethodFailed
        GenericList
        UserManagement
        Membership
        MenuManagement
        MenuTranslationError
        MENU_SCRIPT_STARTED
        MENU_SCRIPT_ENDED
        MENU_SCRIPT_ABORTED
        ADImport
        ImportUsers
        DrataVia_Owner_Create
        DrataVia_Owner_Delete
    End Enum

    ''' <summary>
    ''' Writes each event as one line to the log file that the WFFramework.EventLog setting names
    ''' (DrataVia.Events.log beside the program by default). Debug events are written only when
    ''' WFFramework.EventLog.Debug is true.
    ''' </summary>
    Public Class Events
        ''' <summary>
        ''' A single lock shared by all callers, so that lines from concurrent threads of this
        ''' process are appended one at a time.
        ''' </summary>
        Private Shared _lock As New Object

        Public Shared ReadOnly Property LogFile() As String
            Get
                ' The setting is read on every call. A relative name is joined to the program's
                ' base directory, and an absolute path replaces it.
                Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Library.Settings.GetSetting("WFFramework.EventLog", "DrataVia.Events.log"))
            End Get
        End Property

        Public Shared Sub Raise(ByVal EventType As EventTypes, ByVal Source As String, ByVal Message As String, _
                                Optional ByVal EventCode As EventCodes = EventCodes.General, Optional ByVal Data As Object = Nothing)
            ' CBool accepts "true", "false" or a numeric string; any other setting text throws at
            ' this line.
            If (EventType = EventTypes.Debug OrElse EventType = EventTypes.DebugInfo) AndAlso _
               Not CBool(Library.Settings.GetSetting("WFFramework.EventLog.Debug", "false")) Then Return
            ' Five tab-separated fields, in this order: local time to the second, type name, code
            ' name, source and message.
            Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss}" & vbTab & "{1}" & vbTab & "{2}" & vbTab & "{3}" & vbTab & "{4}", Now, EventType, EventCode, Source, Message)
            ' Only an Exception in Data is written out, through its ToString, which includes the
            ' stack trace. Any other Data is ignored.
            If TypeOf Data Is Exception Then line &= Environment.NewLine & Data.ToString()
            SyncLock _lock
                IO.File.AppendAllText(LogFile, line & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

End Namespace
