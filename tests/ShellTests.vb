Imports CMon.TB.FileSystem.Shell32

' Through the Shell's interfaces as a caller uses them, on the Shell.Application stand-in.
Public Class ShellTests
    ''' <summary>
    ''' Each call makes a new, uniquely named folder under the temp path, so tests never share
    ''' files; the GUID's "N" format gives 32 hex digits with no hyphens.
    ''' </summary>
    Private Shared Function NewDir() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath, "cmontb-shell-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub ShellApplication_ListsCopiesMovesAndCreates()
        Dim root As String = NewDir()
        Dim other As String = NewDir()
        ' New Byte(1535) gives 1536 zero bytes, which is exactly 1.5 × 1024, so the size column
        ' below is expected to read 1.5KB.
        IO.File.WriteAllBytes(IO.Path.Combine(root, "b.txt"), New Byte(1535) {})
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "sub"))
        IO.File.WriteAllText(IO.Path.Combine(other, "copy.txt"), "c")
        IO.File.WriteAllText(IO.Path.Combine(other, "move.txt"), "m")

        Dim shell As IShellDispatch = CType(CreateObject("Shell.Application"), IShellDispatch)
        Dim f As Folder = shell.Namespace(root)
        Assert.Equal(IO.Path.GetFileName(root), f.Title)
        Dim items As FolderItems = f.Items
        ' At this point root holds only b.txt and sub; the files written to other are not counted.
        Assert.Equal(2, items.Count)
        ' Index 0 being sub means the listing is expected to put folders before files.
        Assert.Equal("sub", items.Item(0).Name)
        Assert.True(items.Item(0).IsFolder)
        Dim b As FolderItem = items.Item("b.txt")
        Assert.Equal(1536, b.Size)
        Assert.Equal("b.txt", f.GetDetailsOf(b, 0))
        ' The local decimal separator is swapped for a dot so the check holds under any culture.
        Assert.Equal("1.5KB", f.GetDetailsOf(b, 1).Replace(CMon.TB.Math.modMath.DecimalPoint, "."))

        f.CopyHere(IO.Path.Combine(other, "copy.txt"))
        ' MoveHere gets a FolderItem from ParseName, while CopyHere above gets a plain path
        ' string.
        f.MoveHere(shell.Namespace(other).ParseName("move.txt"))
        f.NewFolder("new")
        Assert.Equal("c", IO.File.ReadAllText(IO.Path.Combine(root, "copy.txt")))
        Assert.True(IO.File.Exists(IO.Path.Combine(other, "copy.txt")))
        Assert.Equal("m", IO.File.ReadAllText(IO.Path.Combine(root, "move.txt")))
        Assert.False(IO.File.Exists(IO.Path.Combine(other, "move.txt")))
        Assert.True(IO.Directory.Exists(IO.Path.Combine(root, "new")))
        ' A missing name gives Nothing rather than an exception, for ParseName and for Namespace
        ' alike.
        Assert.Null(f.ParseName("missing.txt"))
        Assert.Null(shell.Namespace(IO.Path.Combine(root, "missing")))
        Assert.Throws(Of NotSupportedException)(Sub() shell.MinimizeAll())

        ' The same folder, seen as the dispatch-only ShellFolder, copies too.
        Dim sf As ShellFolder = CType(f, ShellFolder)
        IO.File.WriteAllText(IO.Path.Combine(other, "again.txt"), "a")
        sf.CopyHere(IO.Path.Combine(other, "again.txt"))
        Assert.Equal("a", IO.File.ReadAllText(IO.Path.Combine(root, "again.txt")))
        ' Six items: sub, b.txt, copy.txt, move.txt, new and again.txt.
        Assert.Equal(6, CType(sf.Items, FolderItems).Count)

        IO.Directory.Delete(root, True)
        IO.Directory.Delete(other, True)
    End Sub
End Class
