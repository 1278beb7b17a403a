Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Drives Form1 with the status-library stand-in against the stand-in printer of
''' stubs/printer/run, whose device folder RECEIPT_PRINTER_DIR names (see README).
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' Read once per test instance; PressPrint repoints the environment variable for the status
    ''' library and then sets it back to this value, so these helpers keep reading the real device
    ''' folder.
    ''' </summary>
    Private ReadOnly deviceDir As String = Environment.GetEnvironmentVariable("RECEIPT_PRINTER_DIR")

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with no device log;
        ' File.Delete does nothing when the file is absent.
        File.Delete(Path.Combine(deviceDir, "device.log"))
    End Sub

    ''' <summary>
    ''' Puts the device in the given state (ASB names), presses Print on a new Form1 and returns
    ''' the messages it showed, each closed with OK. The status library watches monitorDir
    ''' (RECEIPT_PRINTER_DIR) in place of the device folder when one is given.
    ''' </summary>
    Private Function PressPrint(ByVal state As String, Optional ByVal monitorDir As String = Nothing) As List(Of String)
        ' The status library parses this trimmed text as ASB flag names on each poll, so "" means
        ' ready and "PrintSuccess, PrsCoverOpen" sets two bits.
        File.WriteAllText(Path.Combine(deviceDir, "state"), state)
        Dim shown As New List(Of String)
        ' OpenMonPrinter reads this variable, so a folder with no jobs or a missing folder changes
        ' what the library reports.
        Environment.SetEnvironmentVariable("RECEIPT_PRINTER_DIR", If(monitorDir, deviceDir))
        ' A Windows Forms timer ticks on the UI thread while a modal message box pumps messages;
        ' without it PerformClick would block on the first box.
        Using form As New Program09.Form1, boxCloser As New Timer
            AddHandler boxCloser.Tick,
                Sub()
                    ' ToList copies OpenForms first, because closing a box changes that collection
                    ' during the loop.
                    For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                        ' Message boxes are recognized by a private msgbox_text field read through
                        ' reflection; other forms are left open.
                        Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If text IsNot Nothing Then
                            shown.Add(text.GetValue(box))
                            box.Close()
                        End If
                    Next
                End Sub
            boxCloser.Interval = 100
            boxCloser.Start()
            form.Show()
            CType(form.Controls.Find("cmdPrint", True)(0), Button).PerformClick()
        End Using
        ' Puts the variable back so later tests see the real device folder again.
        Environment.SetEnvironmentVariable("RECEIPT_PRINTER_DIR", deviceDir)
        Return shown
    End Function

    Private Function DeviceLog() As String()
        Dim logFile As String = Path.Combine(deviceDir, "device.log")
        Return If(File.Exists(logFile), File.ReadAllLines(logFile), New String() {})
    End Function

    Private Function Jobs() As String()
        Return Directory.GetFiles(deviceDir, "job-*.ps")
    End Function

    Private Function PageText(ByVal job As String) As String
        ' Ghostscript's txtwrite device turns the PostScript job into plain text on standard
        ' output, so assertions can search the receipt's words.
        Dim gs As New ProcessStartInfo("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=txtwrite -sOutputFile=- """ & job & """")
        gs.UseShellExecute = False
        gs.RedirectStandardOutput = True
        Return Process.Start(gs).StandardOutput.ReadToEnd()
    End Function

    <Fact>
    Public Sub PrintOnReadyPrinterPrintsReceiptAndOpensDrawer1()
        ' Except against this snapshot isolates the job this press added; Assert.Single fails if
        ' none or several appeared.
        Dim jobsBefore As String() = Jobs()
        Assert.Equal({"Printing complete."}, PressPrint(""))
        Assert.Contains("Total     $210.00", PageText(Assert.Single(Jobs().Except(jobsBefore))))
        Assert.Equal({"OpenDrawer Drawer1 Pulse_100ms"}, DeviceLog())
    End Sub

    <Fact>
    Public Sub PrintOnPrinterInErrorShowsErrorCancelsItAndOpensNoDrawer()
        Dim messages As New Dictionary(Of String, String) From {
            {"PrsNoRes", "No response."},
            {"PrsCoverOpen", "Cover is open."},
            {"PrsCutterError", "Autocutter error occurred."},
            {"PrsRollPaperExistNot", "Roll paper end sensor: paper not present."}}
        For Each status As KeyValuePair(Of String, String) In messages
            ' The log is not cleared between states, so the cancels accumulate.
            Assert.Equal({status.Value}, PressPrint(status.Key))
        Next
        ' One CancelError per error state and no OpenDrawer line.
        Assert.Equal(Enumerable.Repeat("CancelError", 4), DeviceLog())
    End Sub

    <Fact>
    Public Sub PrintOnPrinterThatReportsNoStatusEndsAsNoResponse()
        ' The status library watches a folder that no job reaches, so no status ends the wait.
        Dim silentDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' The state file goes to the real folder, but silentDir has no state file and never gets a
        ' job, so every poll reads 0.
        Assert.Equal({"No response."}, PressPrint("", silentDir))
        Assert.Equal({"CancelError"}, File.ReadAllLines(Path.Combine(silentDir, "device.log")))
        Directory.Delete(silentDir, True)
    End Sub

    <Fact>
    Public Sub PrintSuccessBesideAnErrorBitCountsAsSuccess()
        ' Both bits arrive in one reading; PrintSuccess decides the outcome.
        Assert.Equal({"Printing complete."}, PressPrint("PrintSuccess, PrsCoverOpen"))
        Assert.Equal({"OpenDrawer Drawer1 Pulse_100ms"}, DeviceLog())
    End Sub

    <Fact>
    Public Sub PrintWithoutStatusMonitorFailsAndSendsNoJob()
        Dim jobsBefore As String() = Jobs()
        ' The missing folder fails Directory.Exists in OpenMonPrinter, so the monitor never opens.
        Assert.Equal({"Failed to open printer status monitor."}, PressPrint("", Path.Combine(deviceDir, "missing")))
        Assert.Equal(jobsBefore, Jobs())
        Assert.Empty(DeviceLog())
    End Sub

    <Fact>
    Public Sub CloseClosesTheWindow()
        Using form As New Program09.Form1
            form.Show()
            CType(form.Controls.Find("cmdClose", True)(0), Button).PerformClick()
            Assert.True(form.IsDisposed)
        End Using
    End Sub

End Class
