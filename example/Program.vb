' The embedding program's part: check the trial at start-up, show the answer, record this use.
Module Program
    Sub Main()
        Dim trial As New tvconnect.tvConnect()
        Console.WriteLine(trial.Regedit(30))
        trial.SaveLastAceessDateTime()
    End Sub
End Module
