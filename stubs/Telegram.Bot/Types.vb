' Stand-in for the Telegram.Bot 15-style client library: the types, event arguments and
' keyboards that OblaNia's Telegrams.vb uses, with the Bot API's JSON field names
' (snake_case, see TelegramBotClient.Json).
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.Enums

Namespace Telegram.Bot.Types.Enums
    Public Enum MessageType
        Unknown
        Text
    End Enum

    Public Enum ParseMode
        [Default]
        Markdown
        Html
    End Enum
End Namespace

Namespace Telegram.Bot.Types
    Public Class User
        Public Property Id As Integer
        Public Property IsBot As Boolean
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Username As String
    End Class

    Public Class Message
        Public Property MessageId As Integer
        Public Property From As User
        Public Property Text As String

        Public ReadOnly Property Type As MessageType
            Get
                Return If(Text Is Nothing, MessageType.Unknown, MessageType.Text)
            End Get
        End Property
    End Class

    Public Class CallbackQuery
        Public Property Id As String
        Public Property From As User
        Public Property Message As Message
        Public Property Data As String
    End Class

    Public Class InlineQuery
        Public Property Id As String
        Public Property From As User
        Public Property Query As String
    End Class

    Public Class ChosenInlineResult
        Public Property ResultId As String
        Public Property From As User
        Public Property Query As String
    End Class

    Public Class Update
        Public Property UpdateId As Integer
        Public Property Message As Message
        Public Property EditedMessage As Message
        Public Property CallbackQuery As CallbackQuery
        Public Property InlineQuery As InlineQuery
        Public Property ChosenInlineResult As ChosenInlineResult
    End Class

    ''' <summary>A chat's numeric id or @username, as the Bot API's chat_id takes it.</summary>
    Public Class ChatId
        Public ReadOnly Identifier As String

        Public Sub New(identifier As String)
            Me.Identifier = identifier
        End Sub

        Public Shared Widening Operator CType(identifier As String) As ChatId
            Return New ChatId(identifier)
        End Operator

        Public Shared Widening Operator CType(identifier As Long) As ChatId
            Return New ChatId(identifier.ToString)
        End Operator

        Public Overrides Function ToString() As String
            Return Identifier
        End Function
    End Class
End Namespace

Namespace Telegram.Bot.Types.ReplyMarkups
    Public Interface IReplyMarkup
    End Interface

    Public Class KeyboardButton
        Public Property Text As String

        Public Shared Widening Operator CType(text As String) As KeyboardButton
            Return New KeyboardButton With {.Text = text}
        End Operator
    End Class

    ''' <summary>A button whose press sends its own text back as the callback data.</summary>
    Public Class InlineKeyboardButton
        Public Property Text As String
        Public Property CallbackData As String

        Public Shared Widening Operator CType(text As String) As InlineKeyboardButton
            Return New InlineKeyboardButton With {.Text = text, .CallbackData = text}
        End Operator
    End Class

    Public Class ReplyKeyboardMarkup
        Implements IReplyMarkup
        Public Property Keyboard As IEnumerable(Of IEnumerable(Of KeyboardButton))
        Public Property ResizeKeyboard As Boolean
    End Class

    Public Class InlineKeyboardMarkup
        Implements IReplyMarkup
        Public Property InlineKeyboard As IEnumerable(Of IEnumerable(Of InlineKeyboardButton))

        Public Shared Widening Operator CType(rows As InlineKeyboardButton()()) As InlineKeyboardMarkup
            Return New InlineKeyboardMarkup With {.InlineKeyboard = rows}
        End Operator
    End Class
End Namespace

Namespace Telegram.Bot.Args
    Public Class UpdateEventArgs
        Inherits EventArgs
        Public ReadOnly Property Update As Update
        Public Sub New(update As Update)
            Me.Update = update
        End Sub
    End Class

    Public Class MessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As Message
        Public Sub New(message As Message)
            Me.Message = message
        End Sub
    End Class

    Public Class CallbackQueryEventArgs
        Inherits EventArgs
        Public ReadOnly Property CallbackQuery As CallbackQuery
        Public Sub New(callbackQuery As CallbackQuery)
            Me.CallbackQuery = callbackQuery
        End Sub
    End Class

    Public Class InlineQueryEventArgs
        Inherits EventArgs
        Public ReadOnly Property InlineQuery As InlineQuery
        Public Sub New(inlineQuery As InlineQuery)
            Me.InlineQuery = inlineQuery
        End Sub
    End Class

    Public Class ChosenInlineResultEventArgs
        Inherits EventArgs
        Public ReadOnly Property ChosenInlineResult As ChosenInlineResult
        Public Sub New(chosenInlineResult As ChosenInlineResult)
            Me.ChosenInlineResult = chosenInlineResult
        End Sub
    End Class

    Public Class ReceiveErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Property ApiRequestException As Exception
        Public Sub New(exception As Exception)
            ApiRequestException = exception
        End Sub
    End Class
End Namespace
