' Declares managed views of the Shell32 automation interfaces (folders, folder items, verbs and
' the shell dispatch object) so that .NET code can call the Windows shell through COM.
' IShellDispatch.Namespace hands out a Folder; Folder.Items and ParseName lead to FolderItems and
' FolderItem; FolderItem.Verbs leads to FolderItemVerbs and FolderItemVerb. The dual interfaces
' are bound by their vtable, so member order counts. ShellFolder carries the same GUID as Folder
' but is bound only through IDispatch, so each of its calls goes by the DispId set on the member.
#Region "Imports"

Imports System.Runtime.InteropServices

#End Region

Namespace FileSystem.Shell32
''' <summary>
''' The interface is dual and bound by vtable, so the slots follow the declaration order; inserting,
''' removing or reordering members calls the wrong native method without any compile error.
''' </summary>
<ComImport(), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface Folder
    ReadOnly Property Title() As String
    ReadOnly Property Application() As IDispatch
    ReadOnly Property Parent() As IDispatch
    ReadOnly Property ParentFolder() As Folder
    Function Items() As FolderItems
    Function ParseName(ByVal bName As String) As FolderItem
    ''' <summary>
    ''' The optional vOptions arguments reach COM as VARIANTs, so Nothing is passed as an empty
    ''' value and not left out.
    ''' </summary>
    Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing)
    Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
    Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
    Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
End Interface

