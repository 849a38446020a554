Imports Xunit
Imports Peldatia

Public Class SystemTests
    <Fact> Public Sub RegistryValueRoundTrip()
        Const key As String = "Software\Francophonie\Peldatia\Miscellaneous"
        ' Values go through the current user's registry, and the third argument of
        ' RegReadData_User is what comes back for a value that does not exist, as the "none" check
        ' shows.
        SystemCtrl.RegWriteData_User(key, "TestValue", 42)
        Assert.Equal(42, CInt(SystemCtrl.RegReadData_User(key, "TestValue", 0)))
        Assert.Equal("none", SystemCtrl.RegReadData_User(key, "NoSuchValue", "none"))
    End Sub

    <Fact> Public Sub ResourcesGiveTextImageAndIcon()
        ' Initialize loads the resources before any lookup; texts, images and icons are each
        ' looked up by their own name.
        FrResource.Initialize()
        Assert.Equal("确定", FrResource.GetText("BtnOk"))
        Assert.NotNull(FrResource.GetImage("frmReg.Bar1.jpg"))
        Assert.NotNull(FrResource.GetIcon("frmReg.ico"))
    End Sub

    <Fact> Public Sub SimplifiedTraditionalConversion()
        Dim s As String = "法语词典：这个单词的解释"
        ' GetBig5 and GetGB change the string passed to them in place, turning simplified
        ' characters into traditional ones and back, and the round trip has to give the original
        ' text.
        SystemCtrl.GetBig5(s)
        Assert.Equal("法語詞典：這個單詞的解釋", s)
        SystemCtrl.GetGB(s)
        Assert.Equal("法语词典：这个单词的解释", s)
    End Sub

    <Fact> Public Sub RunOnceSeesOnlyThisUsersCopy()
        ' A running copy (here a child process) recorded in the machine's shared temp folder is another
        ' user's and does not stop this start (-1); recorded in this user's data folder it is found.
        Dim other As Process = Process.Start(New ProcessStartInfo("sleep", "30") With {.UseShellExecute = False})
        ' The record written to either place is the child's process id and its start time in
        ' ticks, separated by a space.
        Dim record As String = other.Id & " " & other.StartTime.Ticks
        Dim inTemp As String = IO.Path.Combine(IO.Path.GetTempPath(), "Peldatia.RunOnceTest.run")
        Dim inUserData As String = FrDataBase.FrDBConstants.myUserAppDataPath & "\Peldatia.RunOnceTest.run"
        Try
            IO.File.WriteAllText(inTemp, record)
            ' CheckRunOnce gives -1 when it finds no running copy and the recorded process id when
            ' it finds one.
            Assert.Equal(-1, SystemCtrl.CheckRunOnce(Nothing, "RunOnceTest"))
            IO.File.WriteAllText(inUserData, record)
            Assert.Equal(other.Id, SystemCtrl.CheckRunOnce(Nothing, "RunOnceTest"))
        Finally
            ' Killing the child and deleting both record files in Finally keeps a failed assertion
            ' from leaving a record behind for later runs.
            other.Kill()
            IO.File.Delete(inTemp) : IO.File.Delete(inUserData)
        End Try
    End Sub

    <Fact> Public Sub LicenceKeyRefused()
        ' A made-up key is refused both for this machine's code and for the code
        ' getDiffMachineCode derives from it, and a 21-digit string is not accepted as a licence
        ' code.
        Dim machine As String = SystemCtrl.getMachineCode()
        Assert.NotEqual("00000000", machine)
        Assert.False(SystemCtrl.ValidLicenseCode("012345678901234567890"))
        Assert.False(SystemCtrl.CheckREGKey(machine, "ABCDE-FGHIJ-KLMNO-PQRST"))
        Assert.False(SystemCtrl.CheckREGKey(SystemCtrl.getDiffMachineCode(machine), "ABCDE-FGHIJ-KLMNO-PQRST"))
    End Sub
End Class
