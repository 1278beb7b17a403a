' Stand-in for the receipt printer maker's status-monitor library, a separate DLL that no registry
' serves. It holds only what Form1 calls. The printer is the stand-in of stubs/printer/run: its
' device folder ($RECEIPT_PRINTER_DIR) receives the jobs as job-N.ps, its file "state" holds the
' ASB names that the device reports (none when it is ready), and device.log records the drawer
' kicks and error cancels.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading

Namespace com.epson.pos.driver

    Public Enum ErrorCode
        Success
        Failure
    End Enum

    Public Enum OpenType
        Printer
    End Enum

    Public Enum Drawer
        Drawer1
    End Enum

    Public Enum Pulse
        Pulse_100ms
    End Enum

    <Flags()> Public Enum ASB
        PrintSuccess = 1
        PrsNoRes = 2
        PrsCoverOpen = 4
        PrsCutterError = 8
        PrsRollPaperExistNot = 16
    End Enum

    Public Class StatusAPI

        Public Event StatusCallback(ByVal status As ASB)

        Private deviceDir As String     'Device folder of the open printer, Nothing when closed.
        Private jobsBefore As Integer   'Jobs in the device folder when SetStatusBack was called.
        Private monitor As Thread
        Private monitoring As Boolean

        Public Function OpenMonPrinter(ByVal type As OpenType, ByVal printerName As String) As ErrorCode
            Dim dir As String = Environment.GetEnvironmentVariable("RECEIPT_PRINTER_DIR")
            If dir <> "" AndAlso Directory.Exists(dir) AndAlso PrinterSettings.InstalledPrinters.Cast(Of String).Contains(printerName) Then
                deviceDir = dir
                Return ErrorCode.Success
            End If
            Return ErrorCode.Failure
        End Function

        ''' <summary>
        ''' Reports the device's status through StatusCallback from a background thread, every
        ''' 100 ms, until CancelStatusBack or CloseMonPrinter.
        ''' </summary>
        Public Function SetStatusBack() As ErrorCode
            If deviceDir Is Nothing Then Return ErrorCode.Failure
            jobsBefore = Directory.GetFiles(deviceDir, "job-*.ps").Length
            monitoring = True
            monitor = New Thread(AddressOf Monitor_Run)
            monitor.IsBackground = True
            monitor.Start()
            Return ErrorCode.Success
        End Function

        Private Sub Monitor_Run()
            Do While monitoring
                RaiseEvent StatusCallback(ReadStatus())
                Thread.Sleep(100)
            Loop
        End Sub

        Private Function ReadStatus() As ASB
            Dim status As ASB = 0
            If Directory.GetFiles(deviceDir, "job-*.ps").Length > jobsBefore Then status = ASB.PrintSuccess
            Dim stateFile As String = Path.Combine(deviceDir, "state")
            Dim state As String = If(File.Exists(stateFile), File.ReadAllText(stateFile).Trim(), "")
            If state <> "" Then status = status Or CType([Enum].Parse(GetType(ASB), state), ASB)
            Return status
        End Function

        Public Function CancelStatusBack() As ErrorCode
            monitoring = False
            If monitor IsNot Nothing Then monitor.Join()
            monitor = Nothing
            Return ErrorCode.Success
        End Function

        Public Function CancelError() As ErrorCode
            Return WriteDeviceLog("CancelError")
        End Function

        Public Function OpenDrawer(ByVal drawerNo As Drawer, ByVal pulseWidth As Pulse) As ErrorCode
            Return WriteDeviceLog("OpenDrawer " & drawerNo.ToString() & " " & pulseWidth.ToString())
        End Function

        Public Function CloseMonPrinter() As ErrorCode
            If deviceDir Is Nothing Then Return ErrorCode.Failure
            CancelStatusBack()
            deviceDir = Nothing
            Return ErrorCode.Success
        End Function

        Private Function WriteDeviceLog(ByVal line As String) As ErrorCode
            If deviceDir Is Nothing Then Return ErrorCode.Failure
            File.AppendAllText(Path.Combine(deviceDir, "device.log"), line & Environment.NewLine)
            Return ErrorCode.Success
        End Function

    End Class

End Namespace
