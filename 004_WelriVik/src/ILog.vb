''' <summary>
''' Declares the logging contracts as chains of interfaces. In each chain, every interface inherits
''' the one before it and adds a few members, so a caller typed against the newest version can still
''' reach every older member. ILogWrapper and its successors keep the tag and the per-severity
''' levels as properties and expose a LogManager, so their write calls take only a message and an
''' optional object. ILogManager and ILog instead take the tag and the level on every call. Members
''' marked Obsolete name their replacement further down the same chain.
''' </summary>
Public Interface ILogWrapper
    Inherits IDisposable

    ''' <summary>
    ''' The wrapper keeps one level per severity as state. Callers set these once, and the Write
    ''' methods below carry no level argument.
    ''' </summary>
    Property InfoLevel As Integer
    Property WarningLevel As Integer
    Property ErrorLevel As Integer
    Property Tag As String
    ReadOnly Property LogManager As LogManager
    ''' <summary>
    ''' pDisp defaults to Nothing, so a plain message call needs only the string. The same optional
    ''' object appears on every write method of the wrapper chain.
    ''' </summary>
    Sub WriteInfo(msg As String, Optional pDisp As Object = Nothing)
    Sub WriteWarning(msg As String, Optional pDisp As Object = Nothing)
    Sub WriteError(msg As String, Optional pDisp As Object = Nothing)
    ''' <summary>
    ''' Takes the same untyped pData as ILogManager.Create, but returns nothing, so the wrapper
    ''' reports no success or failure here.
    ''' </summary>
    Sub Create(pData As Object)
    Sub Close()
    ''' <summary>
    ''' Leave takes no name, so nothing in the signature ties it to a particular Enter. Matching
    ''' each Enter with a Leave depends on the order of the caller's calls.
    ''' </summary>
    Sub Enter(name As String)
    Sub Leave()
End Interface

''' <summary>
''' Adds only read-only state flags. Nothing in the signatures lets a caller set them, so they
''' reflect whatever the implementation decides.
''' </summary>
Public Interface ILogWrapper2
    Inherits ILogWrapper

    ReadOnly Property IsRunning As Boolean
    ReadOnly Property IsInitialized As Boolean
End Interface

Public Interface ILogWrapper3
    Inherits ILogWrapper2

    Property DebugLevel As Integer
    ''' <summary>
    ''' Declared Shadows, so for a caller typed as ILogWrapper3 this member hides any inherited
    ''' member of the same name. It keeps the same optional pDisp shape as the other write methods.
    ''' </summary>
    Shadows Sub WriteDebug(msg As String, Optional pDisp As Object = Nothing)
End Interface

Public Interface ILogWrapper4
    Inherits ILogWrapper3

    ''' <summary>
    ''' These three names also appear on ILogManager4 and on ILog, so code moving between the
    ''' wrapper and the manager finds the same property names.
    ''' </summary>
    Property Enabled As Boolean
    Property LogLevel As Integer
    Property LogFile As String
End Interface

Public Interface ILogWrapper5
    Inherits ILogWrapper4

    ''' <summary>
    ''' A level kept apart from InfoLevel, WarningLevel and ErrorLevel, intended for the Enter and
    ''' Leave calls.
    ''' </summary>
    Property EnterLeaveLevel As Integer
End Interface

