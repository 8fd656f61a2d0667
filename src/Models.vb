' Maps a JSON settings object onto Block, whose schedule key holds a list of Schedule entries.
' Newtonsoft.Json attributes fix each key, so renaming a property leaves the JSON unchanged.
' Nearly every value is a string, so any parsing happens in calling code, and keys absent from the
' JSON keep the defaults.
Imports Newtonsoft.Json

Public Class Block
    <JsonProperty("enabled")>
    Property Enabled As String = ""
    ''' <summary>
    ''' Unlike the other string settings, this defaults to "none" rather than empty.
    ''' </summary>
    <JsonProperty("autostart")>
    Property Autostart As String = "none"
    <JsonProperty("type")>
    Property [Type] As String = ""
    <JsonProperty("timer")>
    Property Timer As String = ""
    <JsonProperty("startTime")>
    Property StartTime As String = ""
    <JsonProperty("pomodoroTime")>
    Property PomodoroTime As String = ""
    <JsonProperty("lock")>
    Property Lock As String = ""
    <JsonProperty("lockUnblock")>
    Property LockUnblock As String = ""
    <JsonProperty("restartUnblock")>
    Property RestartUnblock As String = ""
    <JsonProperty("break")>
    Property Break As String = ""
    <JsonProperty("password")>
    Property Password As String = ""
    <JsonProperty("randomTextLength")>
    Property RandomTextLength As String = ""
    <JsonProperty("window")>
    Property Window As String = ""
    <JsonProperty("users")>
    Property Users As String = ""
    ''' <summary>
    ''' The lists start empty, so callers can iterate them when the JSON omits these keys.
    ''' </summary>
    <JsonProperty("web")>
    Property Web As New List(Of String)
    <JsonProperty("exceptions")>
    Property Exceptions As New List(Of String)
    <JsonProperty("apps")>
    Property Apps As New List(Of String)
    <JsonProperty("schedule")>
    Property Schedule As New List(Of Schedule)
    <JsonProperty("customUsers")>
    Property CustomUsers As New List(Of String)
End Class
Public Class Schedule
    <JsonProperty("id")>
    Property Id As String = ""
    <JsonProperty("startTime")>
    Property StartTime As String = ""
    <JsonProperty("endTime")>
    Property EndTime As String = ""
    <JsonProperty("break")>
    Property [Break] As String = ""
End Class
