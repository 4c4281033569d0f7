Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports System.Net.Mail
Imports Ionic.Zip
''' <summary>
''' Imports zipped, pipe-delimited BHF text files from a configured folder into SQL Server and mails
''' a report. ImportBHF loads folder and mail settings into dsLogon through GetLogonDetails. For
''' each archive it extracts the text file, stages it into tmpBHF with UploadDBwithBHF, then posts
''' the staged records with PostDB, which inserts new practitioners through AddNewHCP or applies
''' field-level updates driven by a change-code string and tblMapping. LogFolder, dsLogon and
''' AddedPractices are shared state filled during ImportBHF and read by logging, SendErrMail and the
''' final report, so GetLogonDetails must run before any of them. Processed archives end up in the
''' backup folder and their extracted text is deleted.
''' </summary>
Public Class BHFimport
    ''' <summary>
    ''' Folder passed to every MemberImport.DoLogFileEntry call. ImportBHF sets it from the settings
    ''' row before any logging, so calling the other methods on their own logs with whatever value
    ''' it last held.
    ''' </summary>
    Public Shared LogFolder As String

#Region "Declarations"
    'this is for updating tables
    Private Const q As String = "'"
    'this is for updating tables

#End Region
    ''' <summary>
    ''' ImportBHF sets this connection string. SendErrMail and the report step read it to look up
    ''' mail parameters and may rewrite its server placeholder in place, so the change persists for
    ''' later calls.
    ''' </summary>
    Public Shared xConEDI As New SqlConnection
    ''' <summary>
    ''' Receives the claims connection string from ImportBHF; no method here opens it.
    ''' </summary>
    Public Shared xConClaims As New SqlConnection
#Region "Variables and Conection String"

    ''' <summary>
    ''' Holds the FTPDetails table filled by GetLogonDetails. Every reader uses only row 0, for
    ''' folders, the email flag and addresses, so at least one matching settings row must exist.
    ''' </summary>
    Public Shared dsLogon As New DataSet
    ''' <summary>
    ''' Gets a group/practice label for each HCP that AddNewHCP inserts successfully. It is cleared
    ''' at the start of each import and listed in the report email.
    ''' </summary>
    Public Shared AddedPractices As New ArrayList


#End Region
    Public Shared Sub ImportBHF(ByVal strConEDI As String, ByVal strConClaims As String, ByVal xBHFType As String, Optional ByVal Auto As Boolean = False)
        xConEDI.ConnectionString = strConEDI
        xConClaims.ConnectionString = strConClaims
        AddedPractices.Clear()
        ' Must run before any dsLogon read, because it clears and refills the FTPDetails table for
        ' this import type.
        GetLogonDetails(xBHFType)
        Dim xDirectory As New System.IO.DirectoryInfo(dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString)
        LogFolder = dsLogon.Tables("FTPDetails").Rows(0).Item("LogFolder").ToString
        Dim xImportCount As Integer
        ' This first pass only counts archives, so an empty folder is logged and mailed before
        ' anything else happens. The extension test ignores case.
        For Each xFileFound As FileInfo In xDirectory.GetFiles
            If xFileFound.Extension.ToUpper = ".ZIP" Then
                xImportCount += 1
            End If
        Next
        If xImportCount = 0 Then
            MemberImport.DoLogFileEntry("No BHF import files were found " & Date.Now.ToString("u"), xBHFType, LogFolder)
            SendErrMail("No BHF import files were found ", xBHFType & " Import", xBHFType)
            Exit Sub
        End If
        Dim xFilesImported As New ArrayList
        For Each xFileFound As FileInfo In xDirectory.GetFiles
            If xFileFound.Extension.ToUpper = ".ZIP" Then
                ' Extracts into SaveFolder plus Extracted\, overwriting earlier copies. SaveFolder
                ' and BackupFolder are joined to file names directly, so both must end with a path
                ' separator.
                UnzipFiles(xFileFound.Name, dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString & "Extracted\", dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString)
                MemberImport.DoLogFileEntry("Import of file " & xFileFound.Name & " started at " & Date.Now.ToString("u"), xBHFType, LogFolder)
                Dim xFileName As String = xFileFound.Name.ToUpper
                ' Only archives whose names start with TX are imported. Their text file name swaps
                ' TX for 20 and ZIP for txt, so TXABC.ZIP becomes 20ABC.txt in the Extracted
                ' folder.
                If xFileName.StartsWith("TX") Then
                    xFileName = "20" & xFileName.Substring(2, xFileName.Length - 2)
                    xFileName = dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString & "Extracted\" & xFileName.Replace("ZIP", "txt")
                    xFilesImported.Add(xFileName)
                Else
                    ' Any other archive is moved to the backup folder unprocessed, and its
                    ' extracted text, named by the ZIP-to-txt swap, is deleted. Clearing xFileName
                    ' skips the import block below.
                    xFileName = dsLogon.Tables("FTPDetails").Rows(0).Item("SaveFolder").ToString & "Extracted\" & xFileFound.Name.ToUpper.Replace("ZIP", "txt")
                    xFileFound.MoveTo(dsLogon.Tables("FTPDetails").Rows(0).Item("BackupFolder").ToString & xFileFound.Name)
                    If File.Exists(xFileName) Then
                        File.Delete(xFileName)
                    End If
                    xFileName = String.Empty
                End If
                If Not String.IsNullOrEmpty(xFileName) Then
                    ' Staging must finish before posting, because PostDB works on the records
                    ' UploadDBwithBHF has just loaded. A failure in either step is mailed, and the
                    ' loop moves on to clean up and take the next archive.
                    Try
                        UploadDBwithBHF(xFileName, xBHFType)
                        MemberImport.DoLogFileEntry("Import of file " & xFileFound.Name & " completed at " & Date.Now.ToString("u"), xBHFType, LogFolder)
                        PostDB(xFileFound.Name, xBHFType)
                        MemberImport.DoLogFileEntry("Database posted " & xFileFound.Name, xBHFType, LogFolder)
                    Catch x As Exception
                        SendErrMail(x.Message.ToString, "BHF Import Failed", xBHFType)
                    End Try
                    Try
                        ' MoveTo fails when the destination exists, so an archive whose name is
                        ' already in the backup folder is deleted instead. The extracted text is
                        ' removed afterwards. Errors here are ignored so that one locked file does
                        ' not stop the loop.
                        If File.Exists(dsLogon.Tables("FTPDetails").Rows(0).Item("BackupFolder").ToString & xFileFound.Name) Then
                            xFileFound.Delete()
                        Else
                            xFileFound.MoveTo(dsLogon.Tables("FTPDetails").Rows(0).Item("BackupFolder").ToString & xFileFound.Name)
                        End If
                        If File.Exists(xFileName) Then
                            File.Delete(xFileName)
                        End If
                    Catch x As Exception

                    End Try
                End If
            End If
        Next
        ' The report is sent only for automatic runs with the Email setting switched on.
        If dsLogon.Tables("FTPDetails").Rows(0).Item("Email") = True And Auto = True Then


            Try
                'We start with the built email
                TestEmailVariable.xBody = "The following file/s were imported and the practice tables were updated as following : - " & vbCrLf & vbCrLf


                ' Lists the full path of each extracted text file that was queued for import.
                For x As Integer = 0 To xFilesImported.Count - 1
                    TestEmailVariable.xBody &= xFilesImported(x).ToString & vbCrLf
                Next

                TestEmailVariable.xBody &= vbCrLf
                If AddedPractices.Count > 0 Then
                    TestEmailVariable.xBody &= "The following practice/s were added to the master files " & vbCrLf
                End If
                For xPracs As Integer = 0 To AddedPractices.Count - 1
                    TestEmailVariable.xBody &= AddedPractices(xPracs).ToString & vbCrLf
                Next

                Dim xmailParams As New ArrayList
                Dim xGetMailSender As String = "ServerMail"
                ' On either of two named machines a different mail sender key is used. The
                ' DATABASESERVER placeholder in the EDI connection string is replaced by that
                ' machine's server name before the mail parameters are read.
                If My.Computer.Name.ToUpper = "TELDERIXSERVER" Or My.Computer.Name.ToUpper = "DALDANIA-VAIO" Then
                    xGetMailSender = "HBDTelkom"
                    Dim xConEdic As String = xConEDI.ConnectionString
                    If My.Computer.Name.ToUpper = "TELDERIXSERVER" Then
                        xConEdic = xConEdic.Replace("DATABASESERVER", "TelderixServer")
                    Else
                        xConEdic = xConEdic.Replace("DATABASESERVER", "Daldania-VAIO")
                    End If
                    xConEDI.ConnectionString = xConEdic
                End If
                ' GetMailParameters returns an ArrayList that is read by position; items 0, 2 and
                ' 3 go to SendAuthMail with the addresses from the settings row. The body travels
                ' through TestEmailVariable.xBody rather than as an argument.
                xmailParams = Mailer.GetMailParameters(xGetMailSender, xConEDI.ConnectionString)
                TestEmailVariable.xBody &= vbCrLf & vbCrLf & "Regards" & vbCrLf & "Fenritro EDI Team"
                Mailer.SendAuthMail(xmailParams(0), xmailParams(2), xmailParams(3), dsLogon.Tables("FTPDetails").Rows(0).Item("emailTo").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("emailFrom").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("emailCC").ToString, "edi.team@mailservice.example", xBHFType & " Import Report", String.Empty)
            Catch x As Exception
                ' A mail failure after the import only shows a message box; the imported data
                ' stays in place.
                MsgBox("Update done but error in sending the confirmation member mail due to " & vbCrLf & x.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads the tblFTPDetails rows that match the import type and the system name into dsLogon as
    ''' FTPDetails. The system name defaults to DATABASESERVER and changes on named machines, where
    ''' the server placeholder in the IToothEDI setting is also replaced.
    ''' </summary>
    Public Shared Sub GetLogonDetails(ByVal xFTPType As String)
        Try
            Dim strSQL As String
            Dim daLogon As SqlDataAdapter
            Dim cnLogon As SqlConnection
            Dim xConDBIToothEDI As String = "DATABASESERVER"
            Dim xConstr As String = My.Settings.IToothEDI
            If My.Computer.Name.ToString = "TELDERIXSERVER" Then
                xConDBIToothEDI = "TelderixServer"
                xConstr = xConstr.Replace("DATABASESERVER", "TelderixServer")
            End If
            If My.Computer.Name.ToString = "Daldania-Vaio" Then
                xConDBIToothEDI = "Daldania-Vaio"
                xConstr = xConstr.Replace("DATABASESERVER", "TelderixServer")
            End If
            strSQL = "Select * from tblFTPDEtails where Type = @Type AND System = @System"

            cnLogon = New SqlConnection(xConstr)
            daLogon = New SqlDataAdapter(strSQL, cnLogon)
            ' Both values are passed as parameters, and a Nothing type is sent as an empty string.
            daLogon.SelectCommand.Parameters.AddWithValue("@Type", If(xFTPType, String.Empty))
            daLogon.SelectCommand.Parameters.AddWithValue("@System", xConDBIToothEDI)
            ' Fill appends to an existing table, so the tables are cleared first to keep rows from
            ' an earlier type out of FTPDetails.
            dsLogon.Tables.Clear()
            daLogon.Fill(dsLogon, "FTPDetails")

        Catch x As Exception
            ' Errors are shown in a message box and not rethrown, so the caller continues.
            MsgBox("Error in getting the logon details for " & xConEDI.ConnectionString & vbCrLf & vbCrLf & x.Message.ToString)

        End Try
    End Sub
