' Builds and writes the GROUP control tiles of the generated project. CreateSpeakerGroups rebuilds
' g_speakergroups from the system-block user groups, plus an Untitled group for unassigned
' channels. GetNumGroupLayers replays the tile placement without writing, to count how many layers
' the tiles fill. WriteGroups sends each tile's control line and property lines to a StreamWriter.
' All three share the form's lists g_usergroups, g_speakergroups and g_RCMDeviceCollection, and
' both layout routines place 105x35 tiles left to right, wrapping to a new 35-pixel row near the
' right margin and to a new layer restarting at y=98 near the bottom margin.
Imports DataClasses
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Counts layers by repeating WriteGroups' position arithmetic without emitting anything. x and
    ''' y are the position of the master tile and are ByVal, so the caller's values stay unchanged.
    ''' The result is at least 1.
    ''' </summary>
    Private Function GetNumGroupLayers(ByVal x As Integer, ByVal y As Integer, ByVal screenResolution As System.Drawing.Size) As Integer

        ' Layer 1 holds the master All Amps tile, which sits at the given x,y and needs no advance
        ' here because the next step moves to a new row anyway.
        Dim grouplayer = 1

        Dim i, j, k As Integer

        ' Do system parameter groups first
        If chkIncludeGroups.Checked Then
            If g_usergroups.Count > 0 Then
                ' User groups begin one row below the master tile, at the left edge, just as in
                ' WriteGroups.
                x = 0
                y = y + 35
                For i = 0 To g_usergroups.Count - 1

                    ' Only counts tiles WriteGroups actually draws: groups of type "usergroup"
                    ' with at least one selected channel. HasSelectedOutput matches WriteGroups'
                    ' test for a non-empty rootconnection, and it returns False for a group with
                    ' no items.
                    If g_usergroups(i).grouptype = "usergroup" AndAlso HasSelectedOutput(g_usergroups(i)) Then
                        x = x + 105
                        ' Wrap test for the next tile's right edge. For example, with a usable
                        ' width of 1000, tiles land at x=0,105,...,840; after the ninth tile x=945
                        ' and 945+105 >= 1000, so the flow wraps.
                        If (x + 105 >= screenResolution.Width - SCREENWIDTHMARGIN) Then
                            ' y+70 is the bottom edge of a tile on the next row. If that passes
                            ' the height limit, a new layer starts at y=98 instead of a new row.
                            If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                                grouplayer = grouplayer + 1
                                x = 0
                                y = 98
                            Else
                                x = 0
                                y = y + 35
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Do device groups now
        If (y + 35) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
            grouplayer = grouplayer + 1
            x = 0
            y = 98
        Else
            x = 0
            y = y + 35
        End If


        If chkIncludeSystemBlocks.Checked Then
            ' Each non-empty speaker group takes a header tile, then one tile per item, then a row
            ' break. The list is walked in its current order, without the rotation WriteGroups
            ' applies before writing.
            For j = 0 To g_speakergroups.Count - 1
                If g_speakergroups(j).groupitems.Count > 0 Then
                    x = x + 105
                    If (x + 105 >= screenResolution.Width - SCREENWIDTHMARGIN) Then
                        If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                            grouplayer = grouplayer + 1
                            x = 0
                            y = 98
                        Else
                            x = 0
                            y = y + 35
                        End If
                    End If

                    For k = 0 To g_speakergroups(j).groupitems.Count - 1
                        x = x + 105
                        If (x + 105 >= screenResolution.Width - SCREENWIDTHMARGIN) Then
                            If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                                grouplayer = grouplayer + 1
                                x = 0
                                y = 98
                            Else
                                x = 0
                                y = y + 35
                            End If
                        End If

                    Next

                    ' After a group's items, the next group starts on its own row, or on a new
                    ' layer if that row would not fit.
                    If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                        grouplayer = grouplayer + 1
                        x = 0
                        y = 98
                    Else
                        x = 0
                        y = y + 35
                    End If
                End If
            Next
        End If

        Return grouplayer

    End Function

    ''' <summary>
    ''' True as soon as any item includes output A or output B. False for an empty group.
    ''' </summary>
    Private Function HasSelectedOutput(ByVal group As Group) As Boolean
        For Each groupItem As GroupItem In group.groupitems
            If groupItem.includeoutputa OrElse groupItem.includeoutputb Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes every tile as one "control=" line followed by "GROUP_n*key=value" property lines.
    ''' groupcount numbers the tiles in order from GROUP_1, and layer rises each time the flow
    ''' overflows the screen height.
    ''' </summary>
    Private Sub WriteGroups(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer, ByVal screenResolution As System.Drawing.Size)
        Dim i, j, k As Integer
        Dim connection As String

        ' Display master group first
        Dim groupcount = 1
        Dim groupname = "GROUP_" & groupcount.ToString

        connection = ""

        ' The master connection lists every device as devicetype_position, with commas only
        ' between entries. For example, devices of types RCM24 then RCM26 give "RCM24_1,RCM26_2".
        ' The position is the 1-based index in the collection, not devicenumber.
        For i = 0 To g_RCMDeviceCollection.Count - 1
            If i < g_RCMDeviceCollection.Count - 1 Then
                connection = connection & g_RCMDeviceCollection(i).devicetype & "_" & (i + 1).ToString & ","
            Else
                connection = connection & g_RCMDeviceCollection(i).devicetype & "_" & (i + 1).ToString
            End If
        Next
        ' Tile header: the quoted control name, then the left,top position and a fixed 105x35
        ' size.
        sw.WriteLine("control=0x00000000 GROUP """ & groupname & """ 0x54000000 " & x & "," & y & ",105x35")
        sw.WriteLine(groupname & "*all=no")
        sw.WriteLine(groupname & "*bitmap=.\Controls\group.bmp")
        sw.WriteLine(groupname & "*caption=1: All Amps")
        sw.WriteLine(groupname & "*class=")
        sw.WriteLine(groupname & "*color=0x00ffffff")
        sw.WriteLine(groupname & "*dialogentries=,RemoteAmpsUI,DSPUI,RCM26RemoteAmpsUI,RCM26DSPUI,MasterEQUI,CrossoverUI,DX38UI,MasterEQUI3Band,MasterEQUI4Band,MasterEQUI5Band,MasterEQUI6Band")
        sw.WriteLine(groupname & "*font=ms sans serif,8")
        sw.WriteLine(groupname & "*interval=1000")
        sw.WriteLine(groupname & "*lbuttondblclk=template=")
        sw.WriteLine(groupname & "*layer=" & layer.ToString)
        sw.WriteLine(groupname & "*connection=" & connection)

        groupcount = groupcount + 1

        ' Do system parameter groups first
        If chkIncludeGroups.Checked Then
            If g_usergroups.Count > 0 Then
                x = 0
                y = y + 35
                For i = 0 To g_usergroups.Count - 1

                    ' Each user group is stamped with the current groupcount before it is known
                    ' whether it gets drawn. groupcount advances only when a tile is written, so
                    ' written tiles keep consecutive numbers.
                    If g_usergroups(i).grouptype = "usergroup" Then
                        ' rootconnection is rebuilt from scratch on every call, so stale channels
                        ' from an earlier run are never kept.
                        g_usergroups(i).rootconnection = ""
                        g_usergroups(i).groupnumber = groupcount

                        If g_usergroups(i).groupitems.Count > 0 Then
                            For Each groupItem As GroupItem In g_usergroups(i).groupitems
                                If groupItem.includeoutputa Then
                                    ' Each selected output adds devicetype_devicenumber.Channel
                                    ' plus a comma. For example, an RCM24 item numbered 3 with
                                    ' both outputs adds "RCM24_3.ChA,RCM24_3.ChB,".
                                    g_usergroups(i).rootconnection = g_usergroups(i).rootconnection & groupItem.devicetype & "_" & groupItem.devicenumber & ".ChA,"
                                End If
                                If groupItem.includeoutputb Then
                                    g_usergroups(i).rootconnection = g_usergroups(i).rootconnection & groupItem.devicetype & "_" & groupItem.devicenumber & ".ChB,"
                                End If
                            Next
                            ' A group with no selected outputs writes no tile and does not move
                            ' the layout position.
                            If g_usergroups(i).rootconnection <> "" Then
                                ' Removes the trailing comma left by the loop above.
                                g_usergroups(i).rootconnection = g_usergroups(i).rootconnection.Substring(0, g_usergroups(i).rootconnection.Length - 1)

                                groupname = "GROUP_" & g_usergroups(i).groupnumber.ToString
                                sw.WriteLine("control=0x00000000 GROUP """ & groupname & """ 0x54000000 " & x & "," & y & ",105x35")
                                sw.WriteLine(groupname & "*all=no")
                                sw.WriteLine(groupname & "*bitmap=.\Controls\group.bmp")
                                sw.WriteLine(groupname & "*caption=" & g_usergroups(i).groupnumber.ToString & ": " & g_usergroups(i).groupname)
                                sw.WriteLine(groupname & "*class=")
                                sw.WriteLine(groupname & "*color=0x0080ffff") 'color of usergroup
                                sw.WriteLine(groupname & "*dialogentries=,RemoteAmpsUI,DSPUI,RCM26RemoteAmpsUI,RCM26DSPUI,MasterEQUI,CrossoverUI,DX38UI,MasterEQUI3Band,MasterEQUI4Band,MasterEQUI5Band,MasterEQUI6Band")
                                sw.WriteLine(groupname & "*font=ms sans serif,8")
                                sw.WriteLine(groupname & "*interval=1000")
                                sw.WriteLine(groupname & "*lbuttondblclk=template=")
                                sw.WriteLine(groupname & "*layer=" & layer.ToString)
                                sw.WriteLine(groupname & "*connection=" & g_usergroups(i).rootconnection)

                                groupcount = groupcount + 1

                                ' Advances to the next tile slot. It wraps to a new row, or to a
                                ' new layer at y=98, using the same rule as GetNumGroupLayers.
                                x = x + 105
                                If (x + 105 >= screenResolution.Width - SCREENWIDTHMARGIN) Then
                                    If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                                        layer = layer + 1
                                        x = 0
                                        y = 98
                                    Else
                                        x = 0
                                        y = y + 35
                                    End If
                                End If
                            End If

                        End If
                    End If
                Next
            End If
        End If

        ' Do device groups now
        If (y + 35) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
            layer = layer + 1
            x = 0
            y = 98
        Else
            x = 0
            y = y + 35
        End If


        If chkIncludeSystemBlocks.Checked Then
            ' Rotates the list left by one, moving the first entry to the end. For example,
            ' [Untitled, A, B] becomes [A, B, Untitled]. This mutates the shared list, so each
            ' call rotates it again. Lists with fewer than two entries are left alone.
            If g_speakergroups.Count > 1 Then
                Dim tmpgroup As DataClasses.Group = g_speakergroups(0)
                For i = 1 To g_speakergroups.Count - 1
                    g_speakergroups(i - 1) = g_speakergroups(i)
                Next
                g_speakergroups(g_speakergroups.Count - 1) = tmpgroup
            End If

            For i = 0 To g_speakergroups.Count - 1
                ' Speaker groups without items get no tile and no number.
                If g_speakergroups(i).groupitems.Count > 0 Then
                    ' The header tile's number is stored back on the shared group object.
                    g_speakergroups(i).groupnumber = groupcount
                    groupname = "GROUP_" & groupcount.ToString
                    sw.WriteLine("control=0x00000000 GROUP """ & groupname & """ 0x54000000 " & x & "," & y & ",105x35")
                    sw.WriteLine(groupname & "*all=no")
                    sw.WriteLine(groupname & "*bitmap=.\Controls\group.bmp")
                    sw.WriteLine(groupname & "*caption=" & g_speakergroups(i).groupnumber.ToString & ": " & g_speakergroups(i).groupname)
                    sw.WriteLine(groupname & "*class=")
                    sw.WriteLine(groupname & "*color=0x00ffffff")
                    sw.WriteLine(groupname & "*dialogentries=,RemoteAmpsUI,DSPUI,RCM26RemoteAmpsUI,RCM26DSPUI,MasterEQUI,CrossoverUI,DX38UI,MasterEQUI3Band,MasterEQUI4Band,MasterEQUI5Band,MasterEQUI6Band")
                    sw.WriteLine(groupname & "*font=ms sans serif,8")
                    sw.WriteLine(groupname & "*interval=1000")
                    sw.WriteLine(groupname & "*lbuttondblclk=template=")
                    sw.WriteLine(groupname & "*layer=" & layer.ToString)
                    ' The header connection is the rootconnection built in CreateSpeakerGroups.
                    sw.WriteLine(groupname & "*connection=" & g_speakergroups(i).rootconnection)

                    groupcount = groupcount + 1

                    x = x + 105
                    If (x + 105 >= screenResolution.Width - SCREENWIDTHMARGIN) Then
                        If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                            layer = layer + 1
                            x = 0
                            y = 98
                        Else
                            x = 0
                            y = y + 35
                        End If
                    End If

                    ' One tile per item follows the header in the same row flow. Each item's
                    ' groupnumber is overwritten with its own tile number.
                    For j = 0 To g_speakergroups(i).groupitems.Count - 1
                        g_speakergroups(i).groupitems(j).groupnumber = groupcount
                        groupname = "GROUP_" & groupcount.ToString
                        sw.WriteLine("control=0x00000000 GROUP """ & groupname & """ 0x54000000 " & x & "," & y & ",105x35")
                        sw.WriteLine(groupname & "*all=no")
                        sw.WriteLine(groupname & "*bitmap=.\Controls\group.bmp")
                        sw.WriteLine(groupname & "*caption=" & g_speakergroups(i).groupitems(j).groupnumber.ToString & ": " & g_speakergroups(i).groupitems(j).speakersettings)
                        sw.WriteLine(groupname & "*class=")
                        ' Only RCM24 and RCM26 items get a colour line and a double-click template
                        ' line. Items of any other device type are written without either.
                        If g_speakergroups(i).groupitems(j).devicetype = "RCM24" Then
                            sw.WriteLine(groupname & "*color=0x00ff8080")
                        ElseIf g_speakergroups(i).groupitems(j).devicetype = "RCM26" Then
                            sw.WriteLine(groupname & "*color=0x008080ff")
                        End If
                        sw.WriteLine(groupname & "*dialogentries=,RemoteAmpsUI,DSPUI,RCM26RemoteAmpsUI,RCM26DSPUI,MasterEQUI,CrossoverUI,DX38UI,MasterEQUI3Band,MasterEQUI4Band,MasterEQUI5Band,MasterEQUI6Band")
                        sw.WriteLine(groupname & "*font=ms sans serif,8")
                        sw.WriteLine(groupname & "*interval=1000")
                        If g_speakergroups(i).groupitems(j).devicetype = "RCM24" Then
                            ' The double-click template names DSPUI for RCM24 and RCM26DSPUI for
                            ' RCM26, and both names appear in the dialogentries list.
                            sw.WriteLine(groupname & "*lbuttondblclk=template=DSPUI ""%n - "" %n")
                        ElseIf g_speakergroups(i).groupitems(j).devicetype = "RCM26" Then
                            sw.WriteLine(groupname & "*lbuttondblclk=template=RCM26DSPUI ""%n - "" %n")
                        End If
                        sw.WriteLine(groupname & "*layer=" & layer.ToString)
                        sw.WriteLine(groupname & "*connection=" & g_speakergroups(i).groupitems(j).connection)

                        groupcount = groupcount + 1

                        x = x + 105
                        If (x + 105 >= screenResolution.Width - SCREENWIDTHMARGIN) Then
                            If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                                layer = layer + 1
                                x = 0
                                y = 98
                            Else
                                x = 0
                                y = y + 35
                            End If
                        End If

                    Next

                    ' Forces a row break after each speaker group, so the next header starts at
                    ' the left edge.
                    If (y + 70) > (screenResolution.Height - SCREENHEIGHTMARGIN) Then
                        layer = layer + 1
                        x = 0
                        y = 98
                    Else
                        x = 0
                        y = y + 35
                    End If

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds g_speakergroups with the Untitled group at index 0, followed by one entry per
    ''' "systemblock" user group in g_usergroups order. WriteGroups depends on that first slot,
    ''' because it rotates the first entry to the end.
    ''' </summary>
    Private Sub CreateSpeakerGroups()
        ' Clearing first means repeated calls rebuild the list instead of appending to it.
        g_speakergroups.Clear()
        Dim tempgroup As New Group
        tempgroup.groupname = "Untitled"
        g_speakergroups.Add(tempgroup)

        If g_usergroups.Count > 0 Then

            'first pass just to include all channels in the main speakergroup list
            For Each group As Group In g_usergroups
                ' Only system-block user groups become speaker groups. Name, number and type are
                ' copied, and the connection is built from the selected outputs; the user group's
                ' items are not copied here.
                If group.grouptype = "systemblock" Then
                    Dim newspeakergroup As New Group
                    newspeakergroup.groupname = group.groupname
                    newspeakergroup.groupnumber = group.groupnumber
                    newspeakergroup.grouptype = group.grouptype

                    If group.groupitems.Count > 0 Then
                        For Each groupItem As GroupItem In group.groupitems
                            If groupItem.includeoutputa Then
                                newspeakergroup.rootconnection = newspeakergroup.rootconnection & groupItem.devicetype & "_" & groupItem.devicenumber.ToString & ".ChA,"
                            End If
                            If groupItem.includeoutputb Then
                                newspeakergroup.rootconnection = newspeakergroup.rootconnection & groupItem.devicetype & "_" & groupItem.devicenumber.ToString & ".ChB,"
                            End If
                        Next

                        If newspeakergroup.rootconnection <> "" Then
                            ' Trims the trailing comma, and only when at least one channel was
                            ' added.
                            newspeakergroup.rootconnection = newspeakergroup.rootconnection.Substring(0, newspeakergroup.rootconnection.Length - 1)
                        End If

                    End If
                    g_speakergroups.Add(newspeakergroup)
                End If
            Next
        End If

        For Each rcmdevice As RCMDevice In g_RCMDeviceCollection

            ' A channel whose system-block setting is 0 is collected into the Untitled group at
            ' index 0.
            If rcmdevice.outputasystemblock = 0 Then
                g_speakergroups(0).rootconnection = g_speakergroups(0).rootconnection & rcmdevice.devicetype & "_" & rcmdevice.devicenumber.ToString & ".ChA,"
            End If
            If rcmdevice.outputbsystemblock = 0 Then
                g_speakergroups(0).rootconnection = g_speakergroups(0).rootconnection & rcmdevice.devicetype & "_" & rcmdevice.devicenumber.ToString & ".ChB,"
            End If

            ' Called once for each device, after that device's unassigned channels have been added
            ' to Untitled.
            Call CollateSpeakerGroupSettings(rcmdevice)
        Next

        ' Trims Untitled's trailing comma. If every channel belongs to a system block, the
        ' connection stays empty.
        If g_speakergroups(0).rootconnection <> "" Then
            g_speakergroups(0).rootconnection = g_speakergroups(0).rootconnection.Substring(0, g_speakergroups(0).rootconnection.Length - 1)
        End If
    End Sub

End Class
