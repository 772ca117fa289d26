''' <summary>
''' Runs the ContentInstaller jobs against a history file in MyDocuments and values in
''' HKEY_LOCAL_MACHINE. The test command points both at temporary folders (HOME and
''' MONO_REGISTRY_PATH); the tests share them, so they run one after another.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Class ContentInstallerTests

    Private Shared ReadOnly Documents As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    Private Shared ReadOnly HistoryFolder As String = Path.Combine(Documents, "visual studio 2005")
    Private Shared ReadOnly HistoryFile As String = Path.Combine(HistoryFolder, "ContentInstallerHistory.xml")
    ''' <summary>
    ''' These are the four keys the registry tests write; the constructor deletes each one, so every
    ''' test starts with none of them.
    ''' </summary>
    Private Shared ReadOnly RegistryKeys As String() = {
        "SOFTWARE\Microsoft\VisualStudio\11.0", "Software\Microsoft\VBExpress\11.0",
        "Software\Microsoft\VCSExpress\11.0", "SOFTWARE\Microsoft\Microsoft SDKs\Windows\v8.0A"}
    Private Shared ReadOnly InstalledFolder As String = Path.Combine(Documents, "installed")

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this reset runs before every test.
    ''' </summary>
    Public Sub New()
        ' Never touch the real Documents folder or the machine's registry store.
        Assert.StartsWith(Path.GetTempPath(), HistoryFolder)
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")))
        For Each folder In {HistoryFolder, InstalledFolder}
            ' The folders are removed recursively, so no history or installed file from an earlier
            ' test remains, and the history reads as unavailable until WriteHistory runs.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        For Each key In RegistryKeys
            ' Passing False makes a missing key a no-op instead of an error.
            Registry.LocalMachine.DeleteSubKeyTree(key, False)
        Next
        ' Install writes into this folder, so it is recreated; the history folder is left absent.
        Directory.CreateDirectory(InstalledFolder)
    End Sub

    ''' <summary>
    ''' The content file is written, but nothing is recorded until the item is passed to
    ''' WriteHistory.
    ''' </summary>
    Private Function Install(name As String) As ContentToUninstall
        Dim item As New ContentToUninstall With {
            .Type = "VSTemplate", .TimeStamp = "2026-12-15T10:00:00", .Name = name,
            .Description = name & " template", .InstalledPath = Path.Combine(InstalledFolder, name & ".zip")}
        File.WriteAllText(item.InstalledPath, name)
        Return item
    End Function

    ''' <summary>
    ''' The file is overwritten with the given items in order; name, description and path go through
    ''' SecurityElement.Escape, so "Salt &amp; ..." is written as "Salt &amp;amp; ...".
    ''' </summary>
    Private Shared Sub WriteHistory(ParamArray items As ContentToUninstall())
        Directory.CreateDirectory(HistoryFolder)
        Dim xml As New Text.StringBuilder("<VSContentInstallerHistory>" & vbLf)
        For Each item In items
            xml.AppendFormat("  <ContentItem Type=""{0}"" TimeStamp=""{1}"" Name=""{2}"" Description=""{3}"">" & vbLf,
                             item.Type, item.TimeStamp, Security.SecurityElement.Escape(item.Name), Security.SecurityElement.Escape(item.Description))
            xml.AppendFormat("    <InstalledFilePath>{0}</InstalledFilePath>" & vbLf & "  </ContentItem>" & vbLf, Security.SecurityElement.Escape(item.InstalledPath))
        Next
        File.WriteAllText(HistoryFile, xml.Append("</VSContentInstallerHistory>").ToString())
    End Sub

    Private Shared Function RecordedNames() As String()
        ' This needs a history file, since ContentsToUninstall is Nothing without one.
        Return ContentInstaller.ContentsToUninstall.Select(Function(item) item.Name).ToArray()
    End Function

    Private Shared Sub SetRegistryValue(key As String, name As String, value As String)
        ' CreateSubKey also opens an existing key, so later calls overwrite the value.
        Using created = Registry.LocalMachine.CreateSubKey(key)
            created.SetValue(name, value)
        End Using
    End Sub

    <Fact>
    Public Sub HistoryIsAvailableOnceTheFileExists()
        Assert.False(ContentInstaller.IsVisualStudioContentInstallerHistoryAvailable)
        WriteHistory(Install("First"))
        Assert.True(ContentInstaller.IsVisualStudioContentInstallerHistoryAvailable)
    End Sub

    <Fact>
    Public Sub ContentsToUninstallReadsEveryItemOrNothingWithoutHistory()
        ' Without history the property is Nothing, not an empty collection.
        Assert.Null(ContentInstaller.ContentsToUninstall)
        Dim expected = {Install("First"), Install("Second")}
        WriteHistory(expected)
        Dim items = ContentInstaller.ContentsToUninstall
        Assert.Equal(2, items.Count)
        For i = 0 To 1
            ' Items are compared by index, so they must come back in the order they were written.
            Assert.Equal(expected(i).Type, items(i).Type)
            Assert.Equal(expected(i).TimeStamp, items(i).TimeStamp)
            Assert.Equal(expected(i).Name, items(i).Name)
            Assert.Equal(expected(i).Description, items(i).Description)
            Assert.Equal(expected(i).InstalledPath, items(i).InstalledPath)
        Next
    End Sub

    <Fact>
    Public Sub UninstallDeletesTheSelectedItemAndRewritesTheHistory()
        ' The kept item's name, and so its description and path, holds characters that XML escapes.
        Dim first = Install("First"), second = Install("Salt & ""Pepper"" <Pack>")
        WriteHistory(first, second)
        ' Only "First" is selected, so the history must be rewritten with the escaped second item
        ' intact.
        ContentInstaller.UninstallContents(ContentInstaller.ContentsToUninstall.Where(Function(item) item.Name = "First"))
        Assert.False(File.Exists(first.InstalledPath))
        Assert.True(File.Exists(second.InstalledPath))
        Assert.Equal({second.Name}, RecordedNames())
        ' These match only if the rewrite escaped the values again and the read unescaped them.
        Assert.Equal(second.Description, ContentInstaller.ContentsToUninstall(0).Description)
        Assert.Equal(second.InstalledPath, ContentInstaller.ContentsToUninstall(0).InstalledPath)
    End Sub

    <Fact>
    Public Sub UninstallOfNothingThrowsAndChangesNothing()
        Dim first = Install("First")
        WriteHistory(first)
        Dim before = File.ReadAllText(HistoryFile)
        Dim ex = Assert.Throws(Of InvalidOperationException)(
            Sub() ContentInstaller.UninstallContents(New ContentToUninstall() {}))
        Assert.Equal("No content selected yet.", ex.Message)
        Assert.True(File.Exists(first.InstalledPath))
        Assert.Equal(before, File.ReadAllText(HistoryFile))
    End Sub

    <Fact>
    Public Sub UninstallKeepsAnItemWhoseFileCannotBeDeleted()
        Dim locked = Install("Locked"), first = Install("First")
        File.Delete(locked.InstalledPath)
        ' A directory now sits at the recorded path, so the item's file cannot be deleted.
        Directory.CreateDirectory(locked.InstalledPath)
        WriteHistory(locked, first)
        Assert.Throws(Of InvalidOperationException)(
            Sub() ContentInstaller.UninstallContents(ContentInstaller.ContentsToUninstall))
        Assert.False(File.Exists(first.InstalledPath))
        Assert.Equal({"Locked"}, RecordedNames())
        Assert.Equal(locked.Description, ContentInstaller.ContentsToUninstall(0).Description)
    End Sub

    <Fact>
    Public Sub VisualStudio2012InstallDirPrefersTheFullIdeThenVBExpress()
        ' Each key added outranks the last: VCSExpress, then VBExpress, then the full VisualStudio
        ' key.
        Assert.Null(ContentInstaller.VisualStudio2012InstallDir)
        SetRegistryValue("Software\Microsoft\VCSExpress\11.0", "InstallDir", "/vcs/")
        Assert.Equal("/vcs/", ContentInstaller.VisualStudio2012InstallDir)
        SetRegistryValue("Software\Microsoft\VBExpress\11.0", "InstallDir", "/vb/")
        Assert.Equal("/vb/", ContentInstaller.VisualStudio2012InstallDir)
        SetRegistryValue("SOFTWARE\Microsoft\VisualStudio\11.0", "InstallDir", "/vs/")
        Assert.Equal("/vs/", ContentInstaller.VisualStudio2012InstallDir)
    End Sub

    <Fact>
    Public Sub DotNet45SdkInstallDirReadsTheV80AFolder()
        ' A missing SDK key gives String.Empty, unlike the Nothing from
        ' VisualStudio2012InstallDir.
        Assert.Equal(String.Empty, ContentInstaller.DotNet45SdkInstallDir)
        SetRegistryValue("SOFTWARE\Microsoft\Microsoft SDKs\Windows\v8.0A", "InstallationFolder", "/sdk/")
        Assert.Equal("/sdk/", ContentInstaller.DotNet45SdkInstallDir)
    End Sub
End Class
