' Defines the object tree that XmlSerializer reads and writes for an add-in GUI configuration,
' rooted at FenraTraAddinGUIModel with its log settings, edge bar definition and command
' definition. Child types nest downward: buttons sit in the button list or in ribbon groups, edge
' bars sit in the edge bar list, in document types and under buttons, and flyout buttons reuse
' Button recursively. Each constructor creates its child objects and lists up front, so elements
' absent from the XML keep those empty defaults instead of Nothing.
Imports System.Xml
Imports System.Xml.Serialization
Imports BrileTia

Public Class FenraTraAddinGUIModel

    Sub New()
        ' An empty string rather than Nothing makes the serializer write an empty GraphicsFolder
        ' element, while string properties left Nothing, such as ScriptEngine, are omitted from
        ' the output.
        GraphicsFolder = String.Empty
        Me.FenraTraComLog = New FenraTraComLog
        Me.EdgeBarDefinition = New EdgeBarDefinition
        Me.CommandDefinition = New CommandDefinition
    End Sub

    <XmlElement("ScriptEngine")>
    Public Property ScriptEngine As String
    <XmlElement("AddinIdentifier")>
    Public Property AddinIdentifier As String

    <XmlElement("AddinGUIVersion")>
    Public Property AddinGUIVersion As String
    <XmlElement("FenraTraMenuName")>
    Public Property FenraTraMenuName As String
    <XmlElement("GraphicsFolder")>
    Public Property GraphicsFolder As String

    <XmlElement("FenraTraComLog")>
    Public Property FenraTraComLog As FenraTraComLog

    <XmlElement("EdgeBarDefinition")>
    Public Property EdgeBarDefinition As EdgeBarDefinition

    <XmlElement("CommandDefinition")>
    Public Property CommandDefinition As CommandDefinition

    ''' <summary>
    ''' Has no Xml attribute but is public and writable, so XmlSerializer still writes it as a child
    ''' element named AddinXML.
    ''' </summary>
    Public Property AddinXML As String

End Class

Public Class EdgeBarDefinition

    Public Sub New()
        Me.EdgeBars = New EdgeBars
        Me.DocumentTypes = New DocumentTypes
    End Sub

    <XmlElement("EdgeBars")>
    Public Property EdgeBars As EdgeBars

    <XmlElement("DocumentTypes")>
    Public Property DocumentTypes As DocumentTypes

End Class

Public Class EdgeBars


    Sub New()
        EdgeBarCollection = New List(Of EdgeBar)
    End Sub

    ''' <summary>
    ''' XmlElement on a list writes each item as a repeated EdgeBar element directly under EdgeBars,
    ''' with no wrapper element. Button.EdgeBars and DType.EdgeBars use the same element name.
    ''' </summary>
    <XmlElement("EdgeBar")>
    Public Property EdgeBarCollection As List(Of EdgeBar)

End Class
Public Class EdgeBar
    Sub New()
        Me.UserControls = New UserControls
        Me.PaneDefinition = New PaneDefinition
    End Sub

    ''' <summary>
    ''' An integer attribute missing from the XML stays at 0, and text that does not parse as an
    ''' integer makes deserialization fail.
    ''' </summary>
    <XmlAttribute()>
    Public Property id As Integer

    <XmlAttribute()>
    Public Property Win32ImageID As Integer

    ''' <summary>
    ''' Read as xs:boolean, so "true", "false", "1" and "0" are accepted, and an absent attribute
    ''' leaves False.
    ''' </summary>
    <XmlAttribute()>
    Public Property enabled As Boolean

    <XmlAttribute()>
    Public Property usercontrol As String

    <XmlAttribute()>
    Public Property PageIdentifier As String

    <XmlAttribute()>
    Public Property tooltip As String

    <XmlAttribute()>
    Public Property bitmap As String

    <XmlAttribute()>
    Public Property ContentIdentifier As String

    <XmlAttribute()>
    Public Property storageControl As String

    <XmlElement("UserControls")>
    Public Property UserControls As UserControls

    <XmlElement("PaneDefinition")>
    Public Property PaneDefinition As PaneDefinition
End Class

Public Class UserControls

    Sub New()
        UserControlCollection = New List(Of UserControl)
    End Sub

    <XmlElement("UserControl")>
    Public Property UserControlCollection As List(Of UserControl)

    ''' <summary>
    ''' This storageControl is an attribute of the UserControls element. It is read separately from
    ''' the storageControl attribute on the enclosing EdgeBar.
    ''' </summary>
    <XmlAttribute()>
    Public Property storageControl As String

End Class


Public Class UserControl

    Public Sub New()
        Me.Events = New Events
    End Sub
    <XmlAttribute()>
    Public Property name As String

    <XmlAttribute()>
    Public Property enabled As Boolean

    <XmlAttribute()>
    Public Property transaction As String

    <XmlAttribute()>
    Public Property id As String

    <XmlElement("Events")>
    Public Property Events As Events

End Class

