Imports System.Security.Cryptography



Public Class Security
    ''' <summary>
    ''' Encodes the text as ASCII, so any non-ASCII character becomes '?' before hashing. It then
    ''' writes each of the 20 SHA-1 bytes as two uppercase hex digits, giving a 40-character string;
    ''' for example, byte 10 becomes "0A".
    ''' </summary>
    Shared Function HashSHA1(ByVal HashString As String)
        Dim sha As New SHA1CryptoServiceProvider
        Dim stringBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(HashString)
        Dim hash As Byte() = sha.ComputeHash(stringBytes)
        Dim sb As New System.Text.StringBuilder()
        For counter As Integer = 0 To hash.Length - 1
            sb.Append(hash(counter).ToString("X2"))
        Next
        Return sb.ToString
    End Function

    Shared Sub LogUserAction(ByVal con As String, ByVal xSys As String, ByVal xUser As String, ByVal xAction As String)
        'Lets write action to log file of actions
        Try
            ' No column list is given, so the six values must follow the table's column order.
            Dim xLogString As String = "Insert into SecLog VALUES(@Sys,@LoggedUser,@NetworkUser, @UserMachine, @logDate, @Action)"
            Dim cmd As System.Data.SqlClient.SqlCommand
            Dim securityconn As New System.Data.SqlClient.SqlConnection(con)
            cmd = New System.Data.SqlClient.SqlCommand(xLogString, securityconn)
            securityconn.Open()
            cmd.Parameters.AddWithValue("@Sys", xSys)
            cmd.Parameters.AddWithValue("@LoggedUser", xUser)
            cmd.Parameters.AddWithValue("@NetworkUser", Environment.UserDomainName & "\" & Environment.UserName)
            cmd.Parameters.AddWithValue("@UserMachine", My.Computer.Name.ToString)
            cmd.Parameters.AddWithValue("@LogDate", Date.Now)
            cmd.Parameters.AddWithValue("@Action", xAction)
            cmd.ExecuteNonQuery()
            securityconn.Close()
        Catch ex As Exception

        End Try
    End Sub

    Shared Function IsNewUser(ByVal con As String, ByVal xUser As String)
        Dim sql = "Select NewPwd from Users where Name = @Name"
        'For data adapters
        Dim da As System.Data.SqlClient.SqlDataAdapter
        Dim objCon2 As New System.Data.SqlClient.SqlConnection(con)

        da = New System.Data.SqlClient.SqlDataAdapter(sql, objCon2)
        ' A Nothing user name is sent as an empty string.
        da.SelectCommand.Parameters.AddWithValue("@Name", If(xUser, String.Empty))

        'Need a dataset - could have been a datatable

        Dim dss As New DataSet

        da.Fill(dss, "User")

        'YES it is a new user and needs to change the password
        If dss.Tables("User").Rows(0)("NewPwd") = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
