' Stand-in for the AutoUpdater.NET library, written for TalvaVel: it checks a version XML for a
' newer version and reports the outcome. It downloads and installs nothing.

Namespace AutoUpdaterDotNET

    ''' <summary>The outcome of one update check.</summary>
    Public Class UpdateInfoEventArgs
        Inherits EventArgs

        ''' <summary>True when the published version is newer than the running one.</summary>
        Public Property IsUpdateAvailable As Boolean
        ''' <summary>The published version (the &lt;version&gt; text), or Nothing when the check failed.</summary>
        Friend Property CurrentVersion As String
        ''' <summary>The running program's version.</summary>
        Friend Property InstalledVersion As Version
        ''' <summary>The &lt;url&gt; text of the version XML, if it has one.</summary>
        Friend Property DownloadURL As String
        ''' <summary>Why the check failed; Nothing when it succeeded.</summary>
        Friend Property [Error] As Exception
    End Class

    ''' <summary>Takes the outcome of an update check.</summary>
    Public Delegate Sub CheckForUpdateEventHandler(args As UpdateInfoEventArgs)

    ''' <summary>Checks for a newer version of the running program.</summary>
    Public NotInheritable Class AutoUpdater

        Private Shared ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Raised on a background thread when a check ends. With no handler attached, the
        ''' outcome is shown in a message box instead.
        ''' </summary>
        Public Shared Event CheckForUpdateEvent As CheckForUpdateEventHandler

        ''' <summary>When True, a failed check is shown in a message box. Read when the check ends.</summary>
        Public Shared Property ReportErrors As Boolean

        ''' <summary>
        ''' Starts a check in the background: reads the XML at <paramref name="appCast"/>, takes
        ''' its &lt;version&gt; (and &lt;url&gt;) text and compares it with the entry assembly's version.
        ''' </summary>
        Public Shared Sub Start(appCast As String)
            Task.Run(Function() CheckAsync(appCast))
        End Sub

        Private Shared Async Function CheckAsync(appCast As String) As Task
            Dim args As New UpdateInfoEventArgs With {
                .InstalledVersion = If(Assembly.GetEntryAssembly()?.GetName().Version, New Version(0, 0))
            }
            Try
                Dim xml = Await Http.GetStringAsync(appCast).ConfigureAwait(False)
                Dim doc = XDocument.Parse(xml)
                Dim versionText = doc.Descendants("version").FirstOrDefault()?.Value?.Trim()
                Dim published As Version = Nothing
                If Not Version.TryParse(versionText, published) Then
                    Throw New FormatException($"The version XML at {appCast} has no valid <version> element.")
                End If
                args.CurrentVersion = versionText
                args.DownloadURL = doc.Descendants("url").FirstOrDefault()?.Value?.Trim()
                args.IsUpdateAvailable = published > args.InstalledVersion
            Catch ex As Exception
                args.Error = ex
                args.IsUpdateAvailable = False
            End Try
            Report(args)
        End Function

        Private Shared Sub Report(args As UpdateInfoEventArgs)
            Dim handler = CheckForUpdateEventEvent
            If handler IsNot Nothing Then
                Try
                    handler(args)
                Catch ex As Exception
                    ' A failing handler must not take the background check down with it.
                    Debug.WriteLine(ex)
                End Try
            End If

            Dim message As String = Nothing
            Dim icon = MessageBoxImage.Information
            If args.Error IsNot Nothing Then
                If ReportErrors Then
                    message = $"更新の確認に失敗しました。{Environment.NewLine}{args.Error.Message}"
                    icon = MessageBoxImage.Error
                End If
            ElseIf handler Is Nothing Then
                If args.IsUpdateAvailable Then
                    message = $"新しいバージョン {args.CurrentVersion} が利用可能です（現在 {args.InstalledVersion}）。"
                    If Not String.IsNullOrEmpty(args.DownloadURL) Then message &= Environment.NewLine & args.DownloadURL
                Else
                    message = $"最新のバージョン（{args.InstalledVersion}）を使用しています。"
                End If
            End If
            If message Is Nothing Then Return

            Dim dispatcher = Application.Current?.Dispatcher
            If dispatcher Is Nothing OrElse dispatcher.HasShutdownStarted Then Return
            dispatcher.BeginInvoke(Sub() MessageBox.Show(message, "更新の確認", MessageBoxButton.OK, icon))
        End Sub

    End Class

End Namespace
