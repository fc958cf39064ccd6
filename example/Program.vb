' The start: runs the host with the add-on and plays the user from a script file (or standard
' input), one action a line; see Host for the actions.
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        Dim lsDir As String = If(args.Length > 0, IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(0))), Environment.CurrentDirectory)
        Dim loHost As New Host(Console.Out, lsDir)
        Using loReader As IO.TextReader = If(args.Length > 0, New IO.StreamReader(args(0)), Console.In)
            Dim lsLine As String = loReader.ReadLine()
            While lsLine IsNot Nothing
                loHost.Run(lsLine)
                lsLine = loReader.ReadLine()
            End While
        End Using
        Return 0
    End Function
End Module
