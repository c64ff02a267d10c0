' A small stand-in for NIST's daytime server (RFC 867), for OblaNia's runs and tests: on
' 127.0.0.1, port 13 or DAYTIME_PORT, it answers each connection with the machine's UTC time in
' NIST's line format ("\nJJJJJ YY-MM-DD HH:MM:SS TT L H msADV UTC(NIST) *\n") and closes it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Daytime
    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("DAYTIME_PORT"), "13")))
        listener.Start()
        Do
            Using client = listener.AcceptTcpClient()
                Dim utc = Date.UtcNow
                Dim line = vbLf & (utc.Date - New Date(1858, 11, 17)).Days.ToString("00000") & " " &
                           utc.ToString("yy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " 00 0 0   0.0 UTC(NIST) *" & vbLf
                Dim bytes = Encoding.ASCII.GetBytes(line)
                client.GetStream().Write(bytes, 0, bytes.Length)
            End Using
        Loop
    End Sub
End Module
