' Backs an options page for ordering, hiding, deleting and installing dictionaries in two local
' lists (expOrder, mouseOrder), and for showing online dictionaries (onlineOrder), one list per
' tab. Load fills the local lists through LibFetch, starts a background fetch for the online list
' and draws the selected tab. currentOrder points at the selected tab's list object itself, so
' moves, deletes and checkbox edits made through the page change expOrder or mouseOrder directly.
' UnLoadMe writes both local lists back unless the parent form was cancelled. The list view rows
' are built in currentOrder order, and index-based handlers rely on that alignment.
Imports System.IO
Public Class optDicLibs

    Private motherform As Form
    Private Config As Configuration
    Private LibFetch As FrDataBase.DicLibsWindows

    Private expOrder As List(Of FrDataBase.DicInfo)
    Private mouseOrder As List(Of FrDataBase.DicInfo)
    Private onlineOrder As List(Of FrDataBase.DicInfo)
    Private currentOrder As List(Of FrDataBase.DicInfo)
    ''' <summary>
    ''' True while the page is building or moving rows, so cbDicList_SizeChanged leaves the column
    ''' widths alone.
    ''' </summary>
    Private loading As Boolean = True
    ''' <summary>
    ''' Set on the UI thread when the online tab is shown. StartGetOnlineLib reads and clears it to
    ''' decide whether to redraw once the fetch ends.
    ''' </summary>
    Private needRefresh As Boolean = False

    Public Sub New(ByVal _config As Configuration, ByVal _dicLibs As FrDataBase.DicLibsWindows, ByVal mother As Form)
        MyBase.New()
        Config = _config
        LibFetch = _dicLibs
        motherform = mother
        'Cette section est requise par le concepteur Windows Form.
        InitializeComponent()
    End Sub

    Private Sub optDicLibs_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The list view is sized before any rows exist, and loading is still True here.
        Me.cbDicList.Width = Me.Tabs.Width - 5
        Me.expOrder = New List(Of FrDataBase.DicInfo)
        Me.mouseOrder = New List(Of FrDataBase.DicInfo)
        Me.onlineOrder = New List(Of FrDataBase.DicInfo)
        LibFetch.BuildExpOrderList(Me.expOrder, Me.mouseOrder)
        ' If the online tab is already selected, the fetch must redraw when it ends, because
        ' onlineOrder is still empty at this point.
        If Me.Tabs.SelectedIndex = 2 Then
            Me.needRefresh = True
        End If
        ' The online list is fetched on a thread-pool thread so the page does not wait on the
        ' network. onlineOrder is filled from that thread through Invoke.
        Dim meth As New System.Windows.Forms.MethodInvoker(AddressOf Me.StartGetOnlineLib)
        meth.BeginInvoke(Nothing, Nothing)
        Me.GetCurrentOrder()
        Me.RefreshLibList()
        Me.loading = False
    End Sub

    Public Sub UnLoadMe()
        ' A cancelled parent form discards every order and visibility edit made on this page.
        If motherform.DialogResult = DialogResult.Cancel Then
            Return
        End If
        LibFetch.ReGenDicLibCfg(Me.expOrder, Me.mouseOrder)
    End Sub



    Private Sub cbDicList_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbDicList.DoubleClick
        If Me.cbDicList.SelectedIndices.Count > 0 Then
            ShowDicInfo(Nothing, Nothing)
        End If
    End Sub

    Private Sub cbDicList_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbDicList.SizeChanged
        If Not Me.loading Then
            ' Example: a width of 500 gives column 2 a width of 340, so the column takes the space
            ' beyond a fixed 160.
            Me.cbDicList.Columns(2).Width = Me.cbDicList.Width - 160
        End If
    End Sub

    Private Sub lnkDown_Clicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        ' Tag holds the row's dictionary, which moves with the row.
        Dim path As String = CType(CType(sender, LinkLabel).Tag, FrDataBase.DicInfo).DicPath
        Dim link As Uri = Nothing
        ' Only absolute http or https links are opened. Any other path is ignored without a
        ' message.
        If Not Uri.TryCreate(path, UriKind.Absolute, link) OrElse (link.Scheme <> Uri.UriSchemeHttp AndAlso link.Scheme <> Uri.UriSchemeHttps) Then
            Return
        End If
        SystemCtrl.ShellStart(link.AbsoluteUri)
        MsgBox(FrResource.GetText("Config.DicLib.MsgLnkDown"), MsgBoxStyle.Information, "法语助手 ")
    End Sub

    Private Sub cbVisible_Clicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        ' Tag holds the row's dictionary, which moves with the row. It is an entry of expOrder or
        ' mouseOrder, and UnLoadMe saves it.
        CType(cb.Tag, FrDataBase.DicInfo).IsVisible = cb.Checked
    End Sub
    Private Sub Tabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tabs.SelectedIndexChanged
        ' As at load: shown before the background fetch ends, the online list is redrawn by it.
        If Me.Tabs.SelectedIndex = 2 Then Me.needRefresh = True
        GetCurrentOrder()
        RefreshLibList()
    End Sub
    Private Sub GetCurrentOrder()
        ' currentOrder aliases the tab's list rather than copying it. Any other index leaves the
        ' previous list in place.
        Select Case Me.Tabs.SelectedIndex
            Case 0
                currentOrder = expOrder
            Case 1
                currentOrder = mouseOrder
            Case 2
                currentOrder = onlineOrder
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds every row from currentOrder in order, so row i always shows currentOrder(i). The
    ''' online tab gets a link label per row, and the local tabs get a visibility checkbox. Each
    ''' control's handler is attached here, and the dictionary is stored in its Tag.
    ''' </summary>
    Private Sub RefreshLibList()
        Me.cbDicList.BeginUpdate()
        Me.cbDicList.Items.Clear()
        If Me.Tabs.SelectedIndex = 2 Then
            For i As Integer = 0 To Me.currentOrder.Count - 1
                Dim libitem As New EXControls.EXListViewItem
                Dim clicks As New EXControls.EXControlListViewSubItem
                Dim lnkDown As New LinkLabel
                lnkDown.Text = "下载"
                lnkDown.Tag = Me.currentOrder(i)
                AddHandler lnkDown.LinkClicked, AddressOf lnkDown_Clicked
                libitem.SubItems.Add(clicks)
                Me.cbDicList.AddControlToSubItem(lnkDown, clicks)

                Dim sbChk As New EXControls.EXImageListViewSubItem(Me.cbDicList.SmallImageList.Images(0))
                sbChk.Text = Me.currentOrder(i).DicName
                libitem.SubItems.Add(sbChk)

                Dim state As New EXControls.EXListViewSubItem(Me.currentOrder(i).DicCategory)
                ' In the online list, an upgrade is recognised only by the category string that
                ' StartGetOnlineLib writes in place of the feed's category.
                If Me.currentOrder(i).DicCategory = "词库升级" Then
                    state.ForeColor = Color.Green
                Else
                    state.ForeColor = Color.Gray
                End If

                libitem.SubItems.Add(state)
                Me.cbDicList.Items.Add(libitem)
            Next
        Else
            For i As Integer = 0 To Me.currentOrder.Count - 1
                Dim libitem As New EXControls.EXListViewItem
                Dim clicks As New EXControls.EXControlListViewSubItem
                Dim cbVisible As New CheckBox
                cbVisible.Tag = Me.currentOrder(i)
                cbVisible.Checked = Me.currentOrder(i).IsVisible
                AddHandler cbVisible.CheckedChanged, AddressOf cbVisible_Clicked
                libitem.SubItems.Add(clicks)
                Me.cbDicList.AddControlToSubItem(cbVisible, clicks)
                ' Local rows use image 1 and a green state for online dictionaries, and image 0
                ' and a gray state otherwise.
                If Me.currentOrder(i).IsOnline Then
                    Dim sbChk As New EXControls.EXImageListViewSubItem(Me.cbDicList.SmallImageList.Images(1))
                    sbChk.Text = Me.currentOrder(i).DicName
                    libitem.SubItems.Add(sbChk)

                    Dim state As New EXControls.EXListViewSubItem("联网")
                    state.ForeColor = Color.Green
                    libitem.SubItems.Add(state)
                Else
                    Dim sbChk As New EXControls.EXImageListViewSubItem(Me.cbDicList.SmallImageList.Images(0))
                    sbChk.Text = Me.currentOrder(i).DicName
                    libitem.SubItems.Add(sbChk)

                    Dim state As New EXControls.EXListViewSubItem("本地")
                    state.ForeColor = Color.Gray
                    libitem.SubItems.Add(state)
                End If
                Me.cbDicList.Items.Add(libitem)
            Next
        End If


        Me.cbDicList.EndUpdate()
    End Sub


    ''' <summary>
    ''' Runs on a thread-pool thread. It scans the feed for dicitem blocks starting from position 0
    ''' and builds a DicInfo from each one's tags. If any step throws, such as CInt on a non-numeric
    ''' id, the exception is caught, the rest of the feed is dropped, and entries already added
    ''' stay.
    ''' </summary>
    Private Sub StartGetOnlineLib()

        Dim SearchPosi As Integer

        Try
            Dim OnLineLibLib As String = SystemCtrl.GetExtDicList
            ' A feed of 10 characters or fewer is treated as empty, and no entries are added.
            If OnLineLibLib.Length > 10 Then
                Dim AddedDic As New List(Of Integer)
                Do
                    Dim SearchBuf As String = FrDataBase.IndexOprt.GetSubStr(OnLineLibLib, "<dicitem>", "</dicitem>", SearchPosi)
                    If SearchBuf <> Nothing Then
                        Dim NewItem As New FrDataBase.DicInfo
                        NewItem.LibID = CInt(FrDataBase.IndexOprt.GetSubStr(SearchBuf, "<id>", "</id>", 0))
                        NewItem.DicName = FrDataBase.IndexOprt.GetSubStr(SearchBuf, "<name>", "</name>", 0)
                        NewItem.DicDescription = FrDataBase.IndexOprt.GetSubStr(SearchBuf, "<desc>", "</desc>", 0)
                        NewItem.DicCategory = FrDataBase.IndexOprt.GetSubStr(SearchBuf, "<cat>", "</cat>", 0)
                        NewItem.DicPath = FrDataBase.IndexOprt.GetSubStr(SearchBuf, "<link>", "</link>", 0)
                        NewItem.DicVersion = CType(FrDataBase.IndexOprt.GetSubStr(SearchBuf, "<ver>", "</ver>", 0), UInt32)
                        NewItem.Product_Id = CInt(FrDataBase.IndexOprt.GetSubStr(SearchBuf, "<productid>", "</productid>", 0))
                        Dim isUpDic As Boolean = False
                        ' A feed entry whose LibID is already installed is shown only as an
                        ' upgrade. Example: installed version 3 with feed version 4 gives the
                        ' upgrade category, while feed version 3 or lower marks the entry to be
                        ' skipped.
                        For Each dicitem As FrDataBase.DicInfo In Me.expOrder
                            If dicitem.LibID = NewItem.LibID Then
                                If NewItem.DicVersion > Me.LibFetch._LibInfos(NewItem.LibID).DicVersion Then
                                    NewItem.DicCategory = "词库升级"
                                Else
                                    isUpDic = True
                                End If
                                Exit For
                            End If
                        Next
                        ' Later entries with a LibID already added are skipped, so the first
                        ' occurrence in the feed wins.
                        If isUpDic OrElse AddedDic.Contains(NewItem.LibID) Then

                        Else
                            AddedDic.Add(NewItem.LibID)
                            ' Entries with Product_Id Peldatia go to the front. Several of them end up in
                            ' reverse order, so feed order A, B becomes B, A. The list is added to
                            ' on the UI thread, which draws and reads it.
                            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub()
                                If NewItem.Product_Id = FrDataBase.DBEnums.TalnoViaProducts.Peldatia Then
                                    Me.onlineOrder.Insert(0, NewItem)
                                Else
                                    Me.onlineOrder.Add(NewItem)
                                End If
                            End Sub))
                        End If
                    End If
                Loop Until SearchPosi >= OnLineLibLib.Length - 20
            End If
            ' The redraw is marshalled to the UI thread because RefreshLibList touches the list
            ' view.
            If Me.needRefresh Then
                Me.needRefresh = False
                Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.RefreshLibList))
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ShowDicInfo(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.cbDicList.SelectedIndices.Count = 0 Then
            MsgBox(FrResource.GetText("Config.DicLib.Msg"), MsgBoxStyle.Exclamation, "法语助手 ")
        Else
            ' The selected row index doubles as the currentOrder index, which holds because rows
            ' are built and moved in step with the list.
            Dim selItem As FrDataBase.DicInfo = Me.currentOrder(Me.cbDicList.SelectedIndices(0))
            MsgBox(selItem.GetInfoTxt, MsgBoxStyle.Information, selItem.DicName)
        End If
    End Sub

    Private Sub DownloadExtraRes(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SystemCtrl.ShellStart("http://www.dictionary-site.example/exword.htm")
    End Sub

    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.loading = True
        If Me.cbDicList.SelectedIndices.Count = 0 Then
            MsgBox(FrResource.GetText("Config.DicLib.Msg"), MsgBoxStyle.Exclamation, "法语助手 ")
        Else
            Dim selIndex As Integer = Me.cbDicList.SelectedIndices(0)
            ' The top row has no place to move up to, so it stays.
            If selIndex > 0 Then
                Me.MoveLibOrder(selIndex, selIndex - 1)
            End If
        End If
        Me.loading = False
    End Sub
    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.cbDicList.SelectedIndices.Count = 0 Then
            MsgBox(FrResource.GetText("Config.DicLib.Msg"), MsgBoxStyle.Exclamation, "法语助手 ")
        Else
            Dim selIndex As Integer = Me.cbDicList.SelectedIndices(0)
            ' The last row stays where it is.
            If selIndex < Me.cbDicList.Items.Count - 1 Then
                Me.MoveLibOrder(selIndex, selIndex + 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves the selected row and its currentOrder entry together to keep row i matched to entry i.
    ''' Because currentOrder is expOrder or mouseOrder itself, the new order is what UnLoadMe saves.
    ''' Example: oldIdx 3 and newIdx 2 swap rows 2 and 3.
    ''' </summary>
    Private Sub MoveLibOrder(ByVal oldIdx As Integer, ByVal newIdx As Integer)
        Me.loading = True
        Dim selItem As ListViewItem = Me.cbDicList.SelectedItems(0)
        Me.cbDicList.Items.RemoveAt(oldIdx)
        Me.cbDicList.Items.Insert(newIdx, selItem)
        Dim mev As FrDataBase.DicInfo = Me.currentOrder(oldIdx)
        Me.currentOrder.RemoveAt(oldIdx)
        Me.currentOrder.Insert(newIdx, mev)
        Me.loading = False
    End Sub
    Private Sub DeleteDic(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Online entries are not installed, so nothing is deleted on that tab.
        If Me.Tabs.SelectedIndex >= 2 Then
            Exit Sub
        End If
        If Me.cbDicList.SelectedIndices.Count = 0 Then
            MsgBox(FrResource.GetText("Config.DicLib.Msg"), MsgBoxStyle.Exclamation, "法语助手 ")
        Else
            Dim tobeDel As FrDataBase.DicInfo = Me.currentOrder(Me.cbDicList.SelectedIndices(0))
            If MsgBox(FrResource.GetText("Config.DicLib.DelMsg"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "法语助手 ") = MsgBoxResult.Yes Then
                If Me.LibFetch.DeleteLib(tobeDel.LibID) Then
                    Me.cbDicList.SelectedItems(0).Remove()
                    ' The dictionary is removed from both local lists whichever tab is shown. Exit
                    ' For right after Remove stops the loop before the changed list is enumerated
                    ' again.
                    For Each dd As FrDataBase.DicInfo In Me.expOrder
                        If dd.LibID = tobeDel.LibID Then
                            Me.expOrder.Remove(dd)
                            Exit For
                        End If
                    Next

                    For Each dd As FrDataBase.DicInfo In Me.mouseOrder
                        If dd.LibID = tobeDel.LibID Then
                            Me.mouseOrder.Remove(dd)
                            Exit For
                        End If
                    Next
                Else
                    MsgBox(FrResource.GetText("Config.DicLib.DelMsg1"), MsgBoxStyle.Exclamation, "法语助手 ")
                End If
            End If
        End If
    End Sub
    Private Sub InstallDic(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.loading = True
        Dim myDia As New OpenFileDialog
        myDia.RestoreDirectory = True
        myDia.Filter = "Quavefen Lib files (*.quavefen)|*.quavefen|All files (*.*)|*.*"
        If myDia.ShowDialog = DialogResult.OK Then
            ' Current edits are saved first, so rebuilding the lists after the install does not
            ' lose them.
            Me.LibFetch.ReGenDicLibCfg(Me.expOrder, Me.mouseOrder)
            Dim addDict As New frmAddDict(myDia.FileName, LibFetch.MotherExePath, LibFetch)
            If addDict.ShowDialog = DialogResult.OK Then
                ' currentOrder still refers to the refilled list objects, so the redraw shows the
                ' new contents without calling GetCurrentOrder.
                Me.LibFetch.BuildExpOrderList(Me.expOrder, Me.mouseOrder)
                Me.RefreshLibList()
            End If
        End If
        Me.loading = False
    End Sub

End Class