''' <summary>
''' The same vtable ordering rule applies here: ModifyDate and Name are read/write, so each holds a
''' getter and a setter slot in that place.
''' </summary>
<ComImport(), Guid("FAC32C80-CBE4-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface FolderItem
    ReadOnly Property Application() As IDispatch
    ReadOnly Property Parent() As IDispatch
    Property Name() As String
    ReadOnly Property Path() As String
    ReadOnly Property GetLink() As IDispatch
    ReadOnly Property GetFolder() As IDispatch
    ReadOnly Property IsLink() As Boolean
    ReadOnly Property IsFolder() As Boolean
    ReadOnly Property IsFileSystem() As Boolean
    ReadOnly Property IsBrowsable() As Boolean
    Property ModifyDate() As Date
    ReadOnly Property Size() As Integer
    ReadOnly Property Type() As String
    ''' <summary>
    ''' Returns the verb collection that InvokeVerb also draws on; a FolderItemVerb from it runs
    ''' with DoIt.
    ''' </summary>
    Function Verbs() As FolderItemVerbs
    Sub InvokeVerb(ByVal vVerb As Object)
End Interface

<ComImport(), Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface FolderItemVerb
    ReadOnly Property Application() As IDispatch
    ReadOnly Property Parent() As IDispatch
    ReadOnly Property Name() As String
    Sub DoIt()
End Interface

<ComImport(), Guid("1F8352C0-50B0-11CF-960C-0080C7F4EE85"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface FolderItemVerbs
    ReadOnly Property Count() As Integer
    ReadOnly Property Application() As IDispatch
    ReadOnly Property Parent() As IDispatch
    Function Item(ByVal index As Object) As FolderItemVerb
    ''' <summary>
    ''' DispId -4 is the standard COM enumerator ID, and FHidden/FRestricted keep the member out of
    ''' normal type-library browsing; callers enumerate through IEnumVARIANT or index with Item.
    ''' </summary>
    <DispId(-4), TypeLibFunc(TypeLibFuncFlags.FHidden Or TypeLibFuncFlags.FRestricted)> _
    Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
End Interface

<ComImport(), Guid("744129E0-CBE5-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface FolderItems
    ReadOnly Property Count() As Integer
    ReadOnly Property Application() As IDispatch
    ReadOnly Property Parent() As IDispatch
    Function Item(ByVal index As Object) As FolderItem
    ''' <summary>
    ''' This is the same enumerator contract as FolderItemVerbs._NewEnum; Item takes an Object so
    ''' that the shell can accept either an index or a name.
    ''' </summary>
    <DispId(-4), TypeLibFunc(TypeLibFuncFlags.FHidden Or TypeLibFuncFlags.FRestricted)> _
    Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
End Interface

''' <summary>
''' The GUID is the standard IDispatch IID; the interface derives from IUnknown so that these four
''' methods fill the IDispatch vtable slots in that exact order.
''' </summary>
<Guid("00020400-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDispatch
    ''' <summary>
    ''' PreserveSig hands the raw HRESULT back as an Integer in place of raising an exception, so
    ''' callers must check it themselves.
    ''' </summary>
    <PreserveSig()> Function GetTypeInfoCount(<Out()> ByRef pctinfo As Integer) As Integer
    Function GetTypeInfo(<MarshalAs(UnmanagedType.U4)> ByVal iTInfo As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer) As System.Runtime.InteropServices.ComTypes.ITypeInfo
    ''' <summary>
    ''' The names go as an array of wide-string pointers, and rgDispId must be sized by the caller
    ''' to cNames before the call, since the native side fills it in place.
    ''' </summary>
    <PreserveSig()> Function GetIDsOfNames(ByRef riid As Guid, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPWStr)> ByVal rgsNames() As String, <MarshalAs(UnmanagedType.U4)> ByVal cNames As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer, <MarshalAs(UnmanagedType.LPArray), Out()> ByVal rgDispId() As Integer) As Integer
    <PreserveSig()> Function Invoke(ByVal dispIdMember As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer, <MarshalAs(UnmanagedType.U4)> ByVal dwFlags As Integer, ByRef pDispParams As System.Runtime.InteropServices.ComTypes.DISPPARAMS, <Out()> ByVal pVarResult() As Object, ByRef pExcepInfo As System.Runtime.InteropServices.ComTypes.EXCEPINFO, <Out()> ByVal pArgErr() As IntPtr) As Integer
End Interface

''' <summary>
''' Namespace is the usual entry point: it turns a path or special-folder value into a Folder that
''' the other interfaces here can walk.
''' </summary>
<ComImport(), Guid("D8F015C0-C278-11CE-A49E-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IShellDispatch
    ReadOnly Property Application() As IDispatch
    ReadOnly Property Parent() As IDispatch
    ''' <summary>
    ''' The brackets are needed because Namespace is a Visual Basic keyword; the COM member name
    ''' stays unchanged.
    ''' </summary>
    Function [Namespace](ByVal vDir As Object) As Folder
    Function BrowseForFolder(ByVal hWnd As Integer, ByVal Title As String, ByVal Otions As Integer, ByVal RootFolder As Object) As Folder
    Function Windows() As IDispatch
    Sub Open(ByVal vDir As Object)
    Sub Explore(ByVal vDir As Object)
    Sub MinimizeAll()
    Sub UndoMinimizeALL()
    Sub FileRun()
    Sub CascadeWindows()
    Sub TileVertically()
    Sub TileHorizontally()
    Sub ShutdownWindows()
    Sub Suspend()
    Sub EjectPC()
    Sub SetTime()
    Sub TrayProperties()
    Sub Help()
    Sub FindFiles()
    Sub FindComputer()
    Sub RefreshMenu()
    Sub ControlPanelItem(ByVal bstrDir As String)
End Interface

'Shell32.Folder interface
<ComImport(), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface ShellFolder
    ''' <summary>
    ''' Binding goes through IDispatch by these DispId values, so the declaration order here can
    ''' differ from Folder; only the DispIds have to match what the shell object exposes.
    ''' </summary>
    <DispId(1610743809)> ReadOnly Property Dummi1 As Object
    <DispId(1610743810)> ReadOnly Property Dummi2 As Object
    <DispId(1610743811)> ReadOnly Property ParentFolder As ShellFolder
    ''' <summary>
    ''' DispId 0 marks the default member, so a late-bound read of the object with no member name
    ''' returns Title.
    ''' </summary>
    <DispId(0)> ReadOnly Property Title As String 'Default Eigenschaft
    ''' <summary>
    ''' The In attributes marshal vItem and vOptions one way only, and vOptions may be left out;
    ''' MoveHere below has no default, so both arguments must be given.
    ''' </summary>
    <DispId(1610743816)> Sub CopyHere(<[In]> vItem As Object, <[In]> Optional vOptions As Object = Nothing)
    <DispId(1610743817)> Function Dummi3(vItem As Object, iColumn As Integer) As String
    <DispId(1610743815)> Sub MoveHere(vItem As Object, vOptions As Object)
    <DispId(1610743814)> Sub Dummi4(bName As String, vOptions As Object)
    <DispId(1610743812)> Function Items() As Object
End Interface

End Namespace
