' Computes month boundaries from today's date, fetches the time from a daytime server over TCP,
' ends processes by name, and fills a DataTable from a SQL query. GetNISTTime hands the raw reply
' to GetHourMinuteSecondFromNISTTime, which sets SDate as a side effect.
Imports System.IO

Module Fungsi
    Public Function GetFirstDayOfMonth() As DateTime
        Dim firstDayThisMonth = Date.Today.Date
        firstDayThisMonth = firstDayThisMonth.AddDays(-(firstDayThisMonth.Day - 1))
        Return firstDayThisMonth
    End Function

    Public Function GetLastDayOfMonth() As DateTime
        Dim lastDayThisMonth = New DateTime(Date.Today.Date.Year, Date.Today.Date.Month, 1)
        lastDayThisMonth = lastDayThisMonth.AddMonths(1)
        ' The first of next month has Day 1, so subtracting it steps back one day: for any day in
        ' April, April 1 becomes May 1, then April 30.
        lastDayThisMonth = lastDayThisMonth.AddDays(-(lastDayThisMonth.Day))
        Return lastDayThisMonth
    End Function

    Public Function GetFirstDayOfLastMonth() As DateTime
        ' DateAdd clamps to the shorter month, so 31 March becomes the last day of February before
        ' being moved to its first day.
        Dim LastMonth As DateTime = DateAdd(DateInterval.Month, -1, Date.Today.Date)
        Dim firstDayLastMonth = LastMonth
        firstDayLastMonth = firstDayLastMonth.AddDays(-(firstDayLastMonth.Day - 1))
        Return firstDayLastMonth
    End Function

    Public Function GetLastDayOfLastMonth() As DateTime
        Dim LastMonth As DateTime = DateAdd(DateInterval.Month, -1, Date.Today.Date)
        Dim lastDayLastMonth = New DateTime(LastMonth.Year, LastMonth.Month, 1)
        lastDayLastMonth = lastDayLastMonth.AddMonths(1)
        lastDayLastMonth = lastDayLastMonth.AddDays(-(lastDayLastMonth.Day))
        Return lastDayLastMonth
    End Function

    Function GetNISTTime(ByVal host As String) As String
        Dim nistTime As String = ""
        Try
            Const PORT_NUMBER As Integer = 13 'NIST Time Protocol
            Using ipAddress As Net.Sockets.TcpClient = New Net.Sockets.TcpClient(host, PORT_NUMBER)
                Dim tcpStream As Stream = ipAddress.GetStream()
                Dim srStream As StreamReader = New StreamReader(tcpStream)

                ' ReadToEnd blocks until the server closes the connection.
                nistTime = srStream.ReadToEnd()
                srStream.Close()
            End Using

            ' Parse failures are handled inside the callee, so the raw reply is still returned.
            GetHourMinuteSecondFromNISTTime(nistTime)

        Catch ex As Net.Sockets.SocketException
            ' On failure the exception text is returned in place of the time, so callers cannot
            ' tell the two apart by type.
            Return ex.Message
        Catch ex As Exception
            Return ex.Message
        End Try
        Return nistTime
    End Function

    Private Sub GetHourMinuteSecondFromNISTTime(ByVal thisNISTTime As String)
        Try
            ' Fields are read at fixed character offsets, and the two-digit year is later offset
            ' by 2000.
            Dim year As Integer = Integer.Parse(thisNISTTime.Substring(7, 2))
            Dim month As Integer = Integer.Parse(thisNISTTime.Substring(10, 2))
            Dim day As Integer = Integer.Parse(thisNISTTime.Substring(13, 2))
            Dim hour As Integer = Integer.Parse(thisNISTTime.Substring(16, 2))
            Dim minute As Integer = Integer.Parse(thisNISTTime.Substring(19, 2))
            Dim second As Integer = Integer.Parse(thisNISTTime.Substring(22, 2))

            Dim CorrectDateTime As DateTime = New DateTime(year + 2000, month, day, hour, minute, second, 0)

            ' The parsed time is shifted forward by eight hours before being stored in SDate.
            Dim AdjustedHour As Integer = 8
            Dim DiffSpan As TimeSpan = New TimeSpan(0, AdjustedHour, 0, 0)
            SDate = CorrectDateTime.Add(DiffSpan)
        Catch ex As Exception
            MessageBox.Show("Error in conversion", "GetHourMinuteSecondFromNIST")
        End Try
    End Sub

    Sub Kill_Me()
        Dim myProc As Process() = Process.GetProcessesByName("SP Telegram")
        For Each myPross In myProc
            myPross.Kill()
        Next
    End Sub

    Function DataTableCreate(ByVal strSQL As String, ByVal dt As DataTable) As DataTable
        Using command As New SqlClient.SqlCommand(strSQL, SQL_Conn.Open)
            Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
                ' The passed table is cleared and reused, and that same instance is returned.
                dt.Clear()
                dt.Load(reader)
            End Using
        End Using
        Return dt
    End Function
End Module
