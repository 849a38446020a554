' Copies four values from the machine-wide 3.0 registry key to the per-user Customer Info key. It
' then seeds the user data folder with three .bin files from the startup folder. Each step can be
' repeated safely in effect, because registry values that read as "0" are skipped and existing
' user files are never replaced.
Option Strict On
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.IO
Imports Peldatia.FrDataBase
Public Class UpdateTasks
    Public Shared Sub Update3To4()
        Dim machineCode As String = SystemCtrl.getMachineCode
        Dim key As String = CStr(SystemCtrl.RegReadData_Machine("Software\Francophonie\Peldatia\3.0", "SerialCode", "0"))
        ' "0" is the default returned for a missing value, so only values actually present are
        ' copied. A value stored as exactly "0" is skipped as well.
        If Not key.Equals("0") Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode", key)
        End If
        Dim key1 As String = CStr(SystemCtrl.RegReadData_Machine("Software\Francophonie\Peldatia\3.0", "SerialCode1", "0"))
        If Not key1.Equals("0") Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode1", key1)
        End If
        Dim szdate As String = CStr(SystemCtrl.RegReadData_Machine("Software\Francophonie\Peldatia\3.0", "regDate", "0"))
        If Not szdate.Equals("0") Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "regDate", szdate)
        End If
        Dim lefttime As String = CStr(SystemCtrl.RegReadData_Machine("Software\Francophonie\Peldatia\3.0", "TimesLeft3", "0"))
        If Not lefttime.Equals("0") Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", lefttime)
        End If

        ''Copy  StudyLists.bin
        Dim dbpath As String = Peldatia.FrDataBase.FrDBConstants.myUserAppDataPath & "\" & "StudyLists.bin"
        Dim dbpath_program As String = Application.StartupPath & "\" & "StudyLists.bin"
        ' Copying only when the target is absent keeps user changes. A missing source or any other
        ' copy error is ignored and leaves the target absent.
        If Not File.Exists(dbpath) Then
            Try
                File.Copy(dbpath_program, dbpath)
            Catch ex As Exception
            End Try
        End If
        ''Copy  AnnoLists.bin
        dbpath = Peldatia.FrDataBase.FrDBConstants.myUserAppDataPath & "\" & "AnnoLists.bin"
        dbpath_program = Application.StartupPath & "\" & "AnnoLists.bin"
        If Not File.Exists(dbpath) Then
            Try
                File.Copy(dbpath_program, dbpath)
            Catch ex As Exception
            End Try
        End If
        ''Copy  CustomDic.bin
        dbpath = Peldatia.FrDataBase.FrDBConstants.myUserAppDataPath & "\" & "CustomDic.bin"
        dbpath_program = Application.StartupPath & "\" & "CustomDic.bin"
        If Not File.Exists(dbpath) Then
            Try
                File.Copy(dbpath_program, dbpath)
            Catch ex As Exception
            End Try
        End If

    End Sub

End Class
