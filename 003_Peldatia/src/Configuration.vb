Imports System.ComponentModel
Imports System.Xml.Linq

''' <summary>
''' The user settings of the main window, the options dialog and the screen keyboard. They are
''' kept per user in Configuration.xml in the user's data folder, which the screen keyboard (a
''' process of its own) reads too. The field values below are the settings of a first start.
''' </summary>
Public Class Configuration
    ''' <summary>
    ''' Mouse capture: on for every word, on only while a modifier key is held, or off (only the
    ''' manual-capture hot key captures).
    ''' </summary>
    Public Enum MouseCapStatuses
        AutoCap
        CapWhileModifyKey
        Manual
    End Enum

    Public CbSearchHis As String() = New String(9) {}
    Public FrmHz_ExpWidth As Integer
    Public FrmHz_Location As Point
    Public FrmHz_Size As Size

    Public Mouse_CapStatus As MouseCapStatuses = MouseCapStatuses.AutoCap
    Public Mouse_CapDelay As Integer = 500
    Public Mouse_CapImage As Boolean
    Public Mouse_CapWhileAlt As Boolean
    Public Mouse_CapWhileCtrl As Boolean
    Public Mouse_CapWhileShift As Boolean
    Public Mouse_DontCapChinese As Boolean
    Public Mouse_HighLightCap As Boolean = True
    Public Mouse_ShowFirstExplain As Boolean = True
    Public Mouse_ShowNoFound As Boolean
    Public Mouse_Tansparent As Boolean

    Public NET_Proxy_UserName As String = ""
    Public NET_Proxy_Password As String = ""
    Public NET_Proxy_V As Integer

    Public ScreenKey_EnableShortCut As Boolean = True
    Public Screenkey_InputType As Integer
    Public ScreenKey_IntelliInput As Boolean
    Public ScreenKey_Opacity As Double = 0.7
    Public ScreenKey_Position As Point = New Point(300, 0)
    Public Screenkey_ShortCutStr1 As String = ""
    Public Screenkey_ShortCutStr2 As String = ""
    Public Screenkey_ShortCutStr3 As String = ""
    Public Screenkey_ShortCutStr4 As String = ""

    Public ShortCut_AddToStudyList As Keys = Keys.Control Or Keys.D
    Public ShortCut_IntelliInputOnOFF As Keys = Keys.Control Or Keys.Alt Or Keys.I
    Public ShortCut_MiniMainFrm As Keys = Keys.Control Or Keys.M
    Public ShortCut_MouseCaptionOnOFF As Keys = Keys.Control Or Keys.Alt Or Keys.M
    Public ShortCut_MouseManualCap As Keys = Keys.Control Or Keys.Alt Or Keys.C
    Public ShortCut_Speak As Keys = Keys.Control Or Keys.Alt Or Keys.S

    Public Speak_DicAutoSpeak As Boolean
    Public Speak_MouseAutoSpeak As Boolean
    Public Speak_ShowFirstRunTootip As Boolean = True
    Public Speak_SpeechEngineModeID5 As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS"
    Public Speak_SpeechSpeed As Integer
    Public Speak_Volume As Integer

    Public Sync_UserName As String = ""
    Public Sync_Pass As String = ""
    Public Sync_SavePass As Boolean
    Public Sync_Token As String = ""
    Public Sync_UserId As String = ""

    Public System_CloseIsMinimize As Boolean
    Public System_FontSize As Integer = 10
    Public System_LeftListSortType As Integer
    Public System_Main_HighLightColor As String = "Yellow"
    Public System_Main_Location As Point = New Point(100, 60)
    Public System_Main_Size As Size = New Size(800, 600)
    Public System_Main_SplitterPos As Integer = 250
    Public System_RunMax As Boolean
    Public System_RunMin As Boolean
    Public System_SerialCode As String = ""
    Public System_ShowToolTip As Boolean = True
    ''' <summary>The settings' copy of the trial counter (the registry's TimesLeft3 starts at 51 too).</summary>
    Public System_StartTimes As Integer = 51
    Public System_Startup_HisList As String = ""
    Public System_Startup_StudyList As String = ""
    Public System_Startup_ShowCusQod As Boolean
    Public System_Startup_ShowNews As Boolean = True
    Public System_WordCount As Integer

    Public Trans_OrgText As String = ""
    Public Trans_OrgLangSelect As String = "0"
    Public Trans_DestLangSelect As String = "0"

    ''' <summary>The modifier keys mouse capture waits for, as shown: e.g. "Ctrl + Shift".</summary>
    Public ReadOnly Property Mouse_CapModifyTxt As String
        Get
            Dim names As New List(Of String)
            If Mouse_CapWhileCtrl Then names.Add("Ctrl")
            If Mouse_CapWhileShift Then names.Add("Shift")
            If Mouse_CapWhileAlt Then names.Add("Alt")
            Return String.Join(" + ", names)
        End Get
    End Property
    Public ReadOnly Property ShortCut_MouseCaptionOnOFFName As String
        Get
            Return ctrlTextBoxShortKey.ProcessText(ShortCut_MouseCaptionOnOFF.ToString())
        End Get
    End Property
    Public ReadOnly Property ShortCut_SpeakName As String
        Get
            Return ctrlTextBoxShortKey.ProcessText(ShortCut_Speak.ToString())
        End Get
    End Property

    ''' <summary>Reads the saved settings into a new instance; on a first start it holds the defaults.</summary>
    Public Shared Sub LoadConfiguration(ByRef config As Configuration)
        config = New Configuration
        SettingsFile.Load(config, "Configuration.xml")
    End Sub
    Public Shared Sub SaveConfiguration(ByVal config As Configuration)
        SettingsFile.Save(config, "Configuration.xml")
    End Sub
