' Imports zipped orthodontic-agreement and member files from a configured folder into the claims
' database. The entry points first call GetLogonDetails, whose single configuration row in dsLogon
' supplies the save, backup and log folders, and all methods share the two static connections
' whose strings the entry points set. Ortho archives are extracted to XML and posted agreement by
' agreement through PostOrtho. Member archives are extracted to a comma-separated .dat file,
' bulk-loaded into the tmpMemberList staging table, and then reconciled against tblMemScheme and
' tblMemDetails by a fixed chain of steps; a failure or a cancel in that chain can stop the rest
' through xMemberLoadContinue. The steps record counts and aborts in xDic, which NewAddMember
' turns into a summary mail when run with Auto.
Imports Ionic.Zip
Imports System.IO
Imports System.Data.SqlClient
Imports iToothSharedCode.WordDocCreator
Imports System.Net.Mail

''' <summary>
''' Every member is Shared, so the class holds the state of one import run at a time: folders,
''' connections, the logon row and the xDic summary are process-wide, and each entry point
''' overwrites them.
''' </summary>
Public Class MemberImport
    ''' <summary>
    ''' Holds the FTPDetails table filled by GetLogonDetails. Every caller reads row 0 only, so if
    ''' no configuration row matched, those reads throw.
    ''' </summary>
    Public Shared dsLogon As New DataSet
    ''' <summary>
    ''' The three folder paths come from the FTPDetails row and are joined to file names by plain
    ''' concatenation (for example strBackFolder &amp; fi.Name), so each stored value must end with
    ''' a path separator.
    ''' </summary>
    Public Shared strImpFolder As String
    Public Shared strBackFolder As String
    Public Shared strLogFolder As String
    ''' <summary>
    ''' A failed or cancelled step sets this to False so the remaining checks in NewAddMember are
    ''' skipped. The file loop there sets it back to True for each file.
    ''' </summary>
    Private Shared xMemberLoadContinue = True
    ''' <summary>
    ''' Holds summary entries of the form 'Label|value' added by the reconciliation steps.
    ''' NewAddMember clears it once per run and later splits each entry on '|' to build the mail
    ''' body.
    ''' </summary>
    Public Shared xDic As New ArrayList
    ''' <summary>
    ''' UnzipFiles sets this after every call: True on success, False when it caught a ZipException.
    ''' NewAddMember stops the whole run when it reads False.
    ''' </summary>
    Public Shared IsUnzipped As Boolean = True
    ''' <summary>
    ''' All methods share these connections, and they stay closed between uses. Commands open them
    ''' explicitly and close them afterwards, while SqlDataAdapter Fill and Update open and close a
    ''' closed connection on their own.
    ''' </summary>
    Public Shared xConEDI As New System.Data.SqlClient.SqlConnection
    Public Shared xConClaims As New System.Data.SqlClient.SqlConnection
    Const q = "'"

    ''' <summary>
    ''' Handles every ORTHO*.zip in the save folder: it extracts the archive in place, reads the XML
    ''' file of the same base name into a DataSet, posts it through PostOrtho, then copies the zip
    ''' to the backup folder and deletes the zip and the XML. The connection strings are set first
    ''' because PostOrtho and its lookups use xConClaims.
    ''' </summary>
    Shared Sub ReadOrthoFiles(ByVal strConEDI As String, ByVal strConClaims As String)
        xConEDI.ConnectionString = strConEDI
        xConClaims.ConnectionString = strConClaims

        ' Fills dsLogon with the 'Mem' configuration row. The folder reads below assume at least
        ' one row came back; GetLogonDetails only shows its errors, so an empty result makes
        ' Rows(0) throw here.
        GetLogonDetails("Mem")

        Dim di As New IO.DirectoryInfo(dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString)
        strImpFolder = dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString
        strBackFolder = dsLogon.Tables("FTPDetails").Rows(0).Item("BackupFolder").ToString
        strLogFolder = dsLogon.Tables("FTPDetails").Rows(0).Item("LogFolder").ToString
        Dim diNew As New IO.DirectoryInfo(strImpFolder)
        Dim aryFi As IO.FileInfo() = diNew.GetFiles("ORTHO*.zip")
        Dim fi As IO.FileInfo
        If aryFi.Length = 0 Then
            Exit Sub
        Else
            For Each fi In aryFi
                ' Any name containing 'F.zip' is skipped and stays in the folder. For example,
                ' ORTHO123F.zip is left alone, while ORTHO123.zip is processed.
                If fi.Name.ToString.Contains("F.zip") Then
                ElseIf Not fi.Name.ToString.Contains("F.zip") Then
                    ' Only XmlException is caught. Any other error, including SQL errors from
                    ' PostOrtho, leaves this and the remaining files in place and propagates to
                    ' the caller.
                    Try
                        UnzipFiles(fi.Name, strImpFolder, strImpFolder)
                        Dim xFullFileName As String = fi.FullName
                        ' Replace acts on every occurrence of 'zip' in the full path, not only on
                        ' the extension. The archive must therefore contain an XML file with the
                        ' zip's base name.
                        xFullFileName = xFullFileName.Replace("zip", "xml")
                        Dim xmlTR As New System.Xml.XmlTextReader(xFullFileName)
                        Dim xmlDoc As New System.Xml.XmlDataDocument
                        Dim xmlDS As System.Data.DataSet = xmlDoc.DataSet
                        ' The file is read twice. The first pass only gives the DataSet its tables
                        ' from the file's schema. The second pass loads the document, and the
                        ' XmlDataDocument then fills those tables, since it maps only nodes that
                        ' the DataSet schema already knows.
                        xmlDS.ReadXmlSchema(xmlTR)
                        xmlTR.Close()
                        xmlTR = New System.Xml.XmlTextReader(xFullFileName)
                        xmlTR.WhitespaceHandling = Xml.WhitespaceHandling.None
                        xmlDoc.Load(xmlTR)
                        xmlTR.Close()
                        If fi.Name.ToString.Contains("F.") Then
                        Else
                            PostOrtho(xmlDS, xFullFileName)
                        End If
                        ' The backup copy overwrites any earlier copy of the same name. The zip
                        ' and the XML are removed only after posting returned without an
                        ' exception.
                        fi.CopyTo(strBackFolder & fi.Name, True)
                        fi.Delete()
                        If File.Exists(xFullFileName) Then File.Delete(xFullFileName)
                    Catch ex As System.Xml.XmlException
                        MsgBox("Ooops " & ex.Message)
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Posts each Agreement row. Member, dependant and practice are resolved through bdQuickFind,
    ''' earlier tblMemOrthodontics rows for the same member, dependant and agreement number are
    ''' deleted, and one row is inserted for each Tariff-Detail line of the agreement. Rows that
    ''' cannot be resolved go into one error text, which is mailed after the loop.
    ''' </summary>
    Shared Sub PostOrtho(ByVal ds As DataSet, ByVal xFile As String)
        Dim i As Integer
        Dim xErr As String
        Dim xDupCount As Integer
        Dim xFindRecord As String
        ' A DataSet with no mapped tables has no Agreement table to read, so the method returns
        ' before the lookups.
        If ds.Tables.Count = 0 Then Exit Sub
        ' The code expects tables named after the XML elements: Agreement, Tariff-Details and
        ' Tariff-Detail.
        Dim xRowCount As Integer = ds.Tables("Agreement").Rows.Count
        Dim xFields As Object
        Dim xMemberID As Integer
        Dim xDeID As Integer
        Dim xMemNo As String
        Dim xDepNo As String
        Dim xPractice As String
        Dim xPartner As String
        Dim xTariffID As Integer
        Dim xDate As DateTime
        Dim xAuth As String

        For i = 0 To xRowCount - 1
            xAuth = ds.Tables("Agreement").Rows(i).Item("Agreement-Number")
            xMemNo = ds.Tables("Agreement").Rows(i).Item("Member-Number")
            xDepNo = ds.Tables("Agreement").Rows(i).Item("Dependant-Number")
            xPractice = ds.Tables("Agreement").Rows(i).Item("Practice")
            xPartner = ds.Tables("Agreement").Rows(i).Item("Partner")
            xDate = ds.Tables("Agreement").Rows(i).Item("Quote-Date")
            xTariffID = ds.Tables("Agreement").Rows(i).Item("Agreement_ID")
            Dim xPracid As String = Nothing
            ' An empty result is treated as not found. Otherwise the second '|'-separated field is
            ' taken as the member scheme id.
            xFindRecord = bdQuickFind(xConClaims.ConnectionString, "tMemNumber", xMemNo, "lstMemberDependant", "", "", "MemberSchemeID", Nothing)
            If Not String.IsNullOrEmpty(xFindRecord) Then
                xFields = xFindRecord.Split("|")
                xMemberID = CInt(xFields(1))
                ' The second lookup narrows the search to the dependant number and takes the third
                ' field as the dependant id. An empty result leaves xFindRecord empty, and the
                ' check below then reports a member dependant error.
                xFindRecord = bdQuickFind(xConClaims.ConnectionString, "tMemNumber", xMemNo, "lstMemberDependant", "nDepID", xDepNo, "MemberDetailsID", Nothing)
                If Not String.IsNullOrEmpty(xFindRecord) Then
                    xFields = xFindRecord.Split("|")
                    xDeID = CInt(xFields(2))
                    xPracid = bdQuickFind(xConClaims.ConnectionString, "nPracNo", xPractice, "tblMHCP", "", "", "id", Nothing)
                End If
            Else
                xDupCount = xDupCount + 1
            End If
            ' xPracid is reset to Nothing for every row, so any failed lookup ends in this branch; a
            ' found member and dependant leave xFindRecord set, so then the practice is at fault.
            If String.IsNullOrEmpty(xFindRecord) Or String.IsNullOrEmpty(xPracid) Then
                If Not String.IsNullOrEmpty(xFindRecord) Then
                    xErr = xErr & "Could not load Record No " & i & " from your file name (Practice " & xPractice & " is invalid) - " & xFile & vbNewLine
                Else
                    xErr = xErr & "Could not load Record No " & i & " from your file name (Member dependant  " & xMemNo & " is invalid) - " & xFile & vbNewLine
                End If
            Else
                ' The practice lookup result is also '|'-separated, and its second field is used
                ' as the practice id.
                Dim xPracidP() As String = xPracid.Split("|")
                Dim xPID As Integer = CInt(xPracidP(1))

                '//Select the Ortho detals from the Ortho table.
                Dim xSearch As String
                ' A re-posted agreement replaces the earlier one. Matching rows are marked Deleted
                ' and removed by da.Update through the DELETE that the command builder generates,
                ' which requires the selected id column to be the table's key.
                xSearch = "Select id from tblMemOrthodontics where FK_MemberID = " & xMemberID & " and FK_DependantID = " & xDeID & " and tAuth = @Auth"
                Dim dsTmp As New DataSet
                Dim da As New SqlDataAdapter(xSearch, xConClaims)
                da.SelectCommand.Parameters.AddWithValue("@Auth", xAuth)
                Dim xsqlBuilder As New System.Data.SqlClient.SqlCommandBuilder(da)
                da.Fill(dsTmp, "Duplicate")
                If dsTmp.Tables("Duplicate").Rows.Count > 0 Then
                    For Each xRow As DataRow In dsTmp.Tables("Duplicate").Rows
                        xRow.Delete()
                    Next
                End If
                ' 'duplicate' differs from 'Duplicate' only in case. DataSet table lookups fall
                ' back to a case-insensitive match when exactly one table matches, so this updates
                ' the table filled above.
                da.Update(dsTmp, "duplicate")

                '//Now post the record to the database.
                Dim xCom As String = "Null"
                Dim xExp As String = "Null"
                ' Rows.Find looks up a Tariff-Details row by that table's primary key, using the
                ' agreement's Agreement_ID value. xTariffID then becomes that row's
                ' Tariff-Details_ID, which selects the Tariff-Detail lines below. Find throws if
                ' the table has no primary key.
                Dim xTariffDetails = ds.Tables("Tariff-Details").Rows.Find(xTariffID)
                xTariffID = xTariffDetails("Tariff-Details_ID")
                Dim xTDate As DateTime = DateAndTime.Now
                ' The run date and the quote date are embedded in the SQL as MM/dd/yyyy literals,
                ' which the server parses under its own date-order setting.
                Dim xStringDate = Format(xTDate, "MM/dd/yyyy")
                Dim xRows As DataRow()
                Dim xFind As String = "[Tariff-Details_id] = " & xTariffID
                Dim xTariffRow As DataRow
                ' Clone copies only the schema. This gives an empty Tariff-Detail table into which
                ' just this agreement's lines are imported with their values.
                Dim dsTop As DataSet = ds.Clone
                xRows = ds.Tables("Tariff-Detail").Select(xFind)
                For Each xTariffRow In xRows
                    dsTop.Tables("Tariff-Detail").ImportRow(xTariffRow)
                Next
                Dim xCount = dsTop.Tables("Tariff-Detail").Rows.Count
                Dim xLoop As Integer
                For xLoop = 0 To xCount - 1
                    ' Each pass posts its own tariff line of the agreement.
                    Dim xTariff As String = dsTop.Tables("Tariff-Detail").Rows(xLoop).Item("Tariff")
                    Dim xTotal As Double = dsTop.Tables("Tariff-Detail").Rows(xLoop).Item("Accept-Full")
                    Dim xInit As Double = dsTop.Tables("Tariff-Detail").Rows(xLoop).Item("Accept-Initial")
                    Dim xMonth As Double = dsTop.Tables("Tariff-Detail").Rows(xLoop).Item("Accept-Monthly")
                    Dim xMonths As Integer
                    ' The number of months is the balance after the initial payment divided by the
                    ' monthly amount, rounded when assigned to Integer. For example, a full amount
                    ' of 12000, an initial 3000 and a monthly 750 give 12, while 10000, 2500 and
                    ' 700 give 10.71, stored as 11. The division runs only for a positive monthly
                    ' amount.
                    If xMonth > 0 Then xMonths = (xTotal - xInit) / xMonth
                    ' The insert lists its values by position without a column list, so it depends
                    ' on the column order of tblMemOrthodontics. The amounts are concatenated
                    ' using the current culture's number format.
                    Dim iTariff As String = "Insert into tblMemOrthodontics Values(" & xMemberID & "," & xDeID & "," & xPID & ",@Auth," & xCom & "," & xExp & ",@Tariff," &
                                            xTotal & "," & xInit & "," & xMonth & "," & xMonths & "," & 0 & "," & 0 & ",@User,'" & xStringDate & "',@File, '" & xDate.ToString("MM/dd/yyyy") & "', 0,0,0)"
                    ' The connection is opened for each insert and closed in Finally, so a failed
                    ' insert still leaves the shared connection closed when the exception leaves
                    ' the method.
                    xConClaims.Open()
                    Try
                        Dim xCommand As New SqlCommand(iTariff, xConClaims)
                        xCommand.Parameters.AddWithValue("@Auth", xAuth)
                        xCommand.Parameters.AddWithValue("@Tariff", xTariff)
                        xCommand.Parameters.AddWithValue("@User", My.User.Name)
                        xCommand.Parameters.AddWithValue("@File", If(xFile, String.Empty))
                        xCommand.ExecuteNonQuery()
                    Finally
                        xConClaims.Close()
                    End Try
                Next
                dsTop.Dispose()
            End If
        Next
        If Not String.IsNullOrEmpty(xErr) Then
            ' At most one mail is sent per file, and only when at least one agreement row could
            ' not be loaded.
            SendErrMail(xErr, "Error Report - Ortho File Loading")
        End If
    End Sub

    ''' <summary>
    ''' Sends the text as the body of one message to a fixed recipient, through the SMTP host and
    ''' port taken from the settings. Any failure is shown in a message box instead of being thrown,
    ''' so callers carry on.
    ''' </summary>
    Shared Sub SendErrMail(ByVal xMsg As String, ByVal xSbj As String)
        Try
            Dim xMailTo As String = "importerrors@claims.example"
            Dim xMailMessage As New System.Net.Mail.MailMessage(New System.Net.Mail.MailAddress("fileloaderror@claims.example"), New System.Net.Mail.MailAddress(xMailTo))
            With xMailMessage
                .Subject = xSbj
                .Body = xMsg
            End With
            Dim xMailClient As New System.Net.Mail.SmtpClient
            ' The logged-on user's credentials; Mono's SmtpClient refuses UseDefaultCredentials = True.
            xMailClient.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
            xMailClient.Host = My.Settings.SmtpHost
            xMailClient.Port = My.Settings.SmtpPort
            xMailClient.Send(xMailMessage)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unattended member import. With no .zip files in the save folder it writes a log line and, if
    ''' configured, mails a 'no files' note. Otherwise it calls NewAddMember for CON466B files and
    ''' moves them to the backup folder.
    ''' </summary>
    Shared Sub AutoImportMember(ByVal strConEDI As String, ByVal strConClaims As String)
        xConEDI.ConnectionString = strConEDI
        xConClaims.ConnectionString = strConClaims

        GetLogonDetails("Mem")

        Dim di As New IO.DirectoryInfo(dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString)
        strImpFolder = dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString
        strBackFolder = dsLogon.Tables("FTPDetails").Rows(0).Item("BackupFolder").ToString
        strLogFolder = dsLogon.Tables("FTPDetails").Rows(0).Item("LogFolder").ToString
        Dim aryFiNew As IO.FileInfo() = di.GetFiles()
        Dim fi As IO.FileInfo
        Dim xCount As Integer
        For Each fi In aryFiNew
            ' The count decides only between the 'no files' report and the processing branch. A
            ' zip of any name counts, ORTHO files included.
            If fi.Extension.ToUpper = ".ZIP" Then xCount = xCount + 1
        Next
        If xCount = 0 Then
            DoLogFileEntry("No Member import files were found " & Date.Now.ToString("u"), "Member")
            ' The note is mailed only when the configuration row's Email flag is set.
            If dsLogon.Tables("FTPDetails").Rows(0).Item("Email") = True Then
                Try
                    TestEmailVariable.xBody = "No member files found for importing" & vbCrLf & vbCrLf
                    Dim xmailParams As New ArrayList
                    Dim xGetMailSender As String = "ServerMail"
                    ' On two particular machine names a different named mail parameter set is
                    ' requested.
                    If My.Computer.Name.ToUpper = "TELDERIXSERVER" Or My.Computer.Name.ToUpper = "DALDANIA-VAIO" Then
                        xGetMailSender = "HBDTelkom"
                    End If
                    ' Elements 0, 2 and 3 of the returned list are passed to SendAuthMail, so this
                    ' code relies on the list having at least four entries.
                    xmailParams = Mailer.GetMailParameters(xGetMailSender, xConEDI.ConnectionString)
                    TestEmailVariable.xBody = TestEmailVariable.xBody & vbCrLf & "Regards" & vbCrLf & "Fenritro EDI Team"
                    Mailer.SendAuthMail(xmailParams(0), xmailParams(2), xmailParams(3), dsLogon.Tables("FTPDetails").Rows(0).Item("emailTo").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("emailFrom").ToString,
                    dsLogon.Tables("FTPDetails").Rows(0).Item("emailCC").ToString, "edi@claims.example", "Member Import Report", "")
                Catch ex As Exception
                    MsgBox("Update done but error in sending the confirmation member mail due to " & vbNewLine & ex.Message)
                End Try
            End If
        Else
            ' The file list is read once, but NewAddMember itself processes and deletes every
            ' CON466B*.zip. The first call therefore handles all of them; later iterations find
            ' nothing left to load, and their MoveTo failures fall into the empty Catch.
            For Each fi In di.GetFiles()
                If fi.Name.StartsWith("CON466B") Then
                    NewAddMember(True)
                    DoLogFileEntry("Database posted " & fi.Name, "Member")
                    Try
                        fi.MoveTo(strBackFolder & fi.Name)
                        If File.Exists(fi.Name) Then File.Delete(fi.Name)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the tblFTPDEtails rows for the given type and this machine's System value into dsLogon
    ''' as table FTPDetails. Two machine names switch both the System value and the server in the
    ''' configured connection string. Errors are only shown, so dsLogon can end up empty.
    ''' </summary>
    Shared Sub GetLogonDetails(ByVal xFTPType As String)

        Try
            ' 'DATABASESERVER' is the default System value and also the placeholder that is
            ' replaced in the connection string.
            Dim xSystem As String = "DATABASESERVER"
            Dim da As SqlDataAdapter
            Dim xConnect As String = My.Settings.IToothEDI
            If My.Computer.Name.ToString = "TELDERIXSERVER" Then
                xSystem = "TelderixServer"
                xConnect = xConnect.Replace("DATABASESERVER", "TelderixServer")
            End If

            If My.Computer.Name.ToString = "Daldania-Vaio" Then
                xSystem = "Daldania-Vaio"
                xConnect = xConnect.Replace("DATABASESERVER", "TelderixServer")
            End If

            Dim xSelect As String = "Select * from tblFTPDEtails where Type = @Type AND System = @System"

            Dim con As SqlConnection = New SqlConnection(xConnect)
            da = New SqlDataAdapter(xSelect, con)
            da.SelectCommand.Parameters.AddWithValue("@Type", If(xFTPType, String.Empty))
            da.SelectCommand.Parameters.AddWithValue("@System", xSystem)

            ' Without clearing, each call would append another copy of the rows, and Rows(0) would
            ' keep returning the first call's values.
            dsLogon.Tables.Clear()
            da.Fill(dsLogon, "FTPDetails")
        Catch ex As Exception
            MsgBox("Error in getting the logon details for " & xConEDI.ConnectionString & vbNewLine & vbNewLine & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Moves every file in the import folder to the backup folder. A file whose name already exists
    ''' in the backup folder is deleted instead, so the earlier backup copy is the one kept. The
    ''' method needs strImpFolder and strBackFolder to have been set by an entry point.
    ''' </summary>
    Shared Sub CleanImportsFolder()
        Dim diNew As New IO.DirectoryInfo(strImpFolder)
        Dim aryFiNew As IO.FileInfo() = diNew.GetFiles("*.*")
        Dim fi As IO.FileInfo
        Dim xNewLocation As String
        If aryFiNew.Length = 0 Then
            Exit Sub
        Else
            For Each fi In aryFiNew
                xNewLocation = strBackFolder & fi.Name
                If File.Exists(xNewLocation) Then
                    fi.Delete()
                Else
                    fi.MoveTo(strBackFolder & fi.Name)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends one line to a daily log file chosen by type: BHF and BHF_W write to the given
    ''' xLogFolder, Member and Ortho to the shared strLogFolder, and an unknown type writes nothing.
    ''' The yyyyMMdd date in the name starts a new file each day. AppendAllText creates a missing
    ''' file, so both branches of each Exists check act the same.
    ''' </summary>
    Shared Sub DoLogFileEntry(ByVal xString As String, ByVal xType As String, Optional ByVal xLogFolder As String = "")
        Select Case xType
            Case Is = "BHF"
                Dim xFileName As String
                Dim xDate As String = Date.Today.ToString("yyyyMMdd")
                xFileName = "BHFImportLog" & xDate & ".txt"
                xFileName = xFileName.Replace("/", "")
                xFileName = xLogFolder & xFileName
                Try
                    If File.Exists(xFileName) Then
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    Else
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case Is = "BHF_W"
                Dim xFileName As String
                Dim xDate As String = Date.Today.ToString("yyyyMMdd")
                xFileName = "BHFWeeklyImportLog" & xDate & ".txt"
                xFileName = xFileName.Replace("/", "")
                xFileName = xLogFolder & xFileName
                Try
                    If File.Exists(xFileName) Then
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    Else
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case Is = "Member"
                Dim xFileName As String
                Dim xDate As String = Date.Today.ToString("yyyyMMdd")
                xFileName = "MemberImportLog" & xDate & ".txt"
                xFileName = xFileName.Replace("/", "")
                xFileName = strLogFolder & xFileName
                Try
                    If File.Exists(xFileName) Then
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    Else
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case Is = "Ortho"
                Dim xFileName As String
                Dim xDate As String = Date.Today.ToString("yyyyMMdd")
                xFileName = "OrthoImportLog" & xDate & ".txt"
                xFileName = xFileName.Replace("/", "")
                xFileName = strLogFolder & xFileName
                Try
                    If File.Exists(xFileName) Then
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    Else
                        File.AppendAllText(xFileName, xString & vbNewLine)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Reconciles each CON466B*.zip in strImpFolder. For each file it extracts the archive, reloads
    ''' tmpMemberList from the .dat file, maps policies to scheme ids, and then runs
    ''' RemoveLeftMembers and the four Check5 steps in a fixed order. Auto chooses the extraction
    ''' folder from dsLogon and turns on console output, xDic counts and the final mail.
    ''' </summary>
    Shared Sub NewAddMember(Optional ByVal Auto As Boolean = False)
        GetLogonDetails("Mem")
        Dim fi As IO.FileInfo
        Dim xDatFile As String = String.Empty
        Dim xMemberRecord As String
        Dim aryFiNew As IO.FileInfo()
        Try
            Dim di As New IO.DirectoryInfo(strImpFolder)
            ' strImpFolder must already be set by an earlier entry point. GetLogonDetails above
            ' refills dsLogon but does not set the folder fields.
            aryFiNew = di.GetFiles("CON466B*.zip")

            If aryFiNew.Length = 0 Then
                Exit Sub
            End If

            Dim xMemNo As String = String.Empty
            Dim xFundArray As String() = Nothing
            Console.WriteLine("Files to load = " & aryFiNew.Length)
        Catch ex As Exception
            MsgBox("Error in getting the files to Unzip" & ex.Message.ToString)
            Exit Sub
        End Try
        ' The summary state is reset once per run, so xDic collects entries for every file and the
        ' final mail reports all of them.
        TestEmailVariable.xBody = String.Empty
        xDic.Clear()
        For Each fi In aryFiNew
            Try

                If Not Auto Then
                    UnzipFiles(fi.Name, strImpFolder, strImpFolder)
                Else
                    UnzipFiles(fi.Name, dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString)
                End If


                ' A failed extraction ends the whole run, not just this file: later zips stay
                ' where they are and no mail is sent.
                If Not IsUnzipped Then Exit Sub

                xDatFile = fi.FullName
                ' The same whole-path 'zip' replacement as on the ortho path applies here, so the
                ' archive must contain a .dat file with the zip's base name.
                xDatFile = xDatFile.Replace("zip", "dat")
            Catch ZipException As ZipException
                MsgBox("Could not unzip file " & xDatFile & " because " & ZipException.Message)
            End Try

            ' tmpMemberList is the staging table that every step below reads. It is emptied before
            ' each file so the steps see only that file's rows.
            xMemberRecord = "Delete from tmpMemberList"
            Dim xExeCom As New SqlCommand(xMemberRecord, xConClaims)
            xConClaims.Open()
            xExeCom.ExecuteNonQuery()
            xConClaims.Close()

            ImportMemberFile(xDatFile)

            ' Maps each staged row's Policy to tblSchemeTable.id through tOption and writes the id
            ' to both fund columns. Because of the left outer join, a policy with no match gets
            ' NULL, and the later steps pass over such rows.
            xMemberRecord = "UPDATE tmpMemberList SET tmpMemberList.[Fund Number] = tblSchemeTable.id, tmpMemberList.FundNumber= tblSchemeTable.id FROM tmpMemberList Left Outer JOIN tblSchemeTable ON tmpMemberList.Policy = tblSchemeTable.tOption"
            Dim xexeCom1 As New SqlCommand(xMemberRecord, xConClaims)
            xConClaims.Open()
            xexeCom1.ExecuteNonQuery()
            xConClaims.Close()

            ' The fund label comes from the last matching tag in the file name; a name with none
            ' of the tags keeps 'Momentum'. For example, a name containing TOPMED gives 'Topmed'.
            ' The label selects which tblMemScheme rows (by tFund) each step compares against.
            Dim xFund As String = "Momentum"
            If fi.Name.Contains("TOPMED") Then xFund = "Topmed"
            If fi.Name.Contains("INGACC") Then xFund = "MomAdd"
            If fi.Name.Contains("MOMENTUM") Then xFund = "Momentum"
            If fi.Name.Contains("HEALTH4ME") Then xFund = "HEALTH4ME"
            ' This entry opens each file's block in the summary mail.
            xDic.Add("FileName|" & xDatFile)

            xMemberLoadContinue = True
            RemoveLeftMembers(xDatFile, xFund, Auto)
            If xMemberLoadContinue = True Then Check5MemSchemeAdd(xDatFile, xFund, Auto)
            If xMemberLoadContinue = True Then Check5MemSchemeNameChanges(xFund, xDatFile, Auto)
            If xMemberLoadContinue = True Then Check5MemDetails(xDatFile, xFund, Auto)
            If xMemberLoadContinue = True Then Check5DetNameChanges(xFund, Auto)
            ' This runs even when a step cleared xMemberLoadContinue, so a file whose steps
            ' stopped early is still backed up and removed and is not picked up again.
            fi.CopyTo(strBackFolder & fi.Name, True)
            fi.Delete()
            If File.Exists(xDatFile) Then File.Delete(xDatFile)
        Next

        ' Only Auto runs send the summary, and only when the configuration row's Email flag is
        ' set.
        If dsLogon.Tables("FTPDetails").Rows(0).Item("Email") = True And Auto Then
            Try
                TestEmailVariable.xBody = "The following file/s were imported and the member tables were updated as following : - " & vbNewLine & vbNewLine
                For Each xStr In xDic
                    Dim xString As String = xStr.ToString
                    Dim xStrings() As String = xString.Split("|")
                    ' Each FileName entry gets a blank line before it, giving one paragraph per
                    ' file. Every entry is printed as 'Label value'; for example 'Deleted|3'
                    ' becomes 'Deleted 3'.
                    If xStrings(0).ToString = "FileName" Then TestEmailVariable.xBody = TestEmailVariable.xBody & vbNewLine
                    TestEmailVariable.xBody = TestEmailVariable.xBody & xStrings(0).ToString & " " & xStrings(1).ToString & vbNewLine
                Next
                Dim xmailParams As New ArrayList
                Dim xGetMailSender As String = "ServerMail"
                If My.Computer.Name.ToUpper = "TELDERIXSERVER" Or My.Computer.Name.ToUpper = "DALDANIA-VAIO" Then
                    xGetMailSender = "HBDTelkom"
                End If
                xmailParams = Mailer.GetMailParameters(xGetMailSender, xConEDI.ConnectionString)
                TestEmailVariable.xBody = TestEmailVariable.xBody & vbCrLf & "Regards" & vbCrLf & "Fenritro EDI Team"
                Mailer.SendAuthMail(xmailParams(0), xmailParams(2), xmailParams(3), dsLogon.Tables("FTPDetails").Rows(0).Item("emailTo").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("emailFrom").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("emailCC").ToString, "edi@claims.example", "Member Import Report", "")
            Catch ex As Exception
                MsgBox("Update done but error in sending the confirmation member mail due to " & vbNewLine & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Bulk-loads a comma-separated file into tmpMemberList. The first line sets the column count
    ''' and is also added as a row. Reading stops at a line that is exactly 'END' or at end of file.
    ''' The columns have no names, so SqlBulkCopy maps them to tmpMemberList by position.
    ''' </summary>
    Shared Sub ImportMemberFile(ByVal xFileName As String, Optional ByVal Auto As Boolean = False)
        Dim xFileStream As New StreamReader(xFileName)
        Dim xRow As String
        Dim i As Long = 0
        Dim xRowData As String
        Dim dt As New DataTable
        Dim dr As DataRow
        '// Get Header Row
        xRow = xFileStream.ReadLine
        Dim xHeader() = xRow.Split(",")

        '// Make a column for each header field
        For Each xRowData In xHeader
            dt.Columns.Add(New System.Data.DataColumn)
        Next

        '// Now create and fill Datarows.
        Do
            If Not IsNothing(xRow) Then
                dr = dt.NewRow()
                ' Plain Split does not handle quoted commas. A line with more fields than the
                ' header makes the ItemArray assignment throw, and a line with fewer fields leaves
                ' the remaining columns null. Lines whose first field is empty are dropped.
                dr.ItemArray = xRow.Split(",")
                If Not String.IsNullOrEmpty(dr(0).ToString) Then
                    ' Clears the tenth field when it repeats the ninth; for example, first name
                    ' 'ANNA' with second names 'ANNA' keeps an empty second name. The length test
                    ' leaves one-character values untouched.
                    If dr(9).length > 1 Then
                        If dr(9) = dr(8) Then dr(9) = String.Empty
                    End If
                    dt.Rows.Add(dr)
                End If
            Else
                Exit Do
            End If
            i = i + 1
            xRow = xFileStream.ReadLine

        Loop Until xRow = "END"
        xFileStream.Close()
        ' TableLock takes a table-level lock for the load. BatchSize equal to the row count sends
        ' every row in one batch, and a zero-row table gives BatchSize 0, which SqlBulkCopy also
        ' treats as a single batch. Open throws if the shared connection is already open.
        Dim xBulkCopy As New SqlBulkCopy(xConClaims, SqlBulkCopyOptions.TableLock, Nothing)
        xBulkCopy.DestinationTableName = "tmpMemberList"
        xBulkCopy.BatchSize = dt.Rows.Count
        xConClaims.Open()
        xBulkCopy.WriteToServer(dt)
        xConClaims.Close()
        xBulkCopy.Close()
    End Sub

    ''' <summary>
    ''' Marks dependants as Left for each staged 'LEFT SCHEME' row. It finds the member's current
    ''' tblMemScheme row in the mapped fund, then that member's active tblMemDetails row with the
    ''' same dependant number, and sets the status, flag X, the exit date from the file and the
    ''' audit fields. All changes are saved with one daBen.Update at the end.
    ''' </summary>
    Shared Sub RemoveLeftMembers(ByVal xFile As String, ByVal xFund As String, Optional ByVal Auto As Boolean = False)

        Dim xArray As String() = xFile.Split("\")

        Dim i As Integer
        Dim x As Integer
        Dim xImpCount As Integer
        Dim ds As New DataSet
        Dim xImp As String = "Select * from tmpMemberList where status = 'LEFT SCHEME' Order By [Membership Number], [Dependant Number]"
        ' This first fill only gives the tblMemDetails table its columns; each pass of the loop
        ' appends its matches to it.
        Dim xBen As String = "Select * from tblMemDetails where fk_MemberID = 0"
        Dim daImp As New SqlDataAdapter(xImp, xConClaims)
        Dim daBen As New SqlDataAdapter(xBen, xConClaims)
        daImp.Fill(ds, "tmpImport")
        daBen.Fill(ds, "tblMemDetails")
        xImpCount = ds.Tables("tmpImport").Rows.Count

        If Not Auto Then
        Else
            Console.WriteLine("Removing members leaving the scheme ")
        End If
        Dim xMemNo As String
        Dim xSearch As String
        Dim xFundNo As Integer
        Dim xDepType As String
        Dim xDepNo As String
        For i = 0 To xImpCount - 1
            ' An unknown option leaves the fund NULL; like the later checks, this step passes over the row.
            If IsDBNull(ds.Tables("tmpImport").Rows(i).Item("Fund Number")) Then Continue For
            xMemNo = ds.Tables("tmpImport").Rows(i).Item("Membership Number")
            xFundNo = ds.Tables("tmpImport").Rows(i).Item("Fund Number")
            xDepType = ds.Tables("tmpImport").Rows(i).Item("Dependant Type")
            xDepNo = ds.Tables("tmpImport").Rows(i).Item("Dependant Number")
            xSearch = "Select * from tblMemScheme where tMemNumber = @MemNo and FK_SchemeID = " & xFundNo & " and tStatus = 'Cur'"
            daImp.SelectCommand.CommandText = xSearch
            daImp.SelectCommand.Parameters.Clear()
            daImp.SelectCommand.Parameters.AddWithValue("@MemNo", xMemNo)
            ' The scheme table is cleared at the end of every pass, so Rows.Count here covers this
            ' member only. The last match's id is used; with no match, id 0 is searched.
            daImp.Fill(ds, "tblMemScheme")
            Dim xCount As Integer = ds.Tables("tblMemScheme").Rows.Count - 1
            Dim xNo As Integer
            If ds.Tables("tblMemScheme").Rows.Count = 0 Then
                xNo = 0
            Else
                xNo = ds.Tables("tblMemScheme").Rows(xCount).Item("id")
            End If
            xSearch = "Select * from tblMemDetails where FK_MemberID = " & xNo & " and nDepID = @DepNo and tSchemeStatus = 'Active' Order by nDepID"
            daBen.SelectCommand.CommandText = xSearch
            daBen.SelectCommand.Parameters.Clear()
            daBen.SelectCommand.Parameters.AddWithValue("@DepNo", xDepNo)
            daBen.Fill(ds, "tblMemDetails")
            ' The details table keeps growing across passes: y is the running row total and x the
            ' total when a row was last marked. If y > x, this pass appended rows and the newest
            ' one, row y - 1, is marked. For example, after marking at 3 rows, a pass that appends
            ' one gives y = 4 and marks row 3, while a pass that finds nothing leaves y = 3 and
            ' marks nothing.
            Dim y As Integer = ds.Tables("tblMemDetails").Rows.Count
            If y > 0 And y > x Then
                ds.Tables("tblMemDetails").Rows(y - 1).Item("tSchemeStatus") = "Left"
                ds.Tables("tblMemDetails").Rows(y - 1).Item("tFlag1") = "X"
                ' CDate parses the file's off date with the current culture.
                ds.Tables("tblMemDetails").Rows(y - 1).Item("dSchemeExit") = CDate(ds.Tables("tmpImport").Rows(i).Item("Dependant Off Date"))
                ds.Tables("tblMemDetails").Rows(y - 1).Item("tLogDate") = DateAndTime.Now
                ds.Tables("tblMemDetails").Rows(y - 1).Item("tLogUser") = My.User.Name
                x = y
            End If
            ds.Tables("tblMemScheme").Clear()
        Next

        Try
            ' The command builder generates the UPDATE from the tblMemDetails select. A failure is
            ' only shown, and since this method never clears xMemberLoadContinue, the later steps
            ' still run.
            Dim CDAud As New SqlCommandBuilder(daBen)
            daBen.Update(ds, "tblMemDetails")
        Catch Ex As Exception
            MsgBox(Ex.Message)
        End Try
        If Not Auto Then
        Else
            Console.WriteLine(x & " dependants deleted")
            ' x, the row total at the last marking, is reported as the deleted count.
            xDic.Add("Deleted|" & x)
        End If

    End Sub

    ''' <summary>
    ''' Reconciles the file's main members (type 'H') with the fund's current tblMemScheme rows,
    ''' using two cursors over views in the same sort order. A match advances both cursors, and a
    ''' file member with no current scheme row is queued for insert. In any other case the stored
    ''' row under the cursor is set to 'Res' with its dependants Left, and the same file row is
    ''' compared again. After saving, the new members are added with tStatus 'Add', reloaded for
    ''' their ids, given dependants from the file and set to 'Cur'.
    ''' </summary>
    Shared Sub Check5MemSchemeAdd(ByVal xFile As String, ByVal xFund As String, Optional ByVal Auto As Boolean = False)
        Dim xArray As String() = xFile.Split("\")
        Dim ds As New DataSet
        Dim xMain As String = "Select * from tmpMemberList"
        Dim daImp As New SqlDataAdapter(xMain, xConClaims)
        daImp.Fill(ds, "tmpImport")

        Dim row As Integer
        Dim xCount = ds.Tables("tmpImport").Rows.Count

        ' Loads the fund's current main members, leaving out member number '8', as the comparison
        ' list. The same adapter saves every change to these rows later on.
        Dim xAdd As String = "Select * FROM tblMemScheme Where tFund = @Fund and tblMemScheme.tStatus = 'Cur'  and tMemNumber <> '8'"
        Dim daMembers As New SqlDataAdapter(xAdd, xConClaims)
        daMembers.SelectCommand.Parameters.AddWithValue("@Fund", If(xFund, String.Empty))
        daMembers.Fill(ds, "CurrentMembers")
        ' The whole of tblMemDetails is loaded so that dependants of resigned members can be
        ' marked and new dependants added, then saved through daBen.
        Dim daBen As New SqlDataAdapter("Select * from tblMemDetails", xConClaims)
        daBen.Fill(ds, "CurrentBeneficieries")
        ' Both views sort by scheme, then by member number descending, so the two cursors walk
        ' them in step. The file view includes main-member rows only.
        Dim xDevView As New DataView(ds.Tables("tmpImport"), "[Dependant Type] = 'H'", "[FundNumber],[Membership Number] Desc", DataViewRowState.CurrentRows)
        Dim xPresView As New DataView(ds.Tables("CurrentMembers"), "", " FK_SchemeID, [tMemNumber] Desc", DataViewRowState.CurrentRows)

        Dim xRemove As New ArrayList
        Dim xAdded As New ArrayList
        Dim xWait As New ArrayList
        Dim x As Integer
        Dim y1 As Integer
        Dim y2 As Integer

        Dim xStart As Date = Date.Now
        Dim xLine As Boolean = True

        ' With no current members for this fund the method returns before adding anyone, so
        ' nothing is added here for a fund that has no current rows yet.
        If ds.Tables("CurrentMembers").Rows.Count = 0 Then Exit Sub
        For row = 0 To xDevView.Count - 1

            Dim xDevRow As DataRowView = xDevView(row)
            Dim xPresRow As DataRowView = Nothing
            ' y1 can move past the last stored row after it advances. The DataView indexer then
            ' throws IndexOutOfRangeException, and the Catch steps y1 back so the final stored row
            ' is compared again.
            Try
                xPresRow = xPresView(y1)
            Catch ex As System.IndexOutOfRangeException
                y1 = y1 - 1
                xPresRow = xPresView(y1)
            End Try

            y2 = y2 + 1
            x = x + 1
            ' A row without a mapped fund is only logged. y1 does not move, so the next file row
            ' meets the same stored row.
            If IsDBNull(xDevRow.Item(0)) Then
                Console.WriteLine("Member with an unknown option or fund encountered - " & xDevRow.Item(4) & "/" & xDevRow.Item(0))
            ElseIf xDevRow.Item(4) = xPresRow.Item(2) And xDevRow.Item(0) = xPresRow.Item(1) Then
                y1 = y1 + 1
                xLine = True
                xWait.Add(xDevRow.Item(4))
                x = y2
                Console.WriteLine(row)
            Else
                ' Empty means the member has no current row in this scheme anywhere, so it is new.
                ' Otherwise the member exists further along the stored view, which means the
                ' stored row under the cursor is not in the file. FindMemberScheme takes Integers,
                ' so a non-numeric member number throws here.
                Dim xIn As String = FindMemberScheme(xDevRow.Item(4), xDevRow.Item(0))
                If String.IsNullOrEmpty(xIn) Then
                    '// Member is new, INSERT
                    xAdded.Add(xDevRow.Item(4) & "|" & xDevRow("FundNumber") & "|" & xDevRow("Membership Number") & "|" & xDevRow("Dependant Surname") &
                               "|" & xDevRow("Dependant First Name") & "|" & xDevRow("Dependant Second Names") &
                               "|" & xDevRow("Dependant Initials") & "|" & xDevRow("Policy Start Date"))
                    Console.WriteLine("Added member - " & xDevRow.Item(4) & "/" & xDevRow.Item(0))
                Else
                    Console.WriteLine("Deleted - " & xPresRow.Item(2) & "/" & xPresRow.Item(1))
                    xRemove.Add(xPresRow.Item(2))
                    ' These are positional scheme-row columns: the file name (the last part after
                    ' a backslash) with the prefix '(2) ', the date, status 'Res', the log time
                    ' and the fund label.
                    xPresRow.Item(7) = "(2) " & xArray(xArray.Length - 1)
                    xPresRow.Item(8) = DateAndTime.Now.ToShortDateString
                    xPresRow.Item(9) = "Res"
                    xPresRow.Item(11) = DateAndTime.Now
                    xPresRow.Item(12) = xFund

                    Dim xFind As String = "FK_MemberID = " & xPresRow.Item(0)
                    ' Every loaded dependant of this member is marked Left by position, with audit
                    ' time and user text.
                    Dim xDepView As New DataView(ds.Tables("CurrentBeneficieries"), xFind, "", DataViewRowState.CurrentRows)
                    Dim xCountDep As Integer = xDepView.Count
                    Dim loop2 As Integer
                    For loop2 = 0 To xCountDep - 1
                        Dim xDep As DataRowView = xDepView.Item(loop2)
                        xDep.Item(11) = DateAndTime.Now
                        xDep.Item(12) = "Left"
                        xDep.Item(19) = DateAndTime.Now
                        xDep.Item(20) = "iTooth Member Import"
                    Next
                    y1 = y1 + 1
                    ' Decrementing row makes the loop's Next return to the same file row, which is
                    ' then compared with the next stored row.
                    row = row - 1
                End If
            End If
        Next
        Dim xTotSec As Long
        xTotSec = DateDiff(DateInterval.Second, xStart, Date.Now)

        row = 0
        For row = 0 To xAdded.Count - 1
            Dim xString As String = xAdded(row).ToString
            Dim xStrings() As String = xString.Split("|")
            ' New members are created through the view, which adds rows to CurrentMembers. Their
            ' first and second names are joined in proper case, and the policy start date comes
            ' from the file.
            Dim xRowNew As DataRowView = xPresView.AddNew
            xRowNew.Item("tMemNumber") = xStrings(0)
            xRowNew.Item("FK_SchemeID") = xStrings(1)
            xRowNew.Item("tMM_Surname") = StrConv(xStrings(3), VbStrConv.ProperCase)
            xRowNew.Item("tMM_Name") = StrConv(xStrings(4), VbStrConv.ProperCase) & " " & StrConv(xStrings(5), VbStrConv.ProperCase)
            xRowNew.Item("tMM_Initials") = xStrings(6)
            xRowNew.Item("txtImportFile") = xArray(xArray.Length - 1)
            xRowNew.Item("dLogDate") = DateAndTime.Now
            xRowNew.Item("tStatus") = "Add"
            xRowNew.Item("dtePolicyStart") = xStrings(7)
            xRowNew.Item("tFund") = xFund
        Next

        xPresView.AddNew()

        Try
            Dim xCd1 As New SqlCommandBuilder(daMembers)
            ' Both tables are saved before the new members are read back, because the dependant
            ' inserts need the ids that the database assigns to the 'Add' rows.
            daMembers.Update(ds, "CurrentMembers")

            Dim xCd As New SqlCommandBuilder(daBen)
            daBen.Update(ds, "CurrentBeneficieries")

        Catch ex As Exception
            ' The abort is reported in the mail, as for the second update below.
            xDic.Add("Program Aborted|" & 2)
            xMemberLoadContinue = False
            Exit Sub
        End Try

        ''// Now post the rows which changed status.***************************************************
        row = 0

        ' Clearing and refilling with status 'Add' reloads only the new member rows, now with
        ' their ids. The @Fund parameter added earlier stays on the command, so the fund filter
        ' still applies.
        ds.Tables("CurrentMembers").Clear()

        xAdd = "Select * FROM tblMemScheme Where tFund = @Fund and tblMemScheme.tStatus = 'Add'"
        daMembers.SelectCommand.CommandText = xAdd
        daMembers.Fill(ds, "CurrentMembers")

        Dim xPresView1 As New DataView(ds.Tables("CurrentMembers"), "", "", DataViewRowState.CurrentRows)
        Dim xPresView2 As New DataView(ds.Tables("CurrentBeneficieries"), "", "", DataViewRowState.CurrentRows)
        Dim xDep2 As DataRowView
        For row = 0 To xAdded.Count - 1

            Dim xRowString As String = xAdded(row).ToString
            Dim xRowArray() As String = xRowString.Split("|")
            ' Collects every staged row of this new member in this scheme, the main member and
            ' dependants alike, so each one gets a tblMemDetails row.
            Dim xMemberSearch As String = "[Membership Number] = '" & xRowArray(0) & "' AND FundNumber = " & xRowArray(1)
            Dim xSearchView2 As New DataView(ds.Tables("tmpImport"), xMemberSearch, "", DataViewRowState.CurrentRows)
            Dim xDepLast As Integer = xSearchView2.Count
            Dim xDepFind As String = "tMemNumber = " & xRowArray(0) & " AND tStatus = 'Add' AND fk_SchemeID = " & xRowArray(1)
            xPresView1 = New DataView(ds.Tables("CurrentMembers"), xDepFind, "", DataViewRowState.CurrentRows)
            ' Reads the id of the reloaded 'Add' row for this member. If no such row is present,
            ' the index 0 read throws.
            Dim xMemberID As Integer = xPresView1(0).Item("id")
            For loop2 As Integer = 0 To xDepLast - 1
                xDep2 = xPresView2.AddNew
                xDep2.Item("FK_MemberID") = xMemberID
                xDep2.Item("nDepID") = xSearchView2(loop2).Item("Dependant Number")
                Dim xDepType As String = "Unknown"
                If xSearchView2(loop2).Item("Dependant Type") = "H" Then xDepType = "Main"
                If xSearchView2(loop2).Item("Dependant Type") = "S" Then xDepType = "Spouse"
                If xSearchView2(loop2).Item("Dependant Type") = "D" Then xDepType = "Dependant"
                xDep2.Item("tMemType") = xDepType
                xDep2.Item("tSurname") = StrConv(xSearchView2(loop2).Item("Dependant Surname"), VbStrConv.ProperCase)
                xDep2.Item("tNames") = Trim(StrConv(xSearchView2(loop2).Item("Dependant First Name"), VbStrConv.ProperCase) & " " & StrConv(xSearchView2(loop2).Item("Dependant Second Names"), VbStrConv.ProperCase))
                xDep2.Item("tInitials") = xSearchView2(loop2).Item("Dependant Initials")
                Dim xDob As Date = DateTime.Parse(xSearchView2(loop2).Item("Dependant Birth Date"))
                Dim xBDate As Date = CDate(xDob.ToShortDateString)
                ' A birth date that parses to before 1950 or to a future date is rebuilt as text.
                ' The first seven characters are kept, and '19' is inserted before the two-digit
                ' year at positions 7 and 8, so the text must have the form dd-MMM-yy.
                If xBDate.Year < 1950 Or xBDate > Date.Today Then
                    xDep2.Item("dDOB") = CDate(xSearchView2(loop2).Item("Dependant Birth Date").substring(0, 7) & "19" & xSearchView2(loop2).Item("Dependant Birth Date").substring(7, 2))
                Else
                    xDep2.Item("dDOB") = xSearchView2(loop2).Item("Dependant Birth Date")
                End If
                xDep2.Item("dSchemeJoin") = xSearchView2(loop2).Item("Policy Start Date")
                xDep2.Item("dSchemeBen") = xSearchView2(loop2).Item("Dependant On Date")
                xDep2.Item("dSchemeBen") = xSearchView2(loop2).Item("Dependant On Date")
                Try
                    ' The exit date is set to the same fixed value that Check5MemDetails writes
                    ' for active rows. If the assignment fails, the column is left unset.
                    xDep2.Item("dSchemeExit") = Date.Parse("2079-06-06")
                Catch ex As Exception
                End Try

                xDep2.Item("tIDNo") = xSearchView2(loop2).Item("Dependant ID Number")
                xDep2.Item("tLogDate") = DateAndTime.Now
                xDep2.Item("tLogUser") = My.User.Name
                xDep2.Item("tSchemeStatus") = "Active"
            Next
            If row = xAdded.Count - 1 Then xDep2 = xPresView2.AddNew
        Next

        row = 0
        xPresView1 = New DataView(ds.Tables("CurrentMembers"), "", "", DataViewRowState.CurrentRows)
        For row = 0 To xPresView1.Count - 1
            ' xPresView is an unfiltered view over the same reloaded table, so indexing it up to
            ' xPresView1's count reaches every reloaded row, only in a different order.
            Dim xDepRow As DataRowView = xPresView(row)
            xDepRow.Item("tStatus") = "Cur"
        Next

        ''// Finally post the updates
        Try
            ' Second save: the 'Cur' statuses and the new dependants. daMembers still carries the
            ' command builder created for the first save.
            daMembers.Update(ds, "CurrentMembers")
            daBen.Update(ds, "CurrentBeneficieries")
            xDic.Add("MainMembersAdded|" & xAdded.Count)
            If Auto Then Console.WriteLine("Main Members Added = " & xAdded.Count)
        Catch ex As Exception
            xDic.Add("Program Aborted|" & 2)
            xMemberLoadContinue = False
            Exit Sub
        End Try
        xConClaims.Close()
    End Sub

    ''' <summary>
    ''' Pairs the fund's current main members with the file's main members by index, both sorted by
    ''' scheme and then member number descending. Where they differ, surname, names and initials are
    ''' copied from the file. Pairing needs equal counts, so the run stops if the counts differ.
    ''' </summary>
    Shared Sub Check5MemSchemeNameChanges(ByVal xFund As String, ByVal xFileName As String, Optional ByVal Auto As Boolean = False)
        Dim x As Integer
        Dim ds As New DataSet
        Dim xMain As String = "Select * from tmpMemberList"
        Dim row As Integer
        Dim daImp As New SqlDataAdapter(xMain, xConClaims)
        daImp.Fill(ds, "tmpImport")
        Dim xCount = ds.Tables("tmpImport").Rows.Count

        Dim xAdd As String = "Select * FROM tblMemScheme Where tFund = @Fund and tblMemScheme.tStatus = 'Cur'"
        Dim daMembers As New SqlDataAdapter(xAdd, xConClaims)
        daMembers.SelectCommand.Parameters.AddWithValue("@Fund", If(xFund, String.Empty))
        daMembers.Fill(ds, "CurrentMembers")
        Dim xCountCur = ds.Tables("currentmembers").Rows.Count

        Dim xDevView As New DataView(ds.Tables("tmpImport"), "[Dependant Type] = 'H' AND Len([Fund Number]) > 0", "[FundNumber],[Membership Number] Desc", DataViewRowState.CurrentRows)
        Dim xPresView As New DataView(ds.Tables("CurrentMembers"), "tMemNumber <> '8'", " FK_SchemeID, [tMemNumber] Desc", DataViewRowState.CurrentRows)

        If xPresView.Count = 0 Then
            Console.WriteLine("No main members changed Nothing to check" & x) : Exit Sub
        End If

        ' Pairing by index is only meaningful when the counts are equal, so a difference clears
        ' xMemberLoadContinue and the remaining steps are skipped. At this point
        ' Check5MemSchemeAdd has already saved its changes.
        If xDevView.Count <> xPresView.Count And xPresView.Count > 0 Then
            MsgBox("Main Member Rows are not in balance - Quiting" & vbNewLine & "Import Members = " & xDevView.Count & vbNewLine & "iTooth Members = " & xPresView.Count)
            xMemberLoadContinue = False
            Exit Sub
        End If

        For row = 0 To xDevView.Count - 1
            Dim xPresRow As DataRowView = xPresView.Item(row)
            Dim xDevRow As DataRowView = xDevView.Item(row)

            ' Surname and names are compared upper-cased and trimmed, so a change in letter case
            ' alone does not count as a change.
            Dim xNames As String = Trim(xDevRow.Item(8).ToString.ToUpper & " " & xDevRow.Item(9).ToString.ToUpper)
            If xPresRow.Item(3).ToString.ToUpper = xDevRow.Item(10).ToString.ToUpper And Trim(xPresRow.Item(4).ToString.ToUpper) = xNames _
            And xPresRow.Item(5) = xDevRow.Item(12) Then
            Else
                xPresRow.Item(3) = StrConv(xDevRow.Item(10), VbStrConv.ProperCase)
                xPresRow.Item(4) = StrConv(xDevRow.Item(8), VbStrConv.ProperCase) & " " & StrConv(xDevRow.Item(9), VbStrConv.ProperCase)
                xPresRow.Item(5) = xDevRow.Item(12)

                xPresRow.Item("dLogDate") = Date.Now
                If xPresRow.Item("txtImportFile").ToString.Length > 280 Then
                    xPresRow.Item("txtImportFile").ToString.Substring(0, 280)
                End If
                ' txtImportFile is overwritten with the full file path followed by ' - Changed'.
                xPresRow.Item("txtImportFile") = xFileName & " - Changed"
                x = x + 1
            End If
        Next

        ' Only changed rows produce UPDATE commands; unchanged rows stay Unchanged in the DataSet.
        Dim xCD As New SqlCommandBuilder(daMembers)
        daMembers.Update(ds, "CurrentMembers")

        If Auto Then
            Console.WriteLine("Main Members Changed " & x)
            xDic.Add("MainMembersChanged|" & x)
        End If
    End Sub

    ''' <summary>
    ''' Reconciles active dependants with the file's Current rows, both sorted by member number
    ''' descending, then dependant number. A file row missing from the database goes to xAdded for
    ''' insert, a returning one to xRestored for reactivation, and a stored row missing from the
    ''' file to xRemoved to be marked Left.
    ''' </summary>
    Shared Sub Check5MemDetails(ByVal xFile As String, ByVal xFund As String, Optional ByVal Auto As Boolean = False)
        Dim xArray As String() = xFile.Split("\")
        Dim ds As New DataSet
        ' Only rows with a numeric membership number and status 'Current' are compared, and the
        ' view below also requires a mapped fund.
        Dim xMain As String = "Select * from tmpMemberList where IsNumeric([Membership Number])=1 and Status = 'Current'"
        Dim row As Integer
        Dim daImp As New SqlDataAdapter(xMain, xConClaims)
        daImp.Fill(ds, "tmpImport")
        Dim xCount = ds.Tables("tmpImport").Rows.Count
        Dim xMemScheme As String
        ' MemberNo and DepNo are converted to varchar, so the view sorts them as text. Positions
        ' 22 and 2 of each joined row are then compared with the file row's columns 4 and 5.
        xMemScheme = "SELECt dbo.tblMemDetails.*, dbo.tblMemScheme.tFund,  Convert(varchar,dbo.tblMemScheme.tMemNumber) as MemberNo,Convert(Varchar,nDepid) As DepNo " & _
            " FROM dbo.tblMemDetails INNER JOIN dbo.tblMemScheme ON dbo.tblMemDetails.FK_MemberID = dbo.tblMemScheme.id Where tFund = @Fund"
        Dim daMembers As New SqlDataAdapter(xMemScheme, xConClaims)
        daMembers.SelectCommand.Parameters.AddWithValue("@Fund", If(xFund, String.Empty))
        daMembers.Fill(ds, "CurrentMembers")
        Dim xDevView As New DataView(ds.Tables("tmpImport"), "Status = 'CURRENT' AND Len([Fund Number]) > 0", "[Membership Number] Desc, [Dependant Number]", DataViewRowState.CurrentRows)
        Dim xPresView As New DataView(ds.Tables("CurrentMembers"), "tSchemeStatus = 'Active' and MemberNo <> '8'", "MemberNo Desc, DepNo", DataViewRowState.CurrentRows)

        Dim xRestored As New ArrayList
        Dim xAdded As New ArrayList
        Dim xWait As New ArrayList
        Dim xMatched As New ArrayList
        Dim xRemoved As New ArrayList
        Dim x As Integer
        Dim y1 As Integer
        Dim y2 As Integer
        Dim xDevRow As DataRowView
        Dim xPresRow As DataRowView
        Dim xStart As Date = Date.Now
        Dim xLine As Boolean = True
        Dim xLastGood As String = String.Empty
        ' If the fund has no stored dependants, nothing is reconciled at all.
        If ds.Tables("CurrentMembers").Rows.Count = 0 Then Exit Sub
        For row = 0 To xDevView.Count - 1
            Try
                xDevRow = xDevView(row)
                xPresRow = xPresView(y1)
                ' Reading the next file row throws IndexOutOfRangeException on the last file row,
                ' so the final row always ends in the Catch, which only checks for an addition and
                ' then leaves the loop. The same exception from xPresView(y1) running past the
                ' stored rows also ends the loop, and stored rows after that point are never
                ' queued for removal.
                Dim xNextDevRow As DataRowView = xDevView(row + 1)
                y2 = y2 + 1
                x = x + 1

                ' Same member and same dependant: both cursors advance, and the member number is
                ' remembered in xLastGood.
                If xDevRow.Item(4) = xPresRow.Item(22) And xDevRow.Item(5) = xPresRow.Item(2) Then
                    y1 = y1 + 1
                    xLine = True
                    xMatched.Add(xDevRow.Item(4))
                    x = y2
                    xLastGood = xDevRow.Item(4)
                    Console.WriteLine(row)
                ElseIf xLastGood = xDevRow.Item(4) Or (xDevRow.Item(4) = xPresRow.Item(22) And xDevRow.Item(5) <> xPresRow.Item(2)) Then
                    xWait.Add(xDevRow.Item(4) & "/" & xDevRow.Item(5))
                    xAdded.Add(xDevRow.Item(4) & "|" & xDevRow.Item(5) & "|" & xDevRow.Item(6) & "|" & xDevRow.Item(7) &
                             "|" & xDevRow.Item(8) & "|" & xDevRow.Item(9) & "|" & xDevRow.Item(10) & "|" & xDevRow.Item(11) &
                             "|" & xDevRow.Item(12) & "|" & xDevRow.Item(13) & "|" & xDevRow.Item(14) & "|" & xDevRow.Item(15) &
                             "|" & xDevRow.Item(16) & "|" & xDevRow.Item(17) & "|" & xDevRow.Item(18) & "|" & xDevRow.Item(19) &
                             "|" & xDevRow.Item(20) & "|" & xDevRow.Item(21) & "|" & xDevRow.Item(22) & "|" & xDevRow.Item(23) &
                             "|" & xDevRow.Item(24))
                    Console.WriteLine("Added - " & row.ToString & " - " & xDevRow.Item(4) & "/" & xDevRow.Item(5))
                ElseIf xPresRow.Item(22) = xNextDevRow.Item(4) And xPresRow.Item(2) = xNextDevRow.Item(5) Then
                    Console.WriteLine("Restored - " & xPresRow.Item(22) & "/" & xPresRow.Item(2))
                    xRestored.Add(xDevRow.Item(4) & "/" & xDevRow.Item(5) & "|" & xDevRow.Item(0))
                    y1 = y1 + 1
                Else
                    Console.WriteLine("Deleted - " & xPresRow.Item(22) & "/" & xPresRow.Item(2))
                    xRemoved.Add(xPresRow.Item(22) & "/" & xPresRow.Item(2) & "|" & xPresRow.Item(0))
                    y1 = y1 + 1
                    row = row - 1
                End If
            Catch ex As System.IndexOutOfRangeException
                If xDevRow.Item(4) = xPresRow.Item(22) And xDevRow.Item(5) <> xPresRow.Item(2) Then
                    xWait.Add(xDevRow.Item(4) & "/" & xDevRow.Item(5))
                    xAdded.Add(xDevRow.Item(4) & "|" & xDevRow.Item(5) & "|" & xDevRow.Item(6) & "|" & xDevRow.Item(7) &
                             "|" & xDevRow.Item(8) & "|" & xDevRow.Item(9) & "|" & xDevRow.Item(10) & "|" & xDevRow.Item(11) &
                             "|" & xDevRow.Item(12) & "|" & xDevRow.Item(13) & "|" & xDevRow.Item(14) & "|" & xDevRow.Item(15) &
                             "|" & xDevRow.Item(16) & "|" & xDevRow.Item(17) & "|" & xDevRow.Item(18) & "|" & xDevRow.Item(19) &
                             "|" & xDevRow.Item(20) & "|" & xDevRow.Item(21) & "|" & xDevRow.Item(22) & "|" & xDevRow.Item(23) &
                             "|" & xDevRow.Item(24))
                    Console.WriteLine("Added - " & row.ToString & " - " & xDevRow.Item(4) & "/" & xDevRow.Item(5))
                End If
                Exit For
            End Try
        Next

        Dim xExit As Integer = xRemoved.Count
        If xExit > 0 Then
            Dim xPercent As Double = xExit / xDevView.Count
            ' More than 1% removals asks for confirmation. For example, 20 removals against 1,500
            ' file rows (1.33%) prompts, while 15 (exactly 1%) does not. Cancel stops the
            ' remaining steps.
            If xPercent > 0.01 Then
                Dim xAnswer = MsgBox("Oooop the update program is trying to delete " & xExit & " records. Verify that this is correct", MsgBoxStyle.OkCancel)
                If xAnswer = MsgBoxResult.Cancel Then
                    xMemberLoadContinue = False
                    Exit Sub
                End If
            End If
        End If

        '//Remove members that left the scheme.
        '// First creat the table to post the updates to.
        Dim xSelectXec As String
        xSelectXec = "Select * from tblMemDetails"
        ' A separate, unfiltered load of tblMemDetails receives the removals and restores. The
        ' joined view is used only for matching, because a command builder cannot generate
        ' commands for a joined select.
        Dim daRaw As New SqlDataAdapter(xSelectXec, xConClaims)
        daRaw.Fill(ds, "RawDependants")

        Dim pk(1) As DataColumn
        pk(0) = ds.Tables("RawDependants").Columns("id")
        ' Keying the table by id lets Rows.Find fetch each dependant by the id carried in its
        ' queued entry.
        ds.Tables("RawDependants").PrimaryKey = pk
        row = 0

        For row = 0 To xRemoved.Count - 1

            Dim xtest As String = xRemoved(row).ToString
            Dim xtestArray() As String = xtest.Split("|")
            Dim xFind As String = "id = " & xtestArray(1)
            ' Removal entries have the form 'member/dependant|id'. Rows.Find returns Nothing for
            ' an id that is not in the load, and the assignments below would then throw.
            Dim xRowPoint As DataRow = ds.Tables("RawDependants").Rows.Find(xtestArray(1))
            xRowPoint.Item("dSchemeExit") = DateAndTime.Now
            xRowPoint.Item("tSchemeStatus") = "Left"
            xRowPoint.Item("tFlag1") = "D"
            xRowPoint.Item("tLogDate") = DateAndTime.Now
            xRowPoint.Item("tLogUser") = My.User.Name
        Next

        '// If dependant has left and then come back then restore the dependant.
        row = 0
        For row = 0 To xRestored.Count - 1
            Dim xtest As String = xRestored(row).ToString
            Dim xtestArray() As String = xtest.Split("|")
            Dim xMem As String = xtestArray(0).ToString
            Dim xMemArray() As String = xMem.Split("/")
            ' Restores look the dependant up again: first the member id from the member number and
            ' scheme, which matches only a 'Cur' scheme row, then the dependant id under that
            ' member. A dependant id of 0 leaves the row unchanged.
            Dim xMemID As Integer = FindMemberID(xMemArray(0), xtestArray(1))
            Dim xDepid As Integer = FindDependantID(xMemID, xMemArray(1))
            Dim xFind As String = "id = " & xDepid
            Dim xRowPoint As DataRow = ds.Tables("RawDependants").Rows.Find(xDepid)

            If xDepid = 0 Then
                xDepid = 0
            Else
                xRowPoint.Item("dSchemeExit") = "2079-06-06"
                xRowPoint.Item("tSchemeStatus") = "Active"
                xRowPoint.Item("tFlag1") = "R"
                xRowPoint.Item("tLogDate") = DateAndTime.Now
                xRowPoint.Item("tLogUser") = My.User.Name
            End If
        Next
        ' This count is added to xDic whether or not Auto is set.
        xDic.Add("DependantsRestored|" & xRestored.Count)

        '// Now do the addtions on CurReplace.
        row = 0
        xSelectXec = "Select * from tblMemDetails"
        Dim daInsert As New SqlDataAdapter(xSelectXec, xConClaims)
        ' RawDependants1 is filled through daRaw but saved through daInsert. Both select all of
        ' tblMemDetails, so daInsert's builder produces a matching INSERT for the rows added
        ' below.
        daRaw.Fill(ds, "RawDependants1")
        For row = 0 To xAdded.Count - 1

            Dim xtest As String = xAdded(row).ToString
            Dim xtestArray() As String = xtest.Split("|")

            Dim xRow As DataRow = ds.Tables("RawDependants1").NewRow
            ' Index 0 of the entry is the member number, index 20 (staged column 24) is passed as
            ' the scheme id, and index 12 (column 16) is the dependant type. FindMemberID returns
            ' 0 when no current scheme row exists, and that 0 is then stored as FK_MemberID.
            xRow.Item("FK_MemberID") = FindMemberID(xtestArray(0), xtestArray(20))
            xRow.Item("nDepId") = xtestArray(1)
            Dim xName As String = "Unknown"
            If xtestArray(12) = "H" Then xName = "Main"
            If xtestArray(12) = "S" Then xName = "Spouse"
            If xtestArray(12) = "D" Then xName = "Dependant"
            xRow.Item("tMemType") = xName
            xRow.Item("tSurname") = StrConv(xtestArray(6), VbStrConv.ProperCase)
            Dim xNames As String = Trim(StrConv(xtestArray(4), VbStrConv.ProperCase) & " " & StrConv(xtestArray(5), VbStrConv.ProperCase))
            ' Names longer than 32 characters drop the second names. For example, a 20-character
            ' first name and a 15-character second name make 36 characters with the space, so only
            ' the first name is kept.
            If xNames.Length > 32 Then xNames = Trim(StrConv(xtestArray(4), VbStrConv.ProperCase))
            xRow.Item("tNames") = xNames
            xRow.Item("tInitials") = xtestArray(8)
            xRow.Item("dDOB") = xtestArray(7)
            xRow.Item("tSchemeStatus") = "Active"
            xRow.Item("dSchemeJoin") = xtestArray(18)
            xRow.Item("dSchemeBen") = xtestArray(15)
            xRow.Item("dSchemeExit") = "2079-06-06"
            xRow.Item("tIDNo") = xtestArray(9)
            xRow.Item("tLogDate") = DateAndTime.Now
            xRow.Item("tLogUser") = My.User.Name
            ds.Tables("RawDependants1").Rows.Add(xRow)
        Next

        Dim xCD1 As New SqlCommandBuilder(daRaw)
        Dim xCD2 As New SqlCommandBuilder(daInsert)

        ' Removals and restores are saved before the inserts. Neither Update is inside a Try, so a
        ' database error here propagates out of NewAddMember and ends the run.
        daRaw.Update(ds, "RawDependants")
        daInsert.Update(ds, "RawDependants1")

        If Auto Then
            Console.WriteLine("New and Removed dependants " & xWait.Count)
            ' xWait holds one entry for each queued addition.
            xDic.Add("NewRemovedDependants|" & xWait.Count)
        End If
    End Sub

    ''' <summary>
    ''' Pairs the fund's active dependants with the file's current rows by index, in the same order
    ''' as Check5MemDetails. A detail update is queued wherever the surname, names, initials, ID
    ''' number or the rebuilt birth date differ. If the counts differ, the method shows a message
    ''' and updates nothing, but it does not stop the run.
    ''' </summary>
    Shared Sub Check5DetNameChanges(ByVal xFund As String, Optional ByVal Auto As Boolean = False)
        Dim ds As New DataSet
        Dim xMain As String = "Select * from tmpMemberList where IsNumeric([Membership Number])=1 and Status = 'Current'"
        Dim row As Integer
        Dim daImp As New SqlDataAdapter(xMain, xConClaims)
        daImp.Fill(ds, "tmpImport")
        Dim xCount = ds.Tables("tmpImport").Rows.Count
        Dim xMemScheme As String
        xMemScheme = "SELECt dbo.tblMemDetails.*, dbo.tblMemScheme.tFund,  Convert(varchar,dbo.tblMemScheme.tMemNumber) as MemberNo, Convert(varchar, nDepID) as DepNo" & _
            " FROM dbo.tblMemDetails INNER JOIN dbo.tblMemScheme ON dbo.tblMemDetails.FK_MemberID = dbo.tblMemScheme.id Where tFund = @Fund"
        Dim daMembers As New SqlDataAdapter(xMemScheme, xConClaims)
        daMembers.SelectCommand.Parameters.AddWithValue("@Fund", If(xFund, String.Empty))
        daMembers.Fill(ds, "CurrentMembers")
        Dim xDevView As New DataView(ds.Tables("tmpImport"), "Status = 'CURRENT' AND Len([Fund Number]) > 0", "[Membership Number] Desc, [Dependant Number]", DataViewRowState.CurrentRows)
        Dim xPresView As New DataView(ds.Tables("CurrentMembers"), "tSchemeStatus = 'Active' and MemberNo <> '8'", "MemberNo Desc, DepNo", DataViewRowState.CurrentRows)

        If xPresView.Count = 0 Then Exit Sub

        Dim xStore As New ArrayList
        If xDevView.Count <> xPresView.Count And xPresView.Count > 0 Then
            MsgBox("Member Dependant rows are not in balance - Quiting" & xDevView.Count & " vs " & xPresView.Count)
        Else
            For row = 0 To xDevView.Count - 1

                Dim xPresRow As DataRowView = xPresView.Item(row)
                Dim xDevRow As DataRowView = xDevView.Item(row)

                '//Make up handicap initials changes.
                If xPresRow.Item(22) = 3554908 Then
                    Dim xTest As String = "XY"
                End If

                '//Fixm date format problems makeup DOB changes
                Dim xOldDOB As String = xDevRow.Item(11)
                Dim xYearOld As String = xDevRow.Item(11).ToString.Substring(7, 2)
                Dim xShortYear As String = Year(Date.Now).ToString.Substring(2, 2)
                Dim xYearNew As String = "1800"
                If xYearOld <= "99" And xYearOld > xShortYear Then
                    xYearNew = "19" & xYearOld
                ElseIf xYearOld = "00" Then
                    xYearNew = "20" & xYearOld
                ElseIf xYearOld > "00" And xYearOld <= xShortYear Then
                    xYearNew = "20" & xYearOld
                End If
                Dim xNewDOB As String = xOldDOB.Remove(7, 2)
                xNewDOB = xNewDOB & xYearNew
                ' A rebuilt date on or after today is moved back to 19yy, and a date more than six
                ' years ahead also shows a message first.
                If xNewDOB >= Date.Now Then
                    If xNewDOB > DateAdd(DateInterval.Year, 6, Date.Now) Then
                        MsgBox("OutToppie")
                    End If
                    Dim xShortYearNew As String = xNewDOB.Substring(9, 2)
                    xNewDOB = xNewDOB.Remove(7, 4)
                    xNewDOB = xNewDOB & "19" & xShortYearNew
                End If


                ' Day difference between the stored birth date at position 7 and the rebuilt one.
                ' A row counts as unchanged only when the difference is zero.
                Dim xDiff As Integer = DateDiff(DateInterval.Day, CDate(xPresRow.Item(7)), CDate(xNewDOB))
                Dim xNames As String = Trim(xDevRow.Item(8).ToString.ToUpper & " " & xDevRow.Item(9).ToString.ToUpper)
                If xNames.Length > 32 Then
                    xNames = Trim(xDevRow.Item(8).ToString.ToUpper)
                End If
                If xPresRow.Item(4).ToString.ToUpper = xDevRow.Item(10).ToString.ToUpper And _
                (Trim(xPresRow.Item(5).ToString.ToUpper) = xNames And Trim(xPresRow.Item(6).ToString.ToUpper) = xDevRow.Item(12).ToString.ToUpper) And xPresRow.Item(18) = xDevRow.Item(13) _
                  And xDiff = 0 Then
                Else
                    If xDiff > -365 Then
                        ' A queued entry holds surname, names, initials, ID number, stored row id,
                        ' rebuilt birth date and dependant type, in that order, and the loop below
                        ' reads them back by index.
                        xStore.Add(StrConv(xDevRow.Item(10), VbStrConv.ProperCase).ToString & "|" & StrConv(xNames, VbStrConv.ProperCase).ToString & "|" & xDevRow.Item(12) & "|" & xDevRow.Item(13) & _
                                        "|" & xPresRow.Item(0) & "|" & xNewDOB & "|" & xDevRow.Item(16))
                    Else
                        xStore.Add(StrConv(xDevRow.Item(10), VbStrConv.ProperCase).ToString & "|" & StrConv(xNames, VbStrConv.ProperCase).ToString & "|" & xDevRow.Item(12) & "|" & xDevRow.Item(13) & _
                                       "|" & xPresRow.Item(0) & "|" & xNewDOB & "|" & xDevRow.Item(16))
                    End If
                End If
            Next
        End If
        Dim xSelectXec As String
        xSelectXec = "Select * from tblMemDetails"
        Dim daRaw As New SqlDataAdapter(xSelectXec, xConClaims)
        daRaw.Fill(ds, "RawDependants")


        Dim pk(1) As DataColumn
        pk(0) = ds.Tables("RawDependants").Columns("id")
        ds.Tables("RawDependants").PrimaryKey = pk
        Dim xFind As String
        row = 0
        For row = 0 To xStore.Count - 1
            Dim xtype As String = xStore(row).ToString
            Dim xtypeArray() As String = xtype.Split("|")
            xFind = "id = " & xtypeArray(4)
            ' Finds the stored row by the id at index 4 of the entry.
            Dim xRowPoint As DataRow = ds.Tables("RawDependants").Rows.Find(xtypeArray(4))
            xRowPoint.Item("tSurname") = StrConv(xtypeArray(0), VbStrConv.ProperCase)
            xRowPoint.Item("tNames") = Trim(StrConv(xtypeArray(1), VbStrConv.ProperCase))
            xRowPoint.Item("tInitials") = xtypeArray(2)
            xRowPoint.Item("tIDNo") = xtypeArray(3)
            xRowPoint.Item("tLogDate") = DateAndTime.Now
            xRowPoint.Item("dDOB") = xtypeArray(5)
            Dim xName As String = "Unknown"
            If xtypeArray(6) = "H" Then xName = "Main"
            If xtypeArray(6) = "S" Then xName = "Spouse"
            If xtypeArray(6) = "D" Then xName = "Dependant"
            xRowPoint.Item("tMemtype") = xName
            xRowPoint.Item("tLogUser") = My.User.Name
        Next
        ' A failed save adds the abort entry but, unlike the earlier steps, does not clear
        ' xMemberLoadContinue, which no step after this one reads.
        Try
            Dim xCB1 As New SqlCommandBuilder(daRaw)
            daRaw.Update(ds, "RawDependants")
        Catch ex As Exception
            ' The abort is reported in the mail in place of the count of changes.
            xDic.Add("Program Aborted|" & 5)
            Exit Sub
        End Try

        If Auto Then
            Console.WriteLine("Dependant detail changes " & xStore.Count)
            xDic.Add("DependantDetailChanges|" & xStore.Count)
        End If

        ds.Dispose()
    End Sub

    ''' <summary>
    ''' Extracts every entry of xReadDir &amp; xFile into xStoreDir with Ionic.Zip, overwriting
    ''' existing files, so both directory strings must end with a separator. Only ZipException is
    ''' caught: it shows a message and sets IsUnzipped to False, and any other exception type
    ''' propagates to the caller.
    ''' </summary>
    Shared Sub UnzipFiles(ByVal xFile As String, ByVal xStoreDir As String, ByVal xReadDir As String)
        Try
            Using zip As ZipFile = ZipFile.Read(xReadDir & xFile)
                Dim e As ZipEntry
                For Each e In zip
                    e.Extract(xStoreDir, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
            IsUnzipped = True
        Catch ZipException As ZipException
            MsgBox(ZipException.Message)
            IsUnzipped = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns 'memberNumber|schemeId' of the first current tblMemScheme row for the pair, or an
    ''' empty string if there is none; the caller checks only for empty. The member number is quoted
    ''' as text in the query, the scheme id is not.
    ''' </summary>
    Private Shared Function FindMemberScheme(ByVal xMemberNo As Integer, ByVal xSchemeID As Integer) As String
        Dim ds As New DataSet
        Dim xDataAdapter As SqlDataAdapter
        Dim xBuilder As SqlCommandBuilder
        Dim xString As String
        Dim xID As String = "'X'"

        xString = "Select tMemNumber, FK_SchemeID from tblMemScheme where tMemNumber = '" & xMemberNo & "' and tStatus='Cur' and FK_SchemeID = " & xSchemeID
        xDataAdapter = New SqlDataAdapter(xString, xConClaims)
        xBuilder = New SqlCommandBuilder(xDataAdapter)
        xDataAdapter.Fill(ds)

        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0).Item("tMemNumber") & "|" & ds.Tables(0).Rows(0).Item("FK_SchemeID")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the id of the first current scheme row for the member number and scheme, or 0. Both
    ''' parameters are Integer, so text passed by a caller is converted first, and a non-numeric
    ''' value throws before the query runs.
    ''' </summary>
    Private Shared Function FindMemberID(ByVal xMemberNo As Integer, ByVal xSchemeID As Integer) As Integer
        Dim ds As New DataSet
        Dim xDataAdapter As SqlDataAdapter
        Dim xBuilder As SqlCommandBuilder
        Dim xString As String
        Dim xID As String = "'X'"

        xString = "Select id from tblMemScheme where tMemNumber = '" & xMemberNo & "' and tStatus='Cur' and FK_SchemeID = " & xSchemeID
        xDataAdapter = New SqlDataAdapter(xString, xConClaims)
        xBuilder = New SqlCommandBuilder(xDataAdapter)
        xDataAdapter.Fill(ds)
        xConClaims.Close()
        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0).Item("id")
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the id of the first tblMemDetails row with that member id and dependant number,
    ''' whatever its status, so Left rows are found too; returns 0 if there is no such row.
    ''' </summary>
    Private Shared Function FindDependantID(ByVal xMemberID As Integer, ByVal xDepNo As String) As Integer
        Dim ds As New DataSet
        Dim xDataAdapter As SqlDataAdapter
        Dim xBuilder As SqlCommandBuilder
        Dim xString As String
        Dim xID As String = "'X'"

        xString = "Select id from tblMemDetails where FK_MemberID = '" & xMemberID & "' and nDepId = @DepNo"
        xDataAdapter = New SqlDataAdapter(xString, xConClaims)
        xDataAdapter.SelectCommand.Parameters.AddWithValue("@DepNo", If(xDepNo, String.Empty))
        xBuilder = New SqlCommandBuilder(xDataAdapter)
        xDataAdapter.Fill(ds)
        xConClaims.Close()
        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0).Item("id")
        Else
            Return 0
        End If
    End Function
End Class
