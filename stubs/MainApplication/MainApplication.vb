' Stand-in for the main application, whose exe UpgradeVersion starts after an upgrade.
' It only records that it was started, in MainApplication.started in the current folder.
Module MainApplication
    Sub Main()
        IO.File.AppendAllText("MainApplication.started", DateTime.Now.ToString("s") & Environment.NewLine)
    End Sub
End Module
