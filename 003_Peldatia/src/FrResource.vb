Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' The program's texts, images and icons, read from the files under dat\res beside the programs:
''' texts from every text\*.xml (&lt;text key="…"&gt;…&lt;/text&gt;), images and icons through
''' img\images.txt, whose lines "name=file" give the file in img\ that a name is drawn from.
''' </summary>
Public Module FrResource
    ''' <summary>True when the user interface is in traditional Chinese (a zh-TW, zh-HK or zh-MO system).</summary>
    Public EnableBig5 As Boolean

    Private mTexts As Dictionary(Of String, String)
    Private mImageFiles As Dictionary(Of String, String)
    Private mResRoot As String

    Private ReadOnly Property ResRoot As String
        Get
            If mResRoot Is Nothing Then
                ' The programs' folder; a test host runs elsewhere, so next the folder of this library.
                mResRoot = Path.Combine(Application.StartupPath, "dat", "res")
                If Not Directory.Exists(mResRoot) Then
                    Dim dll As String = New Uri(GetType(FrResource).Assembly.CodeBase).LocalPath
                    mResRoot = Path.Combine(Path.GetDirectoryName(dll), "dat", "res")
                End If
            End If
            Return mResRoot
        End Get
    End Property

    Public Sub Initialize()
        Dim texts As New Dictionary(Of String, String)
        Dim textDir As String = Path.Combine(ResRoot, "text")
        If Directory.Exists(textDir) Then
            For Each f As String In Directory.GetFiles(textDir, "*.xml").OrderBy(Function(n) n)
                For Each el As XElement In XDocument.Load(f).Root.Elements("text")
                    texts(el.Attribute("key").Value) = el.Value
                Next
            Next
        End If
        Dim files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim list As String = Path.Combine(ResRoot, "img", "images.txt")
        If File.Exists(list) Then
            For Each line As String In File.ReadAllLines(list)
                Dim i As Integer = line.IndexOf("="c)
                If i > 0 Then files(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
            Next
        End If
        Dim ui As String = Globalization.CultureInfo.CurrentUICulture.Name
        EnableBig5 = ui = "zh-TW" OrElse ui = "zh-HK" OrElse ui = "zh-MO" OrElse ui.StartsWith("zh-Hant")
        mImageFiles = files
        mTexts = texts
    End Sub

    ''' <summary>The text for the key, in traditional characters when EnableBig5 is set; the key itself when none is shipped.</summary>
    Public Function GetText(ByVal key As String) As String
        If mTexts Is Nothing Then Initialize()
        Dim s As String = Nothing
        If Not mTexts.TryGetValue(key, s) Then Return key
        If EnableBig5 Then SystemCtrl.GetBig5(s)
        Return s
    End Function

    Private Function ReadImageFile(ByVal name As String) As Stream
        If mImageFiles Is Nothing Then Initialize()
        Dim f As String = Nothing
        If Not mImageFiles.TryGetValue(name, f) Then f = name
        Dim full As String = Path.Combine(ResRoot, "img", f)
        If Not File.Exists(full) Then Return Nothing
        Return New MemoryStream(File.ReadAllBytes(full))
    End Function

    ''' <summary>A new image each call (callers may dispose theirs); Nothing for a name with no file.</summary>
    Public Function GetImage(ByVal name As String) As Image
        Dim st As Stream = ReadImageFile(name)
        If st Is Nothing Then Return Nothing
        Return Image.FromStream(st)
    End Function

    Public Function GetIcon(ByVal name As String) As Icon
        Dim st As Stream = ReadImageFile(name)
        If st Is Nothing Then Return Nothing
        Return New Icon(st)
    End Function

    ''' <summary>The style sheet the dictionary pages inline.</summary>
    Public Function GetMainStyleFile() As String
        Return Path.Combine(ResRoot, "main.css")
    End Function
End Module
