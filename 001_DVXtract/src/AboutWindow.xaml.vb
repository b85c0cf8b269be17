' Builds the About dialog. Every display field starts at an unlicensed default. If the running App
' holds a validated license, those fields are overwritten with the holder, the UTC dates and a
' status. Only after that is the view model assigned as DataContext. The order matters because the
' view model raises no change notifications, so values set after binding would not reach the
' screen. A failure while reading the license keeps the defaults but marks the status as
' unavailable.
Option Strict On
Option Explicit On
Imports System.Windows
Imports System.Windows.Navigation
Partial Public Class AboutWindow
    Private ReadOnly _vm As New AboutViewModel()

    Public Sub New()
        InitializeComponent()

        ' Base values
        _vm.AppVersion = AppInfo.GetAppVersionString()
        _vm.LicenseUser = "(unlicensed)"
        _vm.LicenseOrganisation = "-"
        _vm.LicenseIssued = "-"
        _vm.LicenseExpires = "-"
        _vm.LicenseGrace = "-"
        _vm.LicenseStatus = "Not licensed"

        ' Populate from current license (if any)
        Try
            Dim app = TryCast(Application.Current, App)
            Dim lic = app?.CurrentLicense
            If lic IsNot Nothing Then
                Dim issued = lic.IssuedUtc.ToUniversalTime()
                Dim expires = lic.ExpiresUtc.ToUniversalTime()
                ' The grace end is seven days after expiry, the same window the App uses for its
                ' hard block: expiry at day 0 gives a grace end at day 7.
                Dim graceEnd = expires.AddDays(7)
                Dim nowUtc = DateTime.UtcNow

                _vm.LicenseUser = lic.LicenseUser
                _vm.LicenseOrganisation = lic.Organisation
                _vm.LicenseIssued = issued.ToString("dd-MMM-yyyy HH:mm") & " UTC"
                _vm.LicenseExpires = expires.ToString("dd-MMM-yyyy HH:mm") & " UTC"
                _vm.LicenseGrace = graceEnd.ToString("dd-MMM-yyyy HH:mm") & " UTC"

                ' Simple status rollup for display only
                Dim status As String
                ' At exactly the expiry instant the license still counts as Valid. A moment later
                ' it becomes grace-active, and after expiry plus seven days it is plain Expired.
                If nowUtc <= expires Then
                    status = "Valid"
                ElseIf nowUtc > expires AndAlso nowUtc <= graceEnd Then
                    status = "Expired (grace active)"
                Else
                    status = "Expired"
                End If
                _vm.LicenseStatus = status
            End If
        Catch ex As Exception
            ' If anything goes wrong, leave defaults
            _vm.LicenseStatus = "License info unavailable"
        End Try

        DataContext = _vm
    End Sub

    Private Sub Close_Click(sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub Email_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        Try
            ' UseShellExecute hands the mailto URI to whatever handler the OS has registered,
            ' rather than trying to run it as a program.
            Dim psi As New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show("Couldn't open mail client.", "Email",
                        MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
        ' Marking the event handled stops the Hyperlink from trying to navigate the window itself.
        e.Handled = True
    End Sub
End Class
