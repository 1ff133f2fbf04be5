' Stand-in for the Windows Shell's Shell.Application object, not the real thing: CreateObject
' ("Shell.Application") makes this class under Mono. It serves folders of the file system; what
' drives the Windows desktop and its dialogs is not rebuilt and throws NotSupportedException.
<Runtime.InteropServices.ProgId("Shell.Application")>
Public Class ShellApplication
    Implements IShellDispatch

    ''' <summary>
    ''' The folder at the path vDir, or Nothing when there is none.
    ''' </summary>
    Public Function [Namespace](vDir As Object) As Folder Implements IShellDispatch.Namespace
        Dim path As String = TryCast(vDir, String)
        If path Is Nothing OrElse Not Directory.Exists(path) Then Return Nothing
        Return New ShellFolderObject(New DirectoryInfo(path))
    End Function

    Public ReadOnly Property Application As IDispatch Implements IShellDispatch.Application
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Parent As IDispatch Implements IShellDispatch.Parent
        Get
            Return Nothing
        End Get
    End Property

    Public Function BrowseForFolder(hWnd As Integer, Title As String, Otions As Integer, RootFolder As Object) As Folder Implements IShellDispatch.BrowseForFolder
        Throw New NotSupportedException("BrowseForFolder: no Windows desktop here")
    End Function

    Public Function Windows() As IDispatch Implements IShellDispatch.Windows
        Throw New NotSupportedException("Windows: no Windows desktop here")
    End Function

    Public Sub Open(vDir As Object) Implements IShellDispatch.Open, IShellDispatch.Explore
        Throw New NotSupportedException("Open/Explore: no Windows desktop here")
    End Sub

    Public Sub ControlPanelItem(bstrDir As String) Implements IShellDispatch.ControlPanelItem
        Throw New NotSupportedException("ControlPanelItem: no Windows desktop here")
    End Sub

    Public Sub Desktop() Implements IShellDispatch.MinimizeAll, IShellDispatch.UndoMinimizeALL, IShellDispatch.FileRun,
        IShellDispatch.CascadeWindows, IShellDispatch.TileVertically, IShellDispatch.TileHorizontally,
        IShellDispatch.ShutdownWindows, IShellDispatch.Suspend, IShellDispatch.EjectPC, IShellDispatch.SetTime,
        IShellDispatch.TrayProperties, IShellDispatch.Help, IShellDispatch.FindFiles, IShellDispatch.FindComputer,
        IShellDispatch.RefreshMenu
        Throw New NotSupportedException("no Windows desktop here")
    End Sub
End Class
