Imports System.Data.SqlClient

Public Module Public_Var
    Public Server As String = ""
    Public Authentication As String = ""
    Public UserID As String = ""
    Public Password As String = ""
    Public DBName As String = ""
    Public Naper As String = ""
    Public TerminalID As String = ""
    Public TelegramUserName As String = ""
    Public TelegramToken As String = ""
    Public RefreshInterval As Integer
    Public Expired As Date
    ' The network date that GetNISTTime sets; Nothing while no time server has answered.
    Public SDate As Date
    Public dtTelegram_Registered As New DataTable

    ''' <summary>
    ''' The licence date has passed: by the network date, or by the machine's clock where the
    ''' time server could not be reached.
    ''' </summary>
    Public Function isExpired() As Boolean
        Return If(SDate = Nothing, Now, SDate) > Expired
    End Function

    Public Class SQL_Conn
        ''' <summary>
        ''' A new opened connection on every call, unpooled: callers keep theirs open.
        ''' </summary>
        Public Shared Function Open() As SqlConnection
            Dim conn As New SqlConnection(New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = DBName,
                                          .UserID = UserID, .Password = Password, .Pooling = False}.ConnectionString)
            conn.Open()
            Return conn
        End Function
    End Class
End Module
