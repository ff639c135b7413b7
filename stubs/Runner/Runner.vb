' Stand-in for the CAD program's part in a run: it makes the API stand-in's Application and add-in site,
' installs the modules of its Modules folder as the host finds them, loads the add-in's class (C_Shim) from
' the add-in folder the build laid out, activates it, lists the ribbon buttons the modules made, fires a
' named button when asked, stays active for the seconds asked (its UI thread pumping), and deactivates the
' add-in. Its add-in list holds the add-ins of the CAD program's add-in folder (Autodesk\Inventor Addins under the
' application data): each file there that is an add-in manifest (ClientId, DisplayName, Assembly), unless disabled.
' Start: Runner.exe [button name] [seconds].
Imports System.IO
Imports System.Reflection

Module M_Runner

    <STAThread>
    Sub Main(args As String())
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim modulesRoot As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "JalmeRel", "Lorlato", "Framework", "Modules")
        If Directory.Exists(Path.Combine(here, "Modules")) Then
            For Each dll In Directory.GetFiles(Path.Combine(here, "Modules"), "*.dll")
                Dim version As String = Path.Combine(modulesRoot, Path.GetFileNameWithoutExtension(dll), "Framework", "v1.0.0_runner")
                Directory.CreateDirectory(version)
                File.Copy(dll, Path.Combine(version, Path.GetFileName(dll)), True)
                Console.WriteLine($"module installed: {version}")
            Next
        End If

        Dim app As New Inventor.Application()
        Dim addIns As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Autodesk", "Inventor Addins")
        For Each manifest In If(Directory.Exists(addIns), Directory.GetFiles(addIns).Where(Function(f) Not f.EndsWith(".disabled")), {})
            Try
                Dim x = XElement.Load(manifest)
                app.ApplicationAddIns.Store(New Inventor.ApplicationAddIn With {.ClientId = x.Element("ClientId").Value, .DisplayName = x.Element("DisplayName")?.Value,
                                            .Location = Path.Combine(addIns, x.Element("Assembly").Value)})
                Console.WriteLine($"add-in listed: {x.Element("DisplayName")?.Value} {x.Element("ClientId").Value}")
            Catch
            End Try
        Next
        Dim shim = CType(Activator.CreateInstance(Assembly.LoadFrom(Path.Combine(here, "AddIn", "SolnoFen.Spark.Shim.dll")).GetType("SolnoFen.Host.C_Shim")), Inventor.ApplicationAddInServer)
        shim.Activate(New Inventor.ApplicationAddInSite With {.Application = app}, True)
        Console.WriteLine("add-in activated; ribbon buttons:")
        For Each ribbon As Inventor.Ribbon In app.UserInterfaceManager.Ribbons
            For Each tab As Inventor.RibbonTab In ribbon.RibbonTabs
                For Each panel As Inventor.RibbonPanel In tab.RibbonPanels
                    For Each control As Inventor.CommandControl In panel.CommandControls
                        Console.WriteLine($"  {ribbon.InternalName} / {tab.InternalName} / {panel.InternalName} / {control.InternalName}")
                    Next
                Next
            Next
        Next
        If args.Length > 0 AndAlso args(0) <> "" Then
            Dim button = app.CommandManager.ControlDefinitions.Items.OfType(Of Inventor.ButtonDefinition)().FirstOrDefault(Function(b) b.InternalName = args(0) OrElse b.DisplayName = args(0))
            If button Is Nothing Then
                Console.WriteLine($"no button {args(0)}")
            Else
                Console.WriteLine($"firing {button.InternalName}")
                button.RaiseOnExecute(Nothing)
                ' The CAD program's message loop: a window the button opened stays until it is closed or Enter is pressed.
                If System.Windows.Forms.Application.OpenForms.Count > 0 Then
                    Dim opened As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms(0)
                    Console.WriteLine($"window open: {opened.Name}; close it or press Enter to go on")
                    Threading.Tasks.Task.Run(Sub()
                                                 Console.ReadLine()
                                                 opened.BeginInvoke(New Action(AddressOf opened.Close))
                                             End Sub)
                    System.Windows.Forms.Application.Run(opened)
                End If
            End If
        End If
        Dim activeUntil As Date = Date.UtcNow.AddSeconds(If(args.Length > 1, CInt(args(1)), 0))
        While Date.UtcNow < activeUntil
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        shim.Deactivate()
        Console.WriteLine("add-in deactivated")
    End Sub

End Module
