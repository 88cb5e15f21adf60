' Keeps a most-recently-used file list in memory, mirrors it under a current-user registry key,
' and shows it as numbered entries in a menu's drop-down. The constructor loads the saved names
' and builds the menu. Add and Remove reorder or drop names, then rebuild the menu and rewrite the
' registry. Each inserted menu entry is tracked so the next rebuild can remove it, and clicking
' one raises ItemClicked with the matching file name. Both collections are 1-based.
Imports System.Windows.Forms

Public Class MruList
	''' <summary>
	''' Subkey path relative to HKEY_CURRENT_USER; its values are named File1, File2 and so on.
	''' </summary>
	Private m_RegistryPath As String = ""
	Private m_MenuItem As ToolStripMenuItem
	Private m_MenuItemInsertPosition As Integer
	Private m_NumEntries As Integer
	''' <summary>
	''' Names in order, newest first, each keyed by the name itself.
	''' </summary>
	Private m_FileNames As Microsoft.VisualBasic.Collection
	''' <summary>
	''' The separator comes first, then one menu item per file in the same order as m_FileNames.
	''' </summary>
	Private m_MenuItems As Microsoft.VisualBasic.Collection

	Public Event ItemClicked As MruItemClickedEventHandler

    Public Property RegistryPath() As String
        Get
            Return Me.m_RegistryPath
        End Get
        Set(ByVal Value As String)
            Me.m_RegistryPath = Value
        End Set
    End Property

	Public Property MenuItem() As ToolStripMenuItem
		Get
			Return m_MenuItem
		End Get
		Set(ByVal Value As ToolStripMenuItem)
			m_MenuItem = Value
		End Set
	End Property

	Public Property MenuItemInsertPosition() As Integer
		Get
			Return m_MenuItemInsertPosition
		End Get
		Set(ByVal Value As Integer)
			If Value < 0 Then
				Value = 0
			End If

			' This reads m_MenuItem, so MenuItem must be set before this property.
			If Value > m_MenuItem.DropDownItems.Count Then
				Value = m_MenuItem.DropDownItems.Count
			End If

			m_MenuItemInsertPosition = Value
		End Set
	End Property

	Public Property NumberMruEntries() As Integer
		Get
			Return m_NumEntries
		End Get
		Set(ByVal Value As Integer)
			' Restrict the range to between 0 and 10
			If Value < 0 Then
				Value = 0
			End If
			If Value > 10 Then
				Value = 10
			End If
			m_NumEntries = Value
			' In the constructor this runs before m_FileNames exists, which is why RefreshMru
			' checks for Nothing.
			RefreshMru()
		End Set
	End Property

    Public Sub New(ByVal RegistryPath As String, ByVal Menu As ToolStripMenuItem, ByVal MenuInsertPosition As Integer, ByVal NumEntries As Integer)

        ' The order matters: MenuItem must come before MenuItemInsertPosition, whose setter clamps
        ' against its drop-down count.
        Me.RegistryPath = RegistryPath
        Me.MenuItem = Menu
        Me.MenuItemInsertPosition = MenuInsertPosition
        Me.NumberMruEntries = NumEntries

        m_FileNames = New Microsoft.VisualBasic.Collection
        m_MenuItems = New Microsoft.VisualBasic.Collection

        LoadMruList()
        DisplayMruList()

    End Sub

	Public Sub Add(ByVal FileName As String)
		' Already in the list?
		Dim Index As Integer = GetFileNameIndex(FileName)
		' An existing entry is removed first so it moves to the top instead of appearing twice;
		' matching ignores case.
		If Index > 0 Then
			m_FileNames.Remove(Index)
		End If
		' Add it to the top of the list
		If m_FileNames.Count > 0 Then
			' The third argument inserts the name before the current first item.
			m_FileNames.Add(FileName, FileName, m_FileNames(1))
		Else
			m_FileNames.Add(FileName, FileName)
		End If
		' Is the list is full?
		If m_FileNames.Count > m_NumEntries Then
			' At most one name can be over the limit here, so dropping the item just past the last
			' allowed slot is enough; with a limit of 3 and four names, the fourth goes.
			m_FileNames.Remove(m_NumEntries + 1)
		End If
		' Update the menu and save the new list
		DisplayMruList()
		SaveMruList()
	End Sub

	Public Sub Remove(ByVal FileName As String)
		Dim Index As Integer = GetFileNameIndex(FileName)
		If Index > 0 Then
			m_FileNames.Remove(Index)
			' Update the menu and save the new list
			DisplayMruList()
			SaveMruList()
		End If
	End Sub

	Private Sub LoadMruList()

        Dim KeyValue As String = ""

		Try
			For Index As Integer = 1 To m_NumEntries
                ' Index runs from 1 to m_NumEntries; an exception here ends loading with the names
                ' read so far.
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & m_RegistryPath, "File" & Index.ToString, vbNullString) IsNot Nothing Then

                    Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(m_RegistryPath)
                        KeyValue = Key.GetValue("File" & CStr(Index)).ToString
                    End Using

                    If KeyValue.Length > 0 Then
                        m_FileNames.Add(KeyValue, KeyValue)
                    End If
                End If
			Next
		Catch e As Exception
			System.Console.WriteLine(e)
		End Try
	End Sub

	Private Sub SaveMruList()
		Try

            ' Deleting the whole subkey first clears stale higher-numbered values left by a longer
            ' earlier list.
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & m_RegistryPath, "File1", Nothing) IsNot Nothing Then
                My.Computer.Registry.CurrentUser.DeleteSubKey(m_RegistryPath)
            End If
            For Index As Integer = 1 To m_FileNames.Count
                ' The subkey is created or reopened for each value written.
                Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(m_RegistryPath)
                    Key.SetValue("File" & CStr(Index), m_FileNames.Item(Index).ToString, Microsoft.Win32.RegistryValueKind.String)
                End Using
            Next
        Catch e As Exception
            System.Console.WriteLine(e)
        End Try
	End Sub

	Private Sub DisplayMruList()
		Dim MenuItem As ToolStripItem
		' Removes the entries inserted by the last rebuild before adding fresh ones.
		For Each MenuItem In m_MenuItems
			m_MenuItem.DropDownItems.Remove(MenuItem)
		Next

		m_MenuItems = New Microsoft.VisualBasic.Collection

		' Is the list empty? 
		If Not m_FileNames Is Nothing AndAlso m_FileNames.Count > 0 Then
			' Insert a separator
			Dim Separator As New System.Windows.Forms.ToolStripSeparator
			m_MenuItems.Add(Separator)
			m_MenuItem.DropDownItems.Insert(m_MenuItemInsertPosition, Separator)
			' Add the file names
			For Index As Integer = 1 To m_FileNames.Count
				Dim Item As New ToolStripMenuItem
				' The leading & makes the digit an access key, and only the file's name part is
				' shown, not its folder.
				Item.Text = "&" & CStr(Index) & " " & New System.IO.FileInfo(m_FileNames(Index).ToString).Name
				AddHandler Item.Click, AddressOf MruItem_Click
				' Track the item in the Items collection and the Microsoft.VisualBasic.Collection
				m_MenuItems.Add(Item)
				' Example: with insert position 2, the separator lands at 2 and the files at 3, 4
				' and so on.
				m_MenuItem.DropDownItems.Insert(m_MenuItemInsertPosition + Index, Item)
			Next

        End If
	End Sub

	Private Sub RefreshMru()
		' Is the list is full?
		If Not m_FileNames Is Nothing AndAlso m_FileNames.Count > 0 Then
			' Lowering the limit can leave several names over it, so this loop trims from the end
			' until the count fits.
			While m_FileNames.Count > m_NumEntries
				m_FileNames.Remove(m_NumEntries + 1)
			End While
			' Update the menu and save the new list
			DisplayMruList()
			SaveMruList()
		End If
	End Sub

	Private Function GetFileNameIndex(ByVal FileName As String) As Integer
		' Is the file in the MRU list?
		For Index As Integer = 1 To m_FileNames.Count
			If String.Equals(m_FileNames(Index).ToString, FileName, StringComparison.OrdinalIgnoreCase) Then
				Return Index
			End If
		Next
		Return 0	' Not in the list (indexes start at 1)
	End Function

	Private Sub MruItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim Item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
		' Find the file name, offset by one for the separator
		For Index As Integer = 1 To m_FileNames.Count
			' Menu item Index + 1 belongs to file Index because the separator occupies slot 1.
			If m_MenuItems(Index + 1) Is Item Then
                Dim EventArgs As New MruItemClickedEventArgs(m_FileNames(Index).ToString)
                OnItemClicked(EventArgs)
				Exit For
			End If
		Next
	End Sub

	''' <summary>
	''' Derived classes can override this to act before raising ItemClicked or instead of it.
	''' </summary>
	Protected Overridable Sub OnItemClicked(ByVal e As MruItemClickedEventArgs)
		RaiseEvent ItemClicked(Me, e)
	End Sub
End Class
