' Stand-in for Revit as the program that loads the add-in; Revit itself can't be had here.
' It does Revit's part on the Revit stand-in and no more: reads the manifest, loads the assembly it
' names, starts the application class, prints what it registered, then runs one command over a
' small model and the external events it raised.
'   RevitHost.exe path/to/RenraLia.addin RenraLia.ShowPanelCommand
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.UI

Public Class Host
    ''' <summary>The manifest's application class, from the assembly the manifest names.</summary>
    Public Shared Function LoadApplicationType(manifestPath As String, ByRef addInId As AddInId) As Type
        Dim addIn = XDocument.Load(manifestPath).Root.Elements("AddIn").First(Function(a) CStr(a.Attribute("Type")) = "Application")
        addInId = New AddInId(New Guid(CStr(addIn.Element("AddInId"))))
        Dim asmPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(manifestPath)), CStr(addIn.Element("Assembly")))
        Return Assembly.LoadFrom(asmPath).GetType(CStr(addIn.Element("FullClassName")), True)
    End Function

    Public Shared Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: RevitHost.exe MANIFEST [COMMAND_CLASS]")
            Return 2
        End If
        Dim addInId As AddInId = Nothing
        Dim appType = LoadApplicationType(args(0), addInId)
        Console.WriteLine($"Loaded {appType.FullName} from {appType.Assembly.Location}")

        Dim controlled As New UIControlledApplication(addInId)
        Dim app = CType(Activator.CreateInstance(appType), IExternalApplication)
        RunStep("OnStartup", Function() app.OnStartup(controlled))

        For Each tabName In controlled.RibbonTabNames
            Console.WriteLine($"Ribbon tab: {tabName}")
            For Each panel In controlled.GetRibbonPanels(tabName)
                Console.WriteLine($"  Panel: {panel.Name}")
                For Each b In panel.GetItems().OfType(Of PushButton)()
                    Console.WriteLine($"    Button: {b.Name} -> {b.ClassName}")
                Next
            Next
        Next
        For Each pane In DockablePane.Registered
            Console.WriteLine($"Dockable pane: {pane.Value.Title} ({pane.Key})")
        Next
        For Each up In UpdaterRegistry.GetRegisteredUpdaters()
            Dim triggers = UpdaterRegistry.GetTriggers(up.GetUpdaterId()).Select(Function(t) t.Item2.Name)
            Console.WriteLine($"Updater: {up.GetUpdaterName()} on {String.Join(", ", triggers)}")
        Next

        If args.Length < 2 Then Return 0
        Dim doc As New Document() With {.Title = "Example"}
        doc.ActiveView = doc.Add(New View3D("{3D}"))
        Dim wall = doc.Add(New Wall("Basic Wall", New XYZ(0, 0, 0), New XYZ(20, 0, 0), 0.5, 10))
        doc.Add(New Duct("Supply Duct", New XYZ(5, -5, 5), New XYZ(5, 5, 5), 1, New MEPSystem("Supply Air")))
        Dim uiApp As New UIApplication(doc)
        Dim command = CType(Activator.CreateInstance(appType.Assembly.GetType(args(1), True)), IExternalCommand)
        Dim result = RunStep("Execute " & args(1), Function()
                                                   Dim message As String = ""
                                                   Return command.Execute(New ExternalCommandData(uiApp), message, New ElementSet())
                                               End Function)
        For Each handlerName In ExternalEvent.RaisedHandlers
            Console.WriteLine($"External event ran: {handlerName}")
        Next
        Console.WriteLine($"Result: {result}")
        Return 0
    End Function

    ''' <summary>Runs one step; a failure, such as a method that names WPF under Mono, is printed.</summary>
    Private Shared Function RunStep(name As String, run As Func(Of Result)) As Result
        Try
            Dim r = run()
            Console.WriteLine($"{name}: {r}")
            Return r
        Catch ex As Exception
            Dim inner = If(ex.InnerException, ex)
            Console.WriteLine($"{name} failed: {inner.GetType().Name}: {inner.Message}")
            Return Result.Failed
        End Try
    End Function
End Class
