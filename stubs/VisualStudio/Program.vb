' Stand-in for Visual Studio, not Visual Studio: the program's start. It connects the add-in and
' plays one command a line from standard input until quit or the end of input.
Module Program
    <STAThread>
    Sub Main()
        Dim host As New Host
        host.Start()
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing OrElse Not host.Run(line) Then Exit Do
        Loop
        host.Quit()
    End Sub
End Module
