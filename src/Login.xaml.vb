Imports System.IO
Imports System.Net.Http
Imports System.Windows

''' <summary>
''' Start window. It signs the user in on the server, builds Mydata from the reply, prepares the
''' user's data files and opens MainWindow with that Mydata.
''' </summary>
Public Class Login

    Private Sub closeButton_Click(sender As Object, e As RoutedEventArgs) Handles closeButton.Click
        Close()
    End Sub

    Private Sub resendLink_Click(sender As Object, e As RoutedEventArgs) Handles resendLink.Click
        Dim resend As New ResendEmail
        resend.Owner = Me
        resend.ShowDialog()
    End Sub

    Private Async Sub SignIn_Click(sender As Object, e As RoutedEventArgs) Handles signInButton.Click
        Try
            signInButton.IsEnabled = False
            If String.IsNullOrEmpty(regID.Text.Trim) Or String.IsNullOrEmpty(passPin.Password.Trim) Or String.IsNullOrEmpty(userMobile.Text.Trim) Then
                MessageBox.Show("Please enter your registration ID, pass pin and mobile number")
            Else
                status.Text = " Checking internet..."
                If myClasses.GetWifiMac()(0) Then
                    Dim content As New MultipartFormDataContent
                    content.Add(New StringContent(Trim(regID.Text)), "zaldenix_regID")
                    content.Add(New StringContent(Trim(passPin.Password)), "zaldenix_passPin")
                    content.Add(New StringContent(Trim(userMobile.Text)), "zaldenix_mobile")
                    status.Text = "Signing in..."
                    Dim response As Object = Await myClasses.data_with_image(New Uri(myClasses.weblink + "portal.example/_process/_docs_signin.php"), content)
                    If response Is Nothing Then
                        status.Text = "No reply from the server"
                        MessageBox.Show("No reply from the server, please try again")
                    ElseIf response("code") = 200 Then
                        Dim u = response("data")
                        Dim Mydata As New Dictionary(Of String, Object)
                        ' The two key sets name the same user: MainWindow and the paid and backup
                        ' dialogs read the first, ActiveProducts, ProductItemList and
                        ' activateFreeProduct the second.
                        Mydata("userID") = u("user_id").ToString
                        Mydata("userPin") = u("user_pin").ToString
                        Mydata("UserMobile") = u("user_mobile").ToString
                        Mydata("user_name") = u("user_name").ToString
                        Mydata("user_mobile") = u("user_mobile").ToString
                        Mydata("user_email") = u("user_email").ToString
                        Mydata("_user_id") = Mydata("userID")
                        Mydata("user_pin") = Mydata("userPin")
                        Mydata("_is_premium") = u("is_premium").ToString

                        status.Text = "Preparing your data..."
                        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), myClasses.folPath))
                        Dim sql As New sqlite
                        sql.Main()
                        sql.CreateTable(sql.CreateConnection(Mydata("userID") & "ZA"))

                        Dim main As New MainWindow With {.Mydata = Mydata}
                        Application.Current.MainWindow = main
                        main.Show()
                        Close()
                        Return
                    Else
                        status.Text = response("errormsg")
                        MessageBox.Show(response("errormsg"))
                    End If
                Else
                    MessageBox.Show("No Internet Please try again")
                End If
            End If
        Catch ex As Exception
            status.Text = "Sign in failed, please try again"
            Console.WriteLine(Reflection.MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString())
        End Try
        signInButton.IsEnabled = True
    End Sub
End Class
