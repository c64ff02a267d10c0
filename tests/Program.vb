Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program started as LaunchApp.Main starts it, on the stand-ins that tests/run starts, and
''' a Telegram user played through the Bot API stand-in's client API.
''' </summary>
Module Program
    Private Started As Boolean
    Private ReadOnly Http As New HttpClient
    Private ReadOnly Api As String = Environment.GetEnvironmentVariable("TELEGRAM_API_URL")

    Public Sub Start()
        If Started Then Return
        Started = True
        Dim main As New Thread(AddressOf LaunchApp.Main) With {.IsBackground = True}
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        WaitFor(Function() File.Exists(Application.StartupPath & "\ErrorLog.txt") AndAlso
                    File.ReadAllText(Application.StartupPath & "\ErrorLog.txt").Contains("Bot Started"))
        Public_Var.Expired = Date.Today.AddYears(1)
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean))
        Dim until = Now.AddSeconds(30)
        While Not condition()
            If Now > until Then Throw New TimeoutException()
            Thread.Sleep(100)
        End While
    End Sub

    Public Function Sql(text As String, ParamArray values As Object()) As DataTable
        Using conn = Public_Var.SQL_Conn.Open, cmd As New SqlCommand(text, conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Private Sub Post(path As String, body As JObject)
        body("botToken") = Public_Var.TelegramToken
        Http.PostAsync(Api & path, New StringContent(body.ToString, Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode()
    End Sub

    ''' <summary>A user writes to the bot.</summary>
    Public Sub Send(userId As Integer, text As String)
        Post("/sendMessage", JObject.FromObject(New With {.from = New With {.id = userId, .first_name = "Tester", .is_bot = False},
                                                          .chat = New With {.id = userId, .type = "private"}, .date = 0, .text = text}))
    End Sub

    ''' <summary>A user presses an inline button under message 1.</summary>
    Public Sub Press(userId As Integer, data As String)
        Post("/sendCallback", JObject.FromObject(New With {.from = New With {.id = userId, .first_name = "Tester", .is_bot = False},
                                                           .message = New With {.message_id = 1, .chat = New With {.id = userId, .type = "private"}}, .data = data}))
    End Sub

    ''' <summary>The next message that the bot sends to the user, with its text and reply_markup.</summary>
    Public Function Reply(userId As Integer) As JObject
        Dim found As JObject = Nothing
        WaitFor(Function()
                    Dim result = Updates(userId)
                    If result.Any() Then found = result(0)("message")
                    Return found IsNot Nothing
                End Function)
        Return found
    End Function

    ''' <summary>The messages that the bot has sent the user since the last read.</summary>
    Public Function Updates(userId As Integer) As JToken
        Return JObject.Parse(Http.PostAsync(Api & "/getUpdates", New StringContent(
            New JObject From {{"token", Public_Var.TelegramToken}, {"chatId", userId}}.ToString, Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result)("result")
    End Function

    ''' <summary>Closes the message boxes that the program has open, as a user would.</summary>
    Public Function CloseMessageBoxes() As Integer
        Dim forms = Application.OpenForms.Cast(Of Form)().ToList()
        For Each f In forms
            f.Invoke(Sub() f.Close())
        Next
        Return forms.Count
    End Function
End Module
