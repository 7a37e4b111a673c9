Imports Xunit

''' <summary>
''' Bridge.GetBytes und Save an Containern aus Downloaddateien; die Container werden mit den
''' Schlüsseln aus Bridge.vb geöffnet
''' </summary>
Public Class BridgeTests

    ''' <summary>
    ''' Driver card download (card type 1) whose holder is two names and six zero bytes, with no
    ''' activity file; several tests reuse these bytes as the payload that must come back unchanged.
    ''' </summary>
    Private Shared ReadOnly marbyDriverCard() As Byte = Card(1, Join(Name("Meier"), Name("Hans"), Zeros(6)))

    ''' <summary>
    ''' Code page 28591 is ISO-8859-1, so each byte maps to one character and the space padding from
    ''' Name stays visible.
    ''' </summary>
    Private Shared Function Latin1(ByVal Block() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As String
        Return Text.Encoding.GetEncoding(28591).GetString(Block, Offset, Length)
    End Function

    ''' <summary>
    ''' Reads the last four bytes of the 229-byte control block as a big-endian count of seconds
    ''' since 1970.
    ''' </summary>
    Private Shared Function Seconds(ByVal Block() As Byte) As Long
        Return CLng(Block(225)) << 24 Or CLng(Block(226)) << 16 Or CLng(Block(227)) << 8 Or Block(228)
    End Function

    <Fact>
    Public Sub GetBytes_CardEncrypted()
        Dim oBridge As New Bridge(New Container(Save(marbyDriverCard)))
        oBridge.Level = 3
        oBridge.Password = "geheim"
        oBridge.FirmIdent = "ACME"
        oBridge.DownloadDate = #12/1/2026 10:00:00 AM#
        Dim arbyRest() As Byte = Nothing
        ' OpenContainer strips the outer header, decrypts twice and hands back the 76h FFh control
        ' block, while arbyRest receives the decrypted data behind it.
        Dim arbyBlock() As Byte = OpenContainer(oBridge.GetBytes, arbyRest)

        ' Layout of ControlBlock: 5 header bytes, then 36 bytes of password, 4, 36 of firm, 72, 36
        ' of version, 36, then 4 of time, which adds up to 229.
        Assert.Equal(229, arbyBlock.Length)
        Assert.Equal(3, arbyBlock(4))
        ' Each name starts with its code page byte, so the password text begins at 6 (5+1) and the
        ' firm text at 46 (45+1); the trailing space checks the padding.
        Assert.Equal("geheim ", Latin1(arbyBlock, 6, 7))
        Assert.Equal("ACME ", Latin1(arbyBlock, 46, 5))
        Dim sVersion As String = GetType(Bridge).Assembly.GetName.Version.ToString
        ' The version text starts at 154, one byte past where the version name begins at 153.
        Assert.Equal(sVersion, Latin1(arbyBlock, 154, sVersion.Length))
        Assert.Equal(CLng((#12/1/2026 10:00:00 AM# - #1/1/1970#).TotalSeconds), Seconds(arbyBlock))
        Assert.Equal(marbyDriverCard, arbyRest)
    End Sub

    <Fact>
    Public Sub Save_CardPlain()
        ' Save creates a fresh temp folder per call, so the output sits beside one input copy
        ' while Bridge reads another.
        Dim sFile As String = Save(marbyDriverCard) & ".out"
        Call New Bridge(New Container(Save(marbyDriverCard))).Save(sFile, False)
        Assert.Equal(marbyDriverCard, IO.File.ReadAllBytes(sFile))
    End Sub

    ''' <summary>
    ''' Generation 1: verschlüsselt jeder Block hinter seiner Länge, die Zeit aus dem Überblick; unverschlüsselt die Blöcke hintereinander
    ''' </summary>
    <Fact>
    Public Sub GetBytes_Gen1Vu()
        Dim oBridge As New Bridge(New Container(Save(Join(Gen1Blocks))), "download.DDD")
        Dim arbyRest() As Byte = Nothing
        Dim arbyBlock() As Byte = OpenContainer(oBridge.GetBytes, arbyRest)

        ' With no date in the file name, the time comes from the overview block, which
        ' Gen1Block(1) stamps 30 Nov 2026 06:00.
        Assert.Equal(CLng((#11/30/2026 6:00:00 AM# - #1/1/1970#).TotalSeconds), Seconds(arbyBlock))
        Assert.Equal(Join(Gen1Blocks.Select(Function(b) Join(Number(b.Length, 4), b)).ToArray), arbyRest)
        oBridge.Crypt = False
        Assert.Equal(Join(Gen1Blocks), oBridge.GetBytes)
    End Sub

    ''' <summary>
    ''' Generation 2: der Download hinter seiner Länge, ohne ein Byte mehr
    ''' </summary>
    <Fact>
    Public Sub GetBytes_Gen2Vu()
        Dim oBridge As New Bridge(New Container(Save(Gen2Vu)))
        Dim arbyRest() As Byte = Nothing
        OpenContainer(oBridge.GetBytes, arbyRest)

        Assert.Equal(Join(Number(Gen2Vu.Length, 4), Gen2Vu), arbyRest)
        oBridge.Crypt = False
        Assert.Equal(Gen2Vu, oBridge.GetBytes)
    End Sub

    ''' <summary>
    ''' Der Steuerblock des Downloads bleibt, nur Level und Passwort werden überschrieben
    ''' </summary>
    <Fact>
    Public Sub GetBytes_KeepsControlBlockOfDownload()
        Dim arbyControl() As Byte = ControlBlock(#11/3/2026 12:34:56 PM#)
        Dim oBridge As New Bridge(New Container(Save(Join(arbyControl, marbyDriverCard))))
        oBridge.Password = "neu"
        Dim arbyRest() As Byte = Nothing
        Dim arbyBlock() As Byte = OpenContainer(oBridge.GetBytes, arbyRest)

        ' Only byte 4 (level, expected 5) and bytes 5 to 40 (the password name) change, and
        ' everything from 41 on, including the download time, is kept.
        Dim arbyExpected() As Byte = Join(arbyControl.Take(4).ToArray, {5}, Name("neu"), arbyControl.Skip(41).ToArray)
        Assert.Equal(arbyExpected, arbyBlock)
        Assert.Equal(marbyDriverCard, arbyRest)
    End Sub

    ''' <summary>
    ''' Die drei Formen der Namen, die _GetDate liest, und ein anderer Name, der das Datum des Downloads lässt
    ''' </summary>
    <Theory>
    <InlineData("C_2026-12-01_1005_H_Meier_DF00001234567800.DDD", "2026-12-01 10:05:00")>
    <InlineData("C_D_DF00001234567800_20261201_100507_x.DDD", "2026-12-01 10:05:07")>
    <InlineData("C_D_Meier_Hans_20261201_100507_x.DDD", "2026-12-01 10:05:07")>
    <InlineData("download_20261201_100507.DDD", "2026-11-30 06:00:00")>
    Public Sub New_DateFromFileName(ByVal FileName As String, ByVal Expected As String)
        ' The fourth name matches none of the three forms, so the expected date falls back to the
        ' overview time.
        Dim oBridge As New Bridge(New Container(Save(Join(Gen1Blocks))), FileName)
        Assert.Equal(Date.Parse(Expected), oBridge.ContainerFileName.Date)
    End Sub

    ''' <summary>
    ''' Weder Karte noch Fahrzeuggerät, Fahrzeuggerät ohne Überblick, unbekannte Kartenart
    ''' </summary>
    <Theory>
    <InlineData("neither")>
    <InlineData("no overview")>
    <InlineData("manufacturing card")>
    Public Sub New_RefusesWhatItCannotName(ByVal Download As String)
        Dim arbyData() As Byte
        Select Case Download
            Case "neither"
                arbyData = ControlBlock(#11/3/2026#)
            Case "no overview"
                ' Dropping the first block removes the overview (TREP 01h) and keeps the other
                ' vehicle unit blocks.
                arbyData = Join(Gen1Blocks.Skip(1).ToArray)
            Case Else
                arbyData = Card(5, Zeros(74))
        End Select
        Dim oContainer As New Container(Save(arbyData))
        ' ThrowsAny passes for any exception type, not only the exact type Exception.
        Assert.ThrowsAny(Of Exception)(Function() New Bridge(oContainer))
    End Sub

End Class
