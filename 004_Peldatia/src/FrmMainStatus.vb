' Holds application-wide state for the main window, including configuration, flags, hotkeys, the
' detected host OS and the current button mode. The constructor must run first: it sets the
' working directory, loads the configuration, pushes the font size into the HTML layout and
' classifies the OS.
Imports Peldatia.FrDataBase
Public Class FrmMainStatus

    Enum OSType
        WindowsXp = 0
        Vista = 1
        Windows7Up = 2
        Other = -1
    End Enum

    Friend RefreshingList As Boolean
    Friend CurrentIdx As FrDataBase.DBIndex
    Friend MainfrmLoading As Boolean = True

    Dim _maxLbNum As Integer = 30
    ''' <summary>
    ''' Values below 150 give 30. Otherwise (value - 120) / 19 is capped at 35 and rounded by CInt,
    ''' so 500 gives 20, 150 gives 1.58 and rounds to 2, and 800 gives 35.
    ''' </summary>
    Public Property MaxLbNum() As Integer
        Get
            Return _maxLbNum
        End Get
        Set(ByVal value As Integer)
            If value < 150 Then
                _maxLbNum = 30
            Else
                _maxLbNum = CInt(Math.Min((value - 120) / 19, 35))
            End If

        End Set
    End Property


    Friend SeekingHis As Boolean

    Friend SysHotkey As Integer
    Friend ActiveMainWindowHotkey As Integer

    Friend config As Configuration

    Friend AppExiting As Boolean


    Friend HostOS As OSType

    Friend EnableHtmlScroll As Boolean

    Friend FullTxtStr As String

    Friend Const cbSearchLocation As Integer = 520

    Friend BienVenuPage As String

    Friend IsAeroEnabled As Boolean

#Region "BtnStatus"
    Friend Enum btnStatuses
        DIC_Normal
        DIC_FullTxt
        DIC_Blur
        CG
        Refrence
        Translation
        ''' <summary>
        ''' StudyList is pinned to 11, so ANNO, CustomList and HISTORY become 12, 13 and 14, and no
        ''' member has a value from 6 to 10.
        ''' </summary>
        StudyList = 11
        ANNO
        CustomList
        HISTORY
    End Enum
    Private _btnStatus As btnStatuses

    Public Event BtnStatusChanged()
    Friend Property BtnStatus() As btnStatuses
        Get
            Return _btnStatus
        End Get
        Set(ByVal value As btnStatuses)
            ' Assigning the current value again raises nothing, so handlers run once per actual
            ' change.
            If Not _btnStatus = value Then
                _btnStatus = value
                RaiseEvent BtnStatusChanged()
            End If
        End Set
    End Property
#End Region

    Private InstallDate As Date = SystemCtrl.GetInstallDate()

    Friend Function IsExpired() As Boolean
        ' Both checks must exceed 25. The first is whole days since GetInstallDate. The second
        ' subtracts the registry value from today, both as yyyyMMdd integers. A missing or
        ' unparsable registry value becomes 0, so the second check then passes.
        Dim spDues As TimeSpan = Now - InstallDate
        If spDues.Days > 25 Then
            Dim szSavedDate As String = CType(SystemCtrl.RegReadData_Machine("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Peldatia_is1", "InstallDate", "0"), String)
            Dim lsavedDate As Integer
            Integer.TryParse(szSavedDate, lsavedDate)
            Dim dtToday As Date = Now
            Dim today As Integer = CType(dtToday.ToString("yyyyMMdd"), Integer)
            If today - lsavedDate > 25 Then
                Return True
            End If
        End If
        Return False
    End Function


    Public Sub New()
        ' The working directory is set before loading so any relative path resolves against the
        ' startup folder, and the font size is read only after config is filled.
        Environment.CurrentDirectory = Application.StartupPath
        Configuration.LoadConfiguration(config)
        Peldatia.FrDataBase.DicHTMLLayout.FontSize = config.System_FontSize

        Dim ose As OperatingSystem = System.Environment.OSVersion
        HostOS = OSType.WindowsXp
        ' Non-NT platforms are Other. On NT, a major version below 6 is WindowsXp, 6.0 is Vista,
        ' and 6.1 or any major above 6, such as 10.0, is Windows7Up.
        If ose.Platform = PlatformID.Win32NT Then
            Dim Major As Integer = ose.Version.Major
            If Major < 6 Then
                HostOS = OSType.WindowsXp
            ElseIf Major = 6 Then
                Dim Minor As Integer = ose.Version.Minor
                If Minor = 0 Then
                    HostOS = OSType.Vista
                Else
                    HostOS = OSType.Windows7Up
                End If
            ElseIf Major > 6 Then
                HostOS = OSType.Windows7Up
            End If
        Else
            HostOS = OSType.Other
        End If
    End Sub

  
End Class
