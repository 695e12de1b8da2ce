' Does the part of the host program PFE, as there is no COM here: creates PFE_Net.PFEComClass
' and calls it as PFE does.
' Usage: PFENetExample.exe CLIPFOLDER/ CLIP,CLIP,... NOISECLIP [DEVICE]
Module Program

    Sub Main(args As String())
        Dim pfe As New PFE_Net.PFEComClass()
        For Each device As String In pfe.GetDevices()
            Console.WriteLine("GetDevices: " & device)
        Next
        If args.Length > 3 Then Console.WriteLine("SetDevice: " & pfe.SetDevice(args(3)))

        Console.WriteLine("SaySentence: " & pfe.SaySentence(args(1), args(0), 0, 0))
        Dim playing As Boolean
        Do
            playing = pfe.Multi_Playing()
            Console.WriteLine("Multi_Playing: " & playing)
            Threading.Thread.Sleep(250)
        Loop While playing

        Console.WriteLine("PlayRadioNoise: " & pfe.PlayRadioNoise(args(2), args(0), 0, 0))
        Threading.Thread.Sleep(2000)
        Console.WriteLine("StopAll2: " & pfe.StopAll2())
        Console.WriteLine("StopAll: " & pfe.StopAll())
    End Sub

End Module
