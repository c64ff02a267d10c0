' Shared helpers for dates, network time, process cleanup, configuration and SQL Server setup.
' Configuration goes through the Public_Var fields: BriroviaSettingRead and MySettingRead_File
' parse "Key=value" lines into them, MySettingRead and MySettingSave copy them from and to
' My.Settings, and MySettingSave_File writes them back out one line at a time through
' MySettingWrite. GetNISTTime reads a daytime-protocol reply and hands it to a parser that stores
' the shifted time in SDate. DataTableCreate and EnableBroker both run commands on the connection
' obtained from Public_Var.SQL_Conn.Open.
Imports System.IO
Imports System.Net.Sockets
Imports System.Data.SqlClient

Module Fungsi
    ''' <summary>
    ''' Only days are subtracted, so the time of day is kept: day 17 at 14:05 minus 16 days gives
    ''' day 1 at 14:05.
    ''' </summary>
    Public Function GetFirstDayOfMonth(dtDate As DateTime) As DateTime

        ' set return value to the first day of the month
        ' for any date passed in to the method

        ' remove all of the days in the month except the first day
        Return dtDate.AddDays(-(dtDate.Day - 1))


    End Function

    ''' <summary>
    ''' The result is at midnight, because it is built from year and month only.
    ''' </summary>
    Public Function GetLastDayOfMonth(dtDate As DateTime) As DateTime


        Dim dtTo As DateTime = New DateTime(dtDate.Year, dtDate.Month, 1)

        dtTo = dtTo.AddMonths(1)
        ' dtTo.Day is always 1 at this point, so this steps back exactly one day. For a 30-day
        ' month, the first of the next month minus one day gives day 30, and for December,
        ' AddMonths has already rolled into January of the next year.
        dtTo = dtTo.AddDays(-(dtTo.Day))

        Return dtTo

    End Function
    ''' <summary>
    ''' Returns the raw reply text and, as a side effect, sets SDate from it. On a connection or
    ''' read failure it returns the exception message in the same String slot.
    ''' </summary>
    Public Function GetNISTTime(host As String) As String

        Dim output As String = ""
        Try

            ' Port 13 is the daytime service. ReadToEnd returns only once the server closes the
            ' connection.
            Using client As New TcpClient(host, 13)

                Dim stream As New StreamReader(client.GetStream())
                output = stream.ReadToEnd()

                stream.Close()
            End Using

            ' The parse result goes to SDate and is not returned. If parsing fails, a message box
            ' is shown and the raw text is still returned below.
            GetHourMinuteSecondFromNISTTime(output)

        Catch e As Exception

            Return e.Message
        End Try


        Return output

    End Function
    ''' <summary>
    ''' The fixed offsets expect the two-digit year at index 7, the month at 10, the day at 13, the
    ''' hour at 16, the minute at 19 and the second at 22. This means one leading character and a
    ''' five-character field plus a space come before the date.
    ''' </summary>
    Private Sub GetHourMinuteSecondFromNISTTime(ByVal thisNISTTime As String)


        Try

            Dim UTYear As Integer = Integer.Parse(thisNISTTime.Substring(7, 2))
            Dim UTMonth As Integer = Integer.Parse(thisNISTTime.Substring(10, 2))
            Dim UTDay As Integer = Integer.Parse(thisNISTTime.Substring(13, 2))

            Dim UTHour As Integer = Integer.Parse(thisNISTTime.Substring(16, 2))
            Dim UTMinute As Integer = Integer.Parse(thisNISTTime.Substring(19, 2))
            Dim UTSecond As Integer = Integer.Parse(thisNISTTime.Substring(22, 2))

            ' A two-digit year yy becomes 2000+yy, so only years 2000 to 2099 can come out of
            ' this.
            UTYear += 2000

            Dim utDateTime = New DateTime(UTYear, UTMonth, UTDay, UTHour, UTMinute, UTSecond, 0)



            ' The shift is a fixed +8 hours with no daylight rule. For example, 20:30 UTC becomes
            ' 04:30, and Add rolls the date forward one day.
            Dim localTimeHourDifference As Integer = 8

            Dim timeDiff = New TimeSpan(0, localTimeHourDifference, 0, 0)
            ' SDate is the only output. On any parse or range failure it keeps its previous value.
            SDate = utDateTime.Add(timeDiff)


        Catch e As Exception

            MessageBox.Show("Error in conversion", "GetHourMinuteSecondFromNIST")

        End Try

    End Sub
    ''' <summary>
    ''' GetProcessesByName matches the bare process name, so every matching instance is killed,
    ''' including the calling process if its name matches. Kill exceptions are not caught here.
    ''' </summary>
    Public Sub Kill_Me()

        For Each p As Process In Process.GetProcessesByName("SP Telegram")
            p.Kill()
        Next p

    End Sub
    ''' <summary>
    ''' Each value is the line with the key's length cut from the start, e.g. "Server=abc" gives
    ''' "abc". This assumes the key begins the line, even though Contains matches it anywhere. The
    ''' first key in this If order found in the line decides the field.
    ''' </summary>
    Public Sub BriroviaSettingRead()
        Try

            Dim UserSetting As String = Application.StartupPath & "\UserSetting.txt"
            Dim lines As String() = File.ReadAllLines(UserSetting)

            Dim Server As String = "Server="
            Dim Authentication As String = "Authentication="
            Dim UserID As String = "UserID="
            Dim Password As String = "Password="
            Dim DBName As String = "DBName="
            Dim Naper As String = "Naper="
            Dim TerminalID As String = "TerminalID="
            Dim TelegramUserName As String = "TelegramUserName="
            Dim TelegramToken As String = "TelegramToken="

            Dim line As String
            For Each line In lines


                If line.Contains(Server) Then
                    line = line.Remove(0, Server.Length)
                    ' A field is filled only if it is still empty, so values already loaded (for
                    ' example by MySettingRead) take precedence over the file. Among several lines
                    ' for the same key, the first non-empty one wins.
                    If Public_Var.Server = "" Then Public_Var.Server = line
                ElseIf line.Contains(Authentication) Then
                    line = line.Remove(0, Authentication.Length)
                    If Public_Var.Authentication = "" Then Public_Var.Authentication = line
                ElseIf line.Contains(UserID) Then
                    line = line.Remove(0, UserID.Length)
                    If Public_Var.UserID = "" Then Public_Var.UserID = line
                ElseIf line.Contains(Password) Then
                    line = line.Remove(0, Password.Length)
                    If Public_Var.Password = "" Then Public_Var.Password = line
                ElseIf line.Contains(DBName) Then
                    line = line.Remove(0, DBName.Length)
                    If Public_Var.DBName = "" Then Public_Var.DBName = line
                ElseIf line.Contains(Naper) Then
                    line = line.Remove(0, Naper.Length)
                    If Public_Var.Naper = "" Then Public_Var.Naper = line
                ElseIf line.Contains(TerminalID) Then
                    line = line.Remove(0, TerminalID.Length)
                    ' TerminalID is the exception: it is always overwritten, so the last
                    ' TerminalID line in the file wins.
                    Public_Var.TerminalID = line

                ElseIf line.Contains(TelegramUserName) Then
                    line = line.Remove(0, TelegramUserName.Length)
                    If Public_Var.TelegramUserName = "" Then Public_Var.TelegramUserName = line
                ElseIf line.Contains(TelegramToken) Then
                    line = line.Remove(0, TelegramToken.Length)
                    If Public_Var.TelegramToken = "" Then Public_Var.TelegramToken = line
                End If
            Next

            ' Persists the merged values, including RefreshInterval and Expired, which this method
            ' does not read from the file.
            MySettingSave()
        Catch ex As Exception
            ' A missing UserSetting.txt ends up here, and then MySettingSave is skipped.
            MsgBox(System.Reflection.MethodBase.GetCurrentMethod().Name & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Expired is stored as its ToString text, so reading it back depends on that text converting
    ''' to the field's type again.
    ''' </summary>
    Public Sub MySettingSave()


        My.Settings.Server = Public_Var.Server
        My.Settings.Authentication = Public_Var.Authentication
        My.Settings.UserID = Public_Var.UserID
        My.Settings.Password = Public_Var.Password
        My.Settings.DBName = Public_Var.DBName
        My.Settings.Naper = Public_Var.Naper
        My.Settings.TerminalID = Public_Var.TerminalID

        My.Settings.TelegramUserName = Public_Var.TelegramUserName
        My.Settings.TelegramToken = Public_Var.TelegramToken
        My.Settings.RefreshInterval = Public_Var.RefreshInterval
        My.Settings.Expired = Public_Var.Expired.ToString
        My.Settings.Save()

    End Sub
    ''' <summary>
    ''' Overwrites every listed Public_Var field unconditionally. Calling it before
    ''' BriroviaSettingRead makes the text file fill only settings that are still empty.
    ''' </summary>
    Public Sub MySettingRead()
        Try


            Public_Var.Server = My.Settings.Server
            Public_Var.Authentication = My.Settings.Authentication
            Public_Var.UserID = My.Settings.UserID
            Public_Var.Password = My.Settings.Password
            Public_Var.DBName = My.Settings.DBName
            Public_Var.Naper = My.Settings.Naper
            Public_Var.TerminalID = My.Settings.TerminalID

            Public_Var.TelegramUserName = My.Settings.TelegramUserName
            Public_Var.TelegramToken = My.Settings.TelegramToken
            Public_Var.RefreshInterval = My.Settings.RefreshInterval
            Public_Var.Expired = My.Settings.Expired
        Catch ex As Exception
            MsgBox(System.Reflection.MethodBase.GetCurrentMethod().Name & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike BriroviaSettingRead, this overwrites every field found. An exception stops the loop
    ''' silently, keeping the fields assigned before it.
    ''' </summary>
    Public Sub MySettingRead_File()

        Try


            ' This is the same extension-less path that MySettingSave_File and MySettingWrite use.
            Dim MySetting As String = Application.StartupPath & "\MySetting"
            Dim lines As String() = File.ReadAllLines(MySetting)


            Dim Server As String = "Server="
            Dim Authentication As String = "Authentication="
            Dim UserID As String = "UserID="
            Dim Password As String = "Password="
            Dim DBName As String = "DBName="
            Dim Naper As String = "Naper="
            Dim TerminalID As String = "TerminalID="
            Dim TelegramUserName As String = "TelegramUserName="
            Dim TelegramToken As String = "TelegramToken="
            Dim RefreshInterval As String = "RefreshInterval="
            Dim Expired As String = "Expired="


            Dim line As String
            For Each line In lines


                ' The key order matters as in BriroviaSettingRead. RefreshInterval and Expired are
                ' extra keys here, and Expired is tested last.
                If line.Contains(Server) Then
                    line = line.Remove(0, Server.Length)
                    Public_Var.Server = line
                ElseIf line.Contains(Authentication) Then
                    line = line.Remove(0, Authentication.Length)
                    Public_Var.Authentication = line
                ElseIf line.Contains(UserID) Then
                    line = line.Remove(0, UserID.Length)
                    Public_Var.UserID = line
                ElseIf line.Contains(Password) Then
                    line = line.Remove(0, Password.Length)
                    Public_Var.Password = line
                ElseIf line.Contains(DBName) Then
                    line = line.Remove(0, DBName.Length)
                    Public_Var.DBName = line
                ElseIf line.Contains(Naper) Then
                    line = line.Remove(0, Naper.Length)
                    Public_Var.Naper = line
                ElseIf line.Contains(TerminalID) Then
                    line = line.Remove(0, TerminalID.Length)
                    Public_Var.TerminalID = line

                ElseIf line.Contains(TelegramUserName) Then
                    line = line.Remove(0, TelegramUserName.Length)
                    Public_Var.TelegramUserName = line
                ElseIf line.Contains(TelegramToken) Then
                    line = line.Remove(0, TelegramToken.Length)
                    Public_Var.TelegramToken = line
                ElseIf line.Contains(RefreshInterval) Then
                    line = line.Remove(0, RefreshInterval.Length)
                    ' An empty value falls back to 1. Any other text is converted on assignment,
                    ' and non-numeric text throws here.
                    If line = "" Then
                        Public_Var.RefreshInterval = 1
                    Else
                        Public_Var.RefreshInterval = line
                    End If
                Else
                    If line.Contains(Expired) Then
                        line = line.Remove(0, Expired.Length)

                        ' An empty value means today at midnight. Otherwise Convert.ToDateTime
                        ' parses using the current culture, which matches the ToString written by
                        ' MySettingSave_File under the same culture.
                        If line = "" Then
                            Public_Var.Expired = Date.Today.Date
                        Else
                            Public_Var.Expired = Convert.ToDateTime(line)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Rewrites the file in full by deleting it and appending one line per field, in the key format
    ''' MySettingRead_File parses.
    ''' </summary>
    Public Sub MySettingSave_File()
        Try


            Dim MySetting As String = Application.StartupPath & "\MySetting"
            ' File.Delete does not throw for a missing file. If deletion fails for another reason,
            ' the message is shown and the writes below still run, appending after the old
            ' content.
            File.Delete(MySetting)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
        ' Eleven separate appends are made, each opening the file again. A value containing a line
        ' break would be split across lines when read back.
        MySettingWrite("Server=" & Public_Var.Server)
        MySettingWrite("Authentication=" & Public_Var.Authentication)
        MySettingWrite("UserID=" & Public_Var.UserID)
        MySettingWrite("Password=" & Public_Var.Password)
        MySettingWrite("DBName=" & Public_Var.DBName)
        MySettingWrite("Naper=" & Public_Var.Naper)
        MySettingWrite("TerminalID=" & Public_Var.TerminalID)

        MySettingWrite("TelegramUserName=" & Public_Var.TelegramUserName)
        MySettingWrite("TelegramToken=" & Public_Var.TelegramToken)
        MySettingWrite("RefreshInterval=" & Public_Var.RefreshInterval)
        MySettingWrite("Expired=" & Public_Var.Expired.ToString)

    End Sub
    ''' <summary>
    ''' Failures are swallowed. A line that fails to write is simply absent, and MySettingRead_File
    ''' then leaves that field's in-memory value unchanged.
    ''' </summary>
    Public Sub MySettingWrite(Text As String)
        Try

            Dim MySetting As String = Application.StartupPath & "\MySetting"
            File.AppendAllText(MySetting, Text & Environment.NewLine)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fills the caller's table in place and returns the same instance. Exceptions propagate to the
    ''' caller.
    ''' </summary>
    Public Function DataTableCreate(ByVal strSQL As String, ByVal dt As DataTable) As DataTable
        Using cmd As New SqlCommand(strSQL, Public_Var.SQL_Conn.Open)
            Using reader = cmd.ExecuteReader
                ' Clear runs only after ExecuteReader has succeeded, so a failing query leaves the
                ' old rows intact. Clear removes rows but keeps the columns, which Load then
                ' matches or extends.
                dt.Clear()
                dt.Load(reader)
            End Using
        End Using
        Return dt
    End Function
    ''' <summary>
    ''' Runs the steps in a fixed order: queue, service on the query-notification contract,
    ''' permission, then the broker. Any failure, such as the queue already existing on a repeat
    ''' run, jumps to the empty Catch and skips all later steps.
    ''' </summary>
    Public Sub EnableBroker()
        Try
            Dim cmd As New SqlCommand
            With cmd
                .Connection = SQL_Conn.Open
                .CommandText = "CREATE QUEUE TelegramQueue"
                .ExecuteNonQuery()
                .CommandText = "CREATE SERVICE TelegramService ON QUEUE TelegramQueue ([http://schemas.microsoft.com/SQL/Notifications/PostQueryNotification])"
                .ExecuteNonQuery()
                ' Doubling "]" keeps the user name a valid bracket-quoted identifier.
                .CommandText = "GRANT SUBSCRIBE QUERY NOTIFICATIONS TO [" & My.Settings.UserID.Replace("]", "]]") & "]"
                .ExecuteNonQuery()
                Dim quotedDBName As String = "[" & My.Settings.DBName.Replace("]", "]]") & "]"
                ' The parameter is used only in the SELECT, since ALTER DATABASE cannot take the
                ' database name as a parameter. That is why the name is concatenated as a quoted
                ' identifier.
                .Parameters.AddWithValue("@dbname", My.Settings.DBName)
                ' If the broker is already enabled, NEW_BROKER assigns a fresh broker identifier
                ' and drops existing conversations before ENABLE_BROKER runs. ROLLBACK IMMEDIATE
                ' rolls back other sessions' open transactions so that the ALTER can proceed.
                .CommandText = "IF ((SELECT is_broker_enabled FROM sys.databases WHERE name = @dbname) = 1) BEGIN ALTER DATABASE " & quotedDBName & " SET NEW_BROKER WITH ROLLBACK IMMEDIATE END ALTER DATABASE " & quotedDBName & " SET ENABLE_BROKER WITH ROLLBACK IMMEDIATE"
                .ExecuteNonQuery()
            End With
        Catch ex As Exception

        End Try
    End Sub


End Module
