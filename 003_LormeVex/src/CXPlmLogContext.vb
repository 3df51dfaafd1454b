''' <summary>
''' Values printed with every message through the log4net property xplm_context, as
''' "key=value" pairs joined by the configured ValueDelimiter. The values of a caller are
''' dropped when its method end is written.
''' </summary>
Friend Class CXPlmLogContext : Implements IXPlmLogContext
    Private ReadOnly _theLog As CXPlmLog
    Private ReadOnly _values As New Generic.Dictionary(Of String, CXPlmLogProperties)

    Friend Sub New(ByVal imLog As CXPlmLog)
        _theLog = imLog
        publish()
    End Sub

    Public Sub SetValue(imLogCaller As String, imKey As String, imValue As String) Implements IXPlmLogContext.SetValue
        SyncLock _values
            If Not _values.ContainsKey(imLogCaller) Then _values.Add(imLogCaller, New CXPlmLogProperties(_theLog))
            _values(imLogCaller)(imKey) = imValue
            publish()
        End SyncLock
    End Sub

    Public Sub RemoveValues(imLogCaller As String) Implements IXPlmLogContext.RemoveValues
        SyncLock _values
            If _values.Remove(imLogCaller) Then publish()
        End SyncLock
    End Sub

    Private Sub publish()
        Dim lText As String = ""
        For Each lProperties As CXPlmLogProperties In _values.Values
            lText = If(lText = "", lProperties.ToString(), lText & _theLog.Configuration.ValueDelimiter & lProperties.ToString())
        Next
        log4net.GlobalContext.Properties(CXPlmLog.constContextPropertyName) = lText
    End Sub
End Class
