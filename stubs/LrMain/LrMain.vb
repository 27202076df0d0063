' Stand-in for LrMain.exe, the hospital program that CallaRel starts: appends "LrMain <version> started" to
' LrMain.log beside itself, then runs until it is ended.
Module LrMain
    Sub Main()
        Dim a = Reflection.Assembly.GetExecutingAssembly
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetDirectoryName(a.Location), "LrMain.log"), "LrMain " & a.GetName.Version.ToString & " started" & vbLf)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
