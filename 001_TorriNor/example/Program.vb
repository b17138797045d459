''' <summary>
''' Does the host program's part and no more: builds one report and prints its HTML.
''' Usage: ReportExample ReportType ReservationNumber [CID]
''' ReportType is a name or number of Reporting.ReportType. Templates are read from the
''' Reports folder beside the program.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: ReportExample Confirmation|GroupConfirmation|FullPageCheckInReceipt|Cancellation|ThankYouLetter ReservationNumber [CID]")
            Return 1
        End If
        ' Under Mono, puts the Jet stand-in named in App.config back ahead of Mono's own OleDb.
        JetSqlite.JetSqliteFactory.Register()
        Dim report As New TorriNor.Reporting()
        If args.Length > 2 Then report.CID = CInt(args(2))
        Dim reportType As TorriNor.Reporting.ReportType = [Enum].Parse(GetType(TorriNor.Reporting.ReportType), args(0), True)
        Dim reportPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports", "report.html")
        Console.WriteLine(report.BuildHTMLReport(reportType, CInt(args(1)), True, reportPath))
        Return 0
    End Function
End Module
