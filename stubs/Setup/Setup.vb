' Stand-in for the program's update installer, which cannot be had here. The web stand-in serves
' this build as /update/setup.exe; the update check downloads it (PeldatiaSetup.exe in the temp
' folder) and the main window, as it ends, starts it with  /DIR="<program folder>" /SILENT.
' There is no newer version here to lay down: it checks that /DIR is the program's folder and
' leaves what the installer leaves for the program's next start, UpdateFinished = -1 under the
' user's Miscellaneous key, which the main window answers with its message that the update is
' done. It shows no window, with or without /SILENT. Exit code 0 when done, 1 when /DIR is missing
' or holds no Peldatia.exe.
Imports Microsoft.Win32

Module Setup
    Function Main(ByVal args As String()) As Integer
        Dim dir As String = Nothing
        For Each a As String In args
            If a.StartsWith("/DIR=", StringComparison.OrdinalIgnoreCase) Then dir = a.Substring(5).Trim(""""c)
        Next
        If dir Is Nothing OrElse Not IO.File.Exists(IO.Path.Combine(dir, "Peldatia.exe")) Then Return 1
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Francophonie\Peldatia\Miscellaneous")
            key.SetValue("UpdateFinished", "-1")
        End Using
        Return 0
    End Function
End Module
