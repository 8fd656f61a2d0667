Imports Newtonsoft.Json

''' <summary>
''' ブロックリストの操作情報を表すクラス
''' </summary>
Public Class BlockInfo

    ''' <summary>
    ''' Allowanceの値
    ''' </summary>
    <JsonProperty("allowance")>
    Public Property Allowance As String = ""

    ''' <summary>
    ''' AllowanceRemainingの値
    ''' </summary>
    <JsonProperty("allowanceRemaining")>
    Public Property AllowanceRemaining As String = ""

    ''' <summary>
    ''' PomodoroPeriodRemainingの値
    ''' </summary>
    <JsonProperty("pomodoroPeriodRemaining")>
    Public Property PomodoroPeriodRemaining As String = ""

    ''' <summary>
    ''' PomodoroPeriodStateの値
    ''' </summary>
    <JsonProperty("pomodoroPeriodState")>
    Public Property PomodoroPeriodState As String = ""

    ''' <summary>
    ''' Lockの値
    ''' </summary>
    <JsonProperty("lock")>
    Public Property Lock As String = ""

    ''' <summary>
    ''' パスワード
    ''' </summary>
    <JsonProperty("password")>
    Public Property Password As String = ""

    ''' <summary>
    ''' ランダムテキスト文字数
    ''' </summary>
    <JsonProperty("randomTextLength")>
    Public Property RandomTextLength As String = ""

    ''' <summary>
    ''' ブロックリスト
    ''' </summary>
    <JsonProperty("blockList")>
    Public Property BlockList As New List(Of String)

    ''' <summary>
    ''' 例外リスト
    ''' </summary>
    <JsonProperty("exceptionList")>
    Public Property ExceptionList As New List(Of String)

    ''' <summary>
    ''' タイトルリスト
    ''' </summary>
    <JsonProperty("titleList")>
    Public Property TitleList As New List(Of String)

    ''' <summary>
    ''' 猶予中Url　データベース保存時のBlocksID格納用変数
    ''' </summary>
    <JsonProperty("allowanceUrlList")>
    Public Property AllowanceUrlList As New List(Of String)

    ''' <summary>
    ''' '猶予時タイトル　データベース保存時のtitleID格納用変数
    ''' </summary>
    <JsonProperty("allowanceTitleList")>
    Public Property AllowanceTitleList As New List(Of String)

End Class

''' <summary>
''' Blocks maps each entry's key to its BlockInfo and is written as the JSON "blocks" object. In
''' BlockInfo every value, times and lengths included, is kept as a string, so callers must
''' parse them and handle the empty string. When a key is absent from the JSON, its property
''' keeps the initial value: an empty string, or a new empty list rather than Nothing.
''' </summary>
Public Class BlockListInfo
    ''' <summary>
    ''' ブロックリスト
    ''' </summary>
    <JsonProperty("blocks")>
    Public Property Blocks As New Dictionary(Of String, BlockInfo)()
End Class
