' Checks the data-layer rules directly, without the main form. It covers name-ordered interface
' and device collections, free-name generation, binding-list sorting, the project text round trip,
' ZipHandler archives and the recent-files menu. Most tests build their own objects.
' NewInterfacesTakeKnownTypesAndFreeNames replaces the shared NetworkInterfaces list, and
' RecentFilesList writes under a registry key unique to the run, which it deletes at the end.
Imports System.ComponentModel
Imports System.IO
Imports DataClasses
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' The rules the jobs rest on: collections and their order, the .dsg text, zip archives and the
''' recent-files list.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' This builds a bare interface with only a name and an N8000cfg created with False.
    ''' </summary>
    Private Shared Function Named(ByVal name As String) As NetworkInterface
        Return New NetworkInterface With {.InterfaceName = name, .N8000cfg = New N8000cfg(False)}
    End Function

    <Fact>
    Public Sub InterfaceCollectionKeepsNamesInOrder()
        Dim list As New NetworkInterfaceCollection
        For Each name As String In {"UCC2", "ECC1", "UCC1"}
            ' Add keeps the list in name order, so UCC2, ECC1, UCC1 become ECC1, UCC1, UCC2.
            list.Add(Named(name))
        Next
        Assert.Equal(New String() {"ECC1", "UCC1", "UCC2"}, list.ToList.Cast(Of String).ToArray)
        list(0).InterfaceName = "ZZZ1"
        ' Renaming an entry does not reorder the list by itself. After Sort, the ECC1 renamed ZZZ1
        ' moves from the front to the end.
        list.Sort()
        Assert.Equal("ZZZ1", list(2).InterfaceName)
        Assert.Null(list.GetNetworkInterface(""))
        ' An empty name finds nothing, and a null name is reported as not contained.
        Assert.False(list.Contains(CStr(Nothing)))
    End Sub

    <Fact>
    Public Sub NewInterfacesTakeKnownTypesAndFreeNames()
        NetworkInterfaces.NetworkInterfaceList = New NetworkInterfaceCollection
        NetworkInterfaces.DefaultBaudRate = "125 kBit/s"
        NetworkInterfaces.Add("USB CAN Interface", "500 kBit/s")
        ' The name PCCARD1 maps to the PCMCIA type. The unknown rate 999 kBit/s falls back to the
        ' default of 125 kBit/s.
        Dim old As New NetworkInterface("PCCARD1", "999 kBit/s")
        Assert.Equal("PCMCIA CAN Interface", old.InterfaceType)
        Assert.Equal("125 kBit/s", old.BaudRate)
        Assert.Equal("PEAKCAN_2", old.HardwareConnection)
        Dim n8000 As New NetworkInterface("N8000 CAN Interface", "125 kBit/s")
        ' An N8000 interface is named N8000_1 and has no baud rate, whatever rate is passed in.
        Assert.Equal("N8000_1", n8000.InterfaceName)
        Assert.Equal("Not Available", n8000.BaudRate)
        ' UCC1 is taken, so the next free USB name is UCC2.
        Assert.Equal("UCC2", NetworkInterfaces.GetUniqueInterfaceName("USB CAN Interface"))
        NetworkInterfaces.DefaultNetworkInterface = "UCC1"
        ' Setting the default by the name UCC1 reads back as that interface's type.
        Assert.Equal("USB CAN Interface", NetworkInterfaces.DefaultNetworkInterface)
    End Sub

    <Fact>
    Public Sub DeviceAndBindingListSorting()
        Dim devices As New RCMDeviceCollection
        For Each number As Integer In {3, 1, 2}
            devices.Add(New RCMDevice With {.devicenumber = number, .name = "Amp" & number})
        Next
        Dim names As New DCScfgList
        For Each name As String In {"DCS_1", "DCS_3"}
            names.Add(New DCScfg("old", name))
        Next
        ' The free number fills the gap: with DCS_1 and DCS_3 present, DCS_2 is returned.
        Assert.Equal("DCS_2", names.GetUniqueDeviceName("DCS_"))
        CType(names, IBindingList).ApplySort(TypeDescriptor.GetProperties(GetType(DCScfg))("DeviceName"), ListSortDirection.Descending)
        Assert.Equal("DCS_3", names(0).DeviceName)
        ' RemoveSort restores the insertion order, so DCS_1 is first again.
        CType(names, IBindingList).RemoveSort()
        Assert.Equal("DCS_1", names(0).DeviceName)
        ' Sort orders devices by device number, so 3, 1, 2 become 1, 2, 3.
        devices.Sort()
        Assert.Equal(New Integer() {1, 2, 3}, devices.Select(Function(d) d.devicenumber).ToArray)
    End Sub

    <Fact>
    Public Sub ProjectTextRoundTrip()
        Dim project As New ProjectFile With {.presettitle = "Show"}
        Dim n8000 = Named("N8000_1")
        n8000.N8000cfg = New N8000cfg(True) With {.DataToString = "N8000_1*layer=0"}
        project.NetworkInterfaceCollection.Add(n8000)
        project.RCMDeviceCollection.Add(New RCMDevice With {.devicenumber = 1, .networkinterface = n8000})
        ' The second device points at an interface that is not in the project's collection.
        project.RCMDeviceCollection.Add(New RCMDevice With {.devicenumber = 2, .networkinterface = Named("gone")})
        Dim group As New Group With {.groupname = "Hall", .grouptype = "usergroup"}
        group.groupitems.Add(New GroupItem With {.devicenumber = 2, .includeoutputb = True})
        project.UserGroupsCollection.Add(group)

        Dim loaded = project.LoadFromStream(project.SerializeProjectFile(False))
        ' On load, the first device is relinked to the loaded interface object itself.
        Assert.Same(loaded.NetworkInterfaceCollection(0), loaded.RCMDeviceCollection(0).networkinterface)
        ' The interface that was not in the collection cannot be relinked, so it comes back as
        ' Nothing.
        Assert.Null(loaded.RCMDeviceCollection(1).networkinterface)
        Assert.StartsWith("N8000_1*layer=0", loaded.NetworkInterfaceCollection(0).N8000cfg.DataToString)
        Assert.True(loaded.UserGroupsCollection(0).groupitems(0).includeoutputb)
        Assert.Equal("Show", loaded.presettitle)

        Dim withoutData = project.LoadFromStream(project.SerializeProjectFile(True))
        ' Serializing with True leaves out the N8000 data, so Data is Nothing after load.
        Assert.Null(withoutData.NetworkInterfaceCollection(0).N8000cfg.Data)
    End Sub

    <Fact>
    Public Sub ZipFolderRoundTripAndItsChecks()
        Dim root = Path.Combine(Path.GetTempPath(), "PGZipTests")
        ' The folder is cleared first, so the files from an earlier run cannot affect the checks.
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Directory.CreateDirectory(Path.Combine(root, "src", "net"))
        File.WriteAllText(Path.Combine(root, "src", "main.ds"), "version=1")
        File.WriteAllText(Path.Combine(root, "src", "net", "net.ds"), "x")
        Dim zip As New ZipHandler
        zip.ZipFolder(Path.Combine(root, "src"), Path.Combine(root, "a.zip"), "ARCHIV")
        zip.UnzipFolderToDisc(Path.Combine(root, "a.zip"), Path.Combine(root, "out"))
        ' Unzipping to disc recreates the subfolder net.
        Assert.Equal("x", File.ReadAllText(Path.Combine(root, "out", "net", "net.ds")))
        Assert.Equal("version=1", zip.UnzipFileToMemory("main.ds", Path.Combine(root, "a.zip")).ReadToEnd)
        Assert.False(zip.IsZipFile(Path.Combine(root, "src", "main.ds")))
        ' A plain text file is not a zip, and listing a missing archive returns Nothing.
        Assert.Null(zip.GetZipFileList(Path.Combine(root, "missing.zip")))

        ' A stored (uncompressed) entry reads like a deflated one; an entry naming a place outside
        ' the target folder is refused.
        Using output As New ZipOutputStream(File.Create(Path.Combine(root, "b.zip")))
            ' The stored entry is written with its size and checksum set by hand.
            output.PutNextEntry(New ZipEntry("main.ds") With {.CompressionMethod = CompressionMethod.Stored, .Size = 3, .Crc = 2743272264})
            output.Write(New Byte() {65, 66, 67}, 0, 3)
            output.PutNextEntry(New ZipEntry("../evil.ds"))
            output.Write(New Byte() {65}, 0, 1)
        End Using
        Assert.Equal("ABC", zip.UnzipFileToMemory("main.ds", Path.Combine(root, "b.zip")).ReadToEnd)
        ' Unzipping b.zip to disc throws IOException because of the entry named ../evil.ds.
        Assert.Throws(Of IOException)(Sub() zip.UnzipFolderToDisc(Path.Combine(root, "b.zip"), Path.Combine(root, "out2")))
        ' No file is written outside the target folder.
        Assert.False(File.Exists(Path.Combine(root, "evil.ds")))
    End Sub

    <Fact>
    Public Sub RecentFilesList()
        ' A GUID makes the key unique to this run, so no earlier list is loaded.
        Dim key = "Software\PGTests\Recent " & Guid.NewGuid.ToString("N")
        Dim menu As New ToolStripMenuItem("File")
        menu.DropDownItems.Add("Exit")
        Dim mru As New MruList(key, menu, 0, 2)
        For Each name As String In {"/p/a.dsg", "/p/b.dsg", "/p/a.dsg", "/p/c.dsg"}
            ' With two entries kept, adding a, b, a and c leaves c then a. The second a pushed b
            ' down, and c pushed it off.
            mru.Add(name)
        Next
        ' The list is shown ahead of the existing Exit item, with an empty-text item first and
        ' numbered entries showing only the file name.
        Assert.Equal(New String() {"", "&1 c.dsg", "&2 a.dsg", "Exit"}, menu.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray)
        mru.Remove("/p/unknown.dsg")
        mru.NumberMruEntries = 25
        ' A count of 25 is capped at 10.
        Assert.Equal(10, mru.NumberMruEntries)

        Dim clicked As String = Nothing
        ' A second list on the same key loads the saved entries, so DropDownItems(2) is the second
        ' entry, a.dsg.
        Dim again As New MruList(key, New ToolStripMenuItem("File"), 0, 4)
        AddHandler again.ItemClicked, Sub(s, e) clicked = e.FileName
        again.MenuItem.DropDownItems(2).PerformClick()
        ' The click event hands back the full path, not the menu text.
        Assert.Equal("/p/a.dsg", clicked)
        ' A name already listed in other letter case moves to the top under its new spelling.
        again.Add("/p/A.dsg")
        Assert.Equal(New String() {"", "&1 A.dsg", "&2 c.dsg"}, again.MenuItem.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray)
        ' The test's registry tree is removed, so no key is left behind.
        My.Computer.Registry.CurrentUser.DeleteSubKeyTree("Software\PGTests")
    End Sub

End Class
