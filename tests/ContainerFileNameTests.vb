Imports Xunit

''' <summary>
''' ContainerFileName.Compose über Bridge, wie ein Programm sie aufruft: zeigt auch, was Container liest
''' </summary>
Public Class ContainerFileNameTests

    ''' <summary>
    ''' Jede Kartenart; die Fahrerkarte mit Aktivitäten, deren neuester Satz über das Ende des
    ''' Ringpuffers läuft, die Werkstattkarte mit Aktivitäten, Kontroll- und Unternehmenskarte
    ''' mit Steuerblock (76h FFh). "/" und ":" löscht CleanFileName.
    ''' </summary>
    <Theory>
    <InlineData(1, "26~20261214~093000~H~Hans_Peter~MeierSchulz~DF00001234567800~D~~007")>
    <InlineData(2, "26~20261213~060000~H~Hans_Peter~MeierSchulz~DF00001234567800~D~~007")>
    <InlineData(3, "26~20261103~123456~H~Hans_Peter~MeierSchulz~DF00001234567800~D~~007")>
    <InlineData(4, "26~20261103~123456~B~Bahnhofstr._1~Spedition_MeierSchulz~DF00001234567800~D~~007")>
    Public Sub Compose_NamesEachCardKind(ByVal CardType As Byte, ByVal Expected As String)
        Dim arbyHolder() As Byte = Join(Name("Meier/Schulz"), Name("Hans Peter"), Zeros(6))
        Dim arbyDownload() As Byte
        Select Case CardType
            Case 1
                ' ältester Satz ab 10, der neueste ab 26 läuft über das Ende (40) an den Anfang
                Dim arbyRecords() As Byte = Join(DailyRecord(#12/13/2026#, 0, 360), DailyRecord(#12/14/2026#, 0, 300, 570))
                Dim arbyCycle(39) As Byte
                For i As Integer = 0 To arbyRecords.Length - 1
                    arbyCycle((10 + i) Mod 40) = arbyRecords(i)
                Next
                arbyDownload = Card(1, arbyHolder, Join(Number(10, 2), Number(26, 2), arbyCycle))
            Case 2
                arbyDownload = Card(2, Join(Name("Werkstatt"), Name("Hauptstr. 2"), arbyHolder), Join(Zeros(4), DailyRecord(#12/13/2026#, 0, 360), Zeros(6)))
            Case 3
                arbyDownload = Join(ControlBlock(#11/3/2026 12:34:56 PM#), Card(3, Join(Name("BAG"), Name("Werderstr. 34"), arbyHolder)))
            Case Else
                arbyDownload = Join(ControlBlock(#11/3/2026 12:34:56 PM#), Card(4, Join(Name("Spedition Meier/Schulz"), Name("Bahnhofstr. 1"), Zeros(2))))
        End Select

        Dim oFileName As ContainerFileName = New Bridge(New Container(Save(arbyDownload)), "download.DDD").ContainerFileName
        oFileName.Counter = 7
        Assert.Equal(Expected, oFileName.Compose("[yy]~[yyyy][MM][dd]~[HH]:[mm]:[ss]~[FirstNamesInitial]~[FirstNames]~[SureName]~[CardNumber]~[Nation]~[VehicleRegistrationNumber][VehicleIdentificationNumber]~[000]"))
    End Sub

    ''' <summary>
    ''' Fahrzeuggerät der Generation 1 (Kennzeichen mit Nation) und 2 (Kennzeichen ohne Nation)
    ''' </summary>
    <Theory>
    <InlineData(1, "D_B-AB 123_WDB9634031L123456_20261130060000", "2026-11-30")>
    <InlineData(2, "_HH-XY 42_VF1RFB00123456789_20261202074510", "2026-12-02")>
    Public Sub Compose_NamesVehicleUnits(ByVal Generation As Integer, ByVal Expected As String, ByVal Day As String)
        Dim arbyDownload() As Byte = If(Generation = 1, Join(Gen1Blocks), Gen2Vu())
        Dim oFileName As ContainerFileName = New Bridge(New Container(Save(arbyDownload)), "download.DDD").ContainerFileName
        Assert.Equal(Expected & String.Format("_{0:ddd}", Date.Parse(Day)), oFileName.Compose("[Nation]_[VehicleRegistrationNumber]_[VehicleIdentificationNumber]_[yyyy][MM][dd][HH][mm][ss]_[ddd]"))
    End Sub

End Class
