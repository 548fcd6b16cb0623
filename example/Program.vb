' The POS's part, and no more: it records the POS install folder as the POS's installer does,
' then calls the method of mpesaIntegrationClass named by the first argument with the request
' JSON of the second, on an STA thread, and prints the answer.
Imports Microsoft.Win32

Module Program
    Sub Main(args As String())
        Registry.CurrentUser.CreateSubKey("Software\Evvevo").SetValue("RPOS7PATH", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pos"))
        Dim answer As String = Nothing
        Dim pos As New Threading.Thread(Sub() answer = CallByName(New mpesaIntegration.mpesaIntegrationClass, args(0), CallType.Method, args(1)))
        pos.SetApartmentState(Threading.ApartmentState.STA)
        pos.Start()
        pos.Join()
        Console.WriteLine(answer)
    End Sub
End Module
