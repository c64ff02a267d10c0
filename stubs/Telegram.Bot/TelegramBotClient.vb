' Stand-in for the Telegram.Bot 15-style client library that OblaNia is written against
' (NuGet serves only 22.x, whose API differs). Only the members that Telegrams.vb calls,
' doing the real Bot API work over HTTP with Newtonsoft.Json. The base address is the public
' Bot API's; the environment variable TELEGRAM_API_URL points it elsewhere (the stand-in in
' stubs/telegram).
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types.ReplyMarkups

Namespace Telegram.Bot
    Public Class ApiRequestException
        Inherits Exception
        Public ReadOnly Property ErrorCode As Integer
        Public Sub New(message As String, errorCode As Integer)
            MyBase.New(message)
            Me.ErrorCode = errorCode
        End Sub
    End Class

    Public Class TelegramBotClient
        Private Shared ReadOnly Json As New JsonSerializerSettings With {
            .ContractResolver = New DefaultContractResolver With {.NamingStrategy = New SnakeCaseNamingStrategy()},
            .NullValueHandling = NullValueHandling.Ignore}
        Private ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(60)}
        Private ReadOnly BaseUrl As String

        Public Event OnUpdate As EventHandler(Of UpdateEventArgs)
        Public Event OnMessage As EventHandler(Of MessageEventArgs)
        Public Event OnMessageEdited As EventHandler(Of MessageEventArgs)
        Public Event OnCallbackQuery As EventHandler(Of CallbackQueryEventArgs)
        Public Event OnInlineQuery As EventHandler(Of InlineQueryEventArgs)
        Public Event OnInlineResultChosen As EventHandler(Of ChosenInlineResultEventArgs)
        Public Event OnReceiveError As EventHandler(Of ReceiveErrorEventArgs)

        Public ReadOnly Property IsReceiving As Boolean

        Public Sub New(token As String)
            Dim api = Environment.GetEnvironmentVariable("TELEGRAM_API_URL")
            BaseUrl = If(String.IsNullOrEmpty(api), "https://api.telegram.org", api.TrimEnd("/"c)) & "/bot" & token & "/"
        End Sub

        ''' <summary>Polls getUpdates on a background thread and raises an event for each update.</summary>
        Public Sub StartReceiving()
            _IsReceiving = True
            Dim poller As New Thread(AddressOf Receive) With {.IsBackground = True}
            poller.Start()
        End Sub

        Private Sub Receive()
            Dim offset As Integer = 0
            While IsReceiving
                Try
                    Dim updates = CallAsync(Of Update())("getUpdates", New Dictionary(Of String, Object) From {
                        {"offset", offset}, {"timeout", 10}}).Result
                    For Each u In updates
                        offset = u.UpdateId + 1
                        RaiseEvent OnUpdate(Me, New UpdateEventArgs(u))
                        If u.Message IsNot Nothing Then
                            RaiseEvent OnMessage(Me, New MessageEventArgs(u.Message))
                        ElseIf u.EditedMessage IsNot Nothing Then
                            RaiseEvent OnMessageEdited(Me, New MessageEventArgs(u.EditedMessage))
                        ElseIf u.CallbackQuery IsNot Nothing Then
                            RaiseEvent OnCallbackQuery(Me, New CallbackQueryEventArgs(u.CallbackQuery))
                        ElseIf u.InlineQuery IsNot Nothing Then
                            RaiseEvent OnInlineQuery(Me, New InlineQueryEventArgs(u.InlineQuery))
                        ElseIf u.ChosenInlineResult IsNot Nothing Then
                            RaiseEvent OnInlineResultChosen(Me, New ChosenInlineResultEventArgs(u.ChosenInlineResult))
                        End If
                    Next
                    ' The Bot API holds the request open for up to timeout seconds; a server that
                    ' answers at once is not asked again straight away.
                    If updates.Length = 0 Then Thread.Sleep(200)
                Catch ex As Exception
                    RaiseEvent OnReceiveError(Me, New ReceiveErrorEventArgs(If(ex.InnerException, ex)))
                    Thread.Sleep(1000)
                End Try
            End While
        End Sub

        Public Function SendTextMessageAsync(chatId As ChatId, text As String, Optional parseMode As ParseMode = ParseMode.Default,
                                             Optional disableWebPagePreview As Boolean = False, Optional disableNotification As Boolean = False,
                                             Optional replyToMessageId As Integer = 0, Optional replyMarkup As IReplyMarkup = Nothing) As Task(Of Message)
            Dim args As New Dictionary(Of String, Object) From {
                {"chat_id", chatId.ToString}, {"text", text}, {"disable_web_page_preview", disableWebPagePreview},
                {"disable_notification", disableNotification}, {"reply_markup", replyMarkup}}
            If parseMode <> ParseMode.Default Then args("parse_mode") = parseMode.ToString
            If replyToMessageId <> 0 Then args("reply_to_message_id") = replyToMessageId
            Return CallAsync(Of Message)("sendMessage", args)
        End Function

        Public Function AnswerCallbackQueryAsync(callbackQueryId As String, Optional text As String = Nothing) As Task
            Return CallAsync(Of Boolean?)("answerCallbackQuery", New Dictionary(Of String, Object) From {
                {"callback_query_id", callbackQueryId}, {"text", text}})
        End Function

        Public Function DeleteMessageAsync(chatId As ChatId, messageId As Integer) As Task
            Return CallAsync(Of Boolean?)("deleteMessage", New Dictionary(Of String, Object) From {
                {"chat_id", chatId.ToString}, {"message_id", messageId}})
        End Function

        ''' <summary>Without a markup this removes the message's inline keyboard.</summary>
        Public Function EditMessageReplyMarkupAsync(chatId As ChatId, messageId As Integer, Optional replyMarkup As InlineKeyboardMarkup = Nothing) As Task
            Return CallAsync(Of Object)("editMessageReplyMarkup", New Dictionary(Of String, Object) From {
                {"chat_id", chatId.ToString}, {"message_id", messageId}, {"reply_markup", replyMarkup}})
        End Function

        Private Async Function CallAsync(Of T)(method As String, args As Dictionary(Of String, Object)) As Task(Of T)
            Dim body As New StringContent(JsonConvert.SerializeObject(args, Json), Encoding.UTF8, "application/json")
            Using response = Await Http.PostAsync(BaseUrl & method, body).ConfigureAwait(False)
                Dim text = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                Dim reply As JObject
                Try
                    reply = JObject.Parse(text)
                Catch ex As JsonException
                    Throw New ApiRequestException(text, CInt(response.StatusCode))
                End Try
                If reply.Value(Of Boolean?)("ok") <> True Then
                    Throw New ApiRequestException(If(reply.Value(Of String)("description"), reply.Value(Of String)("message")),
                                                  If(reply.Value(Of Integer?)("error_code"), CInt(response.StatusCode)))
                End If
                Dim result = reply("result")
                Return If(result Is Nothing OrElse result.Type = JTokenType.Null, Nothing,
                          result.ToObject(Of T)(JsonSerializer.Create(Json)))
            End Using
        End Function
    End Class
End Namespace
