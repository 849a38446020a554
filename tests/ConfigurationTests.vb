Imports System.Drawing
Imports System.Windows.Forms
Imports Peldatia
Imports Xunit

''' <summary>Settings saved, then read back by a new load as on the next start. The user's own file is put back afterwards.</summary>
Public Class ConfigurationTests
    ''' <summary>
    ''' Copies the user's settings file into memory (or notes that it is absent), deletes it so the
    ''' test starts from a first load, and runs the test. The Finally block writes the bytes back,
    ''' or deletes the file the test created, so the user's file is restored even when an assertion
    ''' fails.
    ''' </summary>
    Private Shared Sub KeepingUserFile(ByVal fileName As String, ByVal test As Action)
        Dim path As String = FrDataBase.FrDBConstants.myUserAppDataPath & "\" & fileName
        Dim saved As Byte() = If(IO.File.Exists(path), IO.File.ReadAllBytes(path), Nothing)
        Try
            ' File.Delete does not throw when the file is missing, so a first run with no saved
            ' file works the same way.
            IO.File.Delete(path)
            test()
        Finally
            If saved Is Nothing Then IO.File.Delete(path) Else IO.File.WriteAllBytes(path, saved)
        End Try
    End Sub

    <Fact> Public Sub ConfigurationSavedAndReadBack()
        KeepingUserFile("Configuration.xml",
            Sub()
                Dim c As Configuration = Nothing
                ' LoadConfiguration fills its ByRef argument. With no file on disk, this checks
                ' that a new configuration already holds ten search-history slots.
                Configuration.LoadConfiguration(c)
                Assert.Equal(10, c.CbSearchHis.Length)
                ' Each value below is of a different kind: a point field, an enum, a key
                ' combination with modifier flags, a Double, an array element, a Size and a
                ' Boolean. The single round trip therefore covers each way a member is written.
                c.ScreenKey_Position.X = 321
                c.Mouse_CapStatus = Configuration.MouseCapStatuses.CapWhileModifyKey
                c.ShortCut_MiniMainFrm = Keys.Control Or Keys.Shift Or Keys.D1
                c.ScreenKey_Opacity = 0.55
                c.CbSearchHis(0) = "maison"
                c.System_Main_Size = New Size(640, 480)
                c.System_Startup_ShowNews = False
                Configuration.SaveConfiguration(c)

                ' A second variable and a new load read the saved file from disk, rather than the
                ' object that was just saved.
                Dim d As Configuration = Nothing
                Configuration.LoadConfiguration(d)
                Assert.Equal(321, d.ScreenKey_Position.X)
                Assert.Equal(Configuration.MouseCapStatuses.CapWhileModifyKey, d.Mouse_CapStatus)
                Assert.Equal(Keys.Control Or Keys.Shift Or Keys.D1, d.ShortCut_MiniMainFrm)
                ' The Double is compared exactly, so 0.55 must come back without rounding.
                Assert.Equal(0.55, d.ScreenKey_Opacity)
                Assert.Equal("maison", d.CbSearchHis(0))
                ' The array must come back with all ten slots, not only the one that was set.
                Assert.Equal(10, d.CbSearchHis.Length)
                Assert.Equal(New Size(640, 480), d.System_Main_Size)
                Assert.False(d.System_Startup_ShowNews)
            End Sub)
    End Sub

    <Fact> Public Sub ReciterConfigurationSavedAndReadBack()
        KeepingUserFile("Configuration_Reciter.xml",
            Sub()
                Dim c As Configuration_Reciter = Nothing
                Configuration_Reciter.LoadConfiguration(c)
                c.Parler_Bound.X = 50
                c.Parler_Bound.Width = 700
                c.Parler_Font = New Font(FontFamily.GenericSansSerif, 14)
                c.Rev_BeginLine = "abricot"
                c.Rev_ScrollSpeed = 150
                Configuration_Reciter.SaveConfiguration(c)

                Dim d As Configuration_Reciter = Nothing
                Configuration_Reciter.LoadConfiguration(d)
                Assert.Equal(50, d.Parler_Bound.X)
                Assert.Equal(700, d.Parler_Bound.Width)
                ' Only the size is compared, so the font family may come back different from the
                ' one that was set.
                Assert.Equal(14, d.Parler_Font.Size)
                Assert.Equal("abricot", d.Rev_BeginLine)
                Assert.Equal(150, d.Rev_ScrollSpeed)
            End Sub)
    End Sub
End Class
