''' <summary>
''' The Italian comma culture, on the thread (where Double.ToString writes 0.15 as "0,15") and in
''' LC_NUMERIC (where the kernel32 stand-in reads the decimal separator).
''' </summary>
Module Italian

    ''' <summary>
    ''' Makes the calls under that culture, and puts the old one back.
    ''' </summary>
    Public Sub InItalian(ByVal calls As Action)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim numeric As String = Environment.GetEnvironmentVariable("LC_NUMERIC")

        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Environment.SetEnvironmentVariable("LC_NUMERIC", "it_IT.UTF-8")
        Try
            calls()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Environment.SetEnvironmentVariable("LC_NUMERIC", numeric)
        End Try
    End Sub

End Module
