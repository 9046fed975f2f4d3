Imports System.Collections.Generic
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls

Public Class ResendEmail

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub versionInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles versionInfo.Loaded
        Me.versionInfo.Content = myClasses.softwareVersion
    End Sub

    Private Async Sub ResendEmail_Click(sender As Object, e As RoutedEventArgs) Handles resendEmail.Click
        Try
            ' The button stays disabled while the request is awaited, so repeated clicks cannot
            ' send duplicate requests; it is re-enabled after the Try block, whether the attempt
            ' succeeded, was refused or threw.
            resendEmail.IsEnabled = False
            ' Email must be non-blank after trimming, but the mobile length is checked untrimmed,
            ' so text made only of spaces passes here. And evaluates both sides.
            If (userEmailTB.Text.Trim().Length > 0 And userMobileTB.Text.Length > 0) Then
                Dim dataArray As String() = myClasses.GetWifiMac
                ' Only the first element gates the request, converted from text to Boolean.
                If dataArray(0) Then
                    Dim Dic As New Dictionary(Of String, String)
                    Dic.Add("reg_email", Trim(userEmailTB.Text))
                    Dic.Add("reg_mobile", Trim(userMobileTB.Text))
                    ' The nullable check states are added through implicit conversion to their
                    ' text form, such as "True" or "False".
                    Dic.Add("reg_sendSMS", rSendSMS.IsChecked)
                    Dic.Add("reg_sendEmail", rSendEmail.IsChecked)
                    Dic.Add("zaldenix_display_name", "_")
                    Dic.Add("zaldenix_display_name_string", "_")
                    Dic.Add("zaldenix_location", "-")
                    Dim response = Await myClasses.Zaldenix_docs_verify(Dic)
                    Dim result = myClasses.Split_me2(response, ",", ":")
                    ' A reply lacking a "code" or "errormsg" key throws, and the Catch tells the
                    ' user that the resend failed.
                    If result("code") = 200 Then
                        ' Fields are cleared only on success, so a failed attempt keeps them for
                        ' correction.
                        userEmailTB.Text = ""
                        userMobileTB.Text = ""
                        ' On success the server's message is shown both in the window's msg label
                        ' and in a dialog; on failure it appears only in a dialog.
                        msg.Text = result("errormsg")
                        MessageBox.Show(result("errormsg"))
                    Else
                        MessageBox.Show(result("errormsg"))
                    End If
                Else
                    MessageBox.Show("Make sure you are connected to internet")
                End If
            Else
                MessageBox.Show("Registered Mobile number and email-id shall be required")
            End If
        Catch ex As Exception
            ' Full exception details are written to the console, while the user sees only a
            ' generic retry message.
            Console.WriteLine(System.Reflection.MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") + " : " + ex.ToString)
            MessageBox.Show("Unable to resend the verification, please try again")
        End Try
        resendEmail.IsEnabled = True
    End Sub


End Class
