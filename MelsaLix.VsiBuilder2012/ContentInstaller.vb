Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Xml

''' <summary>
''' Static-only helper for the content installer history file and the IDE and SDK install folders
''' read from the registry; the private constructor blocks instances.
''' </summary>
Public NotInheritable Class ContentInstaller

    Shared contentHistoryFile As String

    Shared _contentVersion As String = String.Empty
    Shared _dotNet45Sdk As String = String.Empty
    Shared _visualStudio2012Path As String = String.Empty
    Shared _visualBasic2012Path As String = String.Empty
    Shared _visualCSharp2012Path As String = String.Empty
    Private Shared _isVisualStudioContentInstallerHistoryAvailable As Boolean = False
    ''' <summary>
    ''' Gets a value indicating whether the file ContentInstallerHistory.xml 
    ''' is available in the MyDocuments\Visual Studio 2005 folder
    ''' </summary>
    ''' <value>
    '''   <c>true</c> if this instance is visual studio content installer history available; otherwise, <c>false</c>.
    ''' </value>
    Public Shared ReadOnly Property IsVisualStudioContentInstallerHistoryAvailable() As Boolean
        Get
            ' Checks the disk on every call, so the result can change between calls.
            _isVisualStudioContentInstallerHistoryAvailable = _
                File.Exists(My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\visual studio 2005\ContentInstallerHistory.xml")
            Return _isVisualStudioContentInstallerHistoryAvailable
        End Get
    End Property
    ''' <summary>
    ''' Gets Installed Contents For Uninstall.
    ''' </summary>
    ''' <value>
    ''' A <see cref="ObservableCollection(Of ContentToUninstall)"/> containing project items 
    ''' that was installed and can be uninstalled
    ''' </value>
    Public Shared ReadOnly Property ContentsToUninstall() As ObservableCollection(Of ContentToUninstall)
        Get
            ' Every access re-reads the history file and builds a new collection. Any failure,
            ' including a missing file, yields Nothing instead of an exception.
            Try
                Return GetInstalledContentsForUninstall()
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Lookup order is the full IDE, then the VB Express edition, then the C# Express edition.
    ''' Returns Nothing when none of them has a non-empty InstallDir.
    ''' </summary>
    Private Shared Function getVisualStudio2012Dir() As String
        Try
            _visualStudio2012Path = My.Computer.Registry.GetValue( _
                "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\VisualStudio\11.0", _
                "InstallDir", "")?.ToString()
            _visualBasic2012Path = My.Computer.Registry.GetValue( _
                "HKEY_LOCAL_MACHINE\Software\Microsoft\VBExpress\11.0", _
                "InstallDir", "")?.ToString()
            _visualCSharp2012Path = My.Computer.Registry.GetValue( _
                "HKEY_LOCAL_MACHINE\Software\Microsoft\VCSExpress\11.0", _
                "InstallDir", "")?.ToString()
        Catch ex As Exception
        End Try
        If Not String.IsNullOrEmpty(_visualStudio2012Path) Then
            Return _visualStudio2012Path
        ElseIf Not String.IsNullOrEmpty(_visualBasic2012Path) Then
            Return _visualBasic2012Path
        ElseIf Not String.IsNullOrEmpty(_visualCSharp2012Path) Then
            Return _visualCSharp2012Path
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Gets Visual Studio InstallDir from the registry to avoid 
    ''' relying on VSInstallDir Environment Variable which can 
    ''' be nullified when other dev env installers modify it
    ''' </summary>
    ''' <value>a <see cref="String"/></value>
    ''' <returns>The path of Visual Studio 2012</returns>
    Public Shared ReadOnly Property VisualStudio2012InstallDir() As String
        Get
            Return getVisualStudio2012Dir()
        End Get
    End Property
    ''' <summary>
    ''' Gets .Net Framework 4.5 Sdk InstallDir from the registry
    ''' </summary>
    ''' <value>a string</value>
    ''' <returns>Returns the path of .Net Fx 4.5 Sdk</returns>
    Public Shared ReadOnly Property DotNet45SdkInstallDir() As String
        Get
            ' Any failure returns String.Empty, unlike VisualStudio2012InstallDir, which returns
            ' Nothing.
            Try
                _dotNet45Sdk = My.Computer.Registry.GetValue( _
                         "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SDKs\Windows\v8.0A", _
                         "InstallationFolder", _
                         "").ToString()
                Return _dotNet45Sdk
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
    End Property
    ''' <summary>
    ''' If the ContentInstallerHistory.xml file exists in the user MyDocuments folder
    ''' then this function returns the list of content items that are installed
    ''' and can be uninstalled by the user in a collection of <see cref="ContentToUninstall"/>
    ''' objects.
    ''' </summary>
    ''' <returns> A Collection of <see cref="ObservableCollection(Of ContentToUninstall)"/> objects.
    ''' </returns>
    ''' <exception cref="System.IO.FileNotFoundException">
    ''' It's thrown when the ContentInstallerHistory.xml file 
    ''' does not exist in the MyDocuments\Visual Studio 2005 folder
    ''' </exception>
    ''' <exception cref="System.IO.DirectoryNotFoundException">
    ''' It's thrown when the ContentInstallerHistory.xml file 
    ''' does not exist in the MyDocuments folder
    ''' </exception>
    ''' <seealso cref="ContentToUninstall"/>
    Private Shared Function GetInstalledContentsForUninstall() As ObservableCollection(Of ContentToUninstall)
        If Not IsVisualStudioContentInstallerHistoryAvailable Then
            Throw New InvalidOperationException("The ContentInstallerHistory.xml file is not available")
        End If
        ' The existence check above can pass while the open here still fails, for example if the
        ' file is removed in between.
        Dim reader As XmlTextReader = Nothing
        Try
            reader = New XmlTextReader(My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\visual studio 2005\ContentInstallerHistory.xml")
            ' With no resolver, DTDs and external entities named in the history file are not
            ' fetched.
            reader.XmlResolver = Nothing
            ' UninstallContents uses this path to replace the file, so a read must happen before
            ' it is used there.
            contentHistoryFile = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\visual studio 2005\ContentInstallerHistory.xml"
            Dim contentItem As ContentToUninstall = Nothing
            Dim ContentsList As New ObservableCollection(Of ContentToUninstall)()
            While reader.Read()
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        ' Any element with attributes starts a new item, so the root element,
                        ' which has none, creates nothing.
                        If reader.HasAttributes Then
                            contentItem = New ContentToUninstall()
                            While reader.MoveToNextAttribute()
                                If "type" = LCase(reader.Name) Then
                                    contentItem.Type = reader.Value
                                ElseIf "name" = LCase(reader.Name) Then
                                    contentItem.Name = reader.Value
                                ElseIf "timestamp" = LCase(reader.Name) Then
                                    contentItem.TimeStamp = reader.Value
                                ElseIf "description" = LCase(reader.Name) Then
                                    contentItem.Description = reader.Value
                                End If
                            End While
                        End If
                    ' The text of the element that follows sets InstalledPath and commits the
                    ' current item. Text that appears before any attributed element is ignored.
                    Case XmlNodeType.Text
                        If contentItem IsNot Nothing Then
                            contentItem.InstalledPath = reader.Value
                            ContentsList.Add(contentItem)
                        End If
                End Select
            End While
            reader.Close()
            Return ContentsList
        Catch fe As System.IO.FileNotFoundException
            Throw New System.IO.FileNotFoundException( _
                "Unable to find the file containing the list of installed content items." & _
                " Probably no additional content items have been installed yet.")
        Catch de As System.IO.DirectoryNotFoundException
            Throw New System.IO.DirectoryNotFoundException( _
                "Unable to find the file containing the list of installed content items. " & _
                "Probably no additional content items have been installed yet.")
        Catch ex As Exception
            Throw
        Finally
            ' Also closes the file when a malformed history makes Read throw.
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Function
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Finds and uninstalls the specified content by deleting its installed file, 
    ''' removing the ContentItem from the ContentInstallerHistory.xml file and 
    ''' writing the modified file to disk in 
    ''' the MyDocuments\Visual Studio 2005 folder.
    ''' </summary>
    ''' <param name="contents">A <see cref="System.Collections.Generic.IEnumerable(Of ContentToUninstall)"/> beeing
    ''' uninstalled</param>
    ''' <exception cref="System.InvalidOperationException">
    ''' Thrown when no content is selected or when some content items could not be removed
    ''' </exception>
    Public Shared Sub UninstallContents(contents As Generic.IEnumerable(Of ContentToUninstall))
        ' This rejects an empty selection before the temporary file is created.
        If contents.Count < 1 Then
            Throw New InvalidOperationException("No content selected yet.")
        End If

        'Copy the file
        Dim randomNewName As String = Path.GetTempFileName()

        ' The new history is written to a temporary file first, so the original stays intact until
        ' the swap below.
        Dim vsContentFileWriter As New StreamWriter(randomNewName)

        'Write out the root node.
        Dim itemType As String = ""
        Dim fDeletionError As Boolean

        Dim itemTimeStamp As String = ""
        Dim itemName As String = ""
        Dim itemDescription As String = ""
        vsContentFileWriter.WriteLine("<VSContentInstallerHistory>")
        ' This read also sets contentHistoryFile, which the swap below depends on.
        Try
            For Each contentItemToUninstall As ContentToUninstall In GetInstalledContentsForUninstall()
                ' Items are matched only by InstalledPath. If two selected items share the same path,
                ' SingleOrDefault throws.
                If contents.SingleOrDefault(Function(selectedItem) selectedItem.InstalledPath = contentItemToUninstall.InstalledPath) IsNot Nothing Then
                    Try
                        ' File.Delete does not throw when the file is already gone, so a missing file
                        ' still counts as uninstalled and drops out of the history.
                        File.Delete(contentItemToUninstall.InstalledPath)
                        ContentsToUninstall.Remove(contentItemToUninstall)
                    Catch ex As Exception
                        'If for any reason we cannot delete the file raise an error.
                        fDeletionError = True
                        itemName = Security.SecurityElement.Escape(contentItemToUninstall.Name)
                        itemType = Security.SecurityElement.Escape(contentItemToUninstall.Type)
                        itemTimeStamp = Security.SecurityElement.Escape(contentItemToUninstall.TimeStamp)
                        itemDescription = Security.SecurityElement.Escape(contentItemToUninstall.Description)
                        vsContentFileWriter.WriteLine("  <ContentItem Type=""" & itemType & """ TimeStamp=""" & itemTimeStamp & """ Name=""" & itemName & """ Description=""" & itemDescription & """>")
                        vsContentFileWriter.WriteLine("    <InstalledFilePath>" & Security.SecurityElement.Escape(contentItemToUninstall.InstalledPath) & "</InstalledFilePath>")
                        vsContentFileWriter.WriteLine("  </ContentItem>")
                        Continue For
                    End Try
                Else
                    itemName = Security.SecurityElement.Escape(contentItemToUninstall.Name)
                    itemType = Security.SecurityElement.Escape(contentItemToUninstall.Type)
                    itemTimeStamp = Security.SecurityElement.Escape(contentItemToUninstall.TimeStamp)
                    itemDescription = Security.SecurityElement.Escape(contentItemToUninstall.Description)
                    vsContentFileWriter.WriteLine("  <ContentItem Type=""" & itemType & """ TimeStamp=""" & itemTimeStamp & """ Name=""" & itemName & """ Description=""" & itemDescription & """>")
                    vsContentFileWriter.WriteLine("    <InstalledFilePath>" & Security.SecurityElement.Escape(contentItemToUninstall.InstalledPath) & "</InstalledFilePath>")
                    vsContentFileWriter.WriteLine("  </ContentItem>")
                End If
            Next
        Catch ex As Exception
            ' A failed read or match leaves no open writer or temporary file behind.
            vsContentFileWriter.Close()
            File.Delete(randomNewName)
            Throw
        End Try
        vsContentFileWriter.WriteLine("</VSContentInstallerHistory>")

        vsContentFileWriter.Close()
        ' If the delete or move fails, the new content is kept next to the original with a .new
        ' extension, for example ContentInstallerHistory.new, and the error is rethrown.
        Try
            File.Delete(contentHistoryFile)
            File.Move(randomNewName, contentHistoryFile)
            ' The rewritten history file is marked hidden.
            File.SetAttributes(contentHistoryFile, FileAttributes.Hidden)
        Catch ex As Exception
            Dim newFileName As String = Path.ChangeExtension(contentHistoryFile, ".new")
            File.Move(randomNewName, newFileName)
            Throw
        End Try

        ' Deletion failures are reported only after the history has been rewritten, so the
        ' successful removals are kept.
        If fDeletionError Then
            Throw New InvalidOperationException("Uninstall finished but some errors occurred. Probably some content items could not be removed.")
        End If
    End Sub
End Class
''' <summary>
''' This class used to store the project items that the user can uninstall.
''' </summary>
Public Class ContentToUninstall
    Public Property Description As String
    Public Property TimeStamp As String
    Public Property InstalledPath As String
    Public Property Type As String
    Public Property Name As String
End Class
