''' <summary>The desktop program's start: --validate runs the headless licence check, --first-run opens with the welcome.</summary>
Module M_Program

    <STAThread>
    Sub Main(args As String())
        If args.Contains("--validate") Then M_DeskLauncher.s_runValidate() Else M_DeskLauncher.s_run(args.Contains("--first-run"))
    End Sub

End Module
