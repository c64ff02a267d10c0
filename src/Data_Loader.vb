Module Data_Loader
    Function RegisteredUser()
        Try
            Try
                ' Refills dtTelegram_Registered in place; a failed query leaves it unchanged.
                DataTableCreate("Select * From Telegram_Registered", dtTelegram_Registered)
            Catch ex As Exception
                Throw
            End Try

            Exit Function
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Critical)
        End Try


    End Function

End Module
