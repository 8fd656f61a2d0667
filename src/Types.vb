Imports Newtonsoft.Json
''' <summary>
''' Holds the options stored under "settings", all as strings, including yes/no values; Json.NET
''' matches each property by its JsonProperty name, so renaming a Visual Basic property keeps the
''' stored key, while editing the attribute text changes the key that is read and written.
''' </summary>
Public Class SubSettings
    <JsonProperty("show24hour")>
    Public Property Show24Hour As String = ""
    <JsonProperty("weekStart")>
    Public Property WeekStart As String = ""
    <JsonProperty("theme")>
    Public Property Theme As String = ""
    <JsonProperty("closeToTray")>
    Public Property CloseToTray As String = ""
    <JsonProperty("openStartup")>
    Public Property OpenStartup As String = ""
    <JsonProperty("showExtensionWarning")>
    Public Property ShowExtensionWarning As String = ""
    ''' <summary>
    ''' The initializers act as fallbacks: Json.NET builds the object with its default constructor
    ''' and sets only the keys found in the JSON, so a missing "blockAllowance" stays "false", while
    ''' keys whose default is empty stay "".
    ''' </summary>
    <JsonProperty("blockAllowance")>
    Public Property BlockAllowance As String = "false"
    <JsonProperty("showNoLockSet")>
    Public Property ShowNoLockSet As String = "true"
    <JsonProperty("showNoSchedule")>
    Public Property ShowNoSchedule As String = "true"
    <JsonProperty("showAutostart")>
    Public Property ShowAutostart As String = "true"
    <JsonProperty("showEditBreakSchedule")>
    Public Property ShowEditBreakSchedule As String = "true"
    <JsonProperty("openStartupTray")>
    Public Property OpenStartupTray As String = "true"
    <JsonProperty("notifyDone")>
    Public Property NotifyDone As String = ""
    <JsonProperty("notifyStart")>
    Public Property NotifyStart As String = ""
    <JsonProperty("notifyEnd")>
    Public Property NotifyEnd As String = ""
    <JsonProperty("notifyBreak")>
    Public Property NotifyBreak As String = ""
    <JsonProperty("notifyAllowance")>
    Public Property NotifyAllowance As String = ""
    <JsonProperty("notifyBlock")>
    Public Property NotifyBlock As String = ""
    <JsonProperty("notifyWarning")>
    Public Property NotifyWarning As String = ""
    <JsonProperty("notifyWarningPeriod")>
    Public Property NotifyWarningPeriod As String = ""
    <JsonProperty("notifyWarningAllowance")>
    Public Property NotifyWarningAllowance As String = ""
    <JsonProperty("notifyAllowancePeriod")>
    Public Property NotifyAllowancePeriod As String = ""
    <JsonProperty("notifyIntense")>
    Public Property NotifyIntense As String = "false"
    <JsonProperty("notifyDoneRange")>
    Public Property NotifyDoneRange As String = "true"
    <JsonProperty("notifyDoneDelay")>
    Public Property NotifyDoneDelay As String = "true"
    <JsonProperty("notifyDelayStart")>
    Public Property NotifyDelayStart As String = "true"
    <JsonProperty("notifyBreakEnd")>
    Public Property NotifyBreakEnd As String = "true"
    <JsonProperty("notifyAutostart")>
    Public Property NotifyAutostart As String = "false"
    <JsonProperty("notifyWarningAutostart")>
    Public Property NotifyWarningAutostart As String = "true"
    ''' <summary>
    ''' Unlike its neighbours, this default is a number held as text, so callers must parse "2"
    ''' themselves; nothing here rejects a non-numeric stored value.
    ''' </summary>
    <JsonProperty("notifyWarningAutostartPeriod")>
    Public Property NotifyWarningAutostartPeriod As String = "2"
    <JsonProperty("blockMode")>
    Public Property BlockMode As String = ""
    <JsonProperty("frozenTurkeyMode")>
    Public Property FrozenTurkeyMode As String = ""
    <JsonProperty("blockCharity")>
    Public Property BlockCharity As String = ""
    <JsonProperty("blockUnsupported")>
    Public Property BlockUnsupported As String = ""
    <JsonProperty("blockInstaller")>
    Public Property BlockInstaller As String = ""
    <JsonProperty("blockTaskManager")>
    Public Property BlockTaskManager As String = ""
    <JsonProperty("blockTaskManagerChrome")>
    Public Property BlockTaskManagerChrome As String = ""
    <JsonProperty("blockTimeChange")>
    Public Property BlockTimeChange As String = ""
    <JsonProperty("blockUserChange")>
    Public Property BlockUserChange As String = "false"
    <JsonProperty("blockEmbedded")>
    Public Property BlockEmbedded As String = ""
    <JsonProperty("blockInactive")>
    Public Property BlockInactive As String = ""
    <JsonProperty("forceAllowFile")>
    Public Property ForceAllowFile As String = ""
    <JsonProperty("extensionGracePeriod")>
    Public Property ExtensionGracePeriod As String = ""
    ''' <summary>
    ''' Stored as a plain string like every other field, so it is written and read back exactly as
    ''' given.
    ''' </summary>
    <JsonProperty("password")>
    Public Property Password As String = ""
    <JsonProperty("passwordStrict")>
    Public Property PasswordStrict As String = ""
    <JsonProperty("statsEnabled")>
    Public Property StatsEnabled As String = ""
    <JsonProperty("statsEnabledIncognito")>
    Public Property StatsEnabledIncognito As String = ""
    <JsonProperty("statsStrict")>
    Public Property StatsStrict As String = ""
End Class

''' <summary>
''' Holds the values under "additional"; every string defaults to empty except ScheduleShowAll, and
''' the two lists start empty rather than Nothing.
''' </summary>
Public Class Additional
    <JsonProperty("paused")>
    Public Property Paused As String = ""
    <JsonProperty("proStatus")>
    Public Property ProStatus As String = ""
    <JsonProperty("trialEnd")>
    Public Property TrialEnd As String = ""
    <JsonProperty("updateAvailable")>
    Public Property UpdateAvailable As String = ""
    <JsonProperty("browserList")>
    Public Property BrowserList As String = ""
    <JsonProperty("forceExtensionInstall")>
    Public Property ForceExtensionInstall As String = ""
    <JsonProperty("scheduleShowAll")>
    Public Property ScheduleShowAll As String = "false"
    ''' <summary>
    ''' Under Json.NET's default object creation handling, an existing list is reused and the items
    ''' read are appended to it, so deserializing into a fresh instance leaves only the JSON's
    ''' items.
    ''' </summary>
    <JsonProperty("win10")>
    Public Property Win10 As New List(Of String)
    <JsonProperty("users")>
    Public Property Users As New List(Of String)
End Class

''' <summary>
''' Root shape of the settings JSON, with the keys "blocks", "settings" and "additional"; each
''' member is created up front, so a document that lacks one of these keys still yields a usable,
''' non-Nothing member.
''' </summary>
Public Class Settings
    ''' <summary>
    ''' Each member of the "blocks" JSON object becomes one entry keyed by its property name; the
    ''' dictionary uses the default case-sensitive string comparison, so keys that differ only in
    ''' case become separate entries.
    ''' </summary>
    <JsonProperty("blocks")>
    Public Property Blocks As New Dictionary(Of String, Block)
    ''' <summary>
    ''' Json.NET fills this pre-created instance in place, so any option absent from the JSON keeps
    ''' its SubSettings default.
    ''' </summary>
    <JsonProperty("settings")>
    Public Property Settings As New SubSettings
    <JsonProperty("additional")>
    Public Property Additional As New Additional
End Class
