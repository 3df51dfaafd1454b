#Region " *** Information ***"
' Version:		0.(Klopstock).840
' Last change:	Monday, January 18, 2016
' Name:			CXPlmLogLevels.vb
' Module:		FenraTraLog
' DLL:			LormeVex.dll
' Assembly:		LormeVex
' Type:			Xplane Logging
' Lib. dep.:	
' Purpose:		LormeVex.dll - Collection of levels of an FenraTraLog
#End Region

'''<summary>
''' CXPlmLog's collection of levels
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CXPlmLogLevels : Implements IXPlmLogLevels

#Region " *** Privates ***"
    ''' <summary>
    ''' Levels keyed by their log4net name; the properties below and Item look levels up here, and
    ''' GetEnumerator walks this dictionary.
    ''' </summary>
    Private _levelCollection As New Generic.Dictionary(Of String, CXPlmLogLevel)
    ''' <summary>
    ''' The same level instances keyed by their integer value, for GetByIntegerKey, so a lookup by
    ''' name or by value yields one shared object.
    ''' </summary>
    Private _comLevelCollection As New Generic.Dictionary(Of Integer, CXPlmLogLevel)

    ''' <summary>
    ''' Wraps a log4net level in a CXPlmLogLevel and stores it under both keys; Dictionary.Add
    ''' throws on a repeated key, so each added level needs a name and a value not used by any
    ''' earlier one.
    ''' </summary>
    Private Sub AddLevel(ByVal imLevel As log4net.Core.Level)
        Dim iLevel As New CXPlmLogLevel(imLevel.Value, imLevel.Name)

        _levelCollection.Add(imLevel.Name, iLevel)
        _comLevelCollection.Add(imLevel.Value, iLevel)

    End Sub

#End Region

#Region " *** Constructors ***"
    Friend Sub New()

        ' Initialize the collection
        AddLevel(log4net.Core.Level.Off)
        ' Info must be among these levels, because Item and GetByIntegerKey fall back to it for
        ' any key they cannot find.
        AddLevel(log4net.Core.Level.Emergency)
        AddLevel(log4net.Core.Level.Fatal)
        AddLevel(log4net.Core.Level.Alert)
        AddLevel(log4net.Core.Level.Critical)
        AddLevel(log4net.Core.Level.Severe)
        AddLevel(log4net.Core.Level.Error)
        AddLevel(log4net.Core.Level.Warn)
        AddLevel(log4net.Core.Level.Notice)
        AddLevel(log4net.Core.Level.Info)
        AddLevel(log4net.Core.Level.Debug)
        AddLevel(log4net.Core.Level.Finer)
        AddLevel(log4net.Core.Level.Finest)

        AddLevel(log4net.Core.Level.All)

    End Sub

#End Region

#Region " *** Implementation of interace methods "

    ''' <summary>
    ''' The enumerator comes from the name dictionary, so each item is a KeyValuePair of name and
    ''' level, not a bare CXPlmLogLevel.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IXPlmLogLevels.GetEnumerator
        Return _levelCollection.GetEnumerator
    End Function

    ''' <summary>
    ''' Never throws for a bad key: an unknown name, or Nothing, makes the dictionary throw, and the
    ''' catch returns Info instead. The default comparer is case-sensitive, so a name that differs
    ''' from the log4net name only in case also yields Info.
    ''' </summary>
    Public ReadOnly Property Item(ByVal imKey As String) As CXPlmLogLevel
        Get
            Dim iLevel As CXPlmLogLevel

            Try
                iLevel = _levelCollection.Item(imKey)
            Catch ex As Exception
                iLevel = Me.Info
            End Try

            Return iLevel

        End Get
    End Property

    ''' <summary>
    ''' Same fallback as Item but by level value: a value not among the added levels, such as one
    ''' between two of them, returns Info rather than the nearest level.
    ''' </summary>
    Friend Function GetByIntegerKey(ByVal imKey As Integer) As CXPlmLogLevel
        Dim iLevel As CXPlmLogLevel

        Try
            iLevel = _comLevelCollection.Item(imKey)
        Catch ex As Exception
            iLevel = Me.Info
        End Try

        Return iLevel

    End Function

#Region " * The Levels "
    ' Aliases are named as alias in xml-definitions
    ' (see also \design\FenraTraLogConfigSchema.jpg)

    Public ReadOnly Property Off() As CXPlmLogLevel Implements IXPlmLogLevels.Off
        Get
            ' Each level property reads the name dictionary with the log4net level's name, so it
            ' returns the same instance that Item and GetByIntegerKey return for that level.
            Return _levelCollection(log4net.Core.Level.Off.Name)
        End Get
    End Property

    Public ReadOnly Property Emergency() As CXPlmLogLevel Implements IXPlmLogLevels.Emergency
        Get
            Return _levelCollection(log4net.Core.Level.Emergency.Name)
        End Get
    End Property

    Public ReadOnly Property Fatal() As CXPlmLogLevel Implements IXPlmLogLevels.Fatal
        Get
            Return _levelCollection(log4net.Core.Level.Fatal.Name)
        End Get
    End Property

    Public ReadOnly Property Alert() As CXPlmLogLevel Implements IXPlmLogLevels.Alert
        Get
            Return _levelCollection(log4net.Core.Level.Alert.Name)
        End Get
    End Property

    Public ReadOnly Property Critical() As CXPlmLogLevel Implements IXPlmLogLevels.Critical
        Get
            Return _levelCollection(log4net.Core.Level.Critical.Name)
        End Get
    End Property

    Public ReadOnly Property Severe() As CXPlmLogLevel Implements IXPlmLogLevels.Severe
        Get
            Return _levelCollection(log4net.Core.Level.Severe.Name)
        End Get
    End Property

    ''' <summary>
    ''' Err and Error both read log4net's Error entry and return the same object.
    ''' </summary>
    Public ReadOnly Property Err() As CXPlmLogLevel Implements IXPlmLogLevels.Err
        Get
            Return _levelCollection(log4net.Core.Level.Error.Name)
        End Get
    End Property

    Public ReadOnly Property [Error]() As CXPlmLogLevel Implements IXPlmLogLevels.Error
        Get
            Return _levelCollection(log4net.Core.Level.Error.Name)
        End Get
    End Property

    Public ReadOnly Property Warn() As CXPlmLogLevel Implements IXPlmLogLevels.Warn
        Get
            Return _levelCollection(log4net.Core.Level.Warn.Name)
        End Get
    End Property

    Public ReadOnly Property Notice() As CXPlmLogLevel Implements IXPlmLogLevels.Notice
        Get
            Return _levelCollection(log4net.Core.Level.Notice.Name)
        End Get
    End Property

    Public ReadOnly Property Info() As CXPlmLogLevel Implements IXPlmLogLevels.Info
        Get
            Return _levelCollection(log4net.Core.Level.Info.Name)
        End Get
    End Property

    Public ReadOnly Property Debug() As CXPlmLogLevel Implements IXPlmLogLevels.Debug
        Get
            Return _levelCollection(log4net.Core.Level.Debug.Name)
        End Get
    End Property

    ''' <summary>
    ''' DebugFiner and DebugFinest read the entries stored from log4net's Finer and Finest levels.
    ''' </summary>
    Public ReadOnly Property DebugFiner() As CXPlmLogLevel Implements IXPlmLogLevels.DebugFiner
        Get
            Return _levelCollection(log4net.Core.Level.Finer.Name)
        End Get
    End Property

    Public ReadOnly Property DebugFinest() As CXPlmLogLevel Implements IXPlmLogLevels.DebugFinest
        Get
            Return _levelCollection(log4net.Core.Level.Finest.Name)
        End Get
    End Property

    Public ReadOnly Property All() As CXPlmLogLevel Implements IXPlmLogLevels.All
        Get
            Return _levelCollection(log4net.Core.Level.All.Name)
        End Get
    End Property
#End Region

#End Region     ' Implementation of interace methods

End Class
