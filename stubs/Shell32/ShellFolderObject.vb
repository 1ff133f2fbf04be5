' Stand-in for the Windows Shell's folder object, not the real thing: a directory of the file
' system, seen as Folder and as the dispatch-only ShellFolder (Dummi1 to Dummi4 are Folder's
' Application, Parent, GetDetailsOf and NewFolder).
Public Class ShellFolderObject
    Implements Folder, ShellFolder, IDispatch

    Private ReadOnly m_Dir As DirectoryInfo

    Public Sub New(Dir As DirectoryInfo)
        m_Dir = Dir
    End Sub

    Public ReadOnly Property Title As String Implements Folder.Title, ShellFolder.Title
        Get
            Return m_Dir.Name
        End Get
    End Property

    Public ReadOnly Property Application As IDispatch Implements Folder.Application, Folder.Parent
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Dummi1 As Object Implements ShellFolder.Dummi1, ShellFolder.Dummi2
        Get
            Return Application
        End Get
    End Property

    Public ReadOnly Property ParentFolder As Folder Implements Folder.ParentFolder
        Get
            If m_Dir.Parent Is Nothing Then Return Nothing
            Return New ShellFolderObject(m_Dir.Parent)
        End Get
    End Property

    Private ReadOnly Property ShellParentFolder As ShellFolder Implements ShellFolder.ParentFolder
        Get
            Return CType(ParentFolder, ShellFolder)
        End Get
    End Property

    ''' <summary>
    ''' Sub-folders first, then files, each by name.
    ''' </summary>
    Public Function Items() As FolderItems Implements Folder.Items
        Dim l As New List(Of FolderItem)
        For Each fsi As FileSystemInfo In m_Dir.GetDirectories.OrderBy(Function(d) d.Name).Cast(Of FileSystemInfo).Concat(m_Dir.GetFiles.OrderBy(Function(f) f.Name))
            l.Add(New ShellFolderItem(fsi))
        Next
        Return New ShellFolderItems(l)
    End Function

    Private Function ShellItems() As Object Implements ShellFolder.Items
        Return Items()
    End Function

    Public Function ParseName(bName As String) As FolderItem Implements Folder.ParseName
        Dim p As String = Path.Combine(m_Dir.FullName, bName)
        If File.Exists(p) Then Return New ShellFolderItem(New FileInfo(p))
        If Directory.Exists(p) Then Return New ShellFolderItem(New DirectoryInfo(p))
        Return Nothing
    End Function

    Public Sub NewFolder(bName As String, Optional vOptions As Object = Nothing) Implements Folder.NewFolder
        m_Dir.CreateSubdirectory(bName)
    End Sub

    Private Sub ShellNewFolder(bName As String, vOptions As Object) Implements ShellFolder.Dummi4
        NewFolder(bName, vOptions)
    End Sub

    ''' <summary>
    ''' vItem is a path or a FolderItem; a file is copied over one of the same name.
    ''' </summary>
    Public Sub CopyHere(vItem As Object, Optional vOptions As Object = Nothing) Implements Folder.CopyHere, ShellFolder.CopyHere
        ' vOptions is ignored and an existing file is replaced without asking, whereas the Windows
        ' Shell reads those option flags and by default shows progress and asks before replacing.
        Dim src As String = ItemPath(vItem)
        Dim dst As String = Path.Combine(m_Dir.FullName, Path.GetFileName(src))
        If Directory.Exists(src) Then
            CopyDirectory(New DirectoryInfo(src), dst)
        Else
            File.Copy(src, dst, True)
        End If
    End Sub

    Public Sub MoveHere(vItem As Object, Optional vOptions As Object = Nothing) Implements Folder.MoveHere
        Dim src As String = ItemPath(vItem)
        Dim dst As String = Path.Combine(m_Dir.FullName, Path.GetFileName(src))
        If Directory.Exists(src) Then
            Directory.Move(src, dst)
        Else
            File.Move(src, dst)
        End If
    End Sub

    Private Sub ShellMoveHere(vItem As Object, vOptions As Object) Implements ShellFolder.MoveHere
        MoveHere(vItem, vOptions)
    End Sub

    ''' <summary>
    ''' Columns 0 name, 1 size, 2 type, 3 date modified; anything else gives "".
    ''' </summary>
    Public Function GetDetailsOf(vItem As Object, iColumn As Integer) As String Implements Folder.GetDetailsOf, ShellFolder.Dummi3
        Dim item As FolderItem = TryCast(vItem, FolderItem)
        ' Any vItem that is not a FolderItem gives "" in this stub, unlike the Windows Shell,
        ' which returns the column's header text when vItem is Nothing.
        If item Is Nothing Then Return ""
        Select Case iColumn
            Case 0
                Return item.Name
            Case 1
                If item.IsFolder Then Return ""
                Return CMon.TB.Math.modMath.BytesToKbMbGb(CLng(item.Size))
            Case 2
                Return item.Type
            Case 3
                Return item.ModifyDate.ToString
        End Select
        Return ""
    End Function

    Private Shared Function ItemPath(vItem As Object) As String
        If TypeOf vItem Is FolderItem Then Return CType(vItem, FolderItem).Path
        Return CStr(vItem)
    End Function

    Private Shared Sub CopyDirectory(Src As DirectoryInfo, Dst As String)
        Directory.CreateDirectory(Dst)
        For Each f As FileInfo In Src.GetFiles
            f.CopyTo(Path.Combine(Dst, f.Name), True)
        Next
        For Each d As DirectoryInfo In Src.GetDirectories
            CopyDirectory(d, Path.Combine(Dst, d.Name))
        Next
    End Sub

    ' FolderItem.GetFolder hands the folder out as IDispatch; no type information is served.
    Private Function GetTypeInfoCount(ByRef pctinfo As Integer) As Integer Implements IDispatch.GetTypeInfoCount
        pctinfo = 0
        Return 0
    End Function

    Private Function GetTypeInfo(iTInfo As Integer, lcid As Integer) As Runtime.InteropServices.ComTypes.ITypeInfo Implements IDispatch.GetTypeInfo
        Throw New NotSupportedException("no type information")
    End Function

    Private Function GetIDsOfNames(ByRef riid As Guid, rgsNames() As String, cNames As Integer, lcid As Integer, rgDispId() As Integer) As Integer Implements IDispatch.GetIDsOfNames
        ' Late binding by name fails with E_NOTIMPL in this stub, unlike the Windows folder
        ' object, which answers dispatch calls.
        Return &H80004001 'E_NOTIMPL
    End Function

    Private Function Invoke(dispIdMember As Integer, ByRef riid As Guid, lcid As Integer, dwFlags As Integer, ByRef pDispParams As Runtime.InteropServices.ComTypes.DISPPARAMS, pVarResult() As Object, ByRef pExcepInfo As Runtime.InteropServices.ComTypes.EXCEPINFO, pArgErr() As IntPtr) As Integer Implements IDispatch.Invoke
        Return &H80004001 'E_NOTIMPL
    End Function
End Class
