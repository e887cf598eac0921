' Stand-in for the MTMS server's console: each line of standard input runs on a thread of its
' own; quit, or the end of input once the commands running have answered, stops the server.
Imports System.IO
Imports System.Threading

Module Program

    Public Function Main(ByVal args As String()) As Integer
        Dim oOut As TextWriter = TextWriter.Synchronized(Console.Out)
        Dim oServer As New Server(If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MTMSServer.xml")), oOut)
        oServer.Start()
        oOut.WriteLine("MTMS server stand-in started. Type APPID COMMAND [DATA], get/set/list/stats APPID ..., or quit.")
        Dim arrThreads As New List(Of Thread)
        Dim sLine As String = Console.ReadLine
        While sLine IsNot Nothing AndAlso sLine.Trim <> "quit"
            Dim sCommand As String = sLine
            Dim oThread As New Thread(Sub() oOut.WriteLine(oServer.Execute(sCommand)))
            oThread.Start()
            arrThreads.Add(oThread)
            sLine = Console.ReadLine
        End While
        If sLine Is Nothing Then arrThreads.ForEach(Sub(o) o.Join())
        oServer.Stop()
        Return 0
    End Function

End Module
