''' <summary>
''' The levels with log4net's names and values, written out, for a log whose initialization
''' failed before CXPlmLogLevels could be made from log4net.
''' </summary>
Friend Class CXPlmLogLevelsHardCoded : Implements IXPlmLogLevels
    ''' <summary>
    ''' Keyed by the upper-case level name. Each property below reads one fixed key, so a key
    ''' missing from this table would make that property throw KeyNotFoundException.
    ''' </summary>
    Private ReadOnly _levels As New Generic.Dictionary(Of String, CXPlmLogLevel)

    Friend Sub New()
        ' The values fall in steps of 10000, from EMERGENCY at 120000 down to FINEST at 10000. OFF
        ' and ALL sit at the two Integer extremes, so every named level lies strictly between
        ' them.
        For Each lLevel As CXPlmLogLevel In {New CXPlmLogLevel(Integer.MaxValue, "OFF"), New CXPlmLogLevel(120000, "EMERGENCY"),
                New CXPlmLogLevel(110000, "FATAL"), New CXPlmLogLevel(100000, "ALERT"), New CXPlmLogLevel(90000, "CRITICAL"),
                New CXPlmLogLevel(80000, "SEVERE"), New CXPlmLogLevel(70000, "ERROR"), New CXPlmLogLevel(60000, "WARN"),
                New CXPlmLogLevel(50000, "NOTICE"), New CXPlmLogLevel(40000, "INFO"), New CXPlmLogLevel(30000, "DEBUG"),
                New CXPlmLogLevel(20000, "FINER"), New CXPlmLogLevel(10000, "FINEST"), New CXPlmLogLevel(Integer.MinValue, "ALL")}
            ' Dictionary.Add throws on a repeated key, so each name may appear only once in the
            ' list above.
            _levels.Add(lLevel.Name, lLevel)
        Next
    End Sub

    ''' <summary>
    ''' The entries are KeyValuePair(Of String, CXPlmLogLevel), not bare levels, so a caller must
    ''' read .Value to reach each level.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IXPlmLogLevels.GetEnumerator
        Return _levels.GetEnumerator
    End Function

    ''' <summary>
    ''' OFF is stored at Integer.MaxValue, above every other value in the table.
    ''' </summary>
    Public ReadOnly Property Off() As CXPlmLogLevel Implements IXPlmLogLevels.Off
        Get
            Return _levels("OFF")
        End Get
    End Property
    Public ReadOnly Property Emergency() As CXPlmLogLevel Implements IXPlmLogLevels.Emergency
        Get
            Return _levels("EMERGENCY")
        End Get
    End Property
    Public ReadOnly Property Fatal() As CXPlmLogLevel Implements IXPlmLogLevels.Fatal
        Get
            Return _levels("FATAL")
        End Get
    End Property
    Public ReadOnly Property Alert() As CXPlmLogLevel Implements IXPlmLogLevels.Alert
        Get
            Return _levels("ALERT")
        End Get
    End Property
    Public ReadOnly Property Critical() As CXPlmLogLevel Implements IXPlmLogLevels.Critical
        Get
            Return _levels("CRITICAL")
        End Get
    End Property
    Public ReadOnly Property Severe() As CXPlmLogLevel Implements IXPlmLogLevels.Severe
        Get
            Return _levels("SEVERE")
        End Get
    End Property
    ''' <summary>
    ''' Err and [Error] read the same "ERROR" entry, so both return the same object, at 70000.
    ''' </summary>
    Public ReadOnly Property Err() As CXPlmLogLevel Implements IXPlmLogLevels.Err
        Get
            Return _levels("ERROR")
        End Get
    End Property
    Public ReadOnly Property [Error]() As CXPlmLogLevel Implements IXPlmLogLevels.Error
        Get
            Return _levels("ERROR")
        End Get
    End Property
    Public ReadOnly Property Warn() As CXPlmLogLevel Implements IXPlmLogLevels.Warn
        Get
            Return _levels("WARN")
        End Get
    End Property
    Public ReadOnly Property Notice() As CXPlmLogLevel Implements IXPlmLogLevels.Notice
        Get
            Return _levels("NOTICE")
        End Get
    End Property
    Public ReadOnly Property Info() As CXPlmLogLevel Implements IXPlmLogLevels.Info
        Get
            Return _levels("INFO")
        End Get
    End Property
    Public ReadOnly Property Debug() As CXPlmLogLevel Implements IXPlmLogLevels.Debug
        Get
            Return _levels("DEBUG")
        End Get
    End Property
    ''' <summary>
    ''' The property name differs from the key: DebugFiner reads "FINER" (20000).
    ''' </summary>
    Public ReadOnly Property DebugFiner() As CXPlmLogLevel Implements IXPlmLogLevels.DebugFiner
        Get
            Return _levels("FINER")
        End Get
    End Property
    ''' <summary>
    ''' DebugFinest reads "FINEST" (10000), the lowest named level above ALL.
    ''' </summary>
    Public ReadOnly Property DebugFinest() As CXPlmLogLevel Implements IXPlmLogLevels.DebugFinest
        Get
            Return _levels("FINEST")
        End Get
    End Property
    ''' <summary>
    ''' ALL is stored at Integer.MinValue, below every other value in the table.
    ''' </summary>
    Public ReadOnly Property All() As CXPlmLogLevel Implements IXPlmLogLevels.All
        Get
            Return _levels("ALL")
        End Get
    End Property
End Class
