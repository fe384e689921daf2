' Shows a live report of memory, culture and operating-system details, refreshed every 200 ms. A
' System.Timers timer raises Elapsed off the UI thread, and each tick rebuilds the shared
' StringBuilder and hands it to Dispatcher.Invoke, which writes it to TextBlockMemory on the UI
' thread. Closing only hides the window and stops the timer, and visibility changes switch the
' timer on or off, so the window can be reopened and resume updating.
Imports System.Text
Imports System.Timers
Imports System.Windows.Threading

Partial Public Class Memory
    Inherits System.Windows.Window

    Private WithEvents _timer As Timer
    Private _report As New StringBuilder()

    Private Delegate Sub ShowReportDelegate(s As StringBuilder)
    Private _showReport As ShowReportDelegate
    Private Sub ShowReport(report As StringBuilder)
        TextBlockMemory.Text = report.ToString()
    End Sub
    Public Sub New()
        MyBase.New()
        _showReport = New ShowReportDelegate(AddressOf ShowReport)

        InitializeComponent()
        _timer = New Timer
        _timer.AutoReset = True
        _timer.Interval = 200
        _timer.Enabled = True
        _timer.Start()
    End Sub
    Private Sub _timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _timer.Elapsed
        ' Empties the builder so each tick replaces the report instead of appending to the
        ' previous one.
        _report.Remove(0, _report.Length)

        ' Bytes are divided by 1024 twice to give MB with four decimals, e.g. 8589934592 bytes
        ' gives 8192.0000 MB.
        _report.AppendLine("Total Memory Available (physical): " & ((My.Computer.Info.AvailablePhysicalMemory / 1024) / 1024).ToString("F4") + " MB")
        _report.AppendLine("Total Memory Available (virtual): " & ((My.Computer.Info.AvailableVirtualMemory / 1024) / 1024).ToString("F4") & " MB")
        _report.AppendLine("Total Memory (pysical): " & ((My.Computer.Info.TotalPhysicalMemory / 1024) / 1024).ToString("F4") & " MB")
        _report.AppendLine("Total Memory (virtual): " & ((My.Computer.Info.TotalVirtualMemory / 1024) / 1024).ToString("F4") & " MB")
        _report.AppendLine("Memory Working Set: " & ((My.Application.Info.WorkingSet / 1024) / 1024).ToString("F4") & " MB")
        _report.AppendLine("Total Memory (GC): " & ((System.GC.GetTotalMemory(False) / 1024) / 1024).ToString("F4") & " MB")
        _report.AppendLine("Current Culture: " & System.Globalization.CultureInfo.CurrentCulture.EnglishName)
        _report.AppendLine("Installed Culture: " & My.Computer.Info.InstalledUICulture.EnglishName)
        _report.AppendLine("OS: " & My.Computer.Info.OSFullName)
        _report.AppendLine("Platform: " & My.Computer.Info.OSPlatform)
        _report.AppendLine("Version: " & My.Computer.Info.OSVersion)
        _report.AppendLine("")
        _report.AppendLine("Update Interval: " & _timer.Interval & " ms")
        ' Elapsed runs on a thread-pool thread, so the text block is set only through the window's
        ' Dispatcher; Invoke waits until ShowReport has run.
        Me.Dispatcher.Invoke(_showReport, DispatcherPriority.Normal, New Object() {_report})
    End Sub

    Private Sub Memory_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        _timer.Stop()
        _timer.Dispose()
    End Sub

    Private Sub Memory_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.Hide()
        _timer.Stop()
        ' Cancelling keeps the window alive for reuse; showing it again re-enables the timer
        ' through IsVisibleChanged.
        e.Cancel = True
    End Sub

    Private Sub Memory_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible = True Then
            _timer.Enabled = True
        Else
            _timer.Enabled = False
        End If
    End Sub
End Class
