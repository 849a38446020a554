' Checks a dictionary file and, if it is accepted, adds it to a dictionary library and saves that
' library's configuration. On load, the file is opened with DictionaryFetchPC and its DicInfo is
' kept in sourceDicInfo. The dialog cancels when reading fails or when the header names neither
' AllProducts nor Peldatia. btnOK_Click then passes sourceDicInfo and both checkbox states to
' AddLib, on the caller's library or one built from MotherExePath.
Imports Peldatia.FrResource

Public Class frmAddDict
    Dim DictFileName As String
    Dim MotherExePath As String
    Dim motherLib As FrDataBase.DicLibsWindows
    Friend sourceDicInfo As FrDataBase.DicInfo
    Public Sub New(ByVal dicFile As String, ByVal motherExe As String, ByVal _motherLib As FrDataBase.DicLibsWindows)
        Font = SystemFonts.MessageBoxFont
        FrResource.Initialize()
        InitializeComponent()
        DictFileName = dicFile
        MotherExePath = motherExe
        motherLib = _motherLib
    End Sub

    Private Sub frmAddDict_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim dicFetch As FrDataBase.DictionaryFetchPC = Nothing
        Try
            dicFetch = New FrDataBase.DictionaryFetchPC(DictFileName, MotherExePath)
            sourceDicInfo = dicFetch.Database.GetDicInfo
            lbTxt.Text = sourceDicInfo.GetInfoTxt
            ' Only dictionaries whose header names AllProducts or Peldatia are accepted.
            If dicFetch.Database.dicHeader.PRODUCT_ID <> FrDataBase.DBEnums.TalnoViaProducts.AllProducts _
                AndAlso dicFetch.Database.dicHeader.PRODUCT_ID <> FrDataBase.DBEnums.TalnoViaProducts.Peldatia Then
                MsgBox(FrResource.GetText("FrmAddDict.Msg4"), MsgBoxStyle.Exclamation, "法语助手 ")
                ' Setting DialogResult here ends a modal showing of the form before the user can
                ' press OK.
                DialogResult = Windows.Forms.DialogResult.Cancel
            Else
                If sourceDicInfo.IsOnline Then
                    ' Online dictionaries pass False for the mouse option to AddLib.
                    cbMouse.Checked = False : cbMouse.Visible = False
                Else
                    If MsgBox(FrResource.GetText("FrmAddDict.Msg0"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "法语助手 ") = MsgBoxResult.No Then
                        DialogResult = Windows.Forms.DialogResult.Cancel
                    End If
                End If
            End If
            ' The fetch is only needed to read the header, so it is released before OK can act.
            dicFetch.Dispose()
        Catch ex As Exception
            If dicFetch IsNot Nothing Then dicFetch.Dispose()
            MsgBox(FrResource.GetText("FrmAddDict.Msg2"), MsgBoxStyle.Exclamation, "法语助手 ")
            DialogResult = Windows.Forms.DialogResult.Cancel
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Cancel is set first, so an exception or a False from AddLib closes the dialog as Cancel.
        ' Only a successful add and save gives OK.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Try
            ' A library is built from MotherExePath when the caller passed none. Its libraries are
            ' loaded before AddLib copies the package in, or they would hold the package already.
            If motherLib Is Nothing Then motherLib = New FrDataBase.DicLibsWindows(MotherExePath, True) : motherLib.LoadLibs()
            If motherLib.AddLib(sourceDicInfo, cbMain.Checked, cbMouse.Checked) Then
                motherLib.SaveLibConfig()
                DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception
        Finally
            Close()
        End Try
    End Sub
End Class
