' Defines the object tree that XmlSerializer maps to and from an add-in's GUI definition XML. The
' root model holds a few scalar settings plus an edge-bar section and a command section.
' XmlElement properties become child elements, XmlAttribute properties become attributes of the
' owning element, and lists marked XmlElement appear as repeated elements with no wrapper of their
' own. Nested objects and lists are created up front, so a section the XML omits reads back as an
' empty object rather than Nothing. Button is used by button definitions, ribbon groups and
' flyouts, and holds flyout buttons of its own, so the tree is recursive.
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Serialization


Namespace FenraTraAddinGUI
#Region "--- FenraTraAddinGUI addin definition ---"

    ''' <summary>
    ''' ComVisible(False) keeps the type out of COM exposure, and every class here repeats it.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class FenraTraAddinGUIModel

        <System.Xml.Serialization.XmlElement("ScriptEngine")>
        Public Property ScriptEngine As String
        <System.Xml.Serialization.XmlElement("AddinIdentifier")>
        Public Property AddinIdentifier As String
        <System.Xml.Serialization.XmlElement("AddinGUIVersion")>
        Public Property AddinGUIVersion As String
        <System.Xml.Serialization.XmlElement("FenraTraMenuName")>
        Public Property FenraTraMenuName As String
        ''' <summary>
        ''' Defaults to an empty string, so a missing element leaves "" rather than Nothing, and
        ''' serializing writes an empty element instead of dropping it.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("GraphicsFolder")>
        Public Property GraphicsFolder As String = String.Empty
        <System.Xml.Serialization.XmlElement("WelriVik")>
        Public Property WelriVik As BrileTia.FenraTraAddinGUI.WelriVik = New WelriVik()
        <System.Xml.Serialization.XmlElement("EdgeBarDefinition")>
        Public Property EdgeBarDefinition As New EdgeBarDefinition
        <System.Xml.Serialization.XmlElement("CommandDefinition")>
        Public Property CommandDefinition As New CommandDefinition

        ''' <summary>
        ''' Has no Xml attribute, yet as a public read/write property XmlSerializer still reads and
        ''' writes it as a child element named AddinXML.
        ''' </summary>
        Public Property AddinXML As String

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class EdgeBarDefinition
        <System.Xml.Serialization.XmlElement("EdgeBars")>
        Public Property EdgeBars As New EdgeBars
        <System.Xml.Serialization.XmlElement("DocumentTypes")>
        Public Property DocumentTypes As New DocumentTypes
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class EdgeBars
        ''' <summary>
        ''' Because the list carries XmlElement, &lt;EdgeBars&gt;&lt;EdgeBar id="1"/&gt;&lt;EdgeBar
        ''' id="2"/&gt;&lt;/EdgeBars&gt; gives a list of two items with no extra wrapper element.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("EdgeBar")>
        Public Property EdgeBarCollection As New List(Of EdgeBar)
    End Class

    ''' <summary>
    ''' Attribute names match the property names exactly and are case-sensitive, so lower-case id
    ''' and enabled sit beside PageIdentifier; a missing Integer attribute leaves 0.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class EdgeBar

        <System.Xml.Serialization.XmlAttribute>
        Public Property id As Integer
        <System.Xml.Serialization.XmlAttribute>
        Public Property Win32ImageID As Integer
        ''' <summary>
        ''' Boolean attributes are parsed with XML schema rules, so only "true", "false", "1" or "0"
        ''' are read, and other text such as "True" makes deserialization fail.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute>
        Public Property enabled As Boolean
        <System.Xml.Serialization.XmlAttribute>
        Public Property usercontrol As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property PageIdentifier As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property tooltip As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property bitmap As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property ContentIdentifier As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property storageControl As String

        <System.Xml.Serialization.XmlElement("UserControls")>
        Public Property UserControls As New UserControls
        <System.Xml.Serialization.XmlElement("PaneDefinition")>
        Public Property PaneDefinition As New PaneDefinition
    End Class


    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class UserControls
        <System.Xml.Serialization.XmlElement("UserControl")>
        Public Property UserControlCollection As New List(Of UserControl)
        ''' <summary>
        ''' This storageControl belongs to the &lt;UserControls&gt; element and is independent of
        ''' the one on EdgeBar.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute>
        Public Property storageControl As String
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class UserControl
        <System.Xml.Serialization.XmlAttribute>
        Public Property name As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property enabled As Boolean
        <System.Xml.Serialization.XmlAttribute>
        Public Property transaction As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property id As String
        <System.Xml.Serialization.XmlElement("Events")>
        Public Property Events As New Events
    End Class


    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class CommandDefinition
        ''' <summary>
        ''' The element names use a lower-case d, so the XML must spell Buttondefinition and
        ''' Ribbondefinition exactly this way.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("Buttondefinition")>
        Public Property Buttondefinition As New Buttondefinition
        <System.Xml.Serialization.XmlElement("Ribbondefinition")>
        Public Property Ribbondefinition As New Ribbondefinition
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class Buttondefinition

        <System.Xml.Serialization.XmlElement("Button")>
        Public Property ButtonCollection As New List(Of Button)
    End Class

    ''' <summary>
    ''' Flyout children use the same &lt;Button&gt; element and Button type as top-level buttons,
    ''' while bitmap sits on the wrapper element.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class FlyoutButtons

        <System.Xml.Serialization.XmlAttribute>
        Public Property bitmap As String
        <System.Xml.Serialization.XmlElement("Button")>
        Public Property FlyoutButtonCollection As New List(Of Button)
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class Ribbondefinition
        <System.Xml.Serialization.XmlElement("Ribbon")>
        Public Property RibbonCollection As New List(Of Ribbon)
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class ContextMenu

        ''' <summary>
        ''' These two Integer properties have no Xml attribute and are written as child elements
        ''' every time, as 0 when unset; only id, caption and selecttype are attributes.
        ''' </summary>
        Public Property XMLSourceCommandID As Integer
        Public Property InternApplicationCommandID As Integer
        <System.Xml.Serialization.XmlAttribute>
        Public Property id As Integer
        <System.Xml.Serialization.XmlAttribute>
        Public Property caption As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property selecttype As String

    End Class

    ''' <summary>
    ''' Shared by Buttondefinition, Group and FlyoutButtons, so a change to its members changes the
    ''' XML in all three places.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class Button

        <System.Xml.Serialization.XmlAttribute>
        Public Property id As Integer
        <System.Xml.Serialization.XmlAttribute>
        Public Property caption As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property tooltip As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property statusBarText As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property callbackMethod As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property bitmap As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property AlternateScriptEngine As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property Parameter As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property PostAction As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property Preaction As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property Macro As String
        ''' <summary>
        ''' A missing imageId attribute leaves 0, and non-numeric text makes deserialization fail.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute>
        Public Property imageId As Integer
        <System.Xml.Serialization.XmlAttribute>
        Public Property ImageSize As String
        ''' <summary>
        ''' Without Xml attributes, these three are child elements of &lt;Button&gt;, not
        ''' attributes.
        ''' </summary>
        Public Property AddinIdentifier As String
        Public Property XMLSourceCommandID As Integer
        Public Property InternApplicationCommandID As Integer
        ''' <summary>
        ''' Each EdgeBar here sits directly under &lt;Button&gt; and carries its own UserControls
        ''' and PaneDefinition.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("EdgeBar")>
        Public Property EdgeBars As New List(Of EdgeBar)
        ''' <summary>
        ''' Always created, so serializing writes a &lt;FlyoutButtons&gt; element for every button.
        ''' Nesting stops only because each inner button list starts out empty.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("FlyoutButtons")>
        Public Property FlyoutButtons As New FlyoutButtons
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class Ribbon

        <System.Xml.Serialization.XmlAttribute>
        Public Property environment As String
        <System.Xml.Serialization.XmlAttribute>
        Public Property tag As String
        ''' <summary>
        ''' Has no Xml attribute, so it is a child element of &lt;Ribbon&gt;, separate from the
        ''' root's FenraTraMenuName element.
        ''' </summary>
        Public Property FenraTraMenuName As String
        <System.Xml.Serialization.XmlElement("Group")>
        Public Property Groups As New List(Of Group)
        <System.Xml.Serialization.XmlElement("ContextMenu")>
        Public Property ContextMenuItems As New List(Of ContextMenu)

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class Group

        <System.Xml.Serialization.XmlAttribute()>
        Public Property id As Integer
        <System.Xml.Serialization.XmlAttribute>
        Public Property name As String
        ''' <summary>
        ''' Has no Xml attribute, so it is read as a &lt;resourceID&gt; child element, unlike id and
        ''' name.
        ''' </summary>
        Public Property resourceID As String
        <System.Xml.Serialization.XmlElement("Button")>
        Public Property Buttons As New List(Of Button)

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class DocumentTypes
        ''' <summary>
        ''' Each item appears as a &lt;DType&gt; element directly under &lt;DocumentTypes&gt;.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("DType")>
        Public Property DTypeCollection As New List(Of DType)

    End Class

#End Region

End Namespace
