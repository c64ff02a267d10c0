Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

''' <summary>A Telegram user talks to the started program; the reports read the rows made here.</summary>
Public Class BotTests
    ''' <summary>
    ''' Rows dated today feed every report; rows dated LastYear fall in another year, so they must
    ''' stay out of the daily, monthly and yearly figures alike.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today
    Private Shared ReadOnly LastYear As Date = Date.Today.AddYears(-1)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from these same rows.
    ''' Program.Start launches the program only once, and the tests run one at a time, so clearing
    ''' the shared database here cannot disturb another test.
    ''' </summary>
    Public Sub New()
        Program.Start()
        For Each table In {"Jenis", "JualHead", "JualDetail", "ReturJual", "Jurnal_Kasir", "Jurnal_Head", "Jurnal_Detail", "Telegram_Registered", "Telegram_queue", "Telegram_Inbox"}
            Sql("DELETE FROM " & table)
        Next
        ' Kind 1000 is the one whose sales show under "*Jasa" in the summary and as JASA in the
        ' per-kind reports.
        Sql("INSERT INTO Jenis VALUES (1, 'SEMBAKO'), (2, 'MINUMAN'), (1000, 'JASA')")
        ' Today: invoice F1 with a final discount; last year: F0, which no report of today may count.
        Sql("INSERT INTO JualHead VALUES ('F1', @p0, 500), ('F0', @p1, 300)", Today, LastYear)
        ' Today's three F1 lines sell 10,000 + 30,000 + 2,000 = 42,000, the Total the reports
        ' expect. The last two columns act as item discount and cost in the profit test: 10,000 −
        ' 100 − 7,000 = 2,900 and 30,000 − 25,000 = 5,000.
        Sql("INSERT INTO JualDetail VALUES ('F1', @p0, 1, 10000, 100, 7000), ('F1', @p0, 2, 30000, 0, 25000), " &
            "('F1', @p0, 1000, 2000, 0, 0), ('F0', @p1, 1, 5000, 0, 4000)", Today.AddHours(10.5), LastYear.AddHours(9))
        Sql("INSERT INTO ReturJual VALUES (@p0, 1000, 600), (@p1, 700, 500)", Today, LastYear)
        Sql("INSERT INTO Jurnal_Kasir VALUES ('K1', @p0, 'Beli galon air', 18000, 'ADM01'), ('K0', @p1, 'Lama', 900, 'ADM01')", Today, LastYear)
        ' The users that the tests play, registered; 4001, 7001 and 9001 are not.
        For Each user In {3001, 5001, 8001, 8002, 8003, 8004, 8005, 8006, 8007}
            Sql("INSERT INTO Telegram_Registered VALUES (@p0, 'daftar')", user.ToString)
        Next
        ' Reloads the registered users into memory after the inserts above; the registration test
        ' reads that in-memory copy through dtTelegram_Registered.
        Data_Loader.RegisteredUser()
    End Sub

    ''' <summary>
    ''' Replies are compared against strings built with vbLf, so any CRLF in a reply is turned into
    ''' LF first.
    ''' </summary>
    Private Shared Function Text(message As JObject) As String
        Return message("text").ToString.Replace(vbCrLf, vbLf)
    End Function

    <Fact>
    Public Sub StartLoadsSettingsAndSendsQueuedMessagesWithTheirKeyboard()
        ' These values come from the settings the program read at start, and the network date must
        ' already be set.
        Assert.Equal({"127.0.0.1", "T1"}, {Server, TerminalID})
        Assert.NotEqual(Nothing, SDate)
        ' The third argument names a keyboard; the test checks that the queued message goes out
        ' with YES as the data of its first inline button. It then checks that the queue empties
        ' once the message is sent.
        SEND_Telegram("6001", "Setujui pembatalan?", "IRKM_YesNo")
        Dim message = Reply(6001)
        Assert.Equal("``` Setujui pembatalan?```", Text(message))
        Assert.Equal("YES", message("reply_markup")("inline_keyboard")(0)(0)("callback_data").ToString)
        WaitFor(Function() Sql("SELECT * FROM Telegram_queue").Rows.Count = 0)
    End Sub

    <Fact>
    Public Sub AnExpiredBotAnswersOnlyWithItsMessage()
        Try
            ' A date of yesterday makes the bot expired, so even an unregistered user who sends a
            ' menu word gets only the contact message. No registration happens, and the flag
            ' RegisterNew is cleared all the same.
            Expired = Today.AddDays(-1)
            RegisterNew = True
            Send(7001, "SUMARIES")
            Assert.Contains("Silahkan hubungi" & vbLf & "RenneDor", Text(Reply(7001)))
            Assert.False(RegisterNew)
            Assert.Equal(0, Sql("SELECT * FROM Telegram_Registered WHERE Chat_ID = '7001'").Rows.Count)
        Finally
            ' Sets the date back to a year ahead, as Start does, so later tests see a live bot.
            Expired = Today.AddYears(1)
        End Try
    End Sub

    <Fact>
    Public Sub RegistersANewUserOnceAndRefillsTheTable()
        RegisterNew = True
        Send(4001, "daftar")
        Assert.Equal("``` Registrasi Sukses```", Text(Reply(4001)))
        ' Each registration opens a message box on the program's forms. The wait closes it, so the
        ' program can go on.
        WaitFor(Function() CloseMessageBoxes() > 0)
        WaitFor(Function() dtTelegram_Registered.Select("Chat_ID = '4001' AND Msg = 'daftar'").Length = 1)
        Assert.False(RegisterNew)

        RegisterNew = True
        ' A second "daftar" from a user who is already registered still clears RegisterNew, but
        ' adds no second row.
        Send(4001, "daftar lagi")
        WaitFor(Function() CloseMessageBoxes() > 0)
        WaitFor(Function() Not RegisterNew)
        Assert.Equal(1, Sql("SELECT * FROM Telegram_Registered WHERE Chat_ID = '4001'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SummaryCountsReturnsBothDiscountsAndServicesOfTodayOnly()
        ' The unregistered user writes first. Waiting for 8001's reply gives the bot time to
        ' handle 9001's message before the empty-updates check below.
        Send(9001, "SUMARIES")
        Send(8001, "SUMARIES")
        Dim report = Text(Reply(8001))
        ' Percentage is 9,000 / 40,400 = 22.28%, and the SubTotal is 42,000 − 1,000 − 600 =
        ' 40,400.
        Assert.Contains(" Total             :    42,000" & vbLf &
                        " Retur Jual        :     1,000" & vbLf &
                        " Discount          :       600" & vbLf &
                        " SubTotal          :    40,400" & vbLf &
                        " *Jasa             :     2,000" & vbLf &
                        " Laba              :     9,000" & vbLf &
                        " Persentase        :    22.28%", report)
        ' An unregistered user gets no report.
        Assert.Empty(Updates(9001))
    End Sub

    <Fact>
    Public Sub DailyTurnoverListsEachDayOfThisMonthInThousands()
        Send(8002, "OMZET HARIAN")
        Dim report = Text(Reply(8002))
        ' Today's row shows the turnover and profit in thousands, 41 and 9, with a percentage of
        ' 22.71.
        Assert.Contains(vbLf & Today.Day.ToString.PadLeft(3) & "          41       9  22.71" & vbLf, report)
        ' The average percentage is taken over every day of the month so far.
        Assert.EndsWith("------------------------------" & vbLf & "             41       9" & (22.705314 / Today.Day).ToString("0.00").PadLeft(7) & vbLf & "```", report)
    End Sub

    <Fact>
    Public Sub MonthlyTurnoverListsEachMonthOfThisYear()
        Send(8003, "OMZET BULANAN")
        Dim report = Text(Reply(8003))
        Assert.Contains("Tahun " & Today.Year, report)
        Assert.Contains(vbLf & Today.Month.ToString.PadLeft(3) & "          41       9  22.71" & vbLf, report)
        ' The average percentage is taken over every month of the year so far.
        Assert.EndsWith("             41       9" & (22.705314 / Today.Month).ToString("0.00").PadLeft(7) & vbLf & "```", report)
    End Sub

    <Fact>
    Public Sub OtherReportOpensTheInlineMenuAndKembaliGoesBack()
        Send(8004, "OTHER REPORT")
        Dim menu = Reply(8004)
        Assert.Equal("``` Pilih Laporan```", Text(menu))
        ' Each row of the inline keyboard holds one button, and the row order gives the order of
        ' the reports.
        Assert.Equal({"SUMARIES PER JENIS HARIAN", "LABA PER JENIS HARIAN", "SUMARIES PER JENIS BULANAN", "LABA PER JENIS BULANAN", "KAS KELUAR KASIR", "KEMBALI"},
                     menu("reply_markup")("inline_keyboard").Select(Function(row) row(0)("callback_data").ToString))
        Press(8004, "KEMBALI")
        Dim back = Reply(8004)
        Assert.Equal("``` Silahkan Pilih Menu```", Text(back))
        ' KEMBALI brings back the main reply keyboard, whose third row starts with DEPOSIT.
        Assert.Equal("DEPOSIT", back("reply_markup")("keyboard")(2)(0)("text").ToString)
    End Sub

    <Fact>
    Public Sub SalesByKindShowSharesOfTodayAndThousandsForTheMonth()
        Press(8005, "SUMARIES PER JENIS HARIAN")
        ' Shares are taken of the 42,000 total: 30,000 / 42,000 = 71.4%, 10,000 / 42,000 = 23.8%
        ' and 2,000 / 42,000 = 4.8%. Kinds are listed from the largest amount down.
        Assert.Contains(" MINUMAN          30,000  71.4%" & vbLf &
                        " SEMBAKO          10,000  23.8%" & vbLf &
                        " JASA              2,000   4.8%" & vbLf &
                        " ------------------------------" & vbLf &
                        " TOTAL            42,000 100.0%", Text(Reply(8005)))
        Press(8005, "SUMARIES PER JENIS BULANAN")
        Dim monthly = Text(Reply(8005))
        ' The monthly version shows the same sales in thousands, so 30,000 prints as 30 and 42,000
        ' as 42.
        Assert.StartsWith("``` PENJUALAN PER JENIS BULANAN" & vbLf & " DALAM RIBUAN", monthly)
        Assert.Contains(" MINUMAN              30  71.4%" & vbLf, monthly)
        Assert.Contains(" TOTAL                42 100.0%", monthly)
    End Sub

    <Fact>
    Public Sub ProfitByKindTakesOffDiscountAndCost()
        Press(8006, "LABA PER JENIS HARIAN")
        ' Profit is the price less the item discount and the cost per kind: 2,900 + 5,000 + 2,000
        ' = 9,900. MINUMAN's share is 5,000 / 9,900 = 50.5%. The 500 on the F1 head does not enter
        ' here.
        Assert.Contains(" MINUMAN           5,000  50.5%" & vbLf &
                        " SEMBAKO           2,900  29.3%" & vbLf &
                        " JASA              2,000  20.2%" & vbLf &
                        " ------------------------------" & vbLf &
                        " TOTAL             9,900 100.0%", Text(Reply(8006)))
    End Sub

    <Fact>
    Public Sub CashOutListsTodaysLines()
        Press(8007, "KAS KELUAR KASIR")
        ' Only today's K1 line is listed; the fixed-width line keeps just the first four
        ' characters of ADM01.
        Assert.Contains(" Beli galon air      18,000ADM0" & vbLf &
                        " ------------------------------" & vbLf &
                        " TOTAL               18,000" & vbLf & "```", Text(Reply(8007)))
    End Sub

    <Fact>
    Public Sub DepositBooksAJournalUnderTheNextNumber()
        ' Journal numbers are the terminal ID, then the date as yyMMdd, then a counter; the first
        ' deposit of the day gets 1001 and the next one 1002.
        Dim prefix = "T1" & Today.ToString("yyMMdd")
        Send(3001, "DEPOSIT")
        Assert.Equal("``` Input Nominal```", Text(Reply(3001)))
        Send(3001, "150000")
        Assert.Equal("``` Deposit Sebesar 150,000 Sukses```", Text(Reply(3001)))
        Send(3001, "MANDIRI")
        Reply(3001)
        Send(3001, "2500")
        Reply(3001)
        Assert.Equal({prefix & "1001|150000", prefix & "1002|2500"},
                     Sql("SELECT No_Trx, Nominal FROM Jurnal_Head ORDER BY No_Trx").Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)))
        ' The 2,500 deposit is booked as a debit line and a matching credit line, so debit and
        ' credit balance.
        Assert.Equal({"1|1111031004|2500|0", "2|1111021007|0|2500"},
                     Sql("SELECT Idx, KodeAkun, Debet, Kredit FROM Jurnal_Detail WHERE No_Trx = @p0 ORDER BY Idx", prefix & "1002").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))

        Send(3001, "BCA")
        Reply(3001)
        ' A word where the amount should be gives an error reply and books nothing, so Jurnal_Head
        ' keeps its two rows.
        Send(3001, "seratus")
        Assert.StartsWith("``` Error :", Text(Reply(3001)))
        Assert.Equal(2, Sql("SELECT * FROM Jurnal_Head").Rows.Count)
    End Sub

    <Fact>
    Public Sub AuthorisationAnswersSetTheirFlagsAndReachTheInbox()
        NoTrx = "TRX-1"
        Otorisasi = True
        ' An unregistered user's answer is not taken.
        Send(9001, "YES")
        Press(5001, "YES")
        WaitFor(Function() Not Otorisasi)
        Assert.True(Otorizhed And Not UnOtorizhed)

        OtorisasiStockOpname = True
        Send(5001, "NO")
        WaitFor(Function() Not OtorisasiStockOpname)
        Assert.True(UnOtorizhedStockOpname And Not OtorizhedStockOpname)

        ' An answer too long for the inbox fails to be stored; the bot goes on and takes the next.
        OtorisasiPiutang = True
        ' The 4,001-character answer cannot be stored in the inbox. The bot then takes the "Y"
        ' that follows, so Piutang is approved.
        Send(5001, New String("n"c, 4001))
        Send(5001, "Y")
        WaitFor(Function() Not OtorisasiPiutang)
        Assert.True(OtorizhedPiutang)
        WaitFor(Function() Sql("SELECT * FROM Telegram_Inbox").Rows.Count = 3)
        ' Each row holds the sender, the answer, NoTrx and the type of authorisation that was
        ' pending. Ordering by Tipe gives Pembatalan, Piutang, StockOpname.
        Assert.Equal({"5001|YES|TRX-1|Pembatalan", "5001|Y|TRX-1|Piutang", "5001|NO|TRX-1|StockOpname"},
                     Sql("SELECT * FROM Telegram_Inbox ORDER BY Tipe").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub ExitEndsEverySPTelegramProcess()
        ' tests/run puts a copy of mono named "SP Telegram" beside the program, as the start does.
        Dim info As New ProcessStartInfo(Application.StartupPath & "/SP Telegram", """SP Telegram.exe""") With {
            .UseShellExecute = False, .WorkingDirectory = Application.StartupPath}
        ' TELEGRAM_API_URL is where Program reads the API address. Pointing the second copy at
        ' another address keeps it from reading the updates that the tests use.
        info.EnvironmentVariables("TELEGRAM_API_URL") = "http://127.0.0.1:9"
        Using launched = Process.Start(info)
            WaitFor(Function() Process.GetProcessesByName("SP Telegram").Any())
            ' Kill_Me must end the second "SP Telegram" process as well; the test allows it ten
            ' seconds to exit.
            Kill_Me()
            Assert.True(launched.WaitForExit(10000))
        End Using
    End Sub
End Class
