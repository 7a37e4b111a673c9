''' <summary>
''' Beispiel: einen Download lesen, die Muster der Dateinamen zeigen und den Container speichern
''' Aufruf: Example.exe &lt;Download .DDD&gt; &lt;Ordner&gt; [&lt;Nummer des Musters&gt;]
''' </summary>
Module Example

    Function Main(ByVal Args() As String) As Integer

        If Args.Length < 2 Then
            Console.Error.WriteLine("Example.exe <download .DDD file> <folder> [<pattern number>]")
            Return 1
        End If

        Dim oBridge As New Bridge(New Container(Args(0)), IO.Path.GetFileName(Args(0)))
        Dim oPatterns As Collection = oBridge.ContainerFileName.PatternCollection()

        For iCount As Integer = 1 To oPatterns.Count
            Dim oPattern As Pattern = CType(oPatterns(iCount), Pattern)
            Console.WriteLine("{0}  {1}  {2}", iCount, oPattern, oBridge.ContainerFileName.Compose(oPattern.Text))
        Next

        Dim oChosen As Pattern = CType(oPatterns(If(Args.Length > 2, CInt(Args(2)), 1)), Pattern)
        Dim sFileName As String = IO.Path.Combine(Args(1), oBridge.ContainerFileName.Compose(oChosen.Text))
        oBridge.Save(sFileName, oChosen.Crypt)
        Console.WriteLine("saved {0}", sFileName)
        Return 0

    End Function

End Module