''' <summary>
''' Unlike the wrapper, every call here carries its own tag and level, so the manager keeps no
''' per-caller state in these signatures.
''' </summary>
Public Interface ILogManager
    Inherits IDisposable

    Sub RegisterName(key As String, name As String)

    ' Use ILogManager5.Create2 instead
    <Obsolete("Use ILogManager5.Create2 instead.")>
    Function Create(pData As Object) As Boolean
    Sub Close()

    Sub WriteFormatFile(tag As String, level As Integer, format As String, file As String)
    Sub Enter(tag As String, level As Integer, name As String)
    Sub Leave(tag As String, level As Integer)
    Sub WriteError(tag As String, level As Integer, s As String)
    ''' <summary>
    ''' The numeric suffix of each Format method counts the arguments that follow the format string,
    ''' from one to three per value type.
    ''' </summary>
    Sub WriteErrorFormatString1(tag As String, level As Integer, format As String, s As String)
    Sub WriteErrorFormatString2(tag As String, level As Integer, format As String, s0 As String, s1 As String)
    Sub WriteErrorFormatString3(tag As String, level As Integer, format As String, s0 As String, s1 As String, s2 As String)

    Sub WriteWarning(tag As String, level As Integer, s As String)
    Sub WriteWarningFormatString1(tag As String, level As Integer, format As String, s As String)
    Sub WriteWarningFormatString2(tag As String, level As Integer, format As String, s0 As String, s1 As String)
    Sub WriteWarningFormatString3(tag As String, level As Integer, format As String, s0 As String, s1 As String, s2 As String)

    Sub WriteInfo(tag As String, level As Integer, s As String)
    Sub WriteFormatString1(tag As String, level As Integer, format As String, s As String)
    Sub WriteFormatString2(tag As String, level As Integer, format As String, s0 As String, s1 As String)
    Sub WriteFormatString3(tag As String, level As Integer, format As String, s0 As String, s1 As String, s2 As String)

    Sub WriteFormatDouble1(tag As String, level As Integer, format As String, d As Double)
    Sub WriteFormatDouble2(tag As String, level As Integer, format As String, d0 As Double, d1 As Double)
    Sub WriteFormatDouble3(tag As String, level As Integer, format As String, d0 As Double, d1 As Double, d2 As Double)

    Sub WriteFormatBool1(tag As String, level As Integer, format As String, b As Boolean)
    Sub WriteFormatBool2(tag As String, level As Integer, format As String, b0 As Boolean, b1 As Boolean)
    Sub WriteFormatBool3(tag As String, level As Integer, format As String, b0 As Boolean, b1 As Boolean, b2 As Boolean)

    Sub WriteFormatInt1(tag As String, level As Integer, format As String, i As Integer)
    Sub WriteFormatInt2(tag As String, level As Integer, format As String, i0 As Integer, i1 As Integer)
    Sub WriteFormatInt3(tag As String, level As Integer, format As String, i0 As Integer, i1 As Integer, i2 As Integer)

    Sub WriteFormatLong1(tag As String, level As Integer, format As String, l As Long)
    Sub WriteFormatLong2(tag As String, level As Integer, format As String, l0 As Long, l1 As Long)
    Sub WriteFormatLong3(tag As String, level As Integer, format As String, l0 As Long, l1 As Long, l2 As Long)

    ''' <summary>
    ''' The Variant forms take Object arguments, so any value can be passed to them. The typed forms
    ''' fix the argument type at compile time.
    ''' </summary>
    Sub WriteFormatVariant1(tag As String, level As Integer, format As String, o As Object)
    Sub WriteFormatVariant2(tag As String, level As Integer, format As String, o0 As Object, o1 As Object)
    Sub WriteFormatVariant3(tag As String, level As Integer, format As String, o0 As Object, o1 As Object, o2 As Object)

    ''' <summary>
    ''' Takes exactly one argument of each value type, in the fixed order String, Double, Boolean,
    ''' Integer, Long, Object.
    ''' </summary>
    Sub WriteFormatMulti(tag As String, level As Integer, format As String, s0 As String, d1 As Double, b2 As Boolean, i3 As Integer, l4 As Long, o5 As Object)

    ''' <summary>
    ''' Returns Object, so the caller must cast the result to whatever shape the implementation
    ''' returns.
    ''' </summary>
    Function GetLastErrors() As Object

    ''' <summary>
    ''' pObj is typed Object, so nothing at compile time checks that it is the structured type the
    ''' method name refers to.
    ''' </summary>
    Sub WriteField(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteFieldCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteFieldCollectionTable(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteStructure(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteStructureCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteTable(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteTableCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteParameterList(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    ''' <summary>
    ''' Only the document writer takes a depth, because documents are the one type here that carries
    ''' nested child documents.
    ''' </summary>
    Sub WriteXPlmDocument(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean)

    ' Use ILogManager2.WriteObject2 instead
    <Obsolete("Use ILogManager2.WriteObject2 instead.")>
    Function WriteObject(pData As Object, workspace As String) As String
End Interface

Public Interface ILogManager2
    Inherits ILogManager

    ''' <summary>
    ''' Adds the tag and level that the obsolete WriteObject lacked. workspace defaults to an empty
    ''' string, so it can be left out.
    ''' </summary>
    Function WriteObject2(tag As String, level As Integer, pData As Object, Optional workspace As String = "") As String
    Function WriteObject3(tag As String, level As Integer, pData As Object, Optional workspace As String = "", Optional prefix As String = "", Optional suffix As String = "") As String
    ''' <summary>
    ''' Takes the arguments as an array, so any number of strings can be passed, unlike the fixed
    ''' one-to-three overloads above.
    ''' </summary>
    Sub WriteFormatStringArray(tag As String, level As Integer, format As String, args() As String)
End Interface

Public Interface ILogManager3
    Inherits ILogManager2

    Property Enabled As Boolean
End Interface

Public Interface ILogManager4
    Inherits ILogManager3

    Property LogLevel As Integer
    Property LogFile As String
    ''' <summary>
    ''' Read-only, typed as a TimeSpan.
    ''' </summary>
    ReadOnly Property Elapsed As TimeSpan
End Interface

Public Interface ILogManager5
    Inherits ILogManager4

    Function RunAsSlave() As Integer
    ''' <summary>
    ''' Replaces the obsolete Create and returns an Integer rather than a Boolean.
    ''' </summary>
    Function Create2(pData As Object) As Integer
End Interface

Public Interface ILogManager6
    Inherits ILogManager5

    Function GetWorkspace(additionalPath As String) As String
    Sub WriteRaw(tag As String, level As Integer, pData As Object)
End Interface

Public Interface ILogManager7
    Inherits ILogManager6

    ''' <summary>
    ''' Returns Object rather than the String returned by the WriteObject2 and WriteObject3
    ''' variants.
    ''' </summary>
    Function WriteObjectToFile(tag As String, level As Integer, pData As Object, workspace As String) As Object
End Interface

''' <summary>
''' A separate chain from ILogManager with the same per-call tag and level pattern. Its Create takes
''' the file, level, title and version directly instead of a single data object.
''' </summary>
Public Interface ILog
    Property LogLevel As Integer
    Property LogFile As String

    Sub WriteFormatFile(tag As String, level As Integer, format As String, file As String)
    Sub Enter(tag As String, level As Integer, name As String)
    Sub Leave(tag As String, level As Integer)
    Sub WriteInfo(tag As String, level As Integer, s As String)
    Sub WriteError(tag As String, level As Integer, s As String)
    Sub WriteWarning(tag As String, level As Integer, s As String)

    ' Obsolete
    <Obsolete("Will be handled by log manager.")>
    Sub Register(key As String, name As String)

    ' Obsolete
    <Obsolete("Will be handled by log manager.")>
    Function GetName(tag As String) As String

    Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean
    Sub Close()

    Sub WriteField(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteFieldCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteFieldCollectionTable(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteStructure(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteStructureCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteTable(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteTableCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteParameterList(tag As String, level As Integer, pObj As Object, toXml As Boolean)
    Sub WriteXPlmDocument(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean)

    ' Obsolete
    <Obsolete("Use ILog2.WriteObject2 instead.")>
    Function WriteObject(pData As Object, workspace As String) As String
End Interface

''' <summary>
''' Adds the same three members that ILogManager2 adds to ILogManager, with identical signatures.
''' </summary>
Public Interface ILog2
    Inherits ILog

    Function WriteObject2(tag As String, level As Integer, pData As Object, Optional workspace As String = "") As String
    Function WriteObject3(tag As String, level As Integer, pData As Object, Optional workspace As String = "", Optional prefix As String = "", Optional suffix As String = "") As String
    Sub WriteFormatStringArray(tag As String, level As Integer, format As String, args() As String)
End Interface

Public Interface ILog3
    Inherits ILog2

    Property Enabled As Boolean
End Interface

''' <summary>
''' Mirrors the two members that ILogManager6 adds.
''' </summary>
Public Interface ILog4
    Inherits ILog3

    Function GetWorkspace(additionalPath As String) As String
    Sub WriteRaw(tag As String, level As Integer, pData As Object)
End Interface

''' <summary>
''' Mirrors ILogManager7, so the last interface of each chain exposes WriteObjectToFile.
''' </summary>
Public Interface ILog5
    Inherits ILog4

    Function WriteObjectToFile(tag As String, level As Integer, pData As Object, workspace As String) As Object
End Interface
