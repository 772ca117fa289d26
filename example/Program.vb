''' <summary>
''' Prints what ContentInstaller reads; given item names, uninstalls the recorded items with those names.
''' </summary>
Module Program
    Sub Main(args As String())
        If args.Length = 0 Then
            ' The install directory prints as "none" when it is Nothing, but the SDK directory is
            ' printed as is, so a missing key shows as an empty value (the tests expect
            ' String.Empty).
            Console.WriteLine("VisualStudio2012InstallDir: " & If(ContentInstaller.VisualStudio2012InstallDir, "none"))
            Console.WriteLine("DotNet45SdkInstallDir: " & ContentInstaller.DotNet45SdkInstallDir)
            Console.WriteLine("IsVisualStudioContentInstallerHistoryAvailable: " & ContentInstaller.IsVisualStudioContentInstallerHistoryAvailable)
            Dim contents = ContentInstaller.ContentsToUninstall
            ' Nothing means no history file was found, not a history with zero items.
            If contents Is Nothing Then
                Console.WriteLine("No content items are recorded.")
                Return
            End If
            For Each item In contents
                Console.WriteLine(String.Join(vbTab, item.Type, item.Name, item.TimeStamp, item.Description, item.InstalledPath))
            Next
        Else
            Try
                ' An empty collection stands in for a missing history, so the filter still runs;
                ' an empty selection makes UninstallContents throw, and the handler below prints
                ' that message.
                Dim recorded = If(ContentInstaller.ContentsToUninstall, New ObjectModel.ObservableCollection(Of ContentToUninstall)())
                ' Names must match exactly, with case, and every recorded item with a listed name
                ' is selected.
                ContentInstaller.UninstallContents(recorded.Where(Function(item) args.Contains(item.Name)))
                Console.WriteLine("Done.")
            Catch ex As InvalidOperationException
                Console.WriteLine(ex.Message)
            End Try
        End If
    End Sub
End Module
