' Runs the sign-in window. On load it reads the settings file and goes straight to the main window
' when stored credentials exist. Otherwise the user enters an email and API key, which are checked
' for presence, verified over the network and saved; the monitoring service is then started and
' the window switches. The shared settings list links these steps, with the key at index 0 and the
' email at index 1.
Imports System.Windows

Public Class MainWindow2
    Private Sub buttonauthenticate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles buttonauthenticate.Click
        Try
            Dim formvalid As Boolean = validateauthform(email.Text, apikey.Text)
            Dim authresult As Integer
            Dim savesettingssuccess As Boolean
            If formvalid = True Then
                authresult = authlogic(email.Text, apikey.Text)
                If authresult = 0 Then
                    Try
                        'Save the API Key and EMail to file
                        publicsettingsarray.Item(0) = apikey.Text
                        publicsettingsarray.Item(1) = email.Text
                        savesettingstofile(publicsettingsarray)
                        savesettingssuccess = True
                    Catch ex As Exception
                        savesettingssuccess = False
                        errmsg(ex.Message)
                    End Try
                End If
            End If
            ' savesettingssuccess starts False, so success is reported only when authlogic
            ' returned 0 and the file write did not throw. An invalid form shows nothing more here
            ' because validateauthform has already shown its message.
            If savesettingssuccess = True Then
                errmsg("Authentication Complete", , , vbInformation)
                startservice()
                movetootherwindow()
            ElseIf formvalid = True Then
                ' These codes come from authlogic: 1 means the connectivity probe failed, 2 means
                ' the request or the reply handling threw, and 3 means the server answered with
                ' anything other than True.
                If authresult = 1 Then
                    errmsg("Authentication failed: No internet access. Please check your connection and try again.", , , vbCritical)
                End If
                If authresult = 2 Then
                    errmsg("Authentication failed: Cannot connect to server. Please try again in a few minutes.", , , vbCritical)
                End If
                If authresult = 3 Then
                    errmsg("Authentication failed: The Email and API Key combination entered is incorrect.", , , vbCritical)
                End If
                If authresult = 4 Then
                    errmsg("Authentication failed: An exception occured.", , , vbCritical)
                End If
            End If
        Catch ex As Exception
            MsgBox("start ex:" + ex.Message)
        End Try

    End Sub

    Sub movetootherwindow()
        Dim oWindow1 As New MainWindow
        oWindow1.Show()
        oWindow1 = Nothing
        Me.Close()
    End Sub

    Private Sub getstartednow_Click(sender As Object, e As RoutedEventArgs) Handles getstartednow.Click
        openwebpage("http://jalvolio.com/register.aspx")
    End Sub

    Private Sub buttonapikey_Click(sender As Object, e As RoutedEventArgs) Handles buttonapikey.Click
        openwebpage("https://secure.jalvolio.com/APIKey.aspx")
    End Sub

    Private Sub MainWindow2_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            publicsettingsarray = getsettings(getsettingsfilepath())
            ' When the first two lines of the settings file are both "0", no credentials are
            ' saved; any other pair counts as signed in. A missing file, or one with fewer than
            ' two lines, throws and is shown below, and this window stays open.
            If Not ((publicsettingsarray.Item(0) = "0") And (publicsettingsarray.Item(1) = "0")) Then
                movetootherwindow()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub
End Class
