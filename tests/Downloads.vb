Imports System.Security.Cryptography
Imports Xunit

''' <summary>
''' Kleine Downloads nach ../shared/FORMATS.md und das Öffnen der Container, die Bridge schreibt
''' </summary>
Friend Module Downloads

    Function Join(ParamArray Parts()() As Byte) As Byte()
        Return Parts.SelectMany(Function(a) a).ToArray
    End Function

    Function Number(ByVal Value As Long, ByVal Length As Integer) As Byte()
        Return Enumerable.Range(0, Length).Select(Function(i) CByte((Value >> (8 * (Length - 1 - i))) And 255)).ToArray
    End Function

    Function Time(ByVal Value As Date) As Byte()
        Return Number(CLng((Value - #1/1/1970#).TotalSeconds), 4)
    End Function

    ''' <summary>
    ''' Name mit Codepage 1 (Latin-1), mit Leerzeichen auf Length aufgefüllt
    ''' </summary>
    Function Name(ByVal Text As String, Optional ByVal Length As Integer = 36) As Byte()
        Return Join({1}, Text.PadRight(Length - 1).Select(Function(c) CByte(AscW(c))).ToArray)
    End Function

    Function Zeros(ByVal Length As Integer) As Byte()
        Return New Byte(Length - 1) {}
    End Function

    ''' <summary>
    ''' Elementary File: FID, Typ, Länge, Daten
    ''' </summary>
    Function EF(ByVal FID As Integer, ByVal Type As Byte, ByVal Data() As Byte) As Byte()
        Return Join(Number(FID, 2), {Type}, Number(Data.Length, 2), Data)
    End Function

    ''' <summary>
    ''' Kartendownload: EF 0501 mit der Kartenart, EF 0520 aus CardIdentification und Holder,
    ''' wahlweise EF 0504
    ''' </summary>
    Function Card(ByVal CardType As Byte, ByVal Holder() As Byte, Optional ByVal Activity() As Byte = Nothing) As Byte()
        Dim arbyIdentification() As Byte = Join({&HD}, Text.Encoding.ASCII.GetBytes("DF00001234567800"), Name("KBA"), Zeros(12), Holder)
        Dim arby() As Byte = Join(EF(2, 0, Zeros(25)), EF(&H501, 0, Join({CardType}, Zeros(9))), EF(&H501, 1, Zeros(128)),
                                  EF(&H520, 0, arbyIdentification), EF(&H520, 1, Zeros(128)))
        Return If(Activity Is Nothing, arby, Join(arby, EF(&H504, 0, Activity)))
    End Function

    ''' <summary>
    ''' CardActivityDailyRecord mit Fahren ab den Minuten Changes
    ''' </summary>
    Function DailyRecord(ByVal Day As Date, ByVal ParamArray Changes() As Integer) As Byte()
        Dim arbyBody() As Byte = Join(Time(Day), {0, 1, 0, 16}, Changes.SelectMany(Function(m) Number(&H1800 Or m, 2)).ToArray)
        Return Join(Zeros(2), Number(4 + arbyBody.Length, 2), arbyBody)
    End Function

    ''' <summary>
    ''' Block eines Fahrzeuggeräts der Generation 1 (TREP 01h..05h) bzw. eines Herstellers
    ''' </summary>
    Function Gen1Block(ByVal Trep As Byte, Optional ByVal Day As Date = #11/30/2026 6:00:00 AM#) As Byte()
        Select Case Trep
            Case 1
                Return Join({&H76, 1}, Zeros(388), Text.Encoding.ASCII.GetBytes("WDB9634031L123456"), {&HD}, Name("B-AB 123", 14), Time(Day), Zeros(67), {0, 0}, Zeros(128))
            Case 2
                Return Join({&H76, 2}, Time(Day), Zeros(3), {0, 1}, Zeros(129), {0, 2, &H18, 0, &H1C, 0}, {1}, Zeros(28), {0, 1}, Zeros(5), Zeros(128))
            Case 3
                Return Join({&H76, 3}, {1}, Zeros(82), {1}, Zeros(83), Zeros(9), {1}, Zeros(31), {1}, Zeros(98), Zeros(128))
            Case 4
                Return Join({&H76, 4}, {0, 2}, Zeros(128), Zeros(128))
            Case 5
                Return Join({&H76, 5}, Zeros(136), {1}, Zeros(167), Zeros(128))
            Case Else
                Return Join({&H76, Trep}, Text.Encoding.ASCII.GetBytes("vendor data"))
        End Select
    End Function

    ''' <summary>
    ''' Fahrzeuggerät der Generation 1: Überblick, zwei Tage, Ereignisse, Geschwindigkeit, Technik, Herstellerblock
    ''' </summary>
    Function Gen1Blocks() As Byte()()
        Return {Gen1Block(1), Gen1Block(2, #11/28/2026#), Gen1Block(2, #11/29/2026#), Gen1Block(3), Gen1Block(4), Gen1Block(5), Gen1Block(&H91)}
    End Function

    Function RecordArray(ByVal Type As Byte, ByVal Record() As Byte) As Byte()
        Return Join({Type}, Number(Record.Length, 2), {0, 1}, Record)
    End Function

    ''' <summary>
    ''' Fahrzeuggerät der Generation 2 (Version 2): Interface-Version, Überblick mit Kennzeichen ohne Nation, Aktivitäten
    ''' </summary>
    Function Gen2Vu() As Byte()
        Return Join({&H76, 0, 0, 1},
                    {&H76, &H31}, RecordArray(4, Zeros(5)), RecordArray(&HF, Zeros(5)), RecordArray(&HA, Text.Encoding.ASCII.GetBytes("VF1RFB00123456789")),
                    RecordArray(&HB, Name("HH-XY 42", 14)), RecordArray(3, Time(#12/2/2026 7:45:10 AM#)), RecordArray(&H13, Zeros(8)),
                    RecordArray(2, Zeros(1)), RecordArray(&H14, Zeros(58)), {&H10, 0, 98, 0, 0, &H11, 0, 31, 0, 0}, RecordArray(8, Zeros(64)),
                    {&H76, &H32}, RecordArray(6, Time(#12/1/2026#)), RecordArray(8, Zeros(64)))
    End Function

    ''' <summary>
    ''' Steuerblock (76h FFh) mit Level 2, Passwort, FirmIdent, Version und Downloadzeit
    ''' </summary>
    Function ControlBlock(ByVal Download As Date) As Byte()
        Return Join({&H76, &HFF, 0, 4, 2}, Name("alt"), Zeros(4), Name("Firma"), Zeros(72), Name("1.0"), Zeros(36), Time(Download))
    End Function

    ''' <summary>
    ''' Die Bytes in eine neue Datei Name des Temp-Ordners schreiben
    ''' </summary>
    Function Save(ByVal Data() As Byte, Optional ByVal FileName As String = "download.DDD") As String
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString)
        IO.Directory.CreateDirectory(sFolder)
        Dim sFile As String = IO.Path.Combine(sFolder, FileName)
        IO.File.WriteAllBytes(sFile, Data)
        Return sFile
    End Function

    Function Decrypt(ByVal Data() As Byte) As Byte()
        ' die Schlüssel und IVs, die Bridge.vb hält
        Using oAes As Aes = Aes.Create()
            Return oAes.CreateDecryptor(Zeros(24), Zeros(16)).TransformFinalBlock(Data, 0, Data.Length)
        End Using
    End Function

    ''' <summary>
    ''' Einen verschlüsselten Container öffnen: gibt den Steuerblock, Rest die Daten dahinter
    ''' </summary>
    Function OpenContainer(ByVal Data() As Byte, ByRef Rest() As Byte) As Byte()
        Assert.Equal(New Byte() {0, 0, 0, 4, &H76, 0, 0, 1}, Data.Take(8))
        Dim arbyInner() As Byte = Decrypt(Data.Skip(8).ToArray)
        Dim iLen As Integer = (CInt(arbyInner(2)) << 8) Or arbyInner(3)
        Assert.Equal(New Byte() {&H76, &HFF}, arbyInner.Skip(4).Take(2))
        Rest = arbyInner.Skip(4 + iLen).ToArray
        Return Join({&H76, &HFF}, Decrypt(arbyInner.Skip(6).Take(iLen - 2).ToArray))
    End Function

End Module
