Imports System.IO
Imports System.Windows.Forms

''' <summary>Settings, the network date and the licence rule. Each test puts the settings back.</summary>
Public Class SettingsTests
    ''' <summary>
    ''' The settings as they were when the test began, in the order that Restore assigns them back.
    ''' </summary>
    Private ReadOnly Saved As Object()

    Public Sub New()
        Program.Start()
        Saved = {Server, Authentication, UserID, Password, DBName, Naper, TerminalID, TelegramUserName, TelegramToken, RefreshInterval, Expired, SDate}
    End Sub

    Private Sub Restore()
        ' Restore writes the values back both through MySettingSave and to the MySetting file,
        ' because the tests change both stores.
        Server = Saved(0) : Authentication = Saved(1) : UserID = Saved(2) : Password = Saved(3) : DBName = Saved(4) : Naper = Saved(5)
        TerminalID = Saved(6) : TelegramUserName = Saved(7) : TelegramToken = Saved(8) : RefreshInterval = Saved(9) : Expired = Saved(10) : SDate = Saved(11)
        MySettingSave()
        MySettingSave_File()
    End Sub

    <Fact>
    Public Sub UserSettingFileFillsOnlyEmptyFieldsButAlwaysTerminalIDAndSaves()
        Try
            Server = "kept" : DBName = "" : TerminalID = "XX"
            ' Server is not empty, so it is kept. The empty DBName is filled in, and TerminalID is
            ' replaced even though it was set. The kept Server also reaches My.MySettings, which
            ' shows that the read saves.
            BriroviaSettingRead()
            Assert.Equal({"kept", "OblaNia", "T1"}, {Server, DBName, TerminalID})
            Assert.Equal("kept", OblaNia.My.MySettings.Default.Server)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub MySettingsKeepValuesAcrossAReload()
        Try
            Naper = "TokoA" : RefreshInterval = 7 : Expired = #2030-05-06#
            MySettingSave()
            Naper = "" : RefreshInterval = 0 : Expired = Nothing
            ' Reload discards the values in memory, so MySettingRead must get them back from the
            ' saved settings.
            OblaNia.My.MySettings.Default.Reload()
            MySettingRead()
            Assert.Equal("TokoA", Naper)
            Assert.Equal(7, RefreshInterval)
            Assert.Equal(#2030-05-06#, Expired)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub MySettingFileRoundTripsAndFallsBackWhenEmpty()
        Dim path = Application.StartupPath & "\MySetting"
        Try
            Server = "srv-a" : TelegramToken = "1:abc" : RefreshInterval = 5 : Expired = #2031-01-02#
            MySettingSave_File()
            Server = "" : TelegramToken = "" : RefreshInterval = 0 : Expired = Nothing
            MySettingRead_File()
            Assert.Equal({"srv-a", "1:abc"}, {Server, TelegramToken})
            Assert.Equal(5, RefreshInterval)
            Assert.Equal(#2031-01-02#, Expired)

            ' Overwrites the file with empty values, so the read must fall back to a
            ' RefreshInterval of 1 and an Expired of today.
            File.WriteAllLines(path, {"RefreshInterval=", "Expired="})
            MySettingRead_File()
            Assert.Equal(1, RefreshInterval)
            Assert.Equal(Date.Today, Expired)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub NetworkDateIsReadAsUtcPlusEightAndAnUnreachableHostGivesItsMessage()
        Try
            SDate = Nothing
            Assert.Contains("UTC(NIST)", GetNISTTime("127.0.0.1"))
            ' The date that was read is stored as UTC plus eight hours, and a minute of leeway is
            ' allowed either way.
            Assert.InRange(SDate, Date.UtcNow.AddHours(8).AddMinutes(-1), Date.UtcNow.AddHours(8).AddMinutes(1))

            SDate = Nothing
            Dim answer = GetNISTTime("127.0.0.2")
            Assert.DoesNotContain("UTC(NIST)", answer)
            Assert.NotEmpty(answer)
            Assert.Equal(Nothing, SDate)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub LicenceGoesByTheNetworkDateElseByTheMachineClock()
        Try
            SDate = Nothing
            Expired = Now.AddHours(-1)
            Assert.True(isExpired())
            Expired = Now.AddHours(1)
            Assert.False(isExpired())
            ' Once a network date is set it wins over the machine clock: two days ahead, an
            ' Expired only one hour ahead has already passed.
            SDate = Now.AddDays(2)
            Assert.True(isExpired())
        Finally
            Restore()
        End Try
    End Sub
End Class
