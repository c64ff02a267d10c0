Imports System.Data.SqlClient

''' <summary>
''' The start: loads the settings, reads the network date, loads the registered users, asks
''' for the broker, starts the bot, then watches the outgoing queue from the tray.
''' </summary>
Public Class AppContext
    Inherits ApplicationContext

    Private ReadOnly Tray As New NotifyIcon
    Private WithEvents Queue As New Timer

    Public Sub New()
        ' Settings first: Telegrams takes Naper into its Expired_Message when first used.
        MySettingRead()
        MySettingRead_File()
        BriroviaSettingRead()
        MySettingSave_File()
        GetNISTTime(My.Settings.TimeServer)
        Data_Loader.RegisteredUser()
        EnableBroker()
        Telegrams.InitBot()

        Dim menu As New ContextMenuStrip
        menu.Items.Add("Register New User", Nothing, Sub() Telegrams.RegisterNew = True)
        menu.Items.Add("Exit", Nothing, Sub() Kill_Me())
        Tray.ContextMenuStrip = menu
        Tray.Icon = SystemIcons.Application
        Tray.Text = "SP Telegram"
        Tray.Visible = True

        Queue.Interval = Public_Var.RefreshInterval * 1000
        Queue.Start()
    End Sub

    ''' <summary>Sends each queued message with the keyboard that its RKM names, then deletes its row.</summary>
    Private Async Sub Queue_Tick(sender As Object, e As EventArgs) Handles Queue.Tick
        Queue.Stop()
        Try
            For Each row As DataRow In DataTableCreate("SELECT * FROM Telegram_queue", New DataTable).Rows
                Dim uid As String = row("SenderUID"), text As String = row("Message")
                Select Case row("RKM").ToString
                    Case "RKM_YesNo" : Await sendMessage(uid, text, RKM_YesNo)
                    Case "IRKM_Default" : Await sendInlineMessage(uid, text, IRKM_Default)
                    Case "IRKM_YesNo" : Await sendInlineMessage(uid, text, IRKM_YesNo)
                    Case "IRKM_OtherReport" : Await sendInlineMessage(uid, text, IRKM_OtherReport)
                    Case Else : Await sendMessage(uid, text, RKM_Default)
                End Select
                Dim mCmd As New SqlCommand("DELETE FROM Telegram_queue WHERE Tanggal=@Tanggal AND SenderUID=@SenderUID AND Message=@Message AND RKM=@RKM", SQL_Conn.Open)
                For Each col In {"Tanggal", "SenderUID", "Message", "RKM"}
                    mCmd.Parameters.AddWithValue("@" & col, row(col))
                Next
                mCmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Logging(Now.ToString & ": " & "Queue " & ex.Message)
        End Try
        Queue.Start()
    End Sub
End Class
