Imports System.Web

''' <summary>
''' HTML log on one page whose data dumps are folded: each shows its first line, and a click
''' opens the whole dump. The page carries the provider's fold script.
''' </summary>
Friend Class HtmlCollapsibleLog
    Inherits HtmlSimplePageLog

    Protected Overrides ReadOnly Property OmitScripts As Boolean = False

    Protected Overrides Function FormatData(s As String) As String
        Dim lines As String() = s.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim head As String = If(lines.Length > 0, lines(0).Trim(), "")
        Return $"<div class=""collapsible"">{HttpUtility.HtmlEncode(head)} ({lines.Length} lines)</div><div class=""content""><pre>{HttpUtility.HtmlEncode(s)}</pre></div>"
    End Function
End Class
