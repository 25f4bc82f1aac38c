' Example: a ctiCallControl on a form, on the stand-in phone line "1" (stubs/PhoneLine), with a
' minimum call time of 5 s. A number given on the command line rings the line at once. The control's
' events are written to the console.
Module Program
    Sub Main(args As String())
        Dim cti As New renveVel.ctiCallControl("1", 5000) With {.Dock = DockStyle.Fill}
        AddHandler cti.OnIncomingCall, Sub(n) Console.WriteLine("OnIncomingCall " & n)
        AddHandler cti.OnCallConnected, Sub(n) Console.WriteLine("OnCallConnected " & n)
        AddHandler cti.MinTimeExceeded, Sub(n) Console.WriteLine("MinTimeExceeded " & n)
        AddHandler cti.OnCallEnd, Sub(n) Console.WriteLine("OnCallEnd " & n)
        AddHandler cti.OnSearchByTelNumber, Sub(n) Console.WriteLine("OnSearchByTelNumber " & n)
        Dim frm As New Form With {.Text = "CTI", .Width = 480, .Height = 320}
        frm.Controls.Add(cti)
        If args.Length > 0 Then AddHandler frm.Shown, Sub() PhoneLineStub.PhoneLine.Open("1").Ring(args(0))
        Application.Run(frm)
    End Sub
End Module