#Region "Unzip"

    ''' <summary>
    ''' Opens xReadDir joined with xFile and extracts every entry into xStoreDir, overwriting
    ''' existing files. A ZipException is shown in a message box and swallowed, so the caller
    ''' continues with its next step; other exceptions propagate.
    ''' </summary>
    Public Shared Sub UnzipFiles(ByVal xFile As String, ByVal xStoreDir As String, ByVal xReadDir As String)
        Try
            Using zip As ZipFile = ZipFile.Read(xReadDir & xFile)
                Dim e As ZipEntry
                For Each e In zip
                    e.Extract(xStoreDir, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

        Catch x As ZipException
            MsgBox(x.Message)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Applies the staged records in lstBHF to tblMHCP and tblAddress. Each row's action comes from
    ''' its Active_Flag, Last_Action and Prev_Status characters plus DB_ID. Inserts go to AddNewHCP,
    ''' and updates are built here column by column from tblMapping. xFileName and xBHFType are used
    ''' only for audit text and logging.
    ''' </summary>
    Public Shared Sub PostDB(ByVal xFileName As String, ByVal xBHFType As String)
        Dim dsBHFDetails As New DataSet
        Dim strSQL As String = "Select * from lstBHF"

        Dim daBHF As SqlDataAdapter
        Dim daMapping As SqlDataAdapter
        Dim cn As SqlConnection
        Dim xConDbI As String = "DATABASESERVER"
        Dim xCon As String = My.Settings.db_iTooth_Prod
        If My.Computer.Name.ToString = "TELDERIXSERVER" Then
            xConDbI = "TelderixServer"
            xCon = xCon.Replace("DATABASESERVER", "TelderixServer")
        End If
        If My.Computer.Name.ToString = "Daldania-Vaio" Then
            xConDbI = "Daldania-Vaio"
            xCon = xCon.Replace("DATABASESERVER", "TelderixServer")
        End If
        cn = New SqlConnection(xCon)
        daBHF = New SqlDataAdapter(strSQL, cn)
        ' Both Fill calls open and close the connection themselves; the explicit Open below is for
        ' the update commands.
        daBHF.Fill(dsBHFDetails, "BHF")
        strSQL = "Select * from tblMapping"
        daMapping = New SqlDataAdapter(strSQL, cn)
        ' This is loaded as the second table, so the code below reads it as Tables(1).
        daMapping.Fill(dsBHFDetails, "Mappng")
        cn.Open()
        Dim xRecCount As Integer = dsBHFDetails.Tables("BHF").Rows.Count
        Dim xInserts As Integer
        Dim xUpdates As Integer
        For x As Integer = 0 To xRecCount - 1
            Dim xUpdateRec As String = "Set "
            Dim xOUpdateRec As String = "Set "
            Dim xChgCodes As String = dsBHFDetails.Tables("BHF").Rows(x).Item("Change_Code(Revised)")
            Dim xBHFDB_Id As Integer = dsBHFDetails.Tables("BHF").Rows(x).Item("DB_ID")
            ' Joins three one-character fields, so flag A, action U and a blank previous status
            ' give "AU ". Any combination not handled below keeps its raw text and matches neither
            ' case, so the row is skipped.
            Dim xINtAction As String = dsBHFDetails.Tables("BHF").Rows(x).Item("Active_Flag") & dsBHFDetails.Tables("BHF").Rows(x).Item("Last_Action") & dsBHFDetails.Tables("BHF").Rows(x).Item("Prev_Status")
            If xINtAction = "AA " Then xINtAction = "Insert"
            ' AU and AUD become inserts when DB_ID is 0 and updates otherwise. AA is always an
            ' insert and DDA always an update.
            If xINtAction = "AU " And xBHFDB_Id = 0 Then xINtAction = "Insert"
            If xINtAction = "AU " And xBHFDB_Id <> 0 Then xINtAction = "Update"
            If xINtAction = "AUD" And xBHFDB_Id = 0 Then xINtAction = "Insert"
            If xINtAction = "AUD" And xBHFDB_Id <> 0 Then xINtAction = "Update"
            If xINtAction = "DDA" Then xINtAction = "Update"
            Select Case xINtAction
                Case "Insert"
                    AddNewHCP(dsBHFDetails.Tables("BHF").Rows(x), xFileName, xBHFType)
                    xInserts += 1
                Case "Update"
                    xUpdates += 1
                    Dim xChanges As New Dictionary(Of Integer, String)
                    ' Each position in the change-code string that holds 1 marks a changed column:
                    ' position i takes column i of the row, keyed as i+1. For 0101 the keys are 2
                    ' and 4, holding the values of columns 1 and 3.
                    For iChg As Integer = 0 To xChgCodes.Length - 1
                        If xChgCodes.Substring(iChg, 1) = "1" Then
                            xChanges.Add(iChg + 1, dsBHFDetails.Tables("BHF").Rows(x).Item(iChg))
                        End If
                    Next
                    If xChanges IsNot Nothing Then
                        Dim cmd As New SqlCommand()
                        cmd.Connection = cn
                        Dim cmd2 As New SqlCommand()
                        cmd2.Connection = cn
                        For Each item As KeyValuePair(Of Integer, String) In xChanges
                            'We must get the DB field name from the BHF field Code 
                            Dim strFilter As String = "intBHFSeqNO = '" & item.Key & "'"
                            ' Finds the mapping row for the sequence number; its column 1 names
                            ' the target table and column 2 the target field. Codes without a
                            ' mapping are ignored.
                            Dim dRows() As DataRow = dsBHFDetails.Tables(1).Select(strFilter, "", DataViewRowState.OriginalRows)
                            If dRows.Length > 0 Then
                                Dim xTable As String
                                xTable = dRows(0)(1).ToString
                                Select Case xTable
                                    Case "tblMHCP"
                                        Dim xFieldType As String = "String"
                                        ' The field name's prefix picks the type: d for dates, bln
                                        ' for flags, and anything else is treated as a string.
                                        If dRows(0)(2).ToString.StartsWith("d") Then xFieldType = "Date"
                                        If dRows(0)(2).ToString.StartsWith("bln") Then xFieldType = "bln"

                                        Select Case xFieldType
                                            Case "String"
                                                ' Parameter names follow the parameter count, so the
                                                ' first value is @p0 and the next @p1. Flag values
                                                ' are written into the SQL as 0 or 1 and add no
                                                ' parameter.
                                                Dim xParm As String = "@p" & cmd.Parameters.Count
                                                xUpdateRec &= dRows(0)(2).ToString & " = " & xParm & ", "
                                                cmd.Parameters.AddWithValue(xParm, If(item.Value, String.Empty))
                                            Case "bln"
                                                Dim xBln As Integer
                                                ' Only the text 0 gives 0; any other value gives 1.
                                                If item.Value = "0" Then
                                                    xBln = 0
                                                Else
                                                    xBln = 1
                                                End If
                                                xUpdateRec &= dRows(0)(2).ToString & " = " & xBln & ", "

                                            Case "Date"
                                                ' Dates arrive as yyyyMMdd and are rewritten as
                                                ' yyyy-MM-dd. Empty or invalid values leave the
                                                ' field out of the update.
                                                If Len(item.Value) > 0 Then
                                                    Dim xDate As String = item.Value
                                                    Dim xNewDate As String = xDate.Substring(0, 4) & "-" & xDate.Substring(4, 2) & "-" & xDate.Substring(6, 2)
                                                    If IsDate(xNewDate) Then
                                                        Dim xDateParm As String = "@p" & cmd.Parameters.Count
                                                        xUpdateRec &= dRows(0)(2).ToString & " = " & xDateParm & ", "
                                                        cmd.Parameters.AddWithValue(xDateParm, xNewDate)
                                                    End If
                                                End If

                                        End Select


                                    Case "tblAddress"
                                        ' Address fields go to a second command with @a names, so
                                        ' they can run as a separate update once the address id is
                                        ' known.
                                        Dim xAddrParm As String = "@a" & cmd2.Parameters.Count
                                        xOUpdateRec &= dRows(0)(2).ToString & " = " & xAddrParm & ", "
                                        cmd2.Parameters.AddWithValue(xAddrParm, If(item.Value, String.Empty))

                                End Select

                            End If

                        Next
                        Try
                            ' tLUPUser and tLUPDate are always set, so the Set clause is never
                            ' empty. The date is the first ten characters of the universal
                            ' sortable format, which is yyyy-MM-dd.
                            xUpdateRec &= "tLUPUser = @tLUPUser, tLUPDate = '" & Date.Now.ToString("u").Substring(0, 10) & "'"
                            cmd.Parameters.AddWithValue("@tLUPUser", xBHFType & xFileName)
                            xUpdateRec &= " Where intBHFID = " & xBHFDB_Id
                            ' The batch updates tblMHCP by BHF id and then selects its
                            ' FK_AddressID, which ExecuteScalar returns as the address row to
                            ' update.
                            xUpdateRec = "Update tblMHCP " & xUpdateRec & "Select FK_AddressID from tblMHCP where intBHFid = " & xBHFDB_Id
                            cmd.CommandText = xUpdateRec
                            Dim xAddressId As Integer = cmd.ExecuteScalar
                            ' A length above 4 means something was appended after the initial "Set
                            ' ". The trailing comma is then closed off by the tType assignment.
                            If Len(xOUpdateRec) > 4 Then
                                xOUpdateRec = "Update tblAddress " & xOUpdateRec & " tType = 'HCP' where id = " & xAddressId
                                cmd2.CommandText = xOUpdateRec
                                cmd2.ExecuteNonQuery()
                            End If


                        Catch ex As Exception
                            ' A failed update is logged, and the loop continues with the next
                            ' record.
                            MemberImport.DoLogFileEntry("Record update general Exccception File " & xFileName & vbCrLf & ex.Message, xBHFType, LogFolder)
                        End Try
                    End If

            End Select
        Next
        cn.Close()
        dsBHFDetails.Dispose()
        ' The totals count every row sent to insert or update, whether or not its database call
        ' succeeded.
        MemberImport.DoLogFileEntry(xUpdates & " records updated and " & xInserts & " records added", xBHFType, LogFolder)
    End Sub
    ''' <summary>
    ''' Inserts one staged record as a new tblAddress row and a tblMHCP row that points to it. The
    ''' id = -1 queries return no rows but give DataTables with the real column layouts. These are
    ''' filled, then read back by ordinal into parameterized INSERTs, so each table's column order
    ''' must match its insert column list.
    ''' </summary>
    Public Shared Sub AddNewHCP(ByVal xDataRow As DataRow, ByVal xFileName As String, ByVal xBHFType As String)
        Dim dsAdd As New DataSet
        Dim strSQL As String = "Select * from tblMHCP where id = -1"
        Dim daAdd As SqlDataAdapter
        Dim daAddress As SqlDataAdapter
        Dim cnBHF As SqlConnection
        Dim xConDbI As String = "DATABASESERVER"
        Dim xCon As String = My.Settings.db_iTooth_Prod
        If My.Computer.Name.ToString = "TELDERIXSERVER" Then
            xConDbI = "TelderixServer"
            xCon = xCon.Replace("DATABASESERVER", "TelderixServer")
        End If
        If My.Computer.Name.ToString = "Daldania-Vaio" Then
            xConDbI = "Daldania-Vaio"
            xCon = xCon.Replace("DATABASESERVER", "TelderixServer")
        End If
        cnBHF = New SqlConnection(xCon)
        daAdd = New SqlDataAdapter(strSQL, cnBHF)
        daAdd.Fill(dsAdd, "tblMHCP")
        strSQL = "select * from tblAddress where id = -1"
        daAddress = New SqlDataAdapter(strSQL, cnBHF)
        daAddress.Fill(dsAdd, "tblAddress")
        Dim xRecord As Integer
        Dim xSQl As String = String.Empty
        Dim xAddress As String = String.Empty
        Try
            Dim StrDateRegistration As String
            Dim strDateDispensing As String = String.Empty
            Dim Dispensing As String
            Dim strRegEffDate As String
            Dim strLastUpdateDate As String
            Dim dr As DataRow = dsAdd.Tables("tblMHCP").NewRow()
            Dim drAddress As DataRow = dsAdd.Tables("tblAddress").NewRow
            drAddress("tType") = "HCP"
            drAddress("tPhAd1") = xDataRow.Item("Phys_Addr1")
            drAddress("tPhAd2") = xDataRow.Item("Phys_Addr2")
            drAddress("tPHAd3") = xDataRow.Item("Phys_Addr3")
            drAddress("tPHAd4") = xDataRow.Item("Phys_Town")
            drAddress("tPhyProvince") = xDataRow.Item("Physical_Province_Code")
            drAddress("tPhPosCode") = ""
            drAddress("tPosAd1") = xDataRow.Item("Post_Addr1")
            drAddress("tPosAd2") = xDataRow.Item("Post_Addr2")
            drAddress("tPosAd3") = xDataRow.Item("Post_Addr3")
            drAddress("tPosAd4") = xDataRow.Item("Post_Town")
            drAddress("tPosCode") = xDataRow.Item("Post_Code")
            drAddress("tTelNo") = xDataRow.Item("Tel_No")
            drAddress("tFaxNo") = xDataRow.Item("Fax_Number")
            drAddress("tCelNo") = ""
            drAddress("tEmail") = xDataRow.Item("E_Mail_Adr")
            drAddress("tEMGTelNo") = xDataRow.Item("Emergency_Tel_No")
            drAddress("tPosCountry") = xDataRow.Item("Pos_CountryCode")
            drAddress("tPosProvince") = xDataRow.Item("Postal_Province_Code")
            drAddress("tPhyCountry") = xDataRow.Item("Phys_countryCode")
            drAddress("tPhyProvince") = xDataRow.Item("Physical_Province_Code")
            dsAdd.Tables("tblAddress").Rows.Add(drAddress)
            ' Starts at 1 to skip column 0. Nulls become empty strings so that ToString below
            ' yields text, and apostrophes are then replaced by spaces.
            For i As Integer = 1 To drAddress.ItemArray.Length - 1
                If IsDBNull(drAddress(i)) Then
                    drAddress(i) = ""
                End If
            Next
            For ix As Integer = 1 To drAddress.ItemArray.Length - 1
                If drAddress(ix).ToString.Contains("'") Then
                    drAddress(ix) = drAddress(ix).ToString.Replace("'", " ")
                End If
            Next

            cnBHF.Open()
            Dim cmdAddress As New SqlCommand()
            cmdAddress.Connection = cnBHF
            ' The 20 values become @v0 to @v19 in column order, and the trailing SELECT @@identity
            ' returns the new address id.
            xAddress = "INSERT INTO [db_ITooth_Prod].[dbo].[tblAddress] ([tType],[tPhAd1],[tPhAd2],[tPhAd3],[tPhAd4],[tPhPosCode],[tPosAd1],[tPosAd2],[tPosAd3],[tPosAd4],[tPosCode],[tTelNo], [tFaxNo],[tCelNo],[tEmail],[tEMGTelNo],[tPosCountry],[tPosProvince],[tPhyCountry],[tPhyProvince]) VALUES(" & AddInsertValues(cmdAddress, drAddress(1).ToString, drAddress(2).ToString, drAddress(3).ToString, drAddress(4).ToString, drAddress(5).ToString, drAddress(6).ToString, drAddress(7).ToString, drAddress(8).ToString, drAddress(9).ToString, drAddress(10).ToString, drAddress(11).ToString, drAddress(12).ToString, drAddress(13).ToString, drAddress(14).ToString, drAddress(15).ToString, drAddress(16).ToString, drAddress(17).ToString, drAddress(18).ToString, drAddress(19).ToString, drAddress(20).ToString) & ")" & " Select @@identity from tblAddress"

            cmdAddress.CommandText = xAddress
            Dim xAddResult As Integer = cmdAddress.ExecuteScalar
            ' The new address id links the practitioner row to the address just inserted.
            dr("FK_AddressID") = xAddResult
            dr("nGrpPracNo") = xDataRow.Item("Practice_No")
            dr("tCountry") = xDataRow.Item("Partner_No")
            dr("nPartnerNo") = xDataRow.Item("Partner_No")
            dr("nPracNo") = xDataRow.Item("Personal_PracticeNo")
            dr("tStatus") = xDataRow.Item("Active_Flag")
            dr("nSAMDONo") = xDataRow.Item("Council_No")
            dr("fk_Values_Dicipline") = CInt(xDataRow.Item("Provider_Dicipline"))
            dr("tTitle") = xDataRow.Item("Title")
            dr("tInitials") = xDataRow.Item("Initials")
            dr("tPracticeName") = xDataRow.Item("Practice_Name")
            dr("tSurname") = xDataRow.Item("Surname")
            dr("tLanguage") = ""
            dr("tID") = xDataRow.Item("ID_No")
            dr("tIDType") = xDataRow.Item("Number_Type")
            dr("tCountry") = xDataRow.Item("Reg_Country_code")
            dr("tProvince") = xDataRow.Item("Physical_Province_Code")
            dr("tPlanCode") = ""
            dr("tPayMethod") = xDataRow.Item("Pay_Method")
            dr("tBank") = xDataRow.Item("Bank_Code")
            dr("tBnkBranch") = xDataRow.Item("Bank_Branch")
            dr("tBnkBranchCode") = xDataRow.Item("Bank_Branch_code")
            dr("tBnkAccNo") = xDataRow.Item("Bank_Account_No")
            dr("tBnkAccType") = xDataRow.Item("Account_Type")
            ' Registration_Date, Date_Effective and Last_Update must hold at least eight
            ' characters in yyyyMMdd form. Otherwise Substring throws, and the outer handler logs
            ' the record.
            StrDateRegistration = xDataRow.Item("Registration_Date")
            StrDateRegistration = StrDateRegistration.Substring(0, 4) & "-" & StrDateRegistration.Substring(4, 2) & "-" & StrDateRegistration.Substring(6, 2)
            dr("dRegStartDate") = StrDateRegistration
            dr("tLUPUser") = "BHFAdd_" & xFileName
            dr("tLUPDate") = Date.Now.ToString("u").Substring(0, 10)
            dr("tVATNo") = xDataRow.Item("VAT_No")
            dr("tGrpPracDicipline") = CInt(xDataRow.Item("Practice_Dicipline"))
            dr("tGrpPracSubDicipline") = CInt(xDataRow.Item("Practice_Sub_Dicipline"))
            dr("tPracSubDicipline") = CInt(xDataRow.Item("Provider_Sub_Dicipline"))
            dr("tPracType") = xDataRow.Item("Practice_Type")
            dr("nNumPartners") = xDataRow.Item("Num_Partners")
            dr("tFirstName") = xDataRow.Item("First_Name")
            ' An Inc_Co of 0 gives False; any other value gives True.
            If xDataRow.Item("Inc_Co") = 0 Then
                dr("blnIsCo") = False
            Else
                dr("blnIsCo") = True
            End If
            dr("tTradingName") = xDataRow.Item("Trading Name")
            dr("tCoREgNo") = xDataRow.Item("Co_REg_No")
            dr("blnDispensing") = CInt(xDataRow.Item("Dispensing"))

            strDateDispensing = xDataRow.Item("Dispensing Date")
            Dispensing = String.Empty
            ' The dispensing date is optional. When it is empty, Dispensing stays an empty string
            ' and is passed to the insert as is.
            If Len(xDataRow.Item("Dispensing Date").ToString) > 0 Then
                Dispensing = strDateDispensing.Substring(0, 4) & "-" & strDateDispensing.Substring(4, 2) & "-" & strDateDispensing.Substring(6, 2)
                dr("dteDispensing") = Dispensing
            End If
            strRegEffDate = xDataRow.Item("Date_Effective")
            strRegEffDate = strRegEffDate.Substring(0, 4) & "-" & strRegEffDate.Substring(4, 2) & "-" & strRegEffDate.Substring(6, 2)
            dr("dteREgEffDate") = strRegEffDate
            strDateDispensing = xDataRow.Item("Last_Update")
            strLastUpdateDate = strDateDispensing.Substring(0, 4) & "-" & strDateDispensing.Substring(4, 2) & "-" & strDateDispensing.Substring(6, 2)
            dr("dteLastUpdate") = strLastUpdateDate
            dr("txtLastAction") = xDataRow.Item("Last_Action")
            dr("txtEDIVAN") = xDataRow.Item("EDI_VAN")
            dr("blnEDI") = CInt(xDataRow.Item("EDI_User"))
            dr("intBHFID") = xDataRow.Item("DB_Id")
            dr("tPrevStatus") = xDataRow.Item("Prev_Status")
            dsAdd.Tables("tblMHCP").Rows.Add(dr)

            Dim cmdAdd As New SqlCommand()
            cmdAdd.Connection = cnBHF
            ' Values are taken from dr by ordinal, except at the date positions, which use the
            ' reformatted strings and today's date.
            xSQl = "INSERT INTO [db_ITooth_Prod].[dbo].[tblMHCP] ([nGrpPracNo],[nPracNo],[nPartnerNo],[nSAMDONo],[fk_Values_Dicipline],[tTitle],[tInitials],[tPracticeName],[tSurname],[tLanguage], [tID],[tIDType],[tCountry],[tProvince],[tPlanCode],[tPayMethod], [tBank],[tBnkAccName],[tBnkBranch],[tBnkBranchCode], [tBnkAccNo] ,[tBnkAccType] ,[dRegStartDate],dRegEndDate,dSusStartDate, dSusEndDate, [tStatus],[tLUPUser], [tLUPDate],[FK_AddressID],[tVATNo],[tGrpPracDicipline], [tGrpPracSubDicipline], [tPracSubDicipline],[tPracType],[nNumPartners],[tFirstName],[blnIsCo],[tTradingName],[tCoRegNo],[blnDispensing],[dteDispensing],[dteRegEffDate],[dteLastUpdate],[txtLastAction],[blnEDI],[txtEDIVAN],[intBHFID],[tPrevStatus])VALUES(" & AddInsertValues(cmdAdd, dr(1).ToString, dr(2).ToString, dr(3).ToString, dr(4).ToString, dr(5).ToString, dr(6).ToString, dr(7).ToString, dr(8).ToString, dr(9).ToString, dr(10).ToString & " ", dr(11).ToString, dr(12).ToString, dr(13).ToString, dr(14).ToString, dr(15).ToString, dr(16).ToString, dr(17).ToString, dr(18).ToString, dr(19).ToString, dr(20).ToString, dr(21).ToString, dr(22).ToString, StrDateRegistration, dr(24).ToString, dr(25).ToString, dr(26).ToString, dr(27).ToString, dr(28).ToString, Date.Now.ToString("u").Substring(0, 10), dr(30).ToString & " ", dr(31).ToString, dr(32).ToString, dr(33).ToString, dr(34).ToString, dr(35).ToString, dr(36).ToString, dr(37).ToString, dr(38).ToString, dr(39).ToString, dr(40).ToString, dr(41).ToString, Dispensing, strRegEffDate, strLastUpdateDate, dr(45).ToString, dr(46).ToString, dr(47).ToString, dr(48).ToString, dr(49).ToString) & ")"

            Try
                cmdAdd.CommandText = xSQl
                cmdAdd.ExecuteNonQuery()
                ' Only successful inserts are listed in the report.
                AddedPractices.Add("Group - " & dr(1) & " Practice " & "- " & dr(2))
            Catch sx As SqlException
                ' SQL errors are logged with the statement text and do not stop the run. Other
                ' failures are shown and logged by the outer handler, and the connection is closed
                ' in both cases.
                MemberImport.DoLogFileEntry("Sql Exccception File " & xFileName & vbCrLf & sx.Message & xSQl.ToString, xBHFType, LogFolder)
            End Try
        Catch x As Exception
            MsgBox("oops Could not store Record " & xRecord & vbCrLf & x.Message)
            MemberImport.DoLogFileEntry("General Exccception File " & xFileName & vbCrLf & x.Message & xAddress.ToString, xBHFType, LogFolder)
        Finally
            cnBHF.Close()
        End Try
    End Sub
    Private Shared Function AddInsertValues(ByVal xCmd As SqlCommand, ByVal ParamArray xValues() As String) As String
        Dim xNames(xValues.Length - 1) As String
        For i As Integer = 0 To xValues.Length - 1
            xNames(i) = "@v" & i
            xCmd.Parameters.AddWithValue(xNames(i), If(xValues(i), String.Empty))
        Next
        Return String.Join(", ", xNames)
    End Function
    ''' <summary>
    ''' Replaces the contents of the tmpBHF staging table with the pipe-delimited rows of xFile. The
    ''' table is cleared first, then the file is parsed into an untyped DataTable and bulk copied.
    ''' With no column mappings SqlBulkCopy matches columns by position, so the file's field order
    ''' must match tmpBHF.
    ''' </summary>
    Public Shared Sub UploadDBwithBHF(ByVal xFile As String, ByVal xBHFType As String)
        Dim xConDbI As String = "DATABASESERVER"
        Dim xCon As String = My.Settings.db_iTooth_Prod
        If My.Computer.Name.ToString = "TELDERIXSERVER" Then
            xConDbI = "TelderixServer"
            xCon = xCon.Replace("DATABASESERVER", "TelderixServer")
        End If
        If My.Computer.Name.ToString = "Daldania-Vaio" Then
            xConDbI = "Daldania-Vaio"
            xCon = xCon.Replace("DATABASESERVER", "TelderixServer")
        End If

        Dim strToSQL As String = "Delete from tmpBHF"
        Dim bulkCop As SqlBulkCopy
        Dim cn As SqlConnection = New SqlConnection(xCon)
        Dim cmd As SqlCommand = New SqlCommand(strToSQL, cn)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch x As Exception
            ' Old staging rows would be posted again with this file's rows.
            Throw
        End Try

        Dim iInsertRecCount As Long = 0
        Dim tmpDataTable As DataTable
        Dim txtReader As New StreamReader(xFile)
        Dim lineIn As String
        Dim lineFields() As String
        Dim fieldCnt As Integer
        Dim tmpRow As DataRow
        ' An empty file is logged and leaves tmpBHF empty.
        lineIn = txtReader.ReadLine()
        If lineIn Is Nothing Then
            txtReader.Close()
            MemberImport.DoLogFileEntry("File " & xFile & " was found but is empty", xBHFType, LogFolder)
            Exit Sub
        End If
        ' The first line's field count sets the column count, and that line is also loaded as
        ' data. A later line with more fields throws when assigned; one with fewer leaves the
        ' remaining columns null.
        lineFields = lineIn.Split("|")
        tmpDataTable = New DataTable
        For Each fieldIn In lineFields
            tmpDataTable.Columns.Add(New DataColumn())

        Next
        Do Until Nothing Is lineIn
            tmpRow = tmpDataTable.NewRow
            tmpRow.ItemArray = lineIn.Split("|")
            ' Lines whose first field is empty are skipped, though iInsertRecCount still counts
            ' them.
            If Not (String.IsNullOrEmpty(tmpRow(0).ToString)) Then
                tmpDataTable.Rows.Add(tmpRow)
            End If
            iInsertRecCount += 1
            lineIn = txtReader.ReadLine()
        Loop
        txtReader.Close()
        bulkCop = New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, Nothing)
        bulkCop.DestinationTableName = "tmpBHF"
        ' The batch size equals the row count, so all rows go in one batch.
        bulkCop.BatchSize = tmpDataTable.Rows.Count
        bulkCop.WriteToServer(tmpDataTable)
        cn.Close()
        bulkCop.Close()

    End Sub

    ''' <summary>
    ''' Mails xMsg with subject xSbj to the addresses in the settings row, so GetLogonDetails must
    ''' have filled dsLogon first. It uses the same sender choice and placeholder rewrite as the
    ''' report in ImportBHF. A mail failure is not caught here and reaches the caller.
    ''' </summary>
    Public Shared Sub SendErrMail(ByVal xMsg As String, ByVal xSbj As String, ByVal xBHFType As String)
        Dim xmailParams As New ArrayList
        Dim xGetMailSender As String = "ServerMail"
        If My.Computer.Name.ToUpper = "TELDERIXSERVER" Or My.Computer.Name.ToUpper = "DALDANIA-VAIO" Then
            xGetMailSender = "HBDTelkom"
            Dim xConEdic As String = xConEDI.ConnectionString
            If My.Computer.Name.ToUpper = "TELDERIXSERVER" Then
                xConEdic = xConEdic.Replace("DATABASESERVER", "TelderixServer")
            Else
                xConEdic = xConEdic.Replace("DATABASESERVER", "Daldania-VAIO")
            End If
            xConEDI.ConnectionString = xConEdic
        End If
        xmailParams = Mailer.GetMailParameters(xGetMailSender, xConEDI.ConnectionString)
        TestEmailVariable.xBody = xMsg & vbCrLf & "Regards" & vbCrLf & "Fenritro EDI Team"
        Mailer.SendAuthMail(xmailParams(0), xmailParams(2), xmailParams(3), dsLogon.Tables("FTPDetails").Rows(0).Item("emailTo").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("emailFrom").ToString, dsLogon.Tables("FTPDetails").Rows(0).Item("emailCC").ToString, "edi.team@mailservice.example", xSbj, "")
    End Sub

End Class
