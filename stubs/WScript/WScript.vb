' Stand-in for Windows Script Host (WScript.exe), which Linux does not have. It runs no script:
' each call appends one line, the time and every argument separated by tabs, to WScript.log in
' the working directory, and exits 0.
Module WScript

    Function Main(ByVal args() As String) As Integer
        IO.File.AppendAllLines("WScript.log", {Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & String.Join(vbTab, args)})
        Return 0
    End Function

End Module
