''' <summary>
''' The settings of the reciter bar (Rev_*) and of the reader/translator (Parler_*), kept per
''' user in Configuration_Reciter.xml in the user's data folder. The field values below are the
''' settings of a first start.
''' </summary>
Public Class Configuration_Reciter
    Public Rev_BeginLine As String = ""
    Public Rev_EndLine As String = ""
    Public Rev_LastViewedline As String = ""
    Public Rev_CurrentDicInfo As String = ""
    Public Rev_CurrentDicName As String = ""
    Public Rev_CurrentDicType As Integer
    Public Rev_Location As Point = New Point(200, 100)
    Public Rev_ReadWord As Boolean
    Public Rev_ScrollMethod As Integer
    ''' <summary>The scroll timer's interval is 200 minus this.</summary>
    Public Rev_ScrollSpeed As Integer = 100
    Public Rev_SortType As Integer
    Public Rev_Width As Integer = 400

    ''' <summary>Empty: the reader opens centred at its default size.</summary>
    Public Parler_Bound As Rectangle
    ''' <summary>Nothing: the text boxes keep their own font.</summary>
    Public Parler_Font As Font
    Public Parler_Speed As Integer
    Public Parler_Vol As Integer
    Public Parler_SplitterDistance As Integer = 200
    Public Parler_TransSelectedIdx As Integer
    Public Parler_TTSModeID As String

    ''' <summary>Reads the saved settings into a new instance; on a first start it holds the defaults.</summary>
    Public Shared Sub LoadConfiguration(ByRef config As Configuration_Reciter)
        config = New Configuration_Reciter
        SettingsFile.Load(config, "Configuration_Reciter.xml")
    End Sub
    Public Shared Sub SaveConfiguration(ByVal config As Configuration_Reciter)
        SettingsFile.Save(config, "Configuration_Reciter.xml")
    End Sub
End Class
