' Stand-in for the CAD program's part in a run: it makes the API stand-in's Application and add-in site,
' installs the modules of its Modules folder as the host finds them, loads the add-in's class (C_Shim) from
' the add-in folder the build laid out, activates it, lists the ribbon buttons the modules made, fires a
' named button when asked, and deactivates the add-in. Start: Runner.exe [button name].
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
        If args.Length > 0 Then
            Dim button = app.CommandManager.ControlDefinitions.Items.OfType(Of Inventor.ButtonDefinition)().FirstOrDefault(Function(b) b.InternalName = args(0) OrElse b.DisplayName = args(0))
            If button Is Nothing Then
                Console.WriteLine($"no button {args(0)}")
            Else
                Console.WriteLine($"firing {button.InternalName}")
                button.RaiseOnExecute(Nothing)
            End If
        End If
        shim.Deactivate()
        Console.WriteLine("add-in deactivated")
    End Sub

End Module
