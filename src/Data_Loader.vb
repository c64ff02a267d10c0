''' <summary>
''' Refills the shared registered-user DataTable from the database, showing errors in a message box.
''' </summary>
Module Data_Loader
    Sub RegisteredUser()
        Try
            DataTableCreate("Select * From Telegram_Registered", dtTelegram_Registered)
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Critical)
        End Try


    End Sub

End Module
