' Holds fixed relative locations and markers for the dictionary data, plus shared helpers for the
' startup directory, a per-user application-data folder and SHA-1 hashing of a file. Everything
' after this first import is compiled only when HELPER_CMD is not defined, so a HELPER_CMD build
' sees only the import. Two fetch classes each assign a new DataOutput, built from a dictionary
' name and a host executable path, to the Database member they inherit from DictionaryFetchBase.
Imports System.Security.Cryptography
Imports System.IO
#If Not HELPER_CMD Then
Imports Peldatia.FrDictionaryService
Imports Peldatia.Speech.Peldatia_TTS
Imports Peldatia.FrDataBase
Imports Peldatia.FrNativeMethods

Namespace FrDataBase


 Public Class FrDBConstants
    ''' <summary>
    ''' The path constants begin with a backslash, so appending one directly to a directory string
    ''' that has no trailing separator forms a full path.
    ''' </summary>
    Public Const DICT_Config As String = "\libcfg.xml"
    Public Const DICT_MainDicFile As String = "\dic\combined.bin"
    Public Const DICT_CgFile As String = "\dic\cg.bin"
    Public Const DICT_IntelliFile As String = "\IntelliInput.bin"
    Public Const DICT_MainDICFileID As Integer = 1
    Public Const DICT_LjDICFileID As Integer = 9
    Public Const DIC_LoaderVersion As Integer = 10
    Public Const UNKNOWN_DICID = -999
    Public Const DICT_Root As String = "\dic"
    Public Const DICT_TreeIdx As String = "\dic\TreeIdx.bin"
    Public Const DICT_TreeDat As String = "\dic\TreeData.bin"
    Public Const DICT_HZPanel_TreeIdx As String = "\dic\TreeIdxHZ.bin"
    Public Const DICT_HZPanel_TreeDat As String = "\dic\TreeDataHZ.bin"
    Public Const DICT_MousePhrase As String = "\dic\phrase.bin"
    Public Const DICT_IntelliInput As String = "\dic\IntelliInput.bin"

    Public Const InstalledLib = ".eudb"
    Public Const ExtendLib = ".eudic"

    Public Const TIPS_FRQOD_FILE As String = "\frqod\tips.frqod"
    Public Const FULL_TEXT_IDX_FILE As String = "\dat\idx"
    Public Const TESSERACT_DAT As String = "\dat\tessdata"
    Public Const RES_ROOT As String = "\dat\res\"
    Public Const DICT_KeyFile As String = "\frsegment.bin"
    Public Const GDSN_Caret_DLL_HASH As String = "1zR1qaleDY3Z3Puj/wWSCSDaR6Q="


    ''' <summary>
    ''' Set once when the class's shared fields are initialized, so it holds the directory of the
    ''' running executable.
    ''' </summary>
    Public Shared ApplicationPath As String = Application.StartupPath
    Private Shared mUserAppDataPath As String

    Public Shared Function GetPeldatiaMainLoc(main_assembly As System.Reflection.Assembly) As String
        Return main_assembly.Location
    End Function
    ''' <summary>
    ''' Streams the file at mPath through SHA-1 and returns the 20-byte digest. If opening or
    ''' reading fails, it returns a new 20-byte array instead, so callers get the same length on
    ''' both paths.
    ''' </summary>
    Public Shared Function GetFrheleprMainHash(mPath As String) As Byte()
        Dim Pghash As Byte()
        ' Is the file the same?
        Try
            Dim fs As New FileStream(mPath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            Dim hash() As Byte
            Dim SHA As New SHA1CryptoServiceProvider()
            hash = SHA.ComputeHash(fs)
            fs.Close()
            Pghash = hash
        Catch ex As Exception
            Pghash = New Byte(19) {} '160-bit
        End Try
        Return Pghash
    End Function

    Public Shared ReadOnly Property myUserAppDataPath As String
        Get

            ' Comparing with "" is also true while the field is still Nothing. The first read
            ' builds the path and creates the folder and its thumbs subfolder, and later reads
            ' return the cached string without checking the folders again.
            If (mUserAppDataPath = "") Then
                Dim spf As String =
                    Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                mUserAppDataPath = spf + "\Selvafen\Peldatia"
                If (Not System.IO.Directory.Exists(mUserAppDataPath)) Then
                    System.IO.Directory.CreateDirectory(mUserAppDataPath)
                End If

                Dim ThumbsPath As String = mUserAppDataPath + "\thumbs"
                If (Not System.IO.Directory.Exists(ThumbsPath)) Then
                    System.IO.Directory.CreateDirectory(ThumbsPath)
                End If
            End If
            Return mUserAppDataPath
        End Get
    End Property
End Class
  

Public Class TreeDataFetchPC : Inherits DictionaryFetchBase
    Public DicHTMLTemple As String
    Public DicHTMLTemple2 As String
    Public Sub New(DictionaryName As String, MotherExe As String)
        MyBase.New()

        Me.Database = New DataOutput(DictionaryName, MotherExe)

    End Sub

End Class

Public Class DictionaryFetchPC : Inherits DictionaryFetchBase

    Public Sub New(DictionaryName As String, MotherExe As String)
        MyBase.New()

        Me.Database = New DataOutput(DictionaryName, MotherExe)

    End Sub


End Class

End Namespace
#End If
