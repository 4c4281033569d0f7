' Stand-in for the office's mail servers (stubs/, not part of the library): a small SMTP server
' on 127.0.0.1 that accepts every login and writes each message it receives, whole, to one file
' in a folder. Run: mono SmtpStandIn.exe PORT FOLDER
Public Class SmtpServer
    Inherits LoopbackServer
    Private ReadOnly xFolder As String
    Private xCount As Integer

    Public Sub New(ByVal xPort As Integer, ByVal xMailFolder As String)
        MyBase.New(xPort)
        xFolder = xMailFolder
        Directory.CreateDirectory(xFolder)
    End Sub

    Protected Overrides Sub Serve(ByVal xClient As TcpClient)
        Using xClient
            Dim xStream As NetworkStream = xClient.GetStream()
            Dim xIn As New StreamReader(xStream, Encoding.ASCII)
            Dim xOut As New StreamWriter(xStream, Encoding.ASCII)
            xOut.NewLine = vbCrLf
            xOut.AutoFlush = True
            Dim xFrom As String = ""
            Dim xTo As New List(Of String)
            xOut.WriteLine("220 localhost SMTP stand-in ready")
            Try
                Do
                    Dim xLine As String = xIn.ReadLine()
                    If xLine Is Nothing Then Exit Do
                    Dim xVerb As String = xLine.Split(" "c)(0).ToUpperInvariant()
                    Select Case xVerb
                        Case "EHLO"
                            xOut.WriteLine("250-localhost")
                            xOut.WriteLine("250-AUTH LOGIN PLAIN")
                            xOut.WriteLine("250 8BITMIME")
                        Case "HELO"
                            xOut.WriteLine("250 localhost")
                        ' Credentials are read and never checked here, where a real server rejects
                        ' a bad pair with 535.
                        Case "AUTH"
                            Dim xParts() As String = xLine.Split(" "c)
                            If xParts.Length > 1 AndAlso xParts(1).ToUpperInvariant() = "LOGIN" Then
                                If xParts.Length < 3 Then
                                    xOut.WriteLine("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Username:")))
                                    xIn.ReadLine()
                                End If
                                xOut.WriteLine("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Password:")))
                                xIn.ReadLine()
                            ElseIf xParts.Length < 3 Then
                                xOut.WriteLine("334 ")
                                xIn.ReadLine()
                            End If
                            xOut.WriteLine("235 2.7.0 Authentication successful")
                        Case "MAIL"
                            xFrom = xLine.Substring(xLine.IndexOf(":"c) + 1).Trim()
                            xTo.Clear()
                            xOut.WriteLine("250 OK")
                        Case "RCPT"
                            xTo.Add(xLine.Substring(xLine.IndexOf(":"c) + 1).Trim())
                            xOut.WriteLine("250 OK")
                        ' DATA is accepted even with no MAIL or RCPT before it, where a real
                        ' server answers 503.
                        Case "DATA"
                            xOut.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim xMessage As New StringBuilder()
                            xMessage.Append("X-Envelope-From: " & xFrom & vbCrLf)
                            xMessage.Append("X-Envelope-To: " & String.Join(", ", xTo) & vbCrLf)
                            Do
                                Dim xData As String = xIn.ReadLine()
                                If xData Is Nothing OrElse xData = "." Then Exit Do
                                If xData.StartsWith("..") Then xData = xData.Substring(1)
                                xMessage.Append(xData & vbCrLf)
                            Loop
                            Dim xNumber As Integer = Interlocked.Increment(xCount)
                            Dim xName As String = Path.Combine(xFolder, DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & xNumber & ".eml")
                            File.WriteAllText(xName, xMessage.ToString())
                            xOut.WriteLine("250 OK queued as " & xNumber)
                        Case "RSET"
                            xFrom = ""
                            xTo.Clear()
                            xOut.WriteLine("250 OK")
                        Case "NOOP"
                            xOut.WriteLine("250 OK")
                        Case "QUIT"
                            xOut.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            ' STARTTLS is neither offered in the EHLO reply nor handled, so no
                            ' session with this stub is encrypted.
                            xOut.WriteLine("502 Command not implemented")
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim xServer As New SmtpServer(CInt(args(0)), args(1))
        xServer.Start()
        Console.WriteLine("SMTP stand-in listening on 127.0.0.1:" & xServer.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
