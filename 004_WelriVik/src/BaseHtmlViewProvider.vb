Imports System.Text.RegularExpressions

Friend MustInherit Class BaseHtmlViewProvider
    Private m_file As String
    Private m_title As String
    Private m_version As String
    Private m_logLevel As Integer
    Private m_headerBlock As String
    ''' <summary>
    ''' Matches script or noscript tags, or any tag whose text holds "javascript:" or an on-handler
    ''' such as " onerror=", ignoring case; so "&lt;img src=x onerror=go()&gt;" matches but
    ''' "&lt;b&gt;bold&lt;/b&gt;" does not.
    ''' </summary>
    Private Shared ReadOnly m_patternForScriptInjection As Regex = New Regex("<script|<noscript|<\w[^><]*(javascript:|\son\w+\s*=)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Only the "HtmlViewProviderVersion" field decides the type: "v1" or "V1" gives
    ''' HtmlViewProvider1, while "v2", an empty value, any other value or a Nothing pInput gives
    ''' HtmlViewProvider2. The other arguments are not applied here, so callers still need Init.
    ''' </summary>
    Public Shared Function Create(file As String, title As String, level As Integer, version As String, pInput As XPlmComDataTypes.IFieldCollection) As BaseHtmlViewProvider
        If pInput IsNot Nothing Then
            Dim provider As String = pInput.getItemByName2("HtmlViewProviderVersion")
            If Not String.IsNullOrEmpty(provider) Then
                If "v1".Equals(provider, StringComparison.InvariantCultureIgnoreCase) Then
                    Return New HtmlViewProvider1
                End If
                If "v2".Equals(provider, StringComparison.InvariantCultureIgnoreCase) Then
                    Return New HtmlViewProvider2
                End If
            End If
        End If
        Return New HtmlViewProvider2
    End Function

    ''' <summary>
    ''' The fields are set before CreateHeaderBlock runs, so an override can read File, Title,
    ''' LogLevel and Version while building the header.
    ''' </summary>
    Public Sub Init(_file As String, _title As String, _level As Integer, _version As String)
        m_file = _file
        m_title = _title
        m_version = _version
        m_logLevel = _level
        m_headerBlock = CreateHeaderBlock()
    End Sub

    Protected MustOverride Function CreateHeaderBlock() As String
    ReadOnly Property File() As String
        Get
            Return m_file
        End Get
    End Property

    ReadOnly Property LogLevel() As Integer
        Get
            Return m_logLevel
        End Get
    End Property

    ReadOnly Property Title() As String
        Get
            Return m_title
        End Get
    End Property

    ReadOnly Property Version() As String
        Get
            Return m_version
        End Get
    End Property

    Property PageName() As String = "page"
    ''' <summary>
    ''' Set when the instance is constructed, not when Init runs.
    ''' </summary>
    ReadOnly Property StartDate() As Date = Now
    Property PageNumber() As Integer = 1
    Property OmitScripts() As Boolean = True
    ''' <summary>
    ''' Stays Nothing until Init has run.
    ''' </summary>
    Protected ReadOnly Property HeaderBlock As String
        Get
            Return m_headerBlock
        End Get
    End Property

    Public MustOverride Function GetHeaderBlock() As String
    Public MustOverride Function CloseDataSection() As String
    Public MustOverride Function GetNextPageFileName() As String
    Public MustOverride Function AddPrevNextLinks(nextFile As String, reCreate As Boolean) As String
    Public MustOverride Function AddFooter() As String
    Public MustOverride Function CloseDocument() As String
    Public MustOverride Function GetDataRow(tag As String, level As Integer, direction As String, msg As String, msgType As String, currMethod As String, delta As TimeSpan) As String
    ''' <summary>
    ''' Encodes the whole message only when the pattern matches and otherwise returns it unchanged,
    ''' so harmless markup reaches the page as HTML. A Nothing msg makes IsMatch throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Shared Function SecurityInputCheck(msg As String) As String
        If m_patternForScriptInjection.IsMatch(msg) Then
            Return System.Web.HttpUtility.HtmlEncode(msg)
        End If
        Return msg
    End Function

End Class
