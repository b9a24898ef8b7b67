' Stand-in for Revit's user-interface API (RevitAPIUI.dll): the application, documents, commands,
' external events, dockable panes, ribbon and task dialogs, with only the members src/ calls.
' Revit itself is not rebuilt: a ribbon is a list, a pane a flag and a dialog a console line.
' WPF values (pane content, button images) are held as Object, so this assembly runs under Mono.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI

    Public Enum Result
        Succeeded
        Failed
        Cancelled
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Interface IExternalApplication
        Function OnStartup(application As UIControlledApplication) As Result
        Function OnShutdown(application As UIControlledApplication) As Result
    End Interface

    Public Interface IExternalEventHandler
        Sub Execute(app As UIApplication)
        Function GetName() As String
    End Interface

    Public Interface IDockablePaneProvider
        Sub SetupDockablePane(data As DockablePaneProviderData)
    End Interface

    Public Class ElementSet
        Inherits List(Of Element)
    End Class

    ''' <summary>The running session with its active document. The last one created is current.</summary>
    Public Class UIApplication
        Public Shared Property Current As UIApplication
        Private ReadOnly _doc As Document
        Public ReadOnly Property Application As New ApplicationServices.Application()

        ''' <summary>
        ''' Revit's UIApplication has no public constructor taking a document and no shared Current.
        ''' Here each new one becomes the session that raised external events run against.
        ''' </summary>
        Public Sub New(activeDocument As Document)
            _doc = activeDocument
            Current = Me
        End Sub

        Public ReadOnly Property ActiveUIDocument As UIDocument
            Get
                Return If(_doc Is Nothing, Nothing, New UIDocument(_doc))
            End Get
        End Property

        Public Function GetDockablePane(id As DockablePaneId) As DockablePane
            If Not DockablePane.Registered.ContainsKey(id.Guid) Then Throw New InvalidOperationException("Dockable pane not registered.")
            Return DockablePane.Registered(id.Guid)
        End Function
    End Class

    Public Class UIDocument
        Public ReadOnly Property Document As Document
        Public ReadOnly Property Selection As Selection.Selection

        Public Sub New(doc As Document)
            Document = doc
            Selection = New Selection.Selection(doc)
        End Sub

        Public Property ActiveView As View
            Get
                Return Document.ActiveView
            End Get
            Set(value As View)
                Document.ActiveView = value
            End Set
        End Property

        ''' <summary>Zooming is the renderer's work, which is not rebuilt.</summary>
        Public Sub ShowElements(id As ElementId)
        End Sub

        Public Sub ShowElements(ids As ICollection(Of ElementId))
        End Sub

        ''' <summary>
        ''' Does nothing here, unlike Revit, which redraws the active view.
        ''' </summary>
        Public Sub RefreshActiveView()
        End Sub
    End Class

    Public Class ExternalCommandData
        Public ReadOnly Property Application As UIApplication

        Public Sub New(app As UIApplication)
            Application = app
        End Sub
    End Class

    ''' <summary>
    ''' Revit's enumeration also has Denied and TimedOut, which this stub lacks.
    ''' </summary>
    Public Enum ExternalEventRequest
        Accepted
        Pending
    End Enum

    ''' <summary>Raise runs the handler at once with the current UIApplication.</summary>
    Public Class ExternalEvent
        Private ReadOnly _handler As IExternalEventHandler
        Public Shared ReadOnly Property RaisedHandlers As New List(Of String)

        Private Sub New(handler As IExternalEventHandler)
            _handler = handler
        End Sub

        Public Shared Function Create(handler As IExternalEventHandler) As ExternalEvent
            Return New ExternalEvent(handler)
        End Function

        ''' <summary>
        ''' The handler runs inside Raise, before it returns, whereas Revit only queues the request
        ''' and calls the handler later. With no current UIApplication nothing runs here and Pending
        ''' comes back.
        ''' </summary>
        Public Function Raise() As ExternalEventRequest
            If UIApplication.Current Is Nothing Then Return ExternalEventRequest.Pending
            RaisedHandlers.Add(_handler.GetName())
            _handler.Execute(UIApplication.Current)
            Return ExternalEventRequest.Accepted
        End Function
    End Class

    Public Class DockablePaneId
        Public ReadOnly Property Guid As Guid

        Public Sub New(id As Guid)
            Guid = id
        End Sub
    End Class

    Public Enum DockPosition
        Tabbed
        Left
        Right
    End Enum

    Public Class DockablePaneState
        Public Property DockPosition As DockPosition
        Public Property TabBehind As DockablePaneId
    End Class

    Public Class DockablePaneProviderData
        Public Property FrameworkElement As Object
        Public Property InitialState As DockablePaneState
    End Class

    Public Class DockablePanes
        Public Class BuiltInDockablePanes
            Public Shared ReadOnly ProjectBrowser As New DockablePaneId(New Guid("00000000-0000-0000-0000-000000000001"))
        End Class
    End Class

    ''' <summary>A registered pane; the session's panes are kept by id.</summary>
    Public Class DockablePane
        Public Shared ReadOnly Property Registered As New Dictionary(Of Guid, DockablePane)
        Public ReadOnly Property Title As String
        Public ReadOnly Property Provider As IDockablePaneProvider
        Private _shown As Boolean

        Friend Sub New(title As String, provider As IDockablePaneProvider)
            Me.Title = title
            Me.Provider = provider
        End Sub

        Public Function IsShown() As Boolean
            Return _shown
        End Function

        Public Sub Show()
            _shown = True
        End Sub

        Public Sub Hide()
            _shown = False
        End Sub
    End Class

    Public Enum ContextualHelpType
        Url
    End Enum

    Public Class ContextualHelp
        Public ReadOnly Property HelpType As ContextualHelpType
        Public ReadOnly Property HelpPath As String

        Public Sub New(type As ContextualHelpType, path As String)
            HelpType = type
            HelpPath = path
        End Sub
    End Class

    Public Class PushButtonData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Text As String
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String
        Public Property ToolTip As String
        Public Property LongDescription As String
        Public Property Help As ContextualHelp

        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            Me.Name = name : Me.Text = text : Me.AssemblyName = assemblyName : Me.ClassName = className
        End Sub

        Public Sub SetContextualHelp(help As ContextualHelp)
            Me.Help = help
        End Sub
    End Class

    Public Class RibbonItem
        Public Property Name As String
    End Class

    Public Class PushButton
        Inherits RibbonItem
        Public Property ItemText As String
        Public Property ClassName As String
        Public Property LargeImage As Object
    End Class

    Public Class RibbonPanel
        Public ReadOnly Property Name As String
        Private ReadOnly _items As New List(Of RibbonItem)

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public Function AddItem(data As PushButtonData) As RibbonItem
            ' Only name, text and class name reach the button. The tooltip, long description,
            ' contextual help and assembly name of the data are dropped, while Revit carries them
            ' onto the button.
            Dim b As New PushButton With {.Name = data.Name, .ItemText = data.Text, .ClassName = data.ClassName}
            _items.Add(b)
            Return b
        End Function

        Public Function GetItems() As IList(Of RibbonItem)
            Return _items
        End Function
    End Class

    ''' <summary>What an add-in sees at start-up: the ribbon it builds, its panes and its id.</summary>
    Public Class UIControlledApplication
        Public ReadOnly Property ActiveAddInId As AddInId
        Private ReadOnly _tabs As New Dictionary(Of String, List(Of RibbonPanel))

        Public Sub New(addInId As AddInId)
            ActiveAddInId = addInId
        End Sub

        Public Sub CreateRibbonTab(name As String)
            If _tabs.ContainsKey(name) Then Throw New ArgumentException("Tab already exists: " & name)
            _tabs(name) = New List(Of RibbonPanel)
        End Sub

        Public Function CreateRibbonPanel(tabName As String, panelName As String) As RibbonPanel
            If Not _tabs.ContainsKey(tabName) Then Throw New ArgumentException("No such tab: " & tabName)
            Dim p As New RibbonPanel(panelName)
            _tabs(tabName).Add(p)
            Return p
        End Function

        Public ReadOnly Property RibbonTabNames As IList(Of String)
            Get
                Return _tabs.Keys.ToList()
            End Get
        End Property

        Public Function GetRibbonPanels(tabName As String) As List(Of RibbonPanel)
            Return _tabs(tabName)
        End Function

        Public Sub RegisterDockablePane(id As DockablePaneId, title As String, provider As IDockablePaneProvider)
            If DockablePane.Registered.ContainsKey(id.Guid) Then Throw New InvalidOperationException("Pane already registered.")
            ' Whatever the provider sets on this data, such as FrameworkElement and InitialState,
            ' is thrown away here; Revit uses these to build and place the pane.
            provider.SetupDockablePane(New DockablePaneProviderData())
            DockablePane.Registered(id.Guid) = New DockablePane(title, provider)
        End Sub
    End Class

    Public Enum TaskDialogIcon
        TaskDialogIconNone
        TaskDialogIconWarning
    End Enum

    <Flags>
    Public Enum TaskDialogCommonButtons
        None = 0
        Ok = 1
        Yes = 2
        No = 4
        Cancel = 8
        Close = 32
    End Enum

    Public Enum TaskDialogResult
        None = 0
        Ok = 1
        Cancel = 2
        Close = 8
        Yes = 6
        No = 7
    End Enum

    ''' <summary>Writes its text to the console and answers with its default button.</summary>
    Public Class TaskDialog
        Public ReadOnly Property Title As String
        Public Property MainIcon As TaskDialogIcon
        Public Property MainInstruction As String
        Public Property MainContent As String
        Public Property ExpandedContent As String
        Public Property CommonButtons As TaskDialogCommonButtons = TaskDialogCommonButtons.Close
        Public Property DefaultButton As TaskDialogResult = TaskDialogResult.None

        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public Function Show() As TaskDialogResult
            Console.WriteLine($"[TaskDialog] {Title}: {MainInstruction} {MainContent}".TrimEnd())
            If DefaultButton <> TaskDialogResult.None Then Return DefaultButton
            ' Without a default, the first button offered answers.
            For Each b In {TaskDialogCommonButtons.Ok, TaskDialogCommonButtons.Yes, TaskDialogCommonButtons.No, TaskDialogCommonButtons.Cancel}
                If CommonButtons.HasFlag(b) Then Return CType([Enum].Parse(GetType(TaskDialogResult), b.ToString()), TaskDialogResult)
            Next
            Return TaskDialogResult.Close
        End Function

        Public Shared Function Show(title As String, text As String) As TaskDialogResult
            Return New TaskDialog(title) With {.MainInstruction = text}.Show()
        End Function
    End Class
End Namespace

Namespace Autodesk.Revit.UI.Selection
    Public Class Selection
        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Function GetElementIds() As ICollection(Of ElementId)
            Return _doc.SelectedIds.ToList()
        End Function

        Public Sub SetElementIds(ids As ICollection(Of ElementId))
            _doc.SelectedIds = ids.ToList()
        End Sub
    End Class
End Namespace
