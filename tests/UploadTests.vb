Imports Xunit

Public Class UploadTests
    <Fact>
    Public Sub ManualUpload()
        Reset("ELNOREL")
        SeedDay()
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        For Each m In Mails()
            Console.WriteLine(m.Header("Subject") & " | " & String.Join(",", m.Files.Keys))
        Next
        Console.WriteLine(String.Join(",", ErrLogs()))
        For Each f In IO.Directory.GetFiles(Folder & "/ErrLog")
            Console.WriteLine(f & ": " & IO.File.ReadAllText(f))
        Next
        lForm.Close()
    End Sub
End Class
