' Stand-in for the LORDARIA setup program (setup.exe) that IxreLin downloads and runs: it installs
' nothing, runs a few seconds and exits 0, or with the exit code given in SETUP_EXITCODE.
Module Setup
    Function Main() As Integer
        Threading.Thread.Sleep(3000)
        Return CInt(Val(Environment.GetEnvironmentVariable("SETUP_EXITCODE")))
    End Function
End Module
