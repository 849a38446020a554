Imports Peldatia.FrDataBase

''' <summary>
''' The reciter's word strip: shows the words of the chosen dictionary (Rev_CurrentDicName, else
''' the Rev_CurrentDicType-th of DicList) from Rev_BeginLine to Rev_EndLine, each with its short
''' explanation, in the order Rev_SortType (0 dictionary order, 1 reverse, 2 random). Each tick
''' of ScrollTimer moves the text: Rev_ScrollMethod 0 scrolls it from right to left, 1 slides each word up
''' and holds it a while. A word is spoken as it comes when Rev_ReadWord is set. A line is known
''' by its word, the form Rev_LastViewedline keeps.
''' </summary>
Public Class ctrlScrollWord
    Inherits Control

    Public WithEvents ScrollTimer As New Timer
    Public currentWord As String = ""
    Public currentExp As String = ""
    Private config As Configuration_Reciter
    Private lines As List(Of DBIndex)
    Private fetch As DictionaryFetchBase
    Private pos As Integer
    ''' <summary>Ticks since the shown word came.</summary>
    Private ticks As Integer
    Private speech As SpeechClass
    Private Const StepPixels As Integer = 3
    Private Const HoldTicks As Integer = 30

    Private Shared dicLibs As DicLibsWindows

    Sub New(ByVal cfg As Configuration_Reciter)
        config = cfg
        DoubleBuffered = True
        Size = New Size(230, 22)
        Font = New Font(SystemFonts.MenuFont.FontFamily, 9)
        ScrollTimer.Interval = 200 - config.Rev_ScrollSpeed
        RefreshDic()
        ScrollTimer.Start()
    End Sub

    ''' <summary>The dictionaries with words, in the user's order: the main one, then each local library shown.</summary>
    Friend Shared Function DicList() As List(Of DicListClass)
        If dicLibs Is Nothing Then
            dicLibs = New DicLibsWindows(Application.ExecutablePath, False)
            dicLibs.LoadLibs()
        End If
        Dim list As New List(Of DicListClass)
        For Each id As Integer In dicLibs.ExpOrderList
            Dim f As DictionaryFetchBase = Nothing
            If (id = DicLibsBase.MainDB.FC OrElse id > 0) AndAlso dicLibs.GetDicFetch(id, f, True) AndAlso Not f.IsOnlineDict AndAlso f.TotalRecordCount > 0 Then
                list.Add(New DicListClass(dicLibs.GetDicInfo(id).DicName, id))
            End If
        Next
        Return list
    End Function

    Friend Shared Function GetFetch(ByVal dic As DicListClass) As DictionaryFetchBase
        Dim f As DictionaryFetchBase = Nothing
        dicLibs.GetDicFetch(dic.RecordID, f, True)
        Return f
    End Function

    ''' <summary>The word of the line shown.</summary>
    Public ReadOnly Property currentLine As String
        Get
            Return currentWord
        End Get
    End Property

    ''' <summary>Reads the dictionary, range and order from the settings again and goes on from Rev_LastViewedline.</summary>
    Public Sub RefreshDic()
        Dim dics = DicList()
        Dim dic = dics.Find(Function(d) d.WordShow = config.Rev_CurrentDicName)
        If dic Is Nothing Then dic = dics(If(config.Rev_CurrentDicType >= 0 AndAlso config.Rev_CurrentDicType < dics.Count, config.Rev_CurrentDicType, 0))
        fetch = GetFetch(dic)
        Dim words = Enumerable.Range(1, fetch.TotalRecordCount).Select(Function(i) fetch.GetDicIdx(i)).ToList()
        ' An unknown begin word starts at the first word, an unknown end word runs to the last.
        Dim first As Integer = Math.Max(0, words.FindIndex(Function(x) x.Word = config.Rev_BeginLine))
        Dim last As Integer = words.FindIndex(first, Function(x) x.Word = config.Rev_EndLine)
        If last < 0 Then last = words.Count - 1
        lines = words.GetRange(first, last - first + 1)
        Select Case config.Rev_SortType
            Case 1
                lines.Reverse()
            Case 2
                Dim rnd As New Random
                lines = lines.OrderBy(Function(x) rnd.Next()).ToList()
        End Select
        pos = Math.Max(0, lines.FindIndex(Function(x) x.Word = config.Rev_LastViewedline))
        ShowLine()
    End Sub

    Public Sub goBackWard()
        pos = (pos - 1 + lines.Count) Mod lines.Count
        ShowLine(True)
    End Sub

    Public Sub goForward()
        pos = (pos + 1) Mod lines.Count
        ShowLine(True)
    End Sub

    ''' <summary>Stops the strip where it is; every caller passes False.</summary>
    Public Sub SuspendScroll(ByVal flag As Boolean)
        ScrollTimer.Stop()
    End Sub

    Public Sub ResumeScroll(ByVal flag As Boolean)
        ScrollTimer.Start()
    End Sub

    ''' <param name="whole">True: shown at once where it is read (a step the user asked for); else it comes in.</param>
    Private Sub ShowLine(Optional ByVal whole As Boolean = False)
        currentWord = lines(pos).Word
        currentExp = fetch.GetExplainSimplify(lines(pos), False).Replace(vbCr, " ").Replace(vbLf, " ")
        ticks = If(whole, If(config.Rev_ScrollMethod = 0, Width - 2, Height) \ StepPixels, 0)
        Invalidate()
        If config.Rev_ReadWord Then
            If speech Is Nothing Then speech = New SpeechClass
            speech.Speak(currentWord)
        End If
    End Sub

    Private Sub ScrollTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ScrollTimer.Tick
        ticks += 1
        Dim done As Boolean
        If config.Rev_ScrollMethod = 0 Then
            done = ticks * StepPixels > Width + TextRenderer.MeasureText(currentWord & "  " & currentExp, Font).Width
        Else
            done = ticks > Height \ StepPixels + HoldTicks
        End If
        If done Then
            pos = (pos + 1) Mod lines.Count
            ShowLine()
        Else
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim x As Integer = 2, y As Integer = 0
        If config.Rev_ScrollMethod = 0 Then x = Width - ticks * StepPixels Else y = Math.Max(0, Height - ticks * StepPixels)
        Dim bold As New Font(Font, FontStyle.Bold)
        Dim flags = TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
        Dim r As New Rectangle(x, y, 10000, Height)
        TextRenderer.DrawText(e.Graphics, currentWord, bold, r, ForeColor, flags)
        r.X += TextRenderer.MeasureText(currentWord, bold).Width
        TextRenderer.DrawText(e.Graphics, currentExp, Font, r, Color.DimGray, flags)
        bold.Dispose()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ScrollTimer.Dispose()
            If speech IsNot Nothing Then speech.StopSpeak()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