Public Class CommandDefinition

    Public Sub New()
        Me.Buttondefinition = New Buttondefinition
        Me.Ribbondefinition = New Ribbondefinition
    End Sub

    <XmlElement("Buttondefinition")>
    Public Property Buttondefinition As Buttondefinition

    <XmlElement("Ribbondefinition")>
    Public Property Ribbondefinition As Ribbondefinition

End Class

Public Class Buttondefinition
    Sub New()
        ButtonCollection = New List(Of Button)
    End Sub

    <XmlElement("Button")>
    Public Property ButtonCollection As List(Of Button)

End Class
Public Class FlyoutButtons

    Sub New()
        FlyoutButtonCollection = New List(Of Button)
    End Sub

    <XmlAttribute()>
    Public Property bitmap As String

    <XmlElement("Button")>
    Public Property FlyoutButtonCollection As List(Of Button)


End Class

Public Class Ribbondefinition
    Sub New()
        RibbonCollection = New List(Of Ribbon)
    End Sub

    <XmlElement("Ribbon")>
    Public Property RibbonCollection As List(Of Ribbon)

End Class
''' <summary>
''' Has no constructor because it holds only scalar members. The two command ID properties carry no
''' Xml attribute, so they are written as child elements.
''' </summary>
Public Class ContextMenu
    Public Property XMLSourceCommandID As Integer
    Public Property InternApplicationCommandID As Integer

    <XmlAttribute()>
    Public Property id As Integer

    <XmlAttribute()>
    Public Property caption As String

    <XmlAttribute()>
    Public Property selecttype As String

End Class


''' <summary>
''' Used by Buttondefinition, Group and FlyoutButtons, so a button can hold flyout buttons that in
''' turn hold further buttons.
''' </summary>
Public Class Button

    Public Sub New()
        Me.EdgeBars = New List(Of EdgeBar)
        ' A button built here always has a FlyoutButtons object, so serializing it writes a
        ' FlyoutButtons element even when the list is empty. The nesting ends because the new list
        ' starts with no buttons.
        Me.FlyoutButtons = New FlyoutButtons
    End Sub

    <XmlAttribute()>
    Public Property id As Integer

    <XmlAttribute()>
    Public Property caption As String

    <XmlAttribute()>
    Public Property tooltip As String

    <XmlAttribute()>
    Public Property statusBarText As String

    <XmlAttribute()>
    Public Property callbackMethod As String

    <XmlAttribute()>
    Public Property bitmap As String

    <XmlAttribute()>
    Public Property AlternateScriptEngine As String

    <XmlAttribute()>
    Public Property Parameter As String

    <XmlAttribute()>
    Public Property PostAction As String

    <XmlAttribute()>
    Public Property Preaction As String

    <XmlAttribute()>
    Public Property Macro As String

    <XmlAttribute()>
    Public Property imageId As Integer

    <XmlAttribute()>
    Public Property ImageSize As String

    ''' <summary>
    ''' These three properties carry no Xml attribute, so they are written as child elements rather
    ''' than as attributes like the members above.
    ''' </summary>
    Public Property AddinIdentifier As String
    Public Property XMLSourceCommandID As Integer
    Public Property InternApplicationCommandID As Integer

    <XmlElement("EdgeBar")>
    Public Property EdgeBars As List(Of EdgeBar)

    <XmlElement("FlyoutButtons")>
    Public Property FlyoutButtons As FlyoutButtons


End Class

Public Class Ribbon
    Sub New()
        Groups = New List(Of Group)

        ContextMenuItems = New List(Of ContextMenu)
    End Sub
    <XmlAttribute()>
    Public Property environment As String

    <XmlAttribute()>
    Public Property tag As String

    ''' <summary>
    ''' Unlike environment and tag, this property is not marked as an attribute, so it becomes a
    ''' FenraTraMenuName child element of the Ribbon.
    ''' </summary>
    Public Property FenraTraMenuName As String

    <XmlElement("Group")>
    Public Property Groups As List(Of Group)

    <XmlElement("ContextMenu")>
    Public Property ContextMenuItems As List(Of ContextMenu)

End Class

Public Class Group

    Sub New()
        Buttons = New List(Of Button)
    End Sub

    <XmlAttribute()>
    Public Property id As Integer

    <XmlAttribute()>
    Public Property name As String
    ''' <summary>
    ''' Serialized as a resourceID child element, while id and name are attributes.
    ''' </summary>
    Public Property resourceID As String

    <XmlElement("Button")>
    Public Property Buttons As List(Of Button)

End Class

Public Class DocumentTypes

    Sub New()
        DTypeCollection = New List(Of DType)
    End Sub

    <XmlElement("DType")>
    Public Property DTypeCollection As List(Of DType)

End Class

Public Class DType

    Public Sub New()
        Me.EdgeBars = New List(Of EdgeBar)
    End Sub

    <XmlAttribute>
    Public Property name As String

    ''' <summary>
    ''' An absent value attribute leaves 0.
    ''' </summary>
    <XmlAttribute>
    Public Property value As Integer

    <XmlElement("EdgeBar")>
    Public Property EdgeBars As List(Of EdgeBar)
End Class
