' The host program: starts both libraries, sends the VALUEs to ADDRESS over Art-Net and sACN,
' and prints the Art-Net DMX that arrives until a line or the end of input comes.
Module Example
    Sub Main(args() As String)
        If args.Length = 0 Then
            Console.WriteLine("usage: Example.exe ADDRESS VALUE...")
            Return
        End If
        Dim values = args.Skip(1).Select(Function(v) CByte(v)).ToArray()

        Dim art As New ArtDLL2.ArtNet()
        AddHandler art.DMX_Recieved,
            Sub(universe, dmx) Console.WriteLine("Art-Net universe " & universe & ": " & String.Join(" ", dmx.Skip(1).Take(8)))
        art.SetBroadcastAddr = args(0)
        art.SendDMX(1, values, values.Length)

        Dim acn As New sACNDLL.sACN()
        acn.SetDestinationAddr(0) = args(0)
        acn.SendDMX(0, values, values.Length)

        Console.ReadLine()
        Console.WriteLine("Detected: " & art.Detected)
        ' The receive thread of ArtNet would keep the process alive.
        End
    End Sub
End Module
