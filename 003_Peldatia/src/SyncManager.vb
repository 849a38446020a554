Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' Syncs the study lists, notes and own words with the user's account on the word-list service:
''' login.aspx (user, pass) answers "OK&lt;TAB&gt;userid&lt;TAB&gt;token"; download.aspx answers
''' "OK&lt;TAB&gt;time" and the stored rows (CustomizeSQL.ExportSync) on the following lines; upload.aspx
''' stores the merged rows. Each request runs on a worker thread; its event is raised on the thread
''' that made the SyncManager when that one has a message loop (frmSync's), so the form may close itself.
''' </summary>
Public Class SyncManager
    Public Const SyncRoot As String = "http://www.dictionary.example/sync/"
    Public Event LoginCompleted(ByVal success As Boolean, ByVal err As String)
    Public Event SyncCompleted(ByVal success As Boolean, ByVal err As String)

    Private store As CustomizeSQL
    Private config As Configuration
    ' A request whose generation is no longer current was cancelled: its result is dropped.
    Private generation As Integer
    Private ui As SynchronizationContext = SynchronizationContext.Current

    Public Sub New(ByVal store As CustomizeSQL, ByVal config As Configuration)
        Me.store = store
        Me.config = config
    End Sub

    Public Sub CancelAllRequest()
        Interlocked.Increment(generation)
    End Sub

    Private Function Post(ByVal page As String, ByVal ParamArray fields As String()) As String()
        Dim form As New NameValueCollection
        For i = 0 To fields.Length - 1 Step 2
            form.Add(fields(i), fields(i + 1))
        Next
        Using wc As New WebClient
            Dim s = Encoding.UTF8.GetString(wc.UploadValues(SyncRoot & page, form))
            Dim head = s.Split({vbLf}, 2, StringSplitOptions.None)
            If Not head(0).StartsWith("OK") Then Throw New WebException(head(0).Replace(vbTab, " "))
            Return {head(0), If(head.Length > 1, head(1), "")}
        End Using
    End Function

    Private Sub Run(ByVal work As Action, ByVal done As Action(Of Boolean, String))
        Dim gen = generation
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim ok As Boolean, err As String = ""
                                         Try
                                             work()
                                             ok = True
                                         Catch ex As Exception
                                             err = ex.Message
                                         End Try
                                         If gen <> generation Then Return
                                         If ui Is Nothing Then done(ok, err) Else ui.Post(Sub() If gen = generation Then done(ok, err), Nothing)
                                     End Sub)
    End Sub

    ''' <summary>Logs in and keeps the account's token and user id in the configuration.</summary>
    Public Sub DoLogin(ByVal user As String, ByVal pass As String)
        Run(Sub()
                Dim a = Post("login.aspx", "user", user.Trim(), "pass", pass)(0).Split(vbTab(0))
                config.Sync_UserId = a(1)
                config.Sync_Token = a(2)
            End Sub, Sub(ok, err) RaiseEvent LoginCompleted(ok, err))
    End Sub

    ''' <summary>Merges the account's rows into the store, then sends the merged rows back.</summary>
    Public Sub DoSync()
        Run(Sub()
                Try
                    store.ImportSync(Post("download.aspx", "userid", config.Sync_UserId, "token", config.Sync_Token)(1))
                Catch ex As WebException When ex.Message.Contains("token")
                    ' A token the service no longer takes: the next sync logs in again.
                    config.Sync_Token = ""
                    Throw
                End Try
                Dim now = CustomizeSQL.Stamp()
                Post("upload.aspx", "userid", config.Sync_UserId, "token", config.Sync_Token, "time", now.ToString(), "data", store.ExportSync())
                store.Sync_LastSyncTime = now
            End Sub, Sub(ok, err) RaiseEvent SyncCompleted(ok, err))
    End Sub
End Class
