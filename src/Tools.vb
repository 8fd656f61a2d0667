''' <summary>
''' Splits input on any of the given delimiter strings, keeping empty entries.
''' </summary>
Module Tools
    Public Function Split(input As String, ParamArray delimiter() As String) As String()
        Return input.Split(delimiter, StringSplitOptions.None)
    End Function
End Module
