Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports SolnoFen.Engine
Imports SolnoFen.Global
Imports Xunit

''' <summary>
''' The bridge's windows run on a UI thread of their own in a fresh temp home; the dialogs they open
''' are answered from a timer, as a user would answer them.
''' </summary>
Friend Module BridgeUi

    Friend Sub s_run(body As Action)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "solnofen-tests", Guid.NewGuid().ToString("N")))
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     body()
                                 Catch ex As Exception
                                     failure = ex
                                 Finally
                                     For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                         f.Dispose()
                                     Next
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.ToString())
    End Sub

    ''' <summary>A module folder as the host lays it out, with its settings.</summary>
    Friend Sub s_install(moduleId As String, Optional licenseKey As String = "")
        Directory.CreateDirectory(Path.Combine(LorlatoLib.f_modulesRoot(), moduleId, "Framework", "v1.2.0_20250101"))
        Dim s As C_Settings = M_Settings.f_get(moduleId)
        s.LicenseKey = licenseKey
        M_Settings.s_write(moduleId, s)
    End Sub

    ''' <summary>The control centre shown, once its start-up work has listed the modules.</summary>
    Friend Function f_open(broker As I_Broker) As MainForm
        Dim frm As New MainForm(broker)
        frm.Show()
        s_until(Function() frm.progressLabel.Text.StartsWith("Rows"))
        Return frm
    End Function

    ''' <summary>The body on the broker of a host activated as the CAD program does; then the host is deactivated.</summary>
    Friend Sub s_onHost(body As Action(Of I_Broker))
        Dim host As New SolnoFen.Host.C_Host()
        host.Activate(New Inventor.ApplicationAddInSite With {.Application = New Inventor.Application()}, True)
        Try
            body(CType(GetType(SolnoFen.Host.C_Host).GetField("_broker", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(host), I_Broker))
        Finally
            host.Deactivate()
            HotLoaderTests.s_forgetBroker()
        End Try
    End Sub

    Friend Function f_row(frm As MainForm, moduleId As String) As MainForm.ModuleRow
        Return frm.moduleGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, MainForm.ModuleRow)).Single(Function(m) m.ModuleId = moduleId)
    End Function

    Friend Sub s_until(done As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not done() AndAlso watch.ElapsedMilliseconds < 15000
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.True(done())
    End Sub

    ''' <summary>Runs act on the next modal window (a dialog or message box) once it shows.</summary>
    Friend Sub s_answer(act As Action(Of Form))
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                                   If dialog Is Nothing Then Return
                                   timer.Dispose()
                                   act(dialog)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>The control with this text, searched through the whole window.</summary>
    Friend Function f_find(Of T As Control)(parent As Control, text As String) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso c.Text = text Then Return CType(c, T)
            Dim inner As T = f_find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

End Module
