Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Threading
Imports System.Xml
Imports log4net
Imports System.Reflection

Public Class UpdateCheck
    Inherits PForm

    ''' <summary>
    ''' The logger is named after this class, taken through reflection from the current method's
    ''' declaring type.
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    Private Property pVersion As String
    Private Property pChangelog As String
    ''' <summary>
    ''' This is the queue of files to download. CheckUpdate appends to it without clearing it, and
    ''' the download code always takes and removes entry 0.
    ''' </summary>
    Private Property pUrlList As List(Of String) = New List(Of String)

    Private pWeb As WebClient = New WebClient
    ''' <summary>
    ''' This holds the temporary path of the download in progress, which DownloadFileCompleted
    ''' copies next to the executable.
    ''' </summary>
    Private pDpath As String

    Public Property UpdateUrl As String
    Public Property UpdateCheckResult As Boolean

    ''' <summary>
    ''' アップデートチェックと完了後に自動でアップデートの有無を確認して実施する
    ''' </summary>
    Public Property AutoUpdate As Boolean = False


    Sub New(ByVal url As String)
        ' この呼び出しが必要です。

        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.UpdateUrl = url
    End Sub

    Public Sub CheckUpdate()
        ' The result is stored for the caller: True only when the server's version is newer than
        ' the running application.
        Me.UpdateCheckResult = CheckUpdate(Me.UpdateUrl)
    End Sub
    ''' <summary>
    ''' XMLスキーマに従い更新情報を取得する
    ''' </summary>
    Public Function CheckUpdate(ByVal url As String) As Boolean
        logger.DebugFormat("UpdateCheck() start [{0}]", url)

        Dim req As WebRequest = WebRequest.Create(url)
        ' Caching is disabled so that each check reads the current XML from the server rather than
        ' a stored copy.
        req.CachePolicy = New HttpRequestCachePolicy(HttpRequestCacheLevel.NoCacheNoStore)

        Dim res As WebResponse
        Try
            ' Any failure to obtain a response counts as "no update" rather than an error.
            res = req.GetResponse()
        Catch ex As Exception
            logger.Debug("XML取得リクエストでエラー発生:" & ex.ToString())
            Return False
        End Try

        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver, external DTDs and entities in the downloaded XML are not fetched.
        xmlDoc.XmlResolver = Nothing
        Const key As String = "item"
        Dim st As System.IO.Stream = res.GetResponseStream()

        If st Is Nothing Then
            res.Close()
            Return False
        End If

        xmlDoc.Load(st)
        res.Close()

        'ノードを取得する
        Dim node As XmlNode = xmlDoc.SelectSingleNode(key)
        ' The root element must be item. Its children are any number of suburl elements, a
        ' required version and url, and an optional changelog.
        If node Is Nothing Then
            logger.Debug("XMLにitem要素が見つからない")
            Return False
        End If

        Dim urlNodes As XmlNodeList = node.SelectNodes("suburl")
        If urlNodes IsNot Nothing Then
            For Each sNode As XmlNode In urlNodes
                ' The suburl entries are queued before url, so they are downloaded first and the
                ' main url last.
                pUrlList.Add(sNode.InnerText)
            Next
        End If

        Dim verNode As XmlNode = node.SelectSingleNode("version")
        If verNode Is Nothing Then
            logger.Debug("XMLにversion要素が見つからない")
            Return False
        End If

        Me.pVersion = verNode.InnerText

        Dim urlNode As XmlNode = node.SelectSingleNode("url")
        If urlNode Is Nothing Then
            logger.Debug("XMLにurl要素が見つからない")
            Return False
        End If

        Me.pUrlList.Add(urlNode.InnerText)

        Dim changelogNode = node.SelectSingleNode("changelog")
        ' Without a changelog, pChangelog stays Nothing and the form later shows about:blank.
        If changelogNode IsNot Nothing Then
            Me.pChangelog = changelogNode.InnerText
        End If

        '取得した文字列をバージョンとして扱う
        Dim tmpVersion As Version = Nothing
        Try
            ' Version needs at least major.minor. "1.3" parses, but "1" or "1.3b" throws, and the
            ' method returns False.
            tmpVersion = New Version(pVersion)
        Catch ex As Exception
            logger.Debug(ex)
            Return False
        End Try

        logger.DebugFormat("バージョン比較 XML:{0} APP:{1}", tmpVersion.ToString, CommonUtility.AppVersion.ToString)

        If tmpVersion IsNot Nothing _
            AndAlso CommonUtility.AppVersion < tmpVersion Then

            '比較して、アプリケーションのバージョンが低ければダウンロードするか
            '決定する
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub UpdateCheck_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Me.AutoUpdate Then
            ' In auto mode, finishing the changelog page starts the downloads without waiting for
            ' the user.
            AddHandler WebBrowser1.DocumentCompleted, AddressOf AutoUpdateExecute
        End If
        ' The changelog text is used as a URI, so it must be an absolute address.
        WebBrowser1.Navigate(New Uri(If(pChangelog, "about:blank")))
    End Sub

    Public Sub AutoUpdateExecute()
        ' The buttons are disabled below, so only the first completed document starts the
        ' downloads.
        If Not btnConfirm.Enabled Then Return
        btnConfirm.Enabled = False
        btnCancel.Enabled = False

        ' イベントハンドラの登録
        AddHandler pWeb.DownloadFileCompleted, AddressOf DownloadFileCompleted
        AddHandler pWeb.DownloadProgressChanged, AddressOf DownloadProgressChanged

        ' This requires CheckUpdate to have filled the list. An empty list throws here.
        Dim url As String = pUrlList(0)
        pUrlList.RemoveAt(0)

        ' The temporary file takes the last segment of the URL, so a URL ending in /App.exe
        ' downloads to App.exe in the temp folder.
        pDpath = Path.Combine(Path.GetTempPath, Path.GetFileName(url))
        pWeb.DownloadFileAsync(New Uri(url), pDpath)
    End Sub

    Private Sub btnConfirm_Click(sender As Object, e As EventArgs) Handles btnConfirm.Click

        ' プロセス アクションを起動する
        Dim psi As ProcessStartInfo = New ProcessStartInfo()
        ' ShellExecute with the runas verb relaunches this executable elevated, with -UPDATE, and
        ' then quits this instance.
        psi.UseShellExecute = True
        psi.FileName = Application.ExecutablePath
        psi.Verb = "runas"
        psi.Arguments = "-UPDATE"

        ' プロセスを起動する
        Try
            Process.Start(psi)
            'アプリを終了する
            Application.Exit()
        Catch ex As System.ComponentModel.Win32Exception
            '例外が発生した時
            logger.Debug(ex)
            ' Declining the elevation prompt raises Win32Exception, which is logged. The form
            ' stays open.
            Return
        End Try
    End Sub

    Private Sub btnConfirm_Click_org(sender As Object, e As EventArgs)
        btnConfirm.Enabled = False
        btnCancel.Enabled = False

        ' イベントハンドラの登録
        AddHandler pWeb.DownloadFileCompleted, AddressOf DownloadFileCompleted
        AddHandler pWeb.DownloadProgressChanged, AddressOf DownloadProgressChanged

        Dim url As String = pUrlList(0)
        pUrlList.RemoveAt(0)

        pDpath = Path.Combine(Path.GetTempPath, Path.GetFileName(url))
        pWeb.DownloadFileAsync(New Uri(url), pDpath)

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If Me.pWeb IsNot Nothing Then

            'ダウンロードキャンセル
            Me.pWeb.CancelAsync()
            ' The client is disposed, so a later download attempt from this form instance would
            ' use a disposed object.
            Me.pWeb.Dispose()
        End If
        Me.DialogUserResponse = BTComRelayApp.DialogUserResponse.Cancel

        Me.Close()
    End Sub

    Private Sub DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        logger.DebugFormat("{0} / {1} ({2}%) Invoke Required={3}", e.BytesReceived, e.TotalBytesToReceive, e.ProgressPercentage, InvokeRequired)

        ' The bar advances one Step only when the reported percentage is ahead of it, so it moves
        ' at most one Step per event and can trail the real progress.
        If (e.ProgressPercentage - Me.ProgressBar1.Value) > 0 Then
            Me.ProgressBar1.PerformStep()

            If Me.ProgressBar1.Value >= 100 Then
                Me.ProgressBar1.PerformLayout()
                ' This pauses the thread that handles the event for one second once the bar
                ' reaches 100.
                Thread.Sleep(1000)
            End If

        End If

    End Sub

    Private Sub DownloadFileCompleted(ByVal sender As Object, e As AsyncCompletedEventArgs)
        logger.Debug("DownloadFileCompleted() start")
        ' A cancelled or failed download does nothing further, leaving the form open with both
        ' buttons disabled.
        If Not e.Cancelled AndAlso e.Error Is Nothing Then
            logger.Debug("download file replace start")

            Dim fPath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), Path.GetFileName(Me.pDpath))
            ' An existing file of the same name is kept by renaming it with a 14-digit
            ' year-to-second suffix before the new copy is placed.
            If File.Exists(fPath) Then File.Move(fPath, fPath + "." + Now.ToString("yyyyMMddHHmmss"))
            File.Copy(pDpath, fPath)

            ' Each completion starts the next queued URL. The form closes with Proceed only after
            ' the last file has been copied.
            If Me.pUrlList.Count > 0 Then
                'ダウンロードするファイルが残っていればキャンセルを解除してループ
                Me.pWeb.CancelAsync()
                Me.ProgressBar1.Value = 0

                logger.Debug("alternate download start")

                Dim url As String = pUrlList(0)
                pUrlList.RemoveAt(0)
                Me.pDpath = Path.Combine(Path.GetTempPath, Path.GetFileName(url))
                Me.pWeb.DownloadFileAsync(New Uri(url), pDpath)

            Else
                Me.DialogUserResponse = BTComRelayApp.DialogUserResponse.Proceed
                Me.Close()
            End If
        End If
    End Sub
End Class
