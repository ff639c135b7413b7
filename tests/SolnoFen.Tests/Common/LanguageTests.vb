Imports System.IO
Imports System.Windows.Forms
Imports SolnoFen.Common
Imports Xunit

Public Class LanguageTests

    Private Class F
        Inherits Form
    End Class

    <Fact>
    Public Sub SwitchingTheLanguageWritesLanguageJsonReloadsTheModuleAndRelabelsAForm()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "solnofen-tests", Guid.NewGuid().ToString("N")))
        Dim moduleId As String = GetType(LanguageTests).Assembly.GetName().Name
        Dim refreshed As Integer = 0
        Dim lang As New C_ModuleLanguage(moduleId, GetType(LanguageTests).Assembly)
        lang.s_attachAndSubscribe(Sub() refreshed += 1, Nothing)
        Dim second As String = Localizer.f_supportedCultures()(1).Key

        M_GlobalLanguage.s_set(second)
        lang.s_detachAndUnsubscribe()

        Assert.True(File.Exists(M_GlobalLanguage.f_path()))
        Assert.Equal(second, M_GlobalLanguage.f_get())
        Assert.Equal(1, refreshed)
        Assert.Equal(second, Localizer.f_currentCulture(moduleId))
        Using frm As New F With {.Name = "F"}
            Dim labels As Label() = {New Label With {.Name = "lbl1"}, New Label With {.Name = "lbl2"}, New Label With {.Name = "lbl3", .Text = "designer"}}
            frm.Controls.AddRange(labels)
            Localizer.s_localizeForm(frm)
            ' lbl2 has no text in the second language and falls back to English; lbl3 has none at all and keeps its own.
            Assert.Equal({"Eins", "Two", "designer"}, labels.Select(Function(l) l.Text).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TheLastUsedLanguageIsKeptBesideTheGlobalOneAndAnEmptyGlobalOneClearsBoth()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "solnofen-tests", Guid.NewGuid().ToString("N")))
        M_GlobalLanguage.s_set("en")
        M_GlobalLanguage.s_setLastUsed("xx")
        Assert.Equal({"en", "xx"}, {M_GlobalLanguage.f_get(), M_GlobalLanguage.f_getLastUsed()})

        M_GlobalLanguage.s_set(String.Empty)
        Assert.Equal({"", ""}, {M_GlobalLanguage.f_get(), M_GlobalLanguage.f_getLastUsed()})
    End Sub

End Class
