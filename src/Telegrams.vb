Imports System.Data.SqlClient
Imports System.Net

Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types.ReplyMarkups

''' <summary>
''' Module-level state ties everything together: the update handlers copy the sender and text into
''' shared fields, MessageHandler reads them to pick a report or a pending workflow, and the report
''' builders write their text into module strings that the handler then sends back as monospaced
''' Markdown.
''' </summary>
Module Telegrams

    ''' <summary>
    ''' Created in InitBot; every send, delete and edit call goes through it, so InitBot must run
    ''' before any handler or send method is used.
    ''' </summary>
    Private BOT As TelegramBotClient
    ''' <summary>
    ''' Inline keyboards send their button text back as callback data, and OnCallbackQuery passes
    ''' that data into MessageHandler, so each label must match one of the menu strings compared
    ''' there.
    ''' </summary>
    Public IRKM_Default As InlineKeyboardMarkup
    ''' <summary>
    ''' Reply keyboards send the button text as an ordinary text message, which reaches
    ''' MessageHandler through OnMessageReceived.
    ''' </summary>
    Public RKM_Default As New ReplyKeyboardMarkup
    Public IRKM_YesNo As InlineKeyboardMarkup
    Public RKM_YesNo As New ReplyKeyboardMarkup
    Public IRKM_OtherReport As InlineKeyboardMarkup
    ''' <summary>
    ''' Sender chat id, message text and message id of the update being handled; both update
    ''' handlers overwrite them, and MessageHandler and isExpired read them.
    ''' </summary>
    Private uid As String, msg As String, msgid As Integer
    ' One update is handled at a time, since the handler reads the user and message from the fields above.
    Private Handling As New Threading.SemaphoreSlim(1)
    ''' <summary>
    ''' Amount parsed from the user's reply while Jurnaling is set, then written by GET_INS_NUM and
    ''' INS_Detail.
    ''' </summary>
    Private Nominal As Double
    ''' <summary>
    ''' Report text built by GET_Summaries and sent by MessageHandler; it is set to an empty string
    ''' when the report fails.
    ''' </summary>
    Private Sumaries As String
    Private OmzetHarian As String
    Private OmzetBulanan As String
    ''' <summary>
    ''' Filled by both GET_Summaries_PerJenis and GET_Laba_PerJenis, so it holds whichever per-type
    ''' report ran last.
    ''' </summary>
    Private SalesPerJenis As String
    Private KasKeluar As String
    ''' <summary>
    ''' Error log path next to the executable; Logging appends to it.
    ''' </summary>
    Private LogFile As String = Application.StartupPath & "\ErrorLog.txt"
    ''' <summary>
    ''' Transaction number stored with each authorization reply in Telegram_Inbox; other code sets
    ''' it before it sets one of the Otorisasi flags.
    ''' </summary>
    Public NoTrx As String
    ''' <summary>
    ''' Shared reader used by GET_OMZETHARIAN and GET_OMZETBULANAN; each query closes it in a
    ''' Finally block before the next query reuses it.
    ''' </summary>
    Private Reader As SqlDataReader
    ''' <summary>
    ''' Journal number that GET_INS_NUM creates and INS_Detail reuses, so the head row and the
    ''' detail rows share one No_Trx.
    ''' </summary>
    Private strID As String
    ''' <summary>
    ''' When True, the next message from any chat is stored in Telegram_Registered as a new user;
    ''' MessageHandler clears it after one attempt.
    ''' </summary>
    Public RegisterNew As Boolean = False
    ''' <summary>
    ''' Set by the DEPOSIT, BCA and MANDIRI menu items so that the next message is read as an
    ''' amount; cleared whether the journal succeeds or fails.
    ''' </summary>
    Private Jurnaling As Boolean = False
    ''' <summary>
    ''' Credit side chosen with the deposit menu; INS_Detail only recognises KAS, BCA and MANDIRI.
    ''' </summary>
    Private AkunKredit As String = ""

    ''' <summary>
    ''' Each authorization kind uses three flags: the Otorisasi flag marks a pending question, and
    ''' MessageHandler answers it by setting exactly one of the Otorizhed or UnOtorizhed pair and
    ''' then clearing the pending flag.
    ''' </summary>
    Public Otorisasi As Boolean = False
    Public Otorizhed As Boolean = False
    Public UnOtorizhed As Boolean = False

    Public OtorisasiPiutang As Boolean = False
    Public OtorizhedPiutang As Boolean = False
    Public UnOtorizhedPiutang As Boolean = False

    Public OtorisasiTukarPoint As Boolean = False
    Public OtorizhedTukarPoint As Boolean = False
    Public UnOtorizhedTukarPoint As Boolean = False

    Public OtorisasiPenggunaanStock As Boolean = False
    Public OtorizhedPenggunaanStock As Boolean = False
    Public UnOtorizhedPenggunaanStock As Boolean = False

    Public OtorisasiStockOpname As Boolean = False
    Public OtorizhedStockOpname As Boolean = False
    Public UnOtorizhedStockOpname As Boolean = False

    ''' <summary>
    ''' Built once when the module is initialised, so it uses whatever Public_Var.Naper holds at
    ''' that moment.
    ''' </summary>
    Private Expired_Message As String = "Oops.. Terjadi Kesalahan pada server" & vbCrLf &
                                        "Silahkan hubungi" & vbCrLf &
                                         Public_Var.Naper & vbCrLf &
                                         "untuk info lebih lanjut"
    ''' <summary>
    ''' Connects the bot and wires its events, then builds the shared keyboards; the keyboards are
    ''' built even when the connection fails, because they sit outside the Try.
    ''' </summary>
    Public Sub InitBot()
        Try
            ' Forces TLS 1.2 for the HTTPS calls the client makes; it is set before the client is
            ' created so that the first request already uses it.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            BOT = New TelegramBotClient(Public_Var.TelegramToken)

            ' Handlers are attached before StartReceiving so that no update arrives without a
            ' handler; only message, callback and receive-error events do any work.
            AddHandler BOT.OnUpdate, AddressOf OnUpdate
            AddHandler BOT.OnMessage, AddressOf OnMessageReceived
            AddHandler BOT.OnMessageEdited, AddressOf OnMessageEdited
            AddHandler BOT.OnCallbackQuery, AddressOf OnCallbackQuery
            AddHandler BOT.OnInlineQuery, AddressOf BotOnInlineQueryReceived
            AddHandler BOT.OnInlineResultChosen, AddressOf BotOnChosenInlineResultReceived
            AddHandler BOT.OnReceiveError, AddressOf BotOnReceiveError

            ' A freshly created client is not receiving yet, so this normally calls
            ' StartReceiving; the Else branch only logs.
            If BOT.IsReceiving = False Then
                BOT.StartReceiving()
            Else
                Logging(Now.ToString & ": " & "Bot StartReceiving")
            End If

            Logging(Now.ToString & ": " & "Bot Started")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Logging(Now.ToString & ": " & ex.Message)
        End Try

        ' One specific value of Public_Var.Naper adds a third row of deposit buttons; these
        ' buttons lead to the Jurnaling workflow in MessageHandler.
        If Public_Var.Naper = "RenneDor" Then
            IRKM_Default = New InlineKeyboardButton()() _
               {
               New InlineKeyboardButton() {"SUMARIES", "OTHER REPORT"},
               New InlineKeyboardButton() {"OMZET HARIAN", "OMZET BULANAN"},
               New InlineKeyboardButton() {"DEPOSIT", "BCA", "MANDIRI"}
               }
        Else
            IRKM_Default = New InlineKeyboardButton()() _
               {
               New InlineKeyboardButton() {"SUMARIES", "OTHER REPORT"},
               New InlineKeyboardButton() {"OMZET HARIAN", "OMZET BULANAN"}
               }
        End If


        ' KEMBALI on this keyboard reaches the KEMBALI branch of MessageHandler, which removes the
        ' inline keyboard and shows the default menu again.
        IRKM_YesNo = New InlineKeyboardButton()() _
               {
               New InlineKeyboardButton() {"YES", "NO"},
               New InlineKeyboardButton() {"KEMBALI"}
               }


        If Public_Var.Naper = "RenneDor" Then
            RKM_Default.Keyboard = New KeyboardButton()() _
               {
                   New KeyboardButton() {"SUMARIES", "OMZET HARIAN"},
                   New KeyboardButton() {"OTHER REPORT", "OMZET BULANAN"},
                   New KeyboardButton() {"DEPOSIT", "BCA", "MANDIRI"}
               }

        Else
            RKM_Default.Keyboard = New KeyboardButton()() _
               {
                   New KeyboardButton() {"SUMARIES", "OMZET HARIAN"},
                   New KeyboardButton() {"OTHER REPORT", "OMZET BULANAN"}
               }
        End If

        ' Each label here is the exact upper-case string MessageHandler compares against to choose
        ' a per-type or cash-out report.
        IRKM_OtherReport = New InlineKeyboardButton()() _
               {
               New InlineKeyboardButton() {"SUMARIES PER JENIS HARIAN"},
               New InlineKeyboardButton() {"LABA PER JENIS HARIAN"},
               New InlineKeyboardButton() {"SUMARIES PER JENIS BULANAN"},
               New InlineKeyboardButton() {"LABA PER JENIS BULANAN"},
               New InlineKeyboardButton() {"KAS KELUAR KASIR"},
                New InlineKeyboardButton() {"KEMBALI"}
               }
        ' ResizeKeyboard lets the client shrink the reply keyboard to fit its buttons instead of
        ' its default height.
        RKM_Default.ResizeKeyboard = True

        RKM_YesNo.Keyboard = New KeyboardButton()() _
               {
                   New KeyboardButton() {"YES", "NO"},
                   New KeyboardButton() {"KEMBALI"}
               }
        RKM_YesNo.ResizeKeyboard = True


    End Sub

    ''' <summary>
    ''' Logs only the fact that a receive error occurred, not its details.
    ''' </summary>
    Private Sub BotOnReceiveError(ByVal sender As Object, ByVal e As ReceiveErrorEventArgs)
        Logging(Now.ToString & ": " & "BotOnReceiveError")
    End Sub
    Private Sub BotOnChosenInlineResultReceived(ByVal sender As Object, ByVal e As ChosenInlineResultEventArgs)
    End Sub
    Private Sub BotOnInlineQueryReceived(ByVal sender As Object, ByVal e As InlineQueryEventArgs)
    End Sub

    Private Sub OnMessageEdited(ByVal sender As Object, ByVal e As MessageEventArgs)
    End Sub
    Private Sub OnUpdate(ByVal sender As Object, ByVal e As UpdateEventArgs)

    End Sub
    ''' <summary>
    ''' Appends one line to ErrorLog.txt; callers put the timestamp in Text themselves. A failed
    ''' write is shown in a message box and is not retried.
    ''' </summary>
    Public Sub Logging(ByVal Text As String)
        Try
            System.IO.File.AppendAllText(LogFile, Text & Environment.NewLine)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds today's sales summary from four queries (line totals, invoice-level discount, returns
    ''' and the Jenis 1000 subtotal), stores it in Sumaries and returns it; any exception leaves
    ''' Sumaries empty.
    ''' </summary>
    Public Function GET_Summaries()
        Dim mCmd As New SqlCommand

        Try
            Dim Reader As SqlDataReader
            ' Locals are zero until a query assigns them, so a query that returns no row adds
            ' nothing to the totals.
            Dim Total, Subtotal, SubDiscount, SubHPP, Retur, Jasa, HPPRetur As Double
            Dim Percent, Percent2, Laba, LabaTanpaJasa As Double
            Dim strTotal, strSubtotal, strSubDiscount, strRetur, strJasa, strLaba, strLabaTanpaJasa, strPercent, strPercent2 As String


            With mCmd
                .Connection = SQL_Conn.Open
                ' The date is concatenated as text, so this relies on the current culture's date
                ' format being one SQL Server can parse; the time bounds cover the whole day.
                .CommandText = "SELECT ISNULL(SUM(SubHPP),0) AS HPP, " &
                                  "ISNULL(SUM(SubTotal),0) AS Subtotal, " &
                                  "ISNULL(SUM(SubDiscount ),0) AS SubDiscount  " &
                               "FROM JualDetail " &
                               "WHERE TglFak BETWEEN '" & Date.Today.Date & " 00:00:00.000' AND '" & Date.Today.Date & " 23:59:59.000'"
            End With
            Reader = mCmd.ExecuteReader
            If Reader.Read Then
                ' ISNULL in the query turns an empty day into 0, so these conversions to Double do
                ' not meet DBNull.
                Subtotal = Reader("Subtotal") : SubDiscount = Reader("SubDiscount") : SubHPP = Reader("HPP")
            End If
            Reader.Close()

            With mCmd
                ' Assigning the connection again before each query keeps mCmd bound to
                ' SQL_Conn.Open for this query as well.
                .Connection = SQL_Conn.Open
                .CommandText = "SELECT ISNULL(SUM(Disc_Akhir),0) AS Disc_Akhir " &
                               "FROM JualHead " &
                               "WHERE TglFaktur BETWEEN '" & Date.Today.Date & " ' AND '" & Date.Today.Date & "'"
            End With
            Reader = mCmd.ExecuteReader
            If Reader.Read Then
                ' Invoice-level discount is added to the line discounts, so SubDiscount holds
                ' every discount given today.
                SubDiscount += Reader("Disc_Akhir")
            End If
            Reader.Close()


            mCmd.CommandText = "SELECT ISNULL(SUM(SubHarga),0) AS Retur,ISNULL(SUM(SubHPP),0) AS HPPRetur  " &
                               "FROM ReturJual " &
                               "WHERE Tanggal='" & Date.Today.Date & "'"
            Reader = mCmd.ExecuteReader
            If Reader.Read Then
                Retur = Reader("Retur") : HPPRetur = Reader("HPPRetur")
            End If
            Reader.Close()

            ' Net sales after discount and returns. Example: Subtotal 1,000,000, discount 50,000
            ' and returns 100,000 give Total 850,000.
            Total = Subtotal - SubDiscount - Retur
            ' Returned goods give back their cost, so HPPRetur is added back. With HPP 600,000 and
            ' HPPRetur 60,000 in the example above, Laba = 1,000,000 − 100,000 − 50,000 − 600,000
            ' + 60,000 = 310,000.
            Laba = Subtotal - Retur - SubDiscount - SubHPP + HPPRetur

            mCmd.CommandText = "SELECT ISNULL(SUM(SubTotal),0) AS Jasa  " &
                               "FROM JualDetail " &
                               "WHERE Jenis=1000 AND " &
                                      "TglFak BETWEEN '" & Date.Today.Date & " 00:00:00.000' AND '" & Date.Today.Date & " 23:59:59.000'"
            Reader = mCmd.ExecuteReader
            If Reader.Read Then
                Jasa = Reader("Jasa")
                ' LabaTanpaJasa is only assigned when the Jasa query returns a row; otherwise it
                ' stays 0.
                LabaTanpaJasa = Laba - Jasa
            End If
            Reader.Close()

            ''Calculate
            Percent = Laba / Total * 100
            Percent2 = LabaTanpaJasa / (Total - Jasa) * 100
            ''Formating
            strTotal = Format$(Subtotal, "###,##0")
            If Len(strTotal) < 9 Then strTotal = Space(9 - Len(strTotal)) & strTotal

            strSubtotal = Format$(Total, "###,##0")
            If Len(strSubtotal) < 9 Then strSubtotal = Space(9 - Len(strSubtotal)) & strSubtotal

            strSubDiscount = Format$(SubDiscount, "###,##0")
            If Len(strSubDiscount) < 9 Then strSubDiscount = Space(9 - Len(strSubDiscount)) & strSubDiscount

            strRetur = Format$(Retur, "###,##0")
            If Len(strRetur) < 9 Then strRetur = Space(9 - Len(strRetur)) & strRetur

            strJasa = Format$(Jasa, "###,##0")
            If Len(strJasa) < 9 Then strJasa = Space(9 - Len(strJasa)) & strJasa

            strLaba = Format$(Laba, "###,##0")
            If Len(strLaba) < 9 Then strLaba = Space(9 - Len(strLaba)) & strLaba

            strLabaTanpaJasa = Format$(LabaTanpaJasa, "###,##0")
            If Len(strLabaTanpaJasa) < 9 Then strLabaTanpaJasa = Space(9 - Len(strLabaTanpaJasa)) & strLabaTanpaJasa

            strPercent = Format$(Percent, "###,##0.#0")
            If Len(strPercent) < 8 Then strPercent = Space(8 - Len(strPercent)) & strPercent

            strPercent2 = Format$(Percent2, "###,##0.#0")
            If Len(strPercent2) < 8 Then strPercent2 = Space(8 - Len(strPercent2)) & strPercent2

            ' The "Total" line shows the gross Subtotal and the "SubTotal" line shows the net
            ' Total, because the two strings were formatted the other way round above.
            Sumaries = "Laporan Penjualan" & vbCrLf &
                        " " & Format$(Now, "dd.MM.yyyy h:mm tt") & vbCrLf & vbCrLf &
                       " Total             : " & strTotal & vbCrLf &
                        " Retur Jual        : " & strRetur & vbCrLf &
                       " Discount          : " & strSubDiscount & vbCrLf &
                       " SubTotal          : " & strSubtotal & vbCrLf &
                       " *Jasa             : " & strJasa & vbCrLf &
                       " Laba              : " & strLaba & vbCrLf &
                       " Persentase        : " & strPercent & "%" & vbCrLf



        Catch ex As Exception
            Sumaries = ""
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        ' Returns the module string, so a failed run returns an empty string rather than throwing.
        Return Sumaries
    End Function

    ''' <summary>
    ''' Sales per product type between Dari and Sahpai; Tipe becomes part of the title, and only the
    ''' exact monthly label switches all amounts to thousands.
    ''' </summary>
    Private Sub GET_Summaries_PerJenis(ByVal Dari As Date, ByVal Sampai As Date, ByVal Tipe As String)
        Dim mCmd As SqlCommand
        Dim mDA As SqlDataAdapter
        Dim mDS As New DataSet
        Dim mDT As DataTable
        Dim SubtotalGrandTotal As Double = 0
        Dim Tek As String
        Try
            mCmd = New SqlCommand
            mCmd.Connection = SQL_Conn.Open
            mCmd.CommandType = CommandType.Text
            ' Jual_Detail_Sumaries is grouped by type name and sorted by sales, largest first, so
            ' the report lists the biggest types at the top.
            mCmd.CommandText = "SELECT NamaJenis AS Jenis , ISNULL(SUM(SubTotal),0) AS Subtotal " &
                                "FROM Jual_Detail_Sumaries " &
                                "WHERE TglFak BETWEEN '" & Dari & " 00:00:00.000' AND '" & Sampai & " 23:59:59.000' " &
                                "Group By NamaJenis " &
                                "Order By Subtotal DESC"

            mDA = New SqlDataAdapter(mCmd)
            mDA.Fill(mDS, "MDT_")
            mDT = mDS.Tables("MDT_")

            Tek = "PENJUALAN PER JENIS " & Tipe & vbCrLf &
                  " " & Format$(Now, "dd.MM.yyyy h:mm tt") & vbCrLf & vbCrLf

            ' First pass: the grand total is needed before any percentage can be printed, so it is
            ' summed before the rows are formatted.
            For Each R As DataRow In mDT.Rows
                ' The monthly caller passes exactly this string; any other Tipe, such as "HARIAN",
                ' keeps full rupiah amounts.
                If Tipe = "BULANAN" & vbCrLf & " DALAM RIBUAN" Then
                    SubtotalGrandTotal = SubtotalGrandTotal + (R.Item("Subtotal") / 1000)
                Else
                    SubtotalGrandTotal = SubtotalGrandTotal + R.Item("Subtotal")
                End If

            Next
            Dim tempR, tempSt, tempP As String : Dim lenght As Integer
            ' Second pass: each row is " " + name (12 wide) + amount (11 wide) + percent (7 wide),
            ' 31 characters, matching the dashed rule below.
            For Each R As DataRow In mDT.Rows
                lenght = 12

                tempR = R.Item("Jenis")
                If Len(tempR) > lenght Then
                    ' Names longer than 12 characters are cut to 12; shorter ones are padded on
                    ' the right so the amounts start in the same column.
                    tempR = tempR.Remove(lenght, Len(tempR) - lenght)
                ElseIf Len(tempR) < lenght Then
                    tempR += Space(lenght - Len(tempR))
                End If

                lenght = 11
                If Tipe = "BULANAN" & vbCrLf & " DALAM RIBUAN" Then
                    tempSt = Format$(R.Item("Subtotal") / 1000, "###,##0")
                Else
                    tempSt = Format$(R.Item("Subtotal"), "###,##0")
                End If
                If Len(tempSt) < lenght Then
                    tempSt = Space(lenght - Len(tempSt)) & tempSt
                End If

                lenght = 7
                If Tipe = "BULANAN" & vbCrLf & " DALAM RIBUAN" Then
                    ' Percent share of the grand total. Example: types at 600,000 and 400,000 in
                    ' monthly mode become 600 and 400 with a total of 1,000, giving 60.0% and
                    ' 40.0%.
                    tempP = Format$(((R.Item("Subtotal") / 1000) / SubtotalGrandTotal) * 100, "###,##0.0") & "%"
                Else
                    tempP = Format$(((R.Item("Subtotal")) / SubtotalGrandTotal) * 100, "###,##0.0") & "%"
                End If

                If Len(tempP) < lenght Then
                    tempP = Space(lenght - Len(tempP)) & tempP
                End If
                ''Append Persen
                Tek &= " " & tempR & tempSt & tempP & vbCrLf
            Next

            ''Grand Total

            tempR = "TOTAL"
            lenght = 12
            If Len(tempR) > lenght Then
                tempR = tempR.Remove(lenght, Len(tempR) - lenght)
            ElseIf Len(tempR) < lenght Then
                tempR += Space(lenght - Len(tempR))
            End If

            lenght = 11
            tempSt = Format$(SubtotalGrandTotal, "###,##0")
            If Len(tempSt) < lenght Then
                tempSt = Space(lenght - Len(tempSt)) & tempSt
            End If

            lenght = 7
            ' The total line always shows 100.0% instead of recomputing it.
            tempP = "100.0%"
            If Len(tempP) < lenght Then
                tempP = Space(lenght - Len(tempP)) & tempP
            End If

            Tek &= " ------------------------------" & vbCrLf &
                    " " & tempR & tempSt & tempP & vbCrLf

            ' Only a complete report reaches SalesPerJenis; an exception anywhere above leaves it
            ' empty.
            SalesPerJenis = Tek

        Catch ex As Exception
            SalesPerJenis = ""
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Same layout as GET_Summaries_PerJenis, but each amount is sales minus line discount minus
    ''' cost per type, and the result is written to SalesPerJenis too.
    ''' </summary>
    Private Sub GET_Laba_PerJenis(ByVal Dari As Date, ByVal Sampai As Date, ByVal Tipe As String)
        Dim mCmd As SqlCommand
        Dim mDA As SqlDataAdapter
        Dim mDS As New DataSet
        Dim mDT As DataTable
        Dim SubtotalGrandTotal As Double = 0
        Dim Tek As String
        Try
            mCmd = New SqlCommand
            mCmd.Connection = SQL_Conn.Open
            mCmd.CommandType = CommandType.Text
            ' Profit per type is computed in SQL, so ORDER BY Subtotal sorts by profit, not by
            ' sales.
            mCmd.CommandText = "SELECT NamaJenis AS Jenis , (ISNULL(SUM(SubTotal),0)-ISNULL(SUM(SubDiscount),0)-ISNULL(SUM(SubHPP),0)) AS Subtotal " &
                                "FROM Jual_Detail_Sumaries " &
                                "WHERE TglFak BETWEEN '" & Dari & " 00:00:00.000' AND '" & Sampai & " 23:59:59.000' " &
                                "Group By NamaJenis " &
                                "Order By Subtotal DESC"

            mDA = New SqlDataAdapter(mCmd)
            mDA.Fill(mDS, "MDT_")
            mDT = mDS.Tables("MDT_")

            Tek = "LABA PER JENIS " & Tipe & vbCrLf &
                  " " & Format$(Now, "dd.MM.yyyy h:mm tt") & vbCrLf & vbCrLf

            ' The grand total of profit is the base for the percentages; a type with a negative
            ' profit lowers it and shows a negative share.
            For Each R As DataRow In mDT.Rows
                If Tipe = "BULANAN" & vbCrLf & " DALAM RIBUAN" Then
                    SubtotalGrandTotal = SubtotalGrandTotal + (R.Item("Subtotal") / 1000)
                Else
                    SubtotalGrandTotal = SubtotalGrandTotal + R.Item("Subtotal")
                End If

            Next
            Dim tempR, tempSt, tempP As String
            Dim lenght As Integer
            For Each R As DataRow In mDT.Rows
                lenght = 12

                tempR = R.Item("Jenis")
                If Len(tempR) > lenght Then
                    tempR = tempR.Remove(lenght, Len(tempR) - lenght)
                ElseIf Len(tempR) < lenght Then
                    tempR += Space(lenght - Len(tempR))
                End If

                lenght = 11

                If Tipe = "BULANAN" & vbCrLf & " DALAM RIBUAN" Then
                    tempSt = Format$(R.Item("Subtotal") / 1000, "###,##0")
                Else
                    tempSt = Format$(R.Item("Subtotal"), "###,##0")
                End If
                If Len(tempSt) < lenght Then
                    tempSt = Space(lenght - Len(tempSt)) & tempSt
                End If

                lenght = 7
                If Tipe = "BULANAN" & vbCrLf & " DALAM RIBUAN" Then
                    tempP = Format$(((R.Item("Subtotal") / 1000) / SubtotalGrandTotal) * 100, "###,##0.0") & "%"
                Else
                    tempP = Format$(((R.Item("Subtotal")) / SubtotalGrandTotal) * 100, "###,##0.0") & "%"
                End If
                If Len(tempP) < lenght Then
                    tempP = Space(lenght - Len(tempP)) & tempP
                End If
                ''Append Persen
                Tek &= " " & tempR & tempSt & tempP & vbCrLf
            Next

            ''Grand Total

            tempR = "TOTAL"
            lenght = 12
            If Len(tempR) > lenght Then
                tempR = tempR.Remove(lenght, Len(tempR) - lenght)
            ElseIf Len(tempR) < lenght Then
                tempR += Space(lenght - Len(tempR))
            End If

            lenght = 11
            tempSt = Format$(SubtotalGrandTotal, "###,##0")
            If Len(tempSt) < lenght Then
                tempSt = Space(lenght - Len(tempSt)) & tempSt
            End If

            lenght = 7
            tempP = "100.0%"
            If Len(tempP) < lenght Then
                tempP = Space(lenght - Len(tempP)) & tempP
            End If

            Tek &= " ------------------------------" & vbCrLf &
                    " " & tempR & tempSt & tempP & vbCrLf

            ' Shares the SalesPerJenis field with the sales report, so the caller must send it
            ' before another per-type report runs.
            SalesPerJenis = Tek

        Catch ex As Exception
            SalesPerJenis = ""
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Lists cash-journal entries between Dari and Sampai with their total; both current callers
    ''' pass today for both bounds.
    ''' </summary>
    Private Sub GET_KasKeluar(ByVal Dari As Date, ByVal Sampai As Date)
        Dim mCmd As SqlCommand
        Dim mDA As SqlDataAdapter
        Dim mDS As New DataSet
        Dim mDT As DataTable
        Dim SubtotalGrandTotal As Double = 0
        Dim Tek As String
        Try
            mCmd = New SqlCommand
            mCmd.Connection = SQL_Conn.Open
            mCmd.CommandType = CommandType.Text
            ' Rows are ordered by No_Trx so entries appear in the order they were numbered.
            mCmd.CommandText = "SELECT * FROM Jurnal_Kasir  " &
                               "WHERE Tgl_Trx BETWEEN '" & Dari & "' AND '" & Sampai & "' " &
                               "Order By No_Trx"

            mDA = New SqlDataAdapter(mCmd)
            mDA.Fill(mDS, "MDT_")
            mDT = mDS.Tables("MDT_")

            Tek = "KAS KELUAR KASIR" & vbCrLf &
                  " " & Format$(Now, "dd.MM.yyyy h:mm tt") & vbCrLf & vbCrLf

            Dim tempR, tempSt, tempP As String
            Dim lenght As Integer
            For Each R As DataRow In mDT.Rows
                ' The total is summed in the same loop that prints the rows, because the total
                ' line comes after all rows.
                SubtotalGrandTotal = SubtotalGrandTotal + R.Item("Nominal")
                ' Columns are description 17, amount 9 and user 4, plus the leading space; the
                ' total line leaves out the user column.
                lenght = 17

                tempR = R.Item("Keterangan")
                If Len(tempR) > lenght Then
                    tempR = tempR.Remove(lenght, Len(tempR) - lenght)
                ElseIf Len(tempR) < lenght Then
                    tempR += Space(lenght - Len(tempR))
                End If

                lenght = 9
                tempSt = Format$(R.Item("Nominal"), "###,##0")
                If Len(tempSt) < lenght Then
                    tempSt = Space(lenght - Len(tempSt)) & tempSt
                End If

                lenght = 4
                ' The user id is cut to 4 characters, or padded on the left when shorter, so it
                ' stays right-aligned.
                tempP = R.Item("UserID")
                If Len(tempP) > lenght Then
                    tempP = tempP.Remove(lenght, Len(tempP) - lenght)
                ElseIf Len(tempP) < lenght Then
                    tempP = Space(lenght - Len(tempP)) & tempP
                End If

                Tek &= " " & tempR & tempSt & tempP & vbCrLf
            Next

            ''Grand Total

            tempR = "TOTAL"
            lenght = 17
            If Len(tempR) > lenght Then
                tempR = tempR.Remove(lenght, Len(tempR) - lenght)
            ElseIf Len(tempR) < lenght Then
                tempR += Space(lenght - Len(tempR))
            End If

            lenght = 9
            tempSt = Format$(SubtotalGrandTotal, "###,##0")
            If Len(tempSt) < lenght Then
                tempSt = Space(lenght - Len(tempSt)) & tempSt
            End If

            Tek &= " ------------------------------" & vbCrLf &
                    " " & tempR & tempSt & vbCrLf

            ' An exception leaves KasKeluar empty, and MessageHandler then sends an empty code
            ' block.
            KasKeluar = Tek

        Catch ex As Exception
            KasKeluar = ""
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a day-by-day sales and profit table for the current month up to today, in thousands,
    ''' with a total row and the plain average of the daily margins.
    ''' </summary>
    Private Sub GET_OMZETHARIAN()
        Dim AVG As Double
        ' The header columns TGL, SALES, LABA and % match row widths 3, 12, 8 and 7, which add up
        ' to the 30-character dashed rule.
        OmzetHarian = vbCrLf & "OMZET HARIAN" & vbCrLf &
                         Format$(GetFirstDayOfMonth(Date.Today.Date), "dd-MM-yy") & " SD " & Format$(Date.Today.Date, "dd-MM-yy") & " " & vbCrLf &
                         "*Dalam Ribuan Rupiah*" & vbCrLf &
                         "------------------------------" & vbCrLf &
                         "TGL       SALES    LABA     % " & vbCrLf &
                         "------------------------------" & vbCrLf

        Dim Total, SubHPP, SubDiscount, Percent As Double
        Dim strTotal, strSubHPP, strSubDiscount, strPercent As String
        Dim TotalLaba, grandTotal As Double
        ' Days from the first of the month to tomorrow equals today's day number. Example: on the
        ' 15th the loop runs 15 times, for days 1 to 15.
        Dim hari As Integer = DateDiff(DateInterval.Day, GetFirstDayOfMonth(Date.Today.Date), DateAdd(DateInterval.Day, 1, Date.Today.Date))
        ''Loop Set
        For i = 1 To hari
            ' DoEvents keeps the form responsive during the per-day queries.
            Application.DoEvents()
            Dim mCmdDisc As New SqlCommand
            Dim tglTrx As Date

            ' Day i of the month, counting from the first day.
            tglTrx = DateAdd(DateInterval.Day, i - 1, GetFirstDayOfMonth(Date.Today.Date))

            Dim Disc As Double
            With mCmdDisc
                .Connection = SQL_Conn.Open                                             'get discount seluruh
                ' Invoice-level discounts for this single date are fetched separately and added to
                ' the line discounts below.
                .CommandText = "Select ISNULL(SUM(Disc_Akhir),0) FROM JualHead " &
                                  "WHERE  TglFaktur BETWEEN '" & tglTrx & "' AND '" & tglTrx & "'"
            End With
            Try
                Reader = mCmdDisc.ExecuteReader
                If Reader.Read Then
                    Disc = Reader.GetValue(0)
                Else
                    Disc = 0
                End If
            Catch ex As Exception
                Disc = 0
            Finally
                ' The shared Reader is closed before the next query; the query after it needs the
                ' connection free.
                If Reader IsNot Nothing Then Reader.Close()
            End Try

            Dim mCmdT As New SqlCommand
            With mCmdT
                .Connection = SQL_Conn.Open ''get sales and sub laba seluruh
                ' On a day without sales the SUMs return NULL, converting DBNull to Double throws,
                ' and the Catch below sets the whole row to zero.
                .CommandText = "Select SUM(SubTotal),SUM(SubHPP),SUM(SubDiscount) FROM Jual_Head_Detail " &
                                  "WHERE TglFak BETWEEN '" & tglTrx & "' AND '" & tglTrx & " 23:59:59'"
            End With
            Try
                Reader = mCmdT.ExecuteReader
                If Reader.Read Then
                    Total = Reader.GetValue(0)
                    SubHPP = Reader.GetValue(1)
                    SubDiscount = Reader.GetValue(2) + Disc
                    ' Margin on net sales. Example: sales 1,000,000, total discount 100,000 and
                    ' cost 600,000 give net 900,000, profit 300,000 and 33.33%; the row then shows
                    ' 900 and 300.
                    Percent = ((Total - SubHPP - SubDiscount) / (Total - SubDiscount)) * 100
                Else
                    Total = 0
                    SubHPP = 0
                    SubDiscount = 0
                    Percent = 0
                End If

            Catch ex As Exception
                Total = 0
                SubHPP = 0
                SubDiscount = 0
                Percent = 0
            Finally
                If Reader IsNot Nothing Then Reader.Close()
            End Try
            ''=========================================================
            grandTotal += Total - SubDiscount
            TotalLaba += Total - SubDiscount - SubHPP
            ' AVG collects the daily percentages unweighted, so a small day counts as much as a
            ' large one.
            AVG += Percent

            ''Format
            strTotal = i.ToString
            If Len(strTotal) < 3 Then
                strTotal = Space(3 - Len(strTotal)) & strTotal
            End If

            strSubDiscount = Format$((Total - SubDiscount) / 1000, "###,##0")
            If Len(strSubDiscount) < 12 Then
                strSubDiscount = Space(12 - Len(strSubDiscount)) & strSubDiscount
            End If

            strSubHPP = Format$((Total - SubDiscount - SubHPP) / 1000, "###,##0")
            If Len(strSubHPP) < 8 Then
                strSubHPP = Space(8 - Len(strSubHPP)) & strSubHPP
            End If

            strPercent = Format$(Percent, "###,##0.#0")
            If Len(strPercent) < 7 Then
                strPercent = Space(7 - Len(strPercent)) & strPercent
            End If
            OmzetHarian += strTotal & strSubDiscount & strSubHPP & strPercent & vbCrLf
        Next
        ' Dividing by hari averages over every day so far, zero-sale days included.
        AVG = AVG / hari
        ''Summaries
        ''Format
        strSubDiscount = Format$(grandTotal / 1000, "###,##0")
        If Len(strSubDiscount) < 12 Then
            strSubDiscount = Space(12 - Len(strSubDiscount)) & strSubDiscount
        End If

        strSubHPP = Format$(TotalLaba / 1000, "###,##0")
        If Len(strSubHPP) < 8 Then
            strSubHPP = Space(8 - Len(strSubHPP)) & strSubHPP
        End If

        strPercent = Format$(AVG, "###,##0.#0")
        If Len(strPercent) < 7 Then
            strPercent = Space(7 - Len(strPercent)) & strPercent
        End If
        ' The total row starts with three spaces in place of the day column.
        OmzetHarian &= "------------------------------" & vbCrLf &
                       "   " & strSubDiscount & strSubHPP & strPercent & vbCrLf ''SUM
    End Sub

    ''' <summary>
    ''' Builds a month-by-month table for the current year with the same columns and formulas as
    ''' GET_OMZETHARIAN, using each month's first and last day as bounds.
    ''' </summary>
    Private Sub GET_OMZETBULANAN()

        Dim Total, SubHPP, SubDiscount, Percent As Double
        Dim strTotal, strSubHPP, strSubDiscount, strPercent As String
        Dim TotalLaba, grandTotal, AVG As Double
        Dim tahun As String = Format$(Date.Today.Date, "yyyy")

        OmzetBulanan = vbCrLf & "OMZET BULANAN" & vbCrLf & "Tahun " & tahun & vbCrLf &
                         "*Dalam Ribuan Rupiah*" & vbCrLf &
                         "------------------------------" & vbCrLf &
                         "BLN       SALES    LABA     % " & vbCrLf &
                         "------------------------------" & vbCrLf

        ''Loop Set
        For i = 1 To 12
            Application.DoEvents()

            Dim mCmdDisc As New SqlCommand
            Dim tglAwal, tglAkhir As Date

            ' CDate parses the year-month-day text, and the first and last day of that month
            ' become the query bounds.
            tglAwal = GetFirstDayOfMonth(CDate(tahun & "-" & CStr(i) & "-1"))
            tglAkhir = GetLastDayOfMonth(CDate(tahun & "-" & CStr(i) & "-1"))
            ''get Discount seluruh nota
            Dim Disc As Double
            With mCmdDisc
                .Connection = SQL_Conn.Open
                .CommandText = "Select ISNULL(SUM(Disc_Akhir),0) FROM JualHead " &
                                  "WHERE TglFaktur BETWEEN '" & tglAwal & "' AND '" & tglAkhir & "'"
            End With
            Try
                Reader = mCmdDisc.ExecuteReader
                If Reader.Read Then
                    Disc = Reader.GetValue(0)
                Else
                    Disc = 0
                End If
            Catch ex As Exception
                Disc = 0
            Finally
                If Reader IsNot Nothing Then Reader.Close()
            End Try

            ''get Detail
            Dim mCmdT As New SqlCommand
            With mCmdT
                .Connection = SQL_Conn.Open
                ' The upper bound gets 23:59:59 appended so that sales on the last day of the
                ' month are included.
                .CommandText = "Select SUM(SubTotal),SUM(SubHPP),SUM(SubDiscount) FROM Jual_Head_Detail " &
                                  "WHERE TglFak BETWEEN '" & tglAwal & "' AND '" & tglAkhir & " 23:59:59'"
            End With
            Try
                Reader = mCmdT.ExecuteReader
                If Reader.Read Then
                    Total = Reader.GetValue(0)
                    SubHPP = Reader.GetValue(1)
                    SubDiscount = Reader.GetValue(2) + Disc
                    Percent = ((Total - SubHPP - SubDiscount) / (Total - SubDiscount)) * 100
                Else
                    Total = 0
                    SubHPP = 0
                    SubDiscount = 0
                    Percent = 0
                End If

            Catch ex As Exception
                Total = 0
                SubHPP = 0
                SubDiscount = 0
                Percent = 0
            Finally
                If Reader IsNot Nothing Then Reader.Close()
            End Try
            ''=========================================================
            grandTotal += Total - SubDiscount
            TotalLaba += Total - SubDiscount - SubHPP
            AVG += Percent
            ''Format
            strTotal = i.ToString
            If Len(strTotal) < 3 Then
                strTotal = Space(3 - Len(strTotal)) & strTotal
            End If

            strSubDiscount = Format$((Total - SubDiscount) / 1000, "###,##0")
            If Len(strSubDiscount) < 12 Then
                strSubDiscount = Space(12 - Len(strSubDiscount)) & strSubDiscount
            End If

            strSubHPP = Format$((Total - SubDiscount - SubHPP) / 1000, "###,##0")
            If Len(strSubHPP) < 8 Then
                strSubHPP = Space(8 - Len(strSubHPP)) & strSubHPP
            End If

            strPercent = Format$(Percent, "###,##0.#0")
            If Len(strPercent) < 7 Then
                strPercent = Space(7 - Len(strPercent)) & strPercent
            End If
            OmzetBulanan += strTotal & strSubDiscount & strSubHPP & strPercent & vbCrLf
        Next
        ' Dividing by the current month number averages over the months so far. Example: in March
        ' the three monthly percentages are summed and divided by 3, and later zero months add
        ' nothing.
        AVG = (AVG / Date.Today.Month)
        ''Summaries
        ''Format
        strSubDiscount = Format$(grandTotal / 1000, "###,##0")
        If Len(strSubDiscount) < 12 Then
            strSubDiscount = Space(12 - Len(strSubDiscount)) & strSubDiscount
        End If

        strSubHPP = Format$(TotalLaba / 1000, "###,##0")
        If Len(strSubHPP) < 8 Then
            strSubHPP = Space(8 - Len(strSubHPP)) & strSubHPP
        End If

        strPercent = Format$(AVG, "###,##0.#0")
        If Len(strPercent) < 7 Then
            strPercent = Space(7 - Len(strPercent)) & strPercent
        End If
        OmzetBulanan &= "------------------------------" & vbCrLf &
                       "   " & strSubDiscount & strSubHPP & strPercent & vbCrLf ''SUM
    End Sub
    ''' <summary>
    ''' GET_INS_NUM must run first, because it sets strID, which INS_Detail writes into both detail
    ''' rows.
    ''' </summary>
    Private Sub AutomatedJurnal()
        GET_INS_NUM()
        INS_Detail(AkunKredit)
    End Sub
    ''' <summary>
    ''' Creates the next journal number for this terminal and today, then inserts the journal head
    ''' row with the current Nominal.
    ''' </summary>
    Public Sub GET_INS_NUM()

        Dim counter As Integer
        ' MAX over a LIKE match on the terminal-and-date prefix finds today's highest number for
        ' this terminal; the comparison is on text.
        Dim mCmd As New SqlCommand("SELECT MAX([No_Trx]) AS MaxID FROM Jurnal_Head " &
                                  "WHERE No_Trx  LIKE '%" & Public_Var.TerminalID &
                                   Format$(Date.Today.Date, "yyMMdd") & "%'", SQL_Conn.Open)
        Dim maxID As Object
        maxID = mCmd.ExecuteScalar
        If maxID Is DBNull.Value Then
            ' The first journal of the day for this terminal gets counter 1001.
            counter = 1001
        Else
            strID = maxID
            ' Remove(0, 8) drops the first eight characters, so the rest parses as the counter
            ' only when TerminalID plus the six date digits are exactly eight characters. Example:
            ' a prefix followed by 1004 gives counter 1005.
            counter = strID.Remove(0, 8)
            counter += 1
        End If

        ' The new number is TerminalID, then yyMMdd, then the counter.
        strID = Public_Var.TerminalID & Format$(Date.Today.Date, "yyMMdd") & counter.ToString

        Dim mCmdInsert As New SqlCommand
        With mCmdInsert
            .Connection = SQL_Conn.Open
            .CommandText = "Insert Into Jurnal_Head (No_Trx,Tanggal,Jenis_Trx,Nominal) " &
                                                    "VALUES(@No_Trx,@Tgl,@Jenis,@Nominal)"
            .Parameters.Clear()
            .Parameters.AddWithValue("@No_Trx", strID)
            .Parameters.AddWithValue("@Tgl", Date.Today.Date)
            .Parameters.AddWithValue("@Jenis", "JUM")
            .Parameters.AddWithValue("@Nominal", Nominal)

            ' The head row is written as type JUM before any detail rows exist.
            .ExecuteNonQuery()

        End With

    End Sub

    ''' <summary>
    ''' Writes the two detail rows of a deposit journal: a fixed debit account and a credit account
    ''' picked from AkunKredit, both for the same Nominal.
    ''' </summary>
    Public Sub INS_Detail(ByVal AkunKredit As String)

        Dim newMsg As New SqlCommand
        With newMsg

            .Connection = SQL_Conn.Open
            .Parameters.Clear()
            .Parameters.AddWithValue("@No_Trx", strID)
            .Parameters.AddWithValue("@Tanggal", Date.Today.Date)
            .Parameters.AddWithValue("@IdxD", 1)
            .Parameters.AddWithValue("@IdxK", 2)
            .Parameters.AddWithValue("@KodeAkunD", "1111031004")
            .Parameters.AddWithValue("@NamaAkunD", "Persediaan PPOB")
            ' Only KAS, BCA and MANDIRI add the credit parameters; with any other value @KodeAkunK
            ' and @NamaAkunK are missing and the second insert fails.
            If AkunKredit = "KAS" Then
                .Parameters.AddWithValue("@KodeAkunK", "1111011001")
                .Parameters.AddWithValue("@NamaAkunK", "Kas Kasir")
            ElseIf AkunKredit = "BCA" Then
                .Parameters.AddWithValue("@KodeAkunK", "1111021001")
                .Parameters.AddWithValue("@NamaAkunK", "BCA")
            ElseIf AkunKredit = "MANDIRI" Then
                .Parameters.AddWithValue("@KodeAkunK", "1111021007")
                .Parameters.AddWithValue("@NamaAkunK", "MANDIRI")
            End If
            ' Nominal is converted to Decimal so the Debet and Kredit values are sent as an exact
            ' decimal type.
            .Parameters.AddWithValue("@Nominal", Convert.ToDecimal(Nominal))
            .Parameters.AddWithValue("@Nol", 0)
            .Parameters.AddWithValue("@Keterangan", "DEPOSIT")

            ' Idx 1 is the debit row: Nominal in Debet and 0 in Kredit. Both rows are inserted
            ' with Posted = 0.
            .CommandText = "Insert Into Jurnal_Detail " &
                           "(No_Trx,Tanggal,Idx,KodeAkun,NamaAkun,Debet,Kredit,Keterangan,Posted)" &
                           "VALUES(@No_Trx,@Tanggal,@IdxD,@KodeAkunD,@NamaAkunD,@Nominal,@Nol,@Keterangan,0)"
            .ExecuteNonQuery()

            ' The same command is reused with the same parameters; only the SQL changes, so the
            ' credit row mirrors the debit row.
            .CommandText = "Insert Into Jurnal_Detail " &
                           "(No_Trx,Tanggal,Idx,KodeAkun,NamaAkun,Debet,Kredit,Keterangan,Posted)" &
                           "VALUES(@No_Trx,@Tanggal,@IdxK,@KodeAkunK,@NamaAkunK,@Nol,@Nominal,@Keterangan,0)"
            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Turns the value into yyyy/MM/dd HH:mm:ss text, 24-hour clock, for the queue timestamp.
    ''' </summary>
    Private Function FormatInsertTanggal(ByVal Value)
        Return (Format(Value, "yyyy/MM/dd HH:mm:ss"))
    End Function
    ''' <summary>
    ''' Queues an outgoing message in Telegram_queue instead of sending it at once; Nothing
    ''' arguments are stored as empty strings.
    ''' </summary>
    Public Sub SEND_Telegram(ByVal SenderUID As String, ByVal Message As String, ByVal RKM As String)
        Dim mCmd As New SqlCommand()
        mCmd.Connection = SQL_Conn.Open
        ' The INSERT has no column list, so the four values must follow the table's column order.
        mCmd.CommandText = "insert Telegram_queue values(@Tanggal,@SenderUID,@Message,@RKM)"
        mCmd.Parameters.AddWithValue("@Tanggal", FormatInsertTanggal(Now))
        mCmd.Parameters.AddWithValue("@SenderUID", If(SenderUID, ""))
        mCmd.Parameters.AddWithValue("@Message", If(Message, ""))
        mCmd.Parameters.AddWithValue("@RKM", If(RKM, ""))
        mCmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Records one authorization reply with its transaction number and kind; like SEND_Telegram it
    ''' relies on column order and maps Nothing to empty strings.
    ''' </summary>
    Public Sub INSERT_Inbox(ByVal SenderUID As String, ByVal Message As String, ByVal NoTrx As String, ByVal Tipe As String)
        Dim mCmd As New SqlCommand()
        mCmd.Connection = SQL_Conn.Open
        mCmd.CommandText = "insert Telegram_Inbox values(@SenderUID,@Message,@NoTrx,@Tipe)"
        mCmd.Parameters.AddWithValue("@SenderUID", If(SenderUID, ""))
        mCmd.Parameters.AddWithValue("@Message", If(Message, ""))
        mCmd.Parameters.AddWithValue("@NoTrx", If(NoTrx, ""))
        mCmd.Parameters.AddWithValue("@Tipe", If(Tipe, ""))
        mCmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Handles text messages one at a time under the semaphore; errors in MessageHandler are logged
    ''' so that Release is always reached.
    ''' </summary>
    Private Async Sub OnMessageReceived(ByVal sender As Object, ByVal e As MessageEventArgs)
        Await Handling.WaitAsync()

        uid = e.Message.From.Id.ToString
        msg = e.Message.Text
        msgid = e.Message.MessageId

        ' In VB a string compared with Nothing is treated as empty, so this also skips empty
        ' texts; non-text messages have no Text and stop here too.
        If uid <> Nothing And msg <> Nothing Then
            If e.Message.Type.Equals(MessageType.Text) Then
                Try
                    Await MessageHandler()
                Catch ex As Exception
                    Logging(Now.ToString & ": " & "ERROR " & ex.Message)
                End Try
            End If

        End If
        Handling.Release()
    End Sub

    ''' <summary>
    ''' Sends Text inside a Markdown code block so that the space-padded report columns keep their
    ''' alignment in Telegram's monospaced font.
    ''' </summary>
    Public Async Function sendMessage(ByVal destID As String, ByVal Text As String, ByVal RKM As ReplyKeyboardMarkup) As Task
        Try
            ' The arguments after the parse mode turn off link previews and silent delivery, reply
            ' to no message (0) and attach the reply keyboard.
            Await BOT.SendTextMessageAsync(
                     destID, "``` " & Text & "```", ParseMode.Markdown, False, False, 0, RKM)

        Catch ex As Exception
            ' A failed send is only logged, so callers carry on as if it had gone through.
            Logging(Now.ToString & ": " & "ERROR Send " & ex.Message & "")
        End Try
    End Function

    ''' <summary>
    ''' Same as sendMessage, but attaches an inline keyboard, whose buttons come back as callback
    ''' queries.
    ''' </summary>
    Public Async Function sendInlineMessage(ByVal destID As String, ByVal Text As String, ByVal RKM As InlineKeyboardMarkup) As Task
        Try
            Await BOT.SendTextMessageAsync(
                     destID, "``` " & Text & "```", ParseMode.Markdown, False, False, 0, RKM)

        Catch ex As Exception
            Logging(Now.ToString & ": " & "ERROR Send " & ex.Message & "")
        End Try
    End Function
    ''' <summary>
    ''' Handles inline-button presses: the callback data becomes msg, and msgid is the message that
    ''' carries the keyboard, so later edits and deletions act on that message.
    ''' </summary>
    Private Async Sub OnCallbackQuery(ByVal sender As Object, ByVal e As CallbackQueryEventArgs)
        Await Handling.WaitAsync()

        uid = e.CallbackQuery.From.Id.ToString
        msg = e.CallbackQuery.Data.ToString
        msgid = e.CallbackQuery.Message.MessageId

        If uid <> Nothing And msg <> Nothing Then
            Try
                ' Answering the query shows a short notice and ends the client's loading state on
                ' the button; a failure to answer is ignored.
                Await BOT.AnswerCallbackQueryAsync(e.CallbackQuery.Id, "Tunggu Bos... Data sedang diproses")
            Catch ex As Exception

            End Try

            Try
                Await MessageHandler()
            Catch ex As Exception
                Logging(Now.ToString & ": " & "ERROR " & ex.Message)
            End Try
        End If
        Handling.Release()
    End Sub


    ''' <summary>
    ''' Routes one update: the expiry check stops everything, then registration mode, then the
    ''' registered-user filter, then a pending deposit amount, then pending authorization answers,
    ''' and last the report menu.
    ''' </summary>
    Private Async Function MessageHandler() As Task
        If Public_Var.isExpired = True Then
            Await isExpired()
            Exit Function
        End If
        ' Registration stores the chat id together with the message text, and then RegisterNew is
        ' cleared whatever the outcome, so only one message is taken.
        If RegisterNew = True Then
            Try
                Dim mCmdMsg As SqlCommand
                Dim Reader As SqlDataReader
                mCmdMsg = New SqlCommand
                With mCmdMsg
                    .Connection = Public_Var.SQL_Conn.Open
                    .CommandText = "Select * From Telegram_Registered WHERE Chat_ID=@Chat_ID"
                    .Parameters.AddWithValue("@Chat_ID", uid)
                End With
                Reader = mCmdMsg.ExecuteReader
                ' An existing chat id is reported on the desktop only; nothing is sent back to the
                ' chat.
                If Reader.Read = True Then
                    MsgBox("User ID Sudah Terdaftar", MsgBoxStyle.Information)
                Else
                    ''Simpan message ke database

                    Dim mCmdInsert As New SqlCommand
                    With mCmdInsert
                        .Connection = SQL_Conn.Open
                        .CommandText = "INSERT INTO Telegram_Registered VALUES(@Chat_ID,@Msg)"
                        .Parameters.AddWithValue("@Chat_ID", uid)
                        .Parameters.AddWithValue("@Msg", msg)
                        .ExecuteNonQuery()
                    End With
                    Await sendMessage(uid, "Registrasi Sukses", Telegrams.RKM_Default)
                    MsgBox("User ID Brhasil Didaftarkan", MsgBoxStyle.Information)
                    ' Runs after the insert so it sees the new row.
                    Data_Loader.RegisteredUser()
                End If
                Reader.Close()
            Catch ex As Exception
                MsgBox("Telegram_Message " & ex.Message, MsgBoxStyle.Critical)
            End Try
            RegisterNew = False
        End If
        ''Only registered users are served
        If Not dtTelegram_Registered.Rows.Cast(Of DataRow).Any(Function(r) r("Chat_ID").ToString = uid) Then Exit Function
        ''Trx
        If Jurnaling = True Then
            Dim ex As Exception = Nothing
            Dim sukses As Boolean = False
            Try
                Nominal = Convert.ToDouble(msg)
                AutomatedJurnal()
                ' Jurnaling is cleared on both paths, so after a bad amount the user has to choose
                ' the deposit menu again.
                Jurnaling = False
                sukses = True
                AkunKredit = ""
            Catch ex1 As Exception
                ex = ex1
                Jurnaling = False
                sukses = False
            End Try

            If sukses = False Then
                ' The amount message then continues through the menu checks below, where a plain
                ' number matches no menu item.
                Await sendMessage(uid, "Error :" & ex.Message & "(" & msg & ")", Telegrams.RKM_Default)
            Else
                Await sendMessage(uid, "Deposit Sebesar " & Format(Nominal, "###,##0") & " Sukses", Telegrams.RKM_Default)
            End If
        End If

        '' Otorisasi Model
        If Otorisasi = True Then
            ''insert disini
            If msg.ToUpper = "YES" Or msg.ToUpper = "Y" Then
                Otorizhed = True
                UnOtorizhed = False
            Else
                UnOtorizhed = True
                Otorizhed = False
            End If
            Try
                ' Removes the user's answer message, or the message carrying the keyboard for a
                ' callback; failures are ignored.
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

            ' The answer is recorded with the current NoTrx, and the pending flag is cleared, so a
            ' later message does not answer the same question again.
            INSERT_Inbox(uid, msg, NoTrx, "Pembatalan")
            Otorisasi = False
        End If

        ''Otorisasi Piutang
        If OtorisasiPiutang = True Then
            ''insert disini
            If msg.ToUpper = "YES" Or msg.ToUpper = "Y" Then
                OtorizhedPiutang = True
                UnOtorizhedPiutang = False
            Else
                OtorizhedPiutang = False
                UnOtorizhedPiutang = True
            End If
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

            INSERT_Inbox(uid, msg, NoTrx, "Piutang")
            OtorisasiPiutang = False
        End If

        ''Otorisasi Tukar_point
        If OtorisasiTukarPoint = True Then
            ''insert disini
            If msg.ToUpper = "YES" Or msg.ToUpper = "Y" Then
                OtorizhedTukarPoint = True
                UnOtorizhedTukarPoint = False
            Else
                OtorizhedTukarPoint = False
                UnOtorizhedTukarPoint = True
            End If
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

            INSERT_Inbox(uid, msg, NoTrx, "TukarPoint")
            OtorisasiTukarPoint = False
        End If

        ''Otorisasi Penggunaan Stock
        If OtorisasiPenggunaanStock = True Then
            ''insert disini
            If msg.ToUpper = "YES" Or msg.ToUpper = "Y" Then
                OtorizhedPenggunaanStock = True
                UnOtorizhedPenggunaanStock = False
            Else
                OtorizhedPenggunaanStock = False
                UnOtorizhedPenggunaanStock = True
            End If
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

            INSERT_Inbox(uid, msg, NoTrx, "PenggunaanStock")
            OtorisasiPenggunaanStock = False
        End If

        ''Otorisasi Stock_Opname
        If OtorisasiStockOpname = True Then
            ''insert disini
            If msg.ToUpper = "YES" Or msg.ToUpper = "Y" Then
                OtorizhedStockOpname = True
                UnOtorizhedStockOpname = False
            Else
                OtorizhedStockOpname = False
                UnOtorizhedStockOpname = True
            End If
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

            INSERT_Inbox(uid, msg, NoTrx, "StockOpname")
            OtorisasiStockOpname = False
        End If

        ''Read
        If msg.ToUpper = "SUMARIES" Or msg.ToUpper = "CEK" Then
            ' Uses the Sumaries field that the call leaves behind; the return value is not needed.
            GET_Summaries()
            Try
                ' With no markup given, this removes the inline keyboard from the pressed message;
                ' for a typed message the call fails and the error is ignored.
                Await BOT.EditMessageReplyMarkupAsync(uid, msgid)
            Catch ex As Exception

            End Try
            Await sendMessage(uid, Telegrams.Sumaries, Telegrams.RKM_Default)


        ElseIf msg.ToUpper = "OMZET HARIAN" Then
            GET_OMZETHARIAN()
            Try
                Await BOT.EditMessageReplyMarkupAsync(uid, msgid)
            Catch ex As Exception

            End Try
            Await sendMessage(uid, Telegrams.OmzetHarian, Telegrams.RKM_Default)
        ElseIf msg.ToUpper = "OMZET BULANAN" Then
            GET_OMZETBULANAN()
            Try
                Await BOT.EditMessageReplyMarkupAsync(uid, msgid)
            Catch ex As Exception

            End Try
            Await sendMessage(uid, Telegrams.OmzetBulanan, Telegrams.RKM_Default)
        ElseIf msg.ToUpper = "DEPOSIT" Then
            '' JURNAL Deposit
            Await sendMessage(uid, "Input Nominal", Telegrams.RKM_Default)
            ' Only the flag and the credit account are set here; the journal is written when the
            ' next message arrives with the amount.
            Jurnaling = True
            AkunKredit = "KAS"
        ElseIf msg.ToUpper = "BCA" Then
            '' JURNAL DEPOSIT BCA
            Await sendMessage(uid, "Input Nominal", Telegrams.RKM_Default)
            Jurnaling = True
            AkunKredit = "BCA"
        ElseIf msg.ToUpper = "MANDIRI" Then
            '' JURNAL DEPOSIT MANDIRI
            Await sendMessage(uid, "Input Nominal", Telegrams.RKM_Default)
            Jurnaling = True
            AkunKredit = "MANDIRI"
        ElseIf msg.ToUpper = "KEMBALI" Then
            Try
                Await BOT.EditMessageReplyMarkupAsync(uid, msgid)
            Catch ex As Exception

            End Try
            Await sendMessage(uid, "Silahkan Pilih Menu", Telegrams.RKM_Default)
        ElseIf msg.ToUpper = "YES" Or msg.ToUpper = "NO" Then
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

        ElseIf msg.ToUpper = "OTHER REPORT" Then
            ' Sent with the inline report keyboard, whose buttons come back through
            ' OnCallbackQuery.
            Await sendInlineMessage(uid, "Pilih Laporan", Telegrams.IRKM_OtherReport)

        ElseIf msg.ToUpper = "SUMARIES PER JENIS HARIAN" Then
            ' Today is both bounds, and the per-type query appends 00:00 and 23:59:59, which
            ' covers the whole day.
            GET_Summaries_PerJenis(Date.Today.Date, Date.Today.Date, "HARIAN")
            Await sendMessage(uid, Telegrams.SalesPerJenis, Telegrams.RKM_Default)
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

        ElseIf msg.ToUpper = "LABA PER JENIS HARIAN" Then
            GET_Laba_PerJenis(Date.Today.Date, Date.Today.Date, "HARIAN")
            Await sendMessage(uid, Telegrams.SalesPerJenis, Telegrams.RKM_Default)
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

        ElseIf msg.ToUpper = "SUMARIES PER JENIS BULANAN" Then
            ' This exact Tipe string is what switches the per-type report to thousands; it also
            ' puts a second title line under the heading.
            GET_Summaries_PerJenis(GetFirstDayOfMonth(Date.Today.Date), GetLastDayOfMonth(Date.Today.Date), "BULANAN" & vbCrLf & " DALAM RIBUAN")
            Await sendMessage(uid, Telegrams.SalesPerJenis, Telegrams.RKM_Default)
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

        ElseIf msg.ToUpper = "LABA PER JENIS BULANAN" Then
            GET_Laba_PerJenis(GetFirstDayOfMonth(Date.Today.Date), GetLastDayOfMonth(Date.Today.Date), "BULANAN" & vbCrLf & " DALAM RIBUAN")
            Await sendMessage(uid, Telegrams.SalesPerJenis, Telegrams.RKM_Default)
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

        ElseIf msg.ToUpper = "KAS KELUAR KASIR" Then
            ' The cash-journal query compares Tgl_Trx with the bare date on both bounds.
            GET_KasKeluar(Date.Today.Date, Date.Today.Date)
            Await sendMessage(uid, Telegrams.KasKeluar, Telegrams.RKM_Default)
            Try
                Await BOT.DeleteMessageAsync(uid, msgid)
            Catch ex As Exception

            End Try

        End If


    End Function

    ''' <summary>
    ''' Clears RegisterNew so that no registration happens while the service is expired, then tells
    ''' the current chat to contact Public_Var.Naper.
    ''' </summary>
    Private Async Function isExpired() As Task
        If Public_Var.isExpired = True Then
            ''STOPPING
            RegisterNew = False
            Await sendMessage(uid, Expired_Message, RKM_Default)
        End If
    End Function

End Module
