Imports System.Windows.Forms

''' <summary>
''' Answers every dialog that the code under test opens (MsgBox) with OK and keeps its text, so
''' that no test waits on a person.
''' </summary>
Public Module DialogCloser
    Public ReadOnly Seen As New List(Of String)
    Private xStarted As Boolean

    ''' <summary>The texts of the dialogs closed since the last call.</summary>
    Public Function Closed() As String()
        Threading.Thread.Sleep(300)
        SyncLock Seen
            Dim xTexts As String() = Seen.ToArray()
            Seen.Clear()
            Return xTexts
        End SyncLock
    End Function

    Public Sub Watch()
        If xStarted Then Return
        xStarted = True
        Dim xThread As New Threading.Thread(
            Sub()
                Do
                    Threading.Thread.Sleep(100)
                    Try
                        For Each xForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                            Dim xField = xForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                            SyncLock Seen
                                Seen.Add(If(xField Is Nothing, xForm.Text, CStr(xField.GetValue(xForm))))
                            End SyncLock
                            Dim xOk As Button = xForm.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = "OK")
                            xForm.BeginInvoke(New MethodInvoker(Sub() If xOk IsNot Nothing Then xOk.PerformClick() Else xForm.Close()))
                        Next
                    Catch ex As Exception
                    End Try
                Loop
            End Sub)
        xThread.IsBackground = True
        xThread.Start()
    End Sub
End Module
