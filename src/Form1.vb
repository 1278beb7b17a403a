' Prints a fixed sample receipt on one named receipt printer and watches the printer's status
' through the Epson StatusAPI. cmdPrint_Click opens the status monitor and registers
' StatusMonitoring as the status callback. It then prints and spins until StatusMonitoring, or its
' own timeout, sets the shared isFinish flag. StatusMonitoring stores the status word in
' printStatus and sets cancelErr when an error bit is present. DisplayStatusMessage reports that
' word, and the cash drawer is opened only when no error was flagged. The callback handler is
' attached at the start of each click and removed at its end, also after a caught exception.
Imports com.epson.pos.driver
Public Class Form1

    ''' <summary>
    ''' The same name goes to OpenMonPrinter and to the PrintDocument, so the status being watched
    ''' belongs to the printer that receives the job.
    ''' </summary>
    Const PRINTER_NAME As String = "EPSON TM-T88V Receipt"
    ''' <summary>
    ''' How long cmdPrint_Click waits for a status that ends the print before the printer counts as
    ''' not responding.
    ''' </summary>
    Const STATUS_TIMEOUT_SECONDS As Integer = 10
    ''' <summary>
    ''' Created with the form and reused by every click, and each click opens and closes the monitor
    ''' on it.
    ''' </summary>
    Private m_objAPI As New StatusAPI
    Private WithEvents pdPrint As System.Drawing.Printing.PrintDocument  'Print document class.
    ''' <summary>
    ''' isFinish is written by StatusMonitoring with Volatile.Write and read by the wait loop with
    ''' Volatile.Read. cancelErr decides between CancelError and OpenDrawer once the wait ends.
    ''' </summary>
    Private isFinish, cancelErr As Boolean  'Flags for waiting for response and error occurrence.
    ''' <summary>
    ''' Never reset between clicks, but a wait ends only after StatusMonitoring has stored a new
    ''' word here, so DisplayStatusMessage reads the status of the current print.
    ''' </summary>
    Private printStatus As com.epson.pos.driver.ASB

    ''' <summary>
    ''' Each failed step shows a message and skips the rest. CloseMonPrinter runs whenever
    ''' OpenMonPrinter succeeded and no exception was thrown before it.
    ''' </summary>
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click

        'Attach CALLBACK member procedure.
        AddHandler m_objAPI.StatusCallback, AddressOf StatusMonitoring

        Try

            'Open printer.
            If m_objAPI.OpenMonPrinter(OpenType.Printer, PRINTER_NAME) = ErrorCode.Success Then

                'Initialize flags.
                isFinish = False
                ' Reset before callbacks are enabled, so a true value left from the previous click
                ' cannot end the new wait at once.
                cancelErr = False

                'Attach member procedure.
                If m_objAPI.SetStatusBack() = ErrorCode.Success Then

                    'Initialize printing.
                    pdPrint = New System.Drawing.Printing.PrintDocument

                    'Set printer name.
                    pdPrint.PrinterSettings.PrinterName = PRINTER_NAME

                    'Verify printer.
                    If pdPrint.PrinterSettings.IsValid Then

                        'Set document name.
                        pdPrint.DocumentName = "Testing"

                        'Start printing.
                        pdPrint.Print()

                        ' Waits on the UI thread until StatusMonitoring sets isFinish. Only a
                        ' PrintSuccess status or one of the four error bits it checks ends the
                        ' wait. When none comes within STATUS_TIMEOUT_SECONDS, the printer counts
                        ' as not responding. Status callbacks stop before the result is shown.
                        Dim waitTime As Stopwatch = Stopwatch.StartNew()
                        ' The loop spins without sleeping or pumping messages, so the form does
                        ' not repaint while it waits. If no final status has arrived by just over
                        ' 10 seconds, PrsNoRes is fed to StatusMonitoring, which takes its error
                        ' branch, sets cancelErr and isFinish, and so ends the loop.
                        Do

                            'No response in time.
                            If Not isFinish AndAlso waitTime.Elapsed.TotalSeconds > STATUS_TIMEOUT_SECONDS Then StatusMonitoring(com.epson.pos.driver.ASB.PrsNoRes)

                            'Printing finished.
                            If isFinish Then

                                'Cancel status callback service.
                                m_objAPI.CancelStatusBack()

                            End If

                        Loop Until Threading.Volatile.Read(isFinish)

                        'Display printing result.
                        Call DisplayStatusMessage()

                        'Checks error occurrence.
                        If cancelErr Then

                            'Cancel error. 
                            m_objAPI.CancelError()
                        Else

                            'Open drawer.
                            Call OpenDrawer()

                        End If

                    Else

                        'Print error message.
                        MessageBox.Show("Printer is not available.", _
                                        "Program09", _
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    End If

                Else

                    'Print error message.
                    MessageBox.Show("Failed to set callback function.", _
                                        "Program09", _
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

                'Close printer.
                If m_objAPI.CloseMonPrinter <> ErrorCode.Success Then

                    'Print error message.
                    MessageBox.Show("Failed to close printer status monitor.", _
                                    "Program09", _
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            Else

                'Print error message.
                MessageBox.Show("Failed to open printer status monitor.", _
                                    "Program09", _
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            End If

        Catch ex As Exception

            'Display error message.
            MessageBox.Show("Failed to open StatusAPI.", _
                                "Program09", _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Try

        'Detach CALLBACK member procedure.
        RemoveHandler m_objAPI.StatusCallback, AddressOf StatusMonitoring

    End Sub

    ''' <summary>
    ''' Coordinates are in points. Rows sit at 25 + k * heightValue, with heightValue being the font
    ''' height minus 4, rounded to Int32. For example, a height of 11.3 gives 7.3, rounded to 7, so
    ''' row 1 lands at y = 32 and row 8 at y = 81.
    ''' </summary>
    Private Sub pdPrint_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles pdPrint.PrintPage

        Dim heightValue As Int32
        Dim lineY As Int32
        Dim fntStd As New System.Drawing.Font("Lucida Console", 8, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)

        'Set unit of measure.
        e.Graphics.PageUnit = System.Drawing.GraphicsUnit.Point

        'Print logotype image.
        e.Graphics.DrawImage(pbImage.Image, 79, 0, pbImage.Image.Width - 13, pbImage.Image.Height - 10)

        'Print Shop Name.
        heightValue = fntStd.GetHeight(e.Graphics) - 4
        ' Row 1 is drawn just below the logo drawn at y = 0.
        e.Graphics.DrawString("123xxstreet,xxxcity,xxxxstate", fntStd, System.Drawing.Brushes.Black, 10, 25 + heightValue)

        'Print Info.
        e.Graphics.DrawString("        TEL   9999-99-9999       C#2", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 2))
        ' Rows 4 to 7 are left blank, and the items start at row 8.
        e.Graphics.DrawString("    November.23, 2007     PM 4:24", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 3))

        'Print Items.
        e.Graphics.DrawString("apples                       $20.00", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 8))
        e.Graphics.DrawString("grapes                       $30.00", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 9))
        e.Graphics.DrawString("bananas                      $40.00", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 10))
        e.Graphics.DrawString("lemons                       $50.00", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 11))
        e.Graphics.DrawString("oranges                      $60.00", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 12))

        ' Rows 13 to 16 are left blank before the totals block.
        e.Graphics.DrawString("Tax excluded.               $200.00", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 17))
        e.Graphics.DrawString("Tax     5.0%                 $10.00", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 18))

        e.Graphics.DrawString("___________________________________", fntStd, System.Drawing.Brushes.Black, 10, 25 + (heightValue * 19))
        ' From here on the fonts change, so later lines are stacked from this separator row
        ' instead of the fixed row grid.
        lineY = 25 + (heightValue * 19)

        fntStd.Dispose()
        ' The total uses a larger font. Its own height, also reduced by 4, moves it down from the
        ' separator.
        fntStd = New System.Drawing.Font("MingLiU", 19, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        heightValue = fntStd.GetHeight(e.Graphics) - 4
        lineY = lineY + heightValue
        e.Graphics.DrawString("Total     $210.00", fntStd, System.Drawing.Brushes.Black, 9, lineY)

        fntStd.Dispose()
        fntStd = New System.Drawing.Font("Lucida Console", 8, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        ' No 4 is subtracted here, so the payment and change lines get full line spacing. The
        ' change line is then drawn 2 points higher.
        heightValue = fntStd.GetHeight(e.Graphics)
        lineY = lineY + heightValue
        e.Graphics.DrawString("Customer's payment         $250.00", fntStd, System.Drawing.Brushes.Black, 10, lineY)
        lineY = lineY + heightValue
        e.Graphics.DrawString("Change                      $40.00", fntStd, System.Drawing.Brushes.Black, 10, lineY - 2)
        fntStd.Dispose()


        ' The whole receipt fits on one page, so printing stops after this call.
        e.HasMorePages = False

    End Sub

    ''' <summary>
    ''' Called by the StatusAPI callback and directly by the timeout in cmdPrint_Click. PrintSuccess
    ''' is tested first, so a word carrying both success and error bits counts as success. A word
    ''' with none of the five checked bits is ignored, and the wait goes on. printStatus is stored
    ''' before isFinish is written, so the waiting code reads the matching status.
    ''' </summary>
    Public Sub StatusMonitoring(ByVal dwStatus As com.epson.pos.driver.ASB)

        'Printing Complete.
        If CBool(dwStatus And com.epson.pos.driver.ASB.PrintSuccess) Then

            printStatus = dwStatus

            'Finished printing.
            Threading.Volatile.Write(isFinish, True)

            'NG
        ElseIf CBool(dwStatus And com.epson.pos.driver.ASB.PrsNoRes) Or _
                CBool(dwStatus And com.epson.pos.driver.ASB.PrsCoverOpen) Or _
                CBool(dwStatus And com.epson.pos.driver.ASB.PrsCutterError) Or _
                CBool(dwStatus And com.epson.pos.driver.ASB.PrsRollPaperExistNot) Then

            printStatus = dwStatus

            'Indicates error occurrence.
            cancelErr = True

            'Finished printing.
            Threading.Volatile.Write(isFinish, True)

        End If

    End Sub

    ''' <summary>
    ''' Runs only after a print without a flagged error. It pulses Drawer1 for 100 ms, and a failure
    ''' code and an exception give the same message.
    ''' </summary>
    Private Sub OpenDrawer()

        Try

            'Open drawer.
            If m_objAPI.OpenDrawer(Drawer.Drawer1, Pulse.Pulse_100ms) <> ErrorCode.Success Then

                'Print error message.
                MessageBox.Show("Failed to open drawer.", _
                                "Program09", _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        Catch ex As Exception

            MessageBox.Show("Failed to open drawer.", _
                            "Program09", _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Try

    End Sub

    ''' <summary>
    ''' The bits are tested in a fixed order: success, no response, cover open, cutter, then paper.
    ''' Only the first match is shown, so a word with several error bits reports just one of them.
    ''' </summary>
    Private Sub DisplayStatusMessage()

        'printing has completed
        If CBool(printStatus And com.epson.pos.driver.ASB.PrintSuccess) Then
            MessageBox.Show("Printing complete.", _
                            "Program09", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)

            'printer is not responding
        ElseIf CBool(printStatus And com.epson.pos.driver.ASB.PrsNoRes) Then
            MessageBox.Show("No response.", _
                            "Program09", _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            'cover open error
        ElseIf CBool(printStatus And com.epson.pos.driver.ASB.PrsCoverOpen) Then
            MessageBox.Show("Cover is open.", _
                            "Program09", _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            'cutter error
        ElseIf CBool(printStatus And com.epson.pos.driver.ASB.PrsCutterError) Then
            MessageBox.Show("Autocutter error occurred.", _
                            "Program09", _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            'paper end sensor: paper not present
        ElseIf CBool(printStatus And com.epson.pos.driver.ASB.PrsRollPaperExistNot) Then
            MessageBox.Show("Roll paper end sensor: paper not present.", _
             "Program09", _
             MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End If

    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class
