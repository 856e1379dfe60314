' Drives the settings-and-status window. On load it fills the form from the settings list, then
' polls service and authentication state on timers and shows a red, orange or green light from the
' result. Saving first validates the email and API key and authenticates them. It then writes the
' form back as an ordered list, restarts the service and refreshes the display.
' savesettingsfromform, setsettingsonform and the authlogic call in updatestatus share one
' positional layout, so an index must change in all three together.
Imports System
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Class MainWindow

    ''' <summary>
    ''' Repeating timer that refreshes the status display every 10 seconds while the window is open.
    ''' </summary>
    Dim dispatchertimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' One-shot timer: its handler stops it after the first tick, giving a single status refresh
    ''' about one second after load.
    ''' </summary>
    Dim dispatchertimer2 As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Last code from authlogic: 0 success, 1 no internet, 2 server unreachable, 3 wrong email and
    ''' key pair, 4 exception. Because 0 is also the Integer default, updatestatus treats 0 as
    ''' needing a fresh check, so a successful result is re-checked on every call.
    ''' </summary>
    Public publicauthresult As Integer
    ''' <summary>
    ''' ServiceControllerStatus has no member with value 0, so 0 marks the status as unknown, and
    ''' updatestatus always queries the service again while it holds 0.
    ''' </summary>
    Public publicservicestatus As Integer = 0

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try


            mwindow.Title = getappname()

            ' Makes Enter anywhere on the form press savechanges.
            savechanges.IsDefault = True

            ''     show details on form from settings file
            Try
                ' publicsettingsarray must be in the layout setsettingsonform reads; if an entry
                ' is missing or bad, the exception is reported here and controls filled before
                ' that index keep their new values.
                setsettingsonform(publicsettingsarray)
            Catch ex As Exception
                errmsg("Exception importing settings: ", ex.Message, "", MsgBoxStyle.Critical)
            End Try

            dispatchertimer = New System.Windows.Threading.DispatcherTimer
            AddHandler dispatchertimer.Tick, AddressOf dispatcherTimer_Tick

            dispatchertimer.Interval = New TimeSpan(0, 0, 10) ' once every 10s

            dispatchertimer.Start()

            ''       delay service 
            dispatchertimer2 = New System.Windows.Threading.DispatcherTimer
            AddHandler dispatchertimer2.Tick, AddressOf dispatcherTimer2_Tick

            dispatchertimer2.Interval = New TimeSpan(0, 0, 1) ' once every 1s 

            dispatchertimer2.Start()

        Catch ex As Exception
            ' Any failure before the timers start lands here, so the window can open with no
            ' automatic status refresh.
            MsgBox("Startup Exception:" + ex.Message)
        End Try
    End Sub
    
    Public Sub New()

        '' Required for designer

        InitializeComponent()


    End Sub

    
    ''' <summary>
    ''' Performs the first refresh, querying both service and auth, then stops its own timer so it
    ''' never fires again; the 10-second timer handles every later refresh.
    ''' </summary>
    Private Sub dispatcherTimer2_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ''   runs once 1 second after load 

        ''    update status 
        updatestatus(True, True) ''   get new status

        ''   disable timer 
        dispatchertimer2.Stop()

        ' Asks WPF to re-evaluate command CanExecute states, since this status change did not come
        ' from an input event that would normally trigger that.
        CommandManager.InvalidateRequerySuggested()
    End Sub
    ''' <summary>
    ''' Each tick forces both a service query and a fresh authentication, and like every
    ''' DispatcherTimer tick it runs on the UI thread.
    ''' </summary>
    Private Sub dispatcherTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        ''    update status 
        updatestatus(True, True) ''   get new status

        CommandManager.InvalidateRequerySuggested()

    End Sub
    ''' <summary>
    ''' Builds a 13-entry positional list: 0 API key, 1 email, 2 interval, 3 a fixed "0", and 4 to
    ''' 12 the checkbox flags as 1 or 0. setsettingsonform reads the same positions back and skips
    ''' position 3.
    ''' </summary>
    Public Sub savesettingsfromform()

        Dim monitoringinterval As Integer
        ' f checked gives 30; unchecked or indeterminate gives 60, the only other value
        ' setsettingsonform maps back to the checkbox.
        If f.IsChecked = True Then
            monitoringinterval = 30

        Else
            monitoringinterval = 60
        End If


        Dim settingsarraylist As New ArrayList
        settingsarraylist.Add(apikey.Text)
        settingsarraylist.Add(email.Text)
        settingsarraylist.Add(monitoringinterval)

        settingsarraylist.Add("0")

        ' includepartitiontable
        settingsarraylist.Add(Convert.ToInt32(pt.IsChecked))

        ' includearraymultipath
        settingsarraylist.Add(Convert.ToInt32(am.IsChecked))

        ' includecpuextended
        settingsarraylist.Add(Convert.ToInt32(ce.IsChecked))

        ' drives_dt
        settingsarraylist.Add(Convert.ToInt32(dt.IsChecked))

        ' drives_dr
        settingsarraylist.Add(Convert.ToInt32(dr.IsChecked))

        ' drives_dw
        settingsarraylist.Add(Convert.ToInt32(dw.IsChecked))

        '' _signalchasrivs
        settingsarraylist.Add(Convert.ToInt32(fs.IsChecked))

        ''_backups
        settingsarraylist.Add(Convert.ToInt32(bs.IsChecked))

        ''_backupscheck
        settingsarraylist.Add(Convert.ToInt32(br.IsChecked))


        ' Exceptions from the write are not caught here; savechanges_Click catches them and
        ' reports that nothing was saved.
        savesettingstofile(settingsarraylist)

    End Sub

    ''' <summary>
    ''' Settings are written only after validateauthform accepts the inputs and authlogic returns 0.
    ''' For example, if authlogic returns 2, successfullychanged stays False and the "Cannot connect
    ''' to server" message is shown.
    ''' </summary>
    Private Sub savechanges_Click(sender As Object, e As RoutedEventArgs) Handles savechanges.Click

        Dim authresult As Integer
        Dim successfullychanged As Boolean
        Dim tryauth As Boolean = validateauthform(email.Text, apikey.Text)

        If tryauth = True Then
            Try
                authresult = authlogic(email.Text, apikey.Text)

            Catch ex As Exception
                ' Any error thrown during authentication becomes code 4, so the messages below
                ' still report it.
                authresult = 4 ''   exception
            End Try
            If authresult = 0 Then

                Try
                    savesettingsfromform()
                    successfullychanged = True

                Catch ex As Exception
                    successfullychanged = False
                    ' Only this message is shown for a failed write: authresult is 0 here, and
                    ' none of the later checks match 0.
                    errmsg("Changes have not be saved.", ex.Message)
                End Try
            End If
        End If


        If successfullychanged = True Then

            ' Reached only after the new settings were written successfully.
            Call restartservice()

            publicauthresult = 0

            ' updatestatus treats a publicauthresult of 0 as unset, so this call still re-reads
            ' the settings file and authenticates; the service status is reused unless it is 0.
            Call updatestatus(False, False) '' don't get new statuses, recheck which control to show

            errmsg("Changes have been saved. Please wait 2 - 3 minutes for changes to be effective.", "", "", MsgBoxStyle.Information)
        Else

            ''   changes were not saved 

            If tryauth = True Then

                If authresult = 1 Then
                    Call errmsg("Changes have not be saved. Authentication failed: No internet access.", "", "", MsgBoxStyle.Critical)
                End If

                If authresult = 2 Then
                    Call errmsg("Changes have not be saved. Authentication failed: Cannot connect to server.", "", "", MsgBoxStyle.Critical)
                End If
                If authresult = 3 Then
                    Call errmsg("Changes have not be saved. Authentication failed: The Email and API Key combination entered is incorrect.", "", "", MsgBoxStyle.Critical)
                End If
                If authresult = 4 Then
                    Call errmsg("Changes have not be saved. Authentication failed: An exception occured.", "", "", MsgBoxStyle.Critical)
                End If
            End If
        End If

    End Sub

    Private Sub Button1_Click_1(sender As Object, e As RoutedEventArgs) Handles Button1.Click

        ' Opens the portal page for obtaining an API key.
        openwebpage("https://secure.monitorportal.example/APIKey.aspx")

    End Sub

    Private Sub showmonitoringdata_Click(sender As Object, e As RoutedEventArgs) Handles showmonitoringdata.Click

        openwebpage("https://secure.monitorportal.example/ci_list.aspx?status=1")

    End Sub
    
    Private Sub Button4_Click(sender As Object, e As RoutedEventArgs) Handles Button4.Click

        ' serviceonoff changes the service state first; the refresh then reads the new status, and
        ' it re-authenticates only when publicauthresult is 0.
        Call serviceonoff() ''    change on / off state of service / get new status

        ''    update status 
        Call updatestatus(True, False) ''   get new service status but not auth status

    End Sub

    ''' <summary>
    ''' Turns service and auth state into the label text, the Button4 caption and visibility, and
    ''' one of three lights. Auth failures override the service result: Running (4) with auth 0
    ''' gives green and "Stop Monitoring", while Running with auth 3 gives red, "API Key / Email
    ''' Failed" and a hidden button.
    ''' </summary>
    Public Sub updatestatus(ByVal updateservicestatus As Boolean, ByVal updateauthresult As Boolean)


        ''     title bar text 
        ''     get auth result (number)
        ''     also convert to text
        ''     get service status (number)
        ''     also show correct button to start / stop etc (or none)


        ''      update servicestatus
        Dim authresult As Integer = Me.publicauthresult
        Dim servicestatus As Integer = Me.publicservicestatus

        ''     only update auth result if requested (or if it has never been set!)

        If updateservicestatus = True Or Me.publicservicestatus = 0 Then

            ' A result of 0 shows as "Problem Checking Service" and makes the next call query
            ' again.
            servicestatus = getservicestatus() ''  get current service status
           
        End If

        Dim settingsarraylist As ArrayList

        If updateauthresult = True Or Me.publicauthresult = 0 Then

            Dim settingsfilepath As String
            settingsfilepath = getsettingsfilepath()

            ' A settings file that is missing or too short gives 4, shown as "Authentication
            ' Error", instead of an exception that would end the program from a timer tick.
            Try
                settingsarraylist = getsettings(settingsfilepath)


                ' Index 1 holds the email and index 0 the API key, the same argument order
                ' savechanges_Click passes from the form.
                authresult = authlogic(settingsarraylist(1), settingsarraylist(0)) '' get current auth result
            Catch ex As Exception
                authresult = 4 ''   exception
            End Try


            Me.publicauthresult = authresult
        End If


        Me.publicauthresult = authresult
        Me.publicservicestatus = servicestatus


        ' Starts as red, so a status that the Select below does not list still shows the red light
        ' and leaves Label3 unchanged.
        Dim presetstatus As String = "r"

        ' Made visible again on every call; the cases below hide it wherever no start, stop or
        ' continue action applies.
        Button4.Visibility = Visibility.Visible

        '        ''   set control on window according to results


        ''     service status

        Select Case servicestatus

            Case 0
                ''     false result (0) - unknown problem getting service status
                presetstatus = "r" ''   set to see if others work  - if not then red

                Label3.Content = "Problem Checking Service"
                Button4.Visibility = Visibility.Hidden
            Case ServiceControllerStatus.Stopped
                presetstatus = "r"

                Label3.Content = "Stopped"
                Button4.Content = "Start Monitoring"

            Case ServiceControllerStatus.StartPending
                presetstatus = "o"

                Label3.Content = "Start Pending"
                Button4.Visibility = Visibility.Hidden

            Case ServiceControllerStatus.StopPending
                presetstatus = "o"

                Label3.Content = "Stop Pending"
                Button4.Visibility = Visibility.Hidden

            Case ServiceControllerStatus.Running
                presetstatus = "g"

                Label3.Content = "Running"
                Button4.Content = "Stop Monitoring"

            Case ServiceControllerStatus.ContinuePending
                presetstatus = "o"

                Label3.Content = "Continue Pending"
                Button4.Visibility = Visibility.Hidden

            Case ServiceControllerStatus.PausePending
                presetstatus = "o"

                Label3.Content = "Pause Pending"
                Button4.Visibility = Visibility.Hidden

            Case ServiceControllerStatus.Paused
                presetstatus = "r"

                Label3.Content = "Paused"
                Button4.Content = "Continue Monitoring"

 
        End Select



        ' Runs after the service Select, so an auth failure replaces its label and colour. An
        ' unlisted nonzero code keeps the service label but still turns red and hides the button.
        If authresult <> 0 Then

            ''   change message to auth issue

            presetstatus = "r"

            If authresult = 1 Then
                Label3.Content = "No internet access."
            End If

            If authresult = 2 Then
                Label3.Content = "Cannot connect to server."

            End If

            If authresult = 3 Then
                Label3.Content = "API Key / Email Failed"
            End If

            If authresult = 4 Then
                Label3.Content = "Authentication Error"

            End If

            Button4.Visibility = Visibility.Hidden

        End If
        
        ''         do the lights
        ''       off the lights!

        red.Visibility = Visibility.Hidden
        orange.Visibility = Visibility.Hidden
        green.Visibility = Visibility.Hidden

        ' Exactly one light ends up visible: all three were hidden just above, and presetstatus
        ' only ever holds r, o or g.
        Select Case presetstatus

            Case "r"
                red.Visibility = Visibility.Visible
            Case "o"
                orange.Visibility = Visibility.Visible
            Case "g"
                green.Visibility = Visibility.Visible

        End Select

   
    End Sub
    ''' <summary>
    ''' Needs at least 13 entries in the savesettingsfromform layout. A shorter list throws partway
    ''' through, and the controls already set keep their new values.
    ''' </summary>
    Public Sub setsettingsonform(ByVal settingsarraylist As ArrayList)
        apikey.Text = settingsarraylist.Item(0)
        email.Text = settingsarraylist.Item(1)

        ' Only the exact values 60 and 30 change f; any other interval leaves the checkbox as it
        ' was.
        If settingsarraylist.Item(2) = "60" Then
            f.IsChecked = False
        End If
        If settingsarraylist.Item(2) = "30" Then
            f.IsChecked = True
        End If

        ' Each flag becomes an integer and then a Boolean, so 1 checks the box and 0 clears it; an
        ' entry that is not numeric throws.
        pt.IsChecked = Convert.ToInt32(settingsarraylist.Item(4))
        am.IsChecked = Convert.ToInt32(settingsarraylist.Item(5))
        ce.IsChecked = Convert.ToInt32(settingsarraylist.Item(6))

        dt.IsChecked = Convert.ToInt32(settingsarraylist.Item(7))
        dr.IsChecked = Convert.ToInt32(settingsarraylist.Item(8))
        dw.IsChecked = Convert.ToInt32(settingsarraylist.Item(9))
        fs.IsChecked = Convert.ToInt32(settingsarraylist.Item(10))
        bs.IsChecked = Convert.ToInt32(settingsarraylist.Item(11))
        br.IsChecked = Convert.ToInt32(settingsarraylist.Item(12))
    End Sub

End Class
