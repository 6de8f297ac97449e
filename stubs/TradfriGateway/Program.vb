' A stand-in for the IKEA Trådfri gateway device: the console program.
' Usage: TradfriGateway KEY STATEFILE [ADDRESS]; runs until Ctrl+C or the end of standard input.
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: TradfriGateway KEY STATEFILE [ADDRESS (loopback, default 127.0.0.1)]")
            Return 2
        End If
        Dim address = If(args.Length > 2, args(2), "127.0.0.1")
        Using gateway As New Gateway(args(0), args(1), address)
            gateway.Start()
            Console.WriteLine($"Gateway listening on {address}:5684")
            Dim quit As New ManualResetEventSlim()
            AddHandler Console.CancelKeyPress, Sub(s, e)
                                                   e.Cancel = True
                                                   quit.Set()
                                               End Sub
            Dim reader As New Thread(Sub()
                                         Console.In.ReadToEnd()
                                         quit.Set()
                                     End Sub) With {.IsBackground = True}
            reader.Start()
            quit.Wait()
        End Using
        Return 0
    End Function
End Module
