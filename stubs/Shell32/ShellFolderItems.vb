' Stand-in for the Windows Shell's FolderItems and FolderItem objects, not the real thing: the
' entries of a directory of the file system.
Public Class ShellFolderItems
    Implements FolderItems

    Private ReadOnly m_Items As List(Of FolderItem)

    Public Sub New(Items As List(Of FolderItem))
        m_Items = Items
    End Sub

    Public ReadOnly Property Count As Integer Implements FolderItems.Count
        Get
            Return m_Items.Count
        End Get
    End Property

    Public ReadOnly Property Application As IDispatch Implements FolderItems.Application, FolderItems.Parent
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' By index, or by name; Nothing when there is no such item.
    ''' </summary>
    Public Function Item(index As Object) As FolderItem Implements FolderItems.Item
        If TypeOf index Is String Then Return m_Items.FirstOrDefault(Function(i) i.Name = CStr(index))
        Dim n As Integer = CInt(index)
        If n < 0 OrElse n >= m_Items.Count Then Return Nothing
        Return m_Items(n)
    End Function

    Public Function _NewEnum() As Runtime.InteropServices.ComTypes.IEnumVARIANT Implements FolderItems._NewEnum
        Throw New NotSupportedException("_NewEnum: use Count and Item")
    End Function
End Class

Public Class ShellFolderItem
    Implements FolderItem

    Private ReadOnly m_Info As FileSystemInfo

    Public Sub New(Info As FileSystemInfo)
        m_Info = Info
    End Sub

    Public ReadOnly Property Application As IDispatch Implements FolderItem.Application, FolderItem.Parent
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Setting the name renames the file or folder.
    ''' </summary>
    Public Property Name As String Implements FolderItem.Name
        Get
            Return m_Info.Name
        End Get
        Set(value As String)
            Dim dst As String = IO.Path.Combine(IO.Path.GetDirectoryName(m_Info.FullName), value)
            If IsFolder Then
                CType(m_Info, DirectoryInfo).MoveTo(dst)
            Else
                CType(m_Info, FileInfo).MoveTo(dst)
            End If
        End Set
    End Property

    Public ReadOnly Property Path As String Implements FolderItem.Path
        Get
            Return m_Info.FullName
        End Get
    End Property

    Public ReadOnly Property GetLink As IDispatch Implements FolderItem.GetLink
        Get
            Throw New NotSupportedException("GetLink: no shell links here")
        End Get
    End Property

    ''' <summary>
    ''' The folder of a folder item, Nothing for a file.
    ''' </summary>
    Public ReadOnly Property GetFolder As IDispatch Implements FolderItem.GetFolder
        Get
            If Not IsFolder Then Return Nothing
            Return New ShellFolderObject(CType(m_Info, DirectoryInfo))
        End Get
    End Property

    Public ReadOnly Property IsLink As Boolean Implements FolderItem.IsLink
        Get
            Return (m_Info.Attributes And FileAttributes.ReparsePoint) <> 0
        End Get
    End Property

    Public ReadOnly Property IsFolder As Boolean Implements FolderItem.IsFolder, FolderItem.IsBrowsable
        Get
            Return TypeOf m_Info Is DirectoryInfo
        End Get
    End Property

    Public ReadOnly Property IsFileSystem As Boolean Implements FolderItem.IsFileSystem
        Get
            Return True
        End Get
    End Property

    Public Property ModifyDate As Date Implements FolderItem.ModifyDate
        Get
            Return m_Info.LastWriteTime
        End Get
        Set(value As Date)
            m_Info.LastWriteTime = value
        End Set
    End Property

    ''' <summary>
    ''' A file's length in bytes (capped at Integer.MaxValue); 0 for a folder.
    ''' </summary>
    Public ReadOnly Property Size As Integer Implements FolderItem.Size
        Get
            If IsFolder Then Return 0
            Return CInt(System.Math.Min(CType(m_Info, FileInfo).Length, Integer.MaxValue))
        End Get
    End Property

    ''' <summary>
    ''' "File folder" for a folder, else the extension in capitals and "File", as "TXT File".
    ''' </summary>
    Public ReadOnly Property Type As String Implements FolderItem.Type
        Get
            If IsFolder Then Return "File folder"
            If m_Info.Extension.Length < 2 Then Return "File"
            Return m_Info.Extension.Substring(1).ToUpper & " File"
        End Get
    End Property

    Public Function Verbs() As FolderItemVerbs Implements FolderItem.Verbs
        Throw New NotSupportedException("Verbs: no Windows desktop here")
    End Function

    Public Sub InvokeVerb(vVerb As Object) Implements FolderItem.InvokeVerb
        Throw New NotSupportedException("InvokeVerb: no Windows desktop here")
    End Sub
End Class
