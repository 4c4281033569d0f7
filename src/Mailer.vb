Imports System.Data.SqlClient
Imports System.Net.Mail

''' <summary>
''' The body of the next mail. Callers set and append to xBody, then call Mailer.SendAuthMail.
''' </summary>
Public Class TestEmailVariable
    Public Shared xBody As String
End Class

''' <summary>
''' Sends the import report and error mails through the mail server named in tblMailSettings.
''' </summary>
Public Class Mailer
    ''' <summary>
    ''' Returns server, sender, user name and password of the tblMailSettings row for xSender, in
    ''' that order, from the IToothEDI database of conStr.
    ''' </summary>
    Shared Function GetMailParameters(ByVal xSender As String, ByVal conStr As String) As ArrayList
        Dim xParams As New ArrayList
        Dim da As New SqlDataAdapter("Select tServer, tSender, tUser, tPassword from tblMailSettings where tSender = @Sender", conStr)
        da.SelectCommand.Parameters.AddWithValue("@Sender", If(xSender, String.Empty))
        Dim dt As New DataTable
        da.Fill(dt)
        If dt.Rows.Count > 0 Then xParams.AddRange(dt.Rows(0).ItemArray)
        Return xParams
    End Function

    ''' <summary>
    ''' Sends TestEmailVariable.xBody to xTo, with copies to xCC (may be empty) and xBcc, logging on
    ''' with xUser and xPassword. xAttachment, when not empty, is the path of a file to attach.
    ''' The port comes from My.Settings.SmtpPort.
    ''' </summary>
    Shared Sub SendAuthMail(ByVal xServer As String, ByVal xUser As String, ByVal xPassword As String, ByVal xTo As String, ByVal xFrom As String,
                            ByVal xCC As String, ByVal xBcc As String, ByVal xSubject As String, ByVal xAttachment As String)
        Using xMail As New MailMessage()
            xMail.From = New MailAddress(xFrom)
            xMail.To.Add(xTo)
            If Not String.IsNullOrEmpty(xCC) Then xMail.CC.Add(xCC)
            If Not String.IsNullOrEmpty(xBcc) Then xMail.Bcc.Add(xBcc)
            xMail.Subject = xSubject
            xMail.Body = TestEmailVariable.xBody
            If Not String.IsNullOrEmpty(xAttachment) Then xMail.Attachments.Add(New Attachment(xAttachment))
            Dim xClient As New SmtpClient(xServer, My.Settings.SmtpPort)
            xClient.Credentials = New System.Net.NetworkCredential(xUser, xPassword)
            xClient.Send(xMail)
        End Using
    End Sub
End Class
