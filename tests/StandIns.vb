Imports SmtpStandIn

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-ins once for the whole run, on the ports that App.config names, and hands
''' out fresh folders.
''' </summary>
Public Module StandIns
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "iToothTests-" & Guid.NewGuid().ToString("N"))
    Private xSmtp As SmtpServer

    Public Function MailFolder() As String
        DialogCloser.Watch()
        ApplySettings()
        If xSmtp Is Nothing Then
            xSmtp = New SmtpServer(2525, Path.Combine(Root, "mail"))
            xSmtp.Start()
        End If
        Return Path.Combine(Root, "mail")
    End Function

    ''' <summary>The messages received so far, oldest first; ClearMail empties the folder.</summary>
    Public Function Mails() As String()
        Return Directory.GetFiles(MailFolder()).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Public Sub ClearMail()
        For Each xFile In Directory.GetFiles(MailFolder())
            File.Delete(xFile)
        Next
    End Sub

    ''' <summary>
    ''' Mono's settings provider reads the entry assembly's .config, and the test host has none, so the
    ''' library's settings are copied from this assembly's .config (which Mono does load) once.
    ''' </summary>
    Private xApplied As Boolean
    Private Sub ApplySettings()
        If xApplied Then Return
        xApplied = True
        Dim xSettingsType As Type = GetType(iToothSharedCode.Security).Assembly.GetType("iToothSharedCode.My.MySettings")
        Dim xSettings = CType(xSettingsType.GetProperty("Default").GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
        Dim xSection = CType(System.Configuration.ConfigurationManager.GetSection("applicationSettings/iToothSharedCode.My.MySettings"), System.Configuration.ClientSettingsSection)
        For Each xElement As System.Configuration.SettingElement In xSection.Settings
            xSettings(xElement.Name) = Convert.ChangeType(xElement.Value.ValueXml.InnerText, xSettings.Properties(xElement.Name).PropertyType)
        Next
    End Sub

    Public Function NewFolder(ByVal xName As String) As String
        Dim xPath As String = Path.Combine(Root, xName & "-" & Guid.NewGuid().ToString("N").Substring(0, 6)) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(xPath)
        Return xPath
    End Function
End Module
