Imports Xunit

''' <summary>
''' Das Beispiel (PatternCollection liest neben der Entry-Assembly, die ein Testhost nicht hat)
''' </summary>
Public Class ExampleTests

    <Fact>
    Public Sub Example_ListsPatternsAndSavesUnderTheChosenName()
        Dim arbyDownload() As Byte = Card(1, Join(Name("Meier"), Name("Hans"), Zeros(6)), Join(Zeros(4), DailyRecord(#12/13/2026#, 0, 360), Zeros(6)))
        Dim sFile As String = Save(arbyDownload, "C_20261215_0930_H_Meier_DF00001234567800.DDD")
        Dim sFolder As String = IO.Path.GetDirectoryName(sFile)
        ' Runs Example.exe under mono with the download, the target folder and choice 2, which
        ' selects the second listed pattern.
        Dim oStart As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}"" 2", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Example.exe"), sFile, sFolder)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim sOutput As String
        Using oProcess As Process = Process.Start(oStart)
            sOutput = oProcess.StandardOutput.ReadToEnd
            ' The output is read to the end before waiting, so a full pipe buffer cannot block the
            ' child process.
            oProcess.WaitForExit()
        End Using

        Dim sSaved As String = IO.Path.Combine(sFolder, "D_DF00001234567800_20261215_000.DDD")
        ' The output is split on LF with empty entries dropped, so a trailing newline does not add
        ' an element.
        Assert.Equal({"1  Card, encrypted container  C_20261215_0930_H_Meier_DF00001234567800.DDD",
                      "2  Card, plain download with counter  D_DF00001234567800_20261215_000.DDD",
                      "saved " & sSaved}, sOutput.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' Pattern 2 saves plainly, so the file must equal the original download byte for byte.
        Assert.Equal(arbyDownload, IO.File.ReadAllBytes(sSaved))
    End Sub

End Class
