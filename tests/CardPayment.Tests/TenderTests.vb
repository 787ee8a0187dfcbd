Imports System.IO
Imports CardTerminal

''' <summary>
''' Runs the card tender panel end to end. TestHost shows a ucCardTendered on a form, Tender types
''' the cashback and clicks the button, and a GpeTerminal on loopback answers. Tests then check the
''' panel's state, the replies the terminal recorded, the receipt text and the log files. xUnit
''' builds a new instance for each test, so each test has its own terminal and host, and Dispose
''' stops that terminal.
''' </summary>
Public Class TenderTests
    Implements IDisposable

    ''' <summary>
    ''' Declared before host because the host's settings XML uses this terminal's port.
    ''' </summary>
    Private ReadOnly terminal As GpeTerminal = TestHost.StartTerminal()
    Private host As New TestHost(TestHost.SettingsXml(terminal.Port))

    ''' <summary>Shows a new panel for the amount and gets it authorised with the cashback typed in.</summary>
    Private Function Tender(amount As Decimal, cashback As String, Optional returns As Boolean = False) As ucCardTendered
        Dim panel = host.ShowPanel(amount, returns)
        host.Authorise(panel, cashback)
        Return panel
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        terminal.Stop()
    End Sub

    <Fact>
    Public Sub PanelStartsWithTheShortAmountAndOffersCashbackOnlyOnAllowedSales()
        Dim sale = host.ShowPanel(42.5D)
        ' The tendered amount box starts at the short amount.
        Assert.Equal(42.5D, CDec(sale.Controls("txtTenderedAmount").Text))
        Assert.True(sale.Controls("txtCashback").Visible)
        Assert.Equal("Get Authorisation", sale.btnGetAuthorisation.Text)

        Dim refund = host.ShowPanel(42.5D, returns:=True)
        Assert.False(refund.Controls("txtCashback").Visible)
        Assert.Equal("Get Refund", refund.btnGetAuthorisation.Text)
        Assert.Equal("Refund", refund.Controls("lblAmount").Text)

        ' Cashback stays hidden even on a sale when the settings turn it off.
        Assert.False(New TestHost(TestHost.SettingsXml(2050, cashbackAvailable:=False)).ShowPanel(1D).Controls("txtCashback").Visible)
    End Sub

    <Fact>
    Public Sub AcceptedSaleTendersAmountPlusCashbackAndLocksThePanel()
        Dim panel = Tender(50D, "20")
        ' 50 plus 20 cashback tenders 70.
        Assert.Equal(70D, panel.TenderedAmount)
        Assert.True(panel.IsLocked)
        Assert.False(panel.IsNew)
        Assert.True(host.DoneEnabled)
        ' The S field is left out of the comparison, and the other fields are checked in order.
        Assert.Equal({"T00", "B5000", "C2000", "R000"}, terminal.Replies.Single.DataFields.Where(Function(o) o.Key <> "S"c).Select(Function(o) o.Key & o.Value))
    End Sub

    <Fact>
    Public Sub ReturnsSendARefund()
        Dim panel = Tender(12D, "0", returns:=True)
        ' Returns turn the request into a refund (T04), and the panel tenders the amount with no
        ' cashback.
        Assert.Equal("04", terminal.Replies.Single.DataFields("T"c))
        Assert.Equal(12D, panel.TenderedAmount)
    End Sub

    <Fact>
    Public Sub ReversalAfterASaleMakesThePanelNewAgain()
        Dim panel = Tender(50D, "0")
        host.Reverse(panel)
        ' The last reply is the accepted reversal (T10, R000), which comes after the sale reply.
        Assert.Equal({"10", "000"}, {terminal.Replies.Last.DataFields("T"c), terminal.Replies.Last.DataFields("R"c)})
        ' A reversal clears the tender back to zero and unlocks the panel, so Done is no longer
        ' enabled.
        Assert.Equal(0D, panel.TenderedAmount)
        Assert.True(panel.IsNew)
        Assert.False(panel.IsLocked)
        Assert.False(host.DoneEnabled)
    End Sub

    <Fact>
    Public Sub EditedSettingsAreUsedByTheNextSale()
        ' The settings point at port 1, so the sale reaches this terminal only if the edited port
        ' is picked up. The handler supplies the real port and a 3000 ms receive timeout.
        host = New TestHost(TestHost.SettingsXml(1))
        Assert.True(host.Plugin.Enabled)
        AddHandler host.Plugin.PropertyGridSettings,
            Sub(grid As Object, e As ComponentModel.CancelEventArgs)
                DirectCast(grid, clsGPEPluginSettings).CardTerminalPortNumber = terminal.Port
                DirectCast(grid, clsGPEPluginSettings).ClientReceiveTimeout = 3000
                e.Cancel = False
            End Sub
        host.Plugin.EditSettings()
        Assert.Equal(50D, Tender(50D, "0").TenderedAmount)
        ' Single confirms that exactly one request reached this terminal, for 50 sent as B5000.
        Assert.Equal("5000", terminal.Replies.Single.DataFields("B"c))
    End Sub

    <Fact>
    Public Sub ReceiptShowsTheTenderedCardPayment()
        Dim panel = Tender(1234.5D, "0")
        ' Amounts get thousands separators and two decimals, so 1234.5 gives "1,234.50", and the
        ' line is padded to fill 40 characters.
        Dim line = panel.SlipPrinterTenderedText(40)
        Assert.Equal(40, line.Length)
        Assert.StartsWith(panel.Description, line)
        Assert.EndsWith(":  1,234.50", line)
        Dim payment = panel.GetTenderedPaymentBreakdownList.Single
        ' The breakdown keeps the raw amount 1234.5, with payment type Card.
        Assert.Equal({"1234.5", "Card", panel.Description}, {payment.PaymentAmount.ToString, payment.PaymentType.ToString, payment.PaymentDescription})
    End Sub

    <Fact>
    Public Sub SaleIsTracedToTheDaysFileAndLoggedToTheEventLog()
        ' Both the day's trace file, named yyyy-MM-dd.txt, and the event log file are checked.
        Dim logFiles = {Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Northwind Limited",
                                     "Northwind Card Payments for VIBS", "Logs", "GPE", Now.ToString("yyyy-MM-dd") & ".txt"), J2.EventLogFile}
        ' Records each file's length before the sale, counting a missing file as 0, so only text
        ' this sale appends is searched.
        Dim starts = logFiles.Select(Function(f) If(File.Exists(f), New FileInfo(f).Length, 0L)).ToArray
        Tender(50D, "0")
        ' The first description line is skipped, and the remaining field lines must appear
        ' together in each log.
        Dim replyFields = terminal.Replies.Single.GetDescription.Split({Environment.NewLine}, StringSplitOptions.None).Skip(1)
        For i As Integer = 0 To 1
            ' FileShare.ReadWrite allows reading while the plug-in may still have the file open
            ' for writing.
            Using reader As New StreamReader(New FileStream(logFiles(i), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                reader.BaseStream.Position = starts(i)
                Assert.Contains(String.Join(Environment.NewLine, replyFields), reader.ReadToEnd)
            End Using
        Next
    End Sub

End Class