End Class

''' <summary>
''' Keeps the public fields of a settings object in an XML file of the user's data folder, one
''' element per field, as invariant text (enums as numbers, string arrays as Item elements).
''' A value that cannot be read back keeps its default.
''' </summary>
Friend Module SettingsFile
    Friend Function FilePath(ByVal fileName As String) As String
        Return FrDataBase.FrDBConstants.myUserAppDataPath & "\" & fileName
    End Function

    Friend Sub Save(ByVal settings As Object, ByVal fileName As String)
        Dim root As New XElement("Settings")
        For Each f In settings.GetType().GetFields()
            Dim v As Object = f.GetValue(settings)
            If v Is Nothing Then Continue For
            If TypeOf v Is String() Then
                root.Add(New XElement(f.Name, From s In CType(v, String()) Select New XElement("Item", If(s, ""))))
            ElseIf f.FieldType.IsEnum Then
                root.Add(New XElement(f.Name, Convert.ToInt64(v)))
            Else
                root.Add(New XElement(f.Name, TypeDescriptor.GetConverter(f.FieldType).ConvertToInvariantString(v)))
            End If
        Next
        root.Save(FilePath(fileName))
    End Sub

    Friend Sub Load(ByVal settings As Object, ByVal fileName As String)
        Dim path As String = FilePath(fileName)
        If Not IO.File.Exists(path) Then Exit Sub
        Dim root As XElement
        Try
            root = XElement.Load(path)
        Catch ex As Exception
            Exit Sub
        End Try
        For Each e In root.Elements()
            Dim f = settings.GetType().GetField(e.Name.LocalName)
            If f Is Nothing Then Continue For
            Try
                If f.FieldType Is GetType(String()) Then
                    Dim items = e.Elements("Item").Select(Function(x) x.Value).ToList()
                    Dim arr = CType(f.GetValue(settings), String())
                    If arr Is Nothing OrElse arr.Length < items.Count Then arr = New String(items.Count - 1) {}
                    items.CopyTo(arr)
                    f.SetValue(settings, arr)
                ElseIf f.FieldType.IsEnum Then
                    f.SetValue(settings, [Enum].ToObject(f.FieldType, CLng(e.Value)))
                Else
                    f.SetValue(settings, TypeDescriptor.GetConverter(f.FieldType).ConvertFromInvariantString(e.Value))
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub
End Module
