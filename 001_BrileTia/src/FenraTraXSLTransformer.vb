Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Diagnostics
Imports Saxon.Api


''' <summary>
''' This class is used to compile/cache XSL
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class FenraTraXSLTransformer


    ''' <summary>
    ''' Returns the version of the XSL processor.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function XSLProcessorVersion() As String

        Try

            ' A new Processor is created on each call just to read this value.
            Return New Processor().ProductVersion
        Catch ex As System.Exception
            Throw ex
        End Try


    End Function


    ''' <summary>
    ''' Returns the name of the XSL processor.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function XSLProcessorName() As String
        Try
            Return New Processor().ProductTitle
        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Construction with buffered XSL file
    ''' </summary>
    ''' <param name="aXSLFullPath">Fully qualified path to the XSL used for transforming</param>
    ''' <param name="aRecompile">True for forcing internal recompiling of the XSL in case of changes on the file. 0 and NULL disables the recompiling</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aXSLFullPath As String, ByVal aRecompile As Boolean)
        'Copy input parameter
        If String.IsNullOrEmpty(aXSLFullPath) Then
            ' Only null or empty is rejected here. A file that does not exist fails in
            ' createTransformer.
            Throw New Exception(Reflection.MethodInfo.GetCurrentMethod.ToString & " : aXSLFullPath is NULL or empty")
        End If
        m_XSLFullPath = aXSLFullPath
        m_Extern = True
        ' createTransformer reads m_XSLFullPath, so the path must be assigned first.
        m_XSL = createTransformer()
        m_modifiedDate = File.GetLastWriteTime(aXSLFullPath)

        'XSL is compiled and buffered?
        m_Recompile = aRecompile


    End Sub

    ''' <summary>
    ''' Construction with XSLScript Stream
    ''' </summary>
    ''' <param name="aXSLKey">Fully qualified path to the XSL used for transforming</param>
    ''' <param name="aXSLStream"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aXSLKey As String, ByVal aXSLStream As StringReader)
        'Copy input parameter
        If String.IsNullOrEmpty(aXSLKey) Then
            Throw New Exception(Reflection.MethodInfo.GetCurrentMethod.ToString & " : aXSLKey is NULL or empty")
        End If

        If (aXSLStream Is Nothing) Then
            Throw New Exception(Reflection.MethodInfo.GetCurrentMethod.ToString & " : aXSLStream is NULL")
        End If

        m_XSLFullPath = aXSLKey
        m_Extern = False
        m_XSL = createTransformer(aXSLStream)
        ' Text-compiled stylesheets have no file to watch. They get the current time, and with
        ' m_Extern False they are never recompiled.
        m_modifiedDate = Now
        m_Recompile = False

    End Sub

    ''' <summary>
    ''' Gets or Sets fully qualified path to the XSL used for transforming
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XSLFullPath() As String
        Get
            Return m_XSLFullPath
        End Get

        Set(ByVal value As String)
            ' Later change checks and recompiles use the new path, compared against the date of
            ' the previous file.
            m_XSLFullPath = value
        End Set
    End Property
    Private m_XSLFullPath As String = ""

    ''' <summary>
    '''  Gets or sets the Modified date of the file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModifiedDate() As DateTime
        Get
            Return m_modifiedDate
        End Get

        Set(ByVal value As DateTime)
            ' When Recompile is True, a value that differs from the file's write time causes a
            ' recompile on the next XSL access.
            m_modifiedDate = value
        End Set
    End Property
    Private m_modifiedDate As DateTime = New DateTime

    ''' <summary>
    ''' Gets or Sets bufferd XSL.
    ''' it will be automatically updated after accessing XSL property if XSL file has been changed .
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XSL() As Saxon.Api.XsltTransformer
        Get
            Return getTransformer()
        End Get

        Set(ByVal value As Saxon.Api.XsltTransformer)
            ' A transformer assigned here is returned as is. When Recompile is True it can be
            ' replaced on the next access if the file's write time differs from ModifiedDate.
            m_XSL = value
        End Set
    End Property
    Private m_XSL As Saxon.Api.XsltTransformer = Nothing

    ''' <summary>
    ''' Gets or sets whether or not automatic XSL updating is to be used.
    ''' Special in case of detected changes on the XSL source file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Recompile() As Boolean
        Get
            Return m_Recompile
        End Get

        Set(ByVal value As Boolean)
            m_Recompile = value
        End Set
    End Property
    Private m_Recompile As Boolean = False


    Private m_TransformationTime As Long

    ''' <summary>
    ''' Returns last time for transformation, in [ms].
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Transformationtime() As Long
        Get
            Return m_TransformationTime
        End Get
    End Property

    Private m_AccessTime As Long

    ''' <summary>
    ''' Returns last access [ms].
    ''' Only ms-Precision  in [ms].
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property GetTime() As Long
        Get
            Return m_AccessTime
        End Get
    End Property

    Private m_Extern As Boolean

    Public ReadOnly Property isExtern() As Boolean
        Get
            Return m_Extern
        End Get
    End Property

    Public ReadOnly Property isIntern() As Boolean
        Get
            Return Not m_Extern
        End Get
    End Property
    ''' <summary>
    ''' Returns current XSLTransformer.
    ''' Checks if the XSLT file has been modifed and the buffered if necessary
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getTransformer() As Saxon.Api.XsltTransformer
        Try
            Dim Timer As New System.Diagnostics.Stopwatch

            Timer.Reset()
            Timer.Start()

            If (m_Extern = True) Then
                Dim newModifiedDate As DateTime = File.GetLastWriteTime(m_XSLFullPath)
                If (m_modifiedDate <> newModifiedDate And m_Recompile = True) Then
                    ' Update XSLT file
                    Dim newTransformer As Saxon.Api.XsltTransformer = createTransformer()

                    ' Save new XLS and new modified date
                    m_modifiedDate = newModifiedDate
                    m_XSL = newTransformer
                End If
            End If

            Timer.Stop()
            ' This is a duration, not a timestamp. It covers the change check plus any recompile
            ' done during this access.
            m_AccessTime = Timer.ElapsedMilliseconds

            Return m_XSL
        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Compiles XSL file (*.xsl) to StyleSheet transformation. Perform a deep query from XML to XHTML
    ''' </summary>
    ''' <returns>Returns the compiled transformer</returns>
    ''' <remarks></remarks>
    Private Function createTransformer() As Saxon.Api.XsltTransformer
        Dim Errors As New ArrayList
        Dim Timer As New System.Diagnostics.Stopwatch
        Try

            Timer.Reset()
            Timer.Start()

            'Open file
            Using stylesheet As New StreamReader(m_XSLFullPath)
                '   Create compiler
                Dim compiler As XsltCompiler = (New Processor).NewXsltCompiler()

                Dim DirectoryName As String = System.IO.Path.GetDirectoryName(m_XSLFullPath)

                ' The trailing backslash makes the folder the base, so relative includes and
                ' imports resolve next to the stylesheet. For example, C:\xsl\main.xsl gives base
                ' C:\xsl\.
                compiler.BaseUri = New Uri(DirectoryName & "\")
                compiler.ErrorList = Errors

                '   Compile the stylesheet
                Dim transformer As XsltTransformer = compiler.Compile(stylesheet).Load()
                Timer.Stop()
                ' This holds the compile time, despite the property name. It is set only when a
                ' compile succeeds, so a failed compile leaves the previous value.
                m_TransformationTime = Timer.ElapsedMilliseconds


                Return transformer
            End Using

        Catch ex As FileNotFoundException
            ' A missing file is passed on as FileNotFoundException instead of being wrapped, so
            ' callers can catch it by type.
            Throw ex
        Catch ex As System.Exception

            ' The compiler's messages are joined with newlines, and the original exception is kept
            ' as the inner one. If the list is empty, the message stays Nothing and the default
            ' exception text is used.
            Dim ErrorToString As String = Nothing
            Dim item As Object
            For Each item In Errors
                If (String.IsNullOrEmpty(ErrorToString)) Then
                    ErrorToString = item.ToString
                Else
                    ErrorToString = ErrorToString & vbNewLine & item.ToString
                End If
            Next item

            Throw New Exception(ErrorToString, ex)

        End Try
    End Function
    ''' <summary>
    ''' Compiles XSL-Stream() from buffer to SyleSheet Transformation. 
    ''' Perform a process from XML to XHTML
    ''' </summary>
    ''' <param name="aXSLStream"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function createTransformer(ByVal aXSLStream As StringReader) As Saxon.Api.XsltTransformer
        Dim Errors As New ArrayList
        Dim Timer As New System.Diagnostics.Stopwatch
        Try

            Timer.Reset()
            Timer.Start()

            '   Create compiler
            Dim compiler As XsltCompiler = (New Processor).NewXsltCompiler()
            ' Unlike the file overload, no BaseUri is set here.
            compiler.ErrorList = Errors

            '   Compile the stylesheet
            Dim transformer As XsltTransformer = compiler.Compile(aXSLStream).Load()
            Timer.Stop()
            m_TransformationTime = Timer.ElapsedMilliseconds


            Return transformer

        Catch ex As FileNotFoundException
            Throw ex
        Catch ex As System.Exception

            Dim ErrorToString As String = Nothing
            Dim item As Object
            For Each item In Errors
                If (String.IsNullOrEmpty(ErrorToString)) Then
                    ErrorToString = item.ToString
                Else
                    ErrorToString = ErrorToString & vbNewLine & item.ToString
                End If
            Next item

            Throw New Exception(ErrorToString, ex)

        End Try
    End Function

End Class
