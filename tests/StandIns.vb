Imports System.Data.SqlClient
Imports SmtpStandIn
Imports SqlStandIn

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-ins once for the whole run, on the ports that App.config names, and hands
''' out fresh folders.
''' </summary>
Public Module StandIns
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "iToothTests-" & Guid.NewGuid().ToString("N"))
    Private xSmtp As SmtpServer
    Private xSql As TdsServer
    Public Const Claims As String = "Data Source=127.0.0.1,14330;Initial Catalog=db_iTooth_Prod;User ID=sa;Password=standin"
    Public Const Edi As String = "Data Source=127.0.0.1,14330;Initial Catalog=IToothEDI;User ID=sa;Password=standin"

    ''' <summary>The SQL Server stand-in, with both databases made from the shipped scripts.</summary>
    Public Sub StartDatabase()
        MailFolder()
        If xSql IsNot Nothing Then Return
        Dim xScripts As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "Database"))
        xSql = New TdsServer(14330, Path.Combine(Root, "data"))
        xSql.Engine.RunScript("IToothEDI", Path.Combine(xScripts, "IToothEDI.sql"))
        xSql.Engine.RunScript("db_iTooth_Prod", Path.Combine(xScripts, "db_iTooth_Prod.sql"))
        xSql.Start()
        Sql(Edi, "Insert into tblMailSettings (tServer, tSender, tUser, tPassword) Values ('127.0.0.1', 'ServerMail', 'edi', 'secret')")
    End Sub

    ''' <summary>Runs a statement with values bound to @p0, @p1, ... and returns the rows it affected.</summary>
    Public Function Sql(ByVal xCon As String, ByVal xText As String, ByVal ParamArray xValues() As Object) As Integer
        StartDatabase()
        Using c As New SqlConnection(xCon), xCmd As New SqlCommand(xText, c)
            For i As Integer = 0 To xValues.Length - 1
                xCmd.Parameters.AddWithValue("@p" & i, xValues(i))
            Next
            c.Open()
            Return xCmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The tblFTPDetails row of an import type on this host: its folders, mail switch and addresses.</summary>
    Public Sub SetImportFolders(ByVal xType As String, ByVal xSave As String, ByVal xBackup As String, ByVal xLog As String, ByVal xEmail As Boolean)
        Sql(Edi, "Delete from tblFTPDetails where Type = @p0", xType)
        Sql(Edi, "Insert into tblFTPDetails (Type, System, SaveFolder, BackupFolder, LogFolder, Email, emailTo, emailFrom, emailCC) " &
            "Values (@p0, 'DATABASESERVER', @p1, @p2, @p3, @p4, 'office@claims.example', 'edi@claims.example', '')", xType, xSave, xBackup, xLog, xEmail)
    End Sub

    ''' <summary>A connection string with a pool of its own that holds xSize connections, so that once a
    ''' caller leaves them all open the next Open times out after a second.</summary>
    Public Function LimitedPool(ByVal xCon As String, ByVal xSize As Integer) As String
        Return xCon & ";Max Pool Size=" & xSize & ";Connect Timeout=1;Application Name=" & Guid.NewGuid().ToString("N")
    End Function

    Public Function Query(ByVal xCon As String, ByVal xText As String) As DataTable
        Dim xTable As New DataTable
        Using da As New SqlDataAdapter(xText, xCon)
            da.Fill(xTable)
        End Using
        Return xTable
    End Function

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

    ''' <summary>The library's My.Settings, which is Friend to it.</summary>
    Public Function LibrarySettings() As System.Configuration.ApplicationSettingsBase
        Dim xSettingsType As Type = GetType(iToothSharedCode.Security).Assembly.GetType("iToothSharedCode.My.MySettings")
        Return CType(xSettingsType.GetProperty("Default").GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
    End Function

    ''' <summary>
    ''' Mono's settings provider reads the entry assembly's .config, and the test host has none, so the
    ''' library's settings are copied from this assembly's .config (which Mono does load) once.
    ''' </summary>
    Private xApplied As Boolean
    Private Sub ApplySettings()
        If xApplied Then Return
        xApplied = True
        Dim xSettings = LibrarySettings()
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
