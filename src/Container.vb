Imports System.IO

Namespace Digital

    ''' <summary>
    ''' Download einer Karte oder eines Fahrzeuggeräts (.DDD), wahlweise mit vorangestelltem
    ''' Steuerblock (76h FFh)
    ''' </summary>
    Public Class Container

        ''' <summary>
        ''' The constructor sets at most one of moCard and moVU. Both stay Nothing when no bytes
        ''' follow the control block, and moGARTENIAInfo is set only when the file starts with 76h
        ''' FFh.
        ''' </summary>
        Private moGARTENIAInfo As GARTENIAInfo
        Private moCard As Card
        Private moVU As VU

        ''' <summary>
        ''' Die Datei lesen
        ''' </summary>
        Public Sub New(ByVal FileName As String)

            Dim arbyData() As Byte = File.ReadAllBytes(FileName)

            ' A leading 76h FFh marks a 229-byte control block, which is split off so that VU and
            ' Card always see their own data from offset 0. The Length > 1 test keeps the check of
            ' the second byte inside a one-byte file.
            If arbyData.Length > 1 AndAlso arbyData(0) = &H76 AndAlso arbyData(1) = &HFF Then
                moGARTENIAInfo = New GARTENIAInfo With {.Buffer = ByteConverter.SubArray(arbyData, 0, 229)}
                arbyData = ByteConverter.SubArray(arbyData, 229, arbyData.Length - 229)
            End If

            ' ohne Download weder Karte noch Fahrzeuggerät
            If arbyData.Length = 0 Then Return

            ' The first byte of the remaining data picks the parser: 76h means a vehicle unit
            ' download, which is cut into blocks by TREP, and any other value is read as a card
            ' with elementary files.
            If arbyData(0) = &H76 Then
                moVU = New VU(arbyData)
            Else
                moCard = New Card(arbyData)
            End If

        End Sub

        ''' <summary>
        ''' Steuerblock (76h FFh), Nothing wenn der Download keinen hat
        ''' </summary>
        Public ReadOnly Property GARTENIAInfo() As GARTENIAInfo
            Get
                Return moGARTENIAInfo
            End Get
        End Property

        ''' <summary>
        ''' Kartendownload, Nothing bei einem Fahrzeuggerät
        ''' </summary>
        Public ReadOnly Property Card() As Card
            Get
                Return moCard
            End Get
        End Property

        ''' <summary>
        ''' Download eines Fahrzeuggeräts, Nothing bei einer Karte
        ''' </summary>
        Public ReadOnly Property VU() As VU
            Get
                Return moVU
            End Get
        End Property

        ''' <summary>
        ''' Generation 1 oder 2
        ''' </summary>
        Public ReadOnly Property Generation() As Integer
            Get
                ' The constructor never fills both fields; with neither, as after a control block
                ' with no data behind it, the result is 1.
                If Not moVU Is Nothing Then Return moVU.Generation
                If Not moCard Is Nothing Then Return moCard.Generation
                Return 1
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Teil eines Downloads als byte()
    ''' </summary>
    Public MustInherit Class Block

        Private marbyBuffer() As Byte

        ''' <summary>
        ''' Only code in this assembly can set the bytes, either in a constructor or through a With
        ''' initializer; for Container's blocks the array is either a copy made by
        ''' ByteConverter.SubArray or the array read from the file.
        ''' </summary>
        Public Property Buffer() As Byte()
            Get
                Return marbyBuffer
            End Get
            Friend Set(ByVal Value As Byte())
                marbyBuffer = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Steuerblock (229 Bytes): Level an 4, Passwort an 5, FirmIdent an 45,
    ''' Assembly-Version an 154, Downloadzeit an 225
    ''' </summary>
    Public Class GARTENIAInfo
        Inherits Block

        Public ReadOnly Property Download() As Download
            Get
                ' Each call builds a new Download whose time comes from bytes 225..228, read
                ' big-endian as seconds by TimeReal.
                Return New Download(New TimeReal(Buffer, 225))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Angaben zum Download
    ''' </summary>
    Public Class Download

        Public ReadOnly [When] As TimeReal

        Friend Sub New(ByVal [When] As TimeReal)
            Me.When = [When]
        End Sub

    End Class

    ''' <summary>
    ''' Kartendownload: Elementary Files aus FID (2), Typ (1), Länge (2) und Daten
    ''' </summary>
    Public Class Card
        Inherits Block

        Private moCardType As IntegerValue
        ''' <summary>
        ''' Only the one identification field that matches the card type is filled; the other three
        ''' stay Nothing.
        ''' </summary>
        Private moDriverCardIdentification As DriverCardIdentification
        Private moWorkshopCardIdentification As WorkshopCardIdentification
        Private moControlCardIdentification As ControlCardIdentification
        Private moCompanyCardIdentification As CompanyCardIdentification
        Private moCardDriverActivity As CardDriverActivity

        ''' <summary>
        ''' Raised to 2 as soon as any file of type 02 is seen, whatever its FID.
        ''' </summary>
        Private miGeneration As Integer = 1

        Friend Sub New(ByVal Data() As Byte)

            Dim oFiles As New Dictionary(Of Integer, Byte())
            Dim arby() As Byte = Nothing
            Dim iPos As Integer = 0

            Buffer = Data

            ' Each pass reads a 5-byte header and jumps past header and data, and fewer than 5
            ' remaining bytes end the loop. Example: 05 04 00 00 0A at iPos 0 stores bytes 5..14
            ' under FID 0504h and sets iPos to 15.
            Do While iPos + 5 <= Data.Length
                Dim iFID As Integer = CInt(ToNumber(Data, iPos, 2))
                Dim iType As Integer = Data(iPos + 2)
                Dim iLen As Integer = CInt(ToNumber(Data, iPos + 3, 2))
                ' Typ 00 und 02 sind Daten, 01 und 03 ihre Signaturen
                If iType = 2 Then miGeneration = 2
                ' Only data files (type 00 or 02) are stored, and only the first per FID, so a
                ' later file with the same FID, such as a type 02 file after a type 00 file, is
                ' skipped; signatures just move iPos on.
                If (iType = 0 OrElse iType = 2) AndAlso Not oFiles.ContainsKey(iFID) Then
                    oFiles(iFID) = ByteConverter.SubArray(Data, iPos + 5, iLen)
                End If
                iPos += 5 + iLen
            Loop

            ' EF Application_Identification
            If oFiles.TryGetValue(&H501, arby) Then moCardType = New IntegerValue(arby(0))

            ' EF Identification
            If oFiles.TryGetValue(&H520, arby) Then
                ' All files are collected before this point, so EF 0501h may stand before or after
                ' EF 0520h in the download. The Integer card type is compared with the Equipment
                ' values 1..4, and any other value leaves all four identification fields Nothing.
                Select Case moCardType.ToInt32
                    Case Equipment.DriverCard
                        moDriverCardIdentification = New DriverCardIdentification(arby)
                    Case Equipment.WorkshopCard
                        moWorkshopCardIdentification = New WorkshopCardIdentification(arby)
                    Case Equipment.ControlCard
                        moControlCardIdentification = New ControlCardIdentification(arby)
                    Case Equipment.CompanyCard
                        moCompanyCardIdentification = New CompanyCardIdentification(arby)
                End Select
            End If

            ' EF Driver_Activity_Data
            If oFiles.TryGetValue(&H504, arby) Then moCardDriverActivity = New CardDriverActivity(arby)

        End Sub

        ''' <summary>
        ''' 2, wenn der Download Dateien vom Typ 02 enthält
        ''' </summary>
        Friend ReadOnly Property Generation() As Integer
            Get
                Return miGeneration
            End Get
        End Property

        ''' <summary>
        ''' Kartenart (EquipmentType)
        ''' </summary>
        Public ReadOnly Property CardType() As IntegerValue
            Get
                Return moCardType
            End Get
        End Property

        Public ReadOnly Property DriverCardIdentification() As DriverCardIdentification
            Get
                Return moDriverCardIdentification
            End Get
        End Property

        Public ReadOnly Property WorkshopCardIdentification() As WorkshopCardIdentification
            Get
                Return moWorkshopCardIdentification
            End Get
        End Property

        Public ReadOnly Property ControlCardIdentification() As ControlCardIdentification
            Get
                Return moControlCardIdentification
            End Get
        End Property

        Public ReadOnly Property CompanyCardIdentification() As CompanyCardIdentification
            Get
                Return moCompanyCardIdentification
            End Get
        End Property

        ''' <summary>
        ''' Aktivitäten (Fahrer- und Werkstattkarte), Nothing ohne EF Driver_Activity_Data
        ''' </summary>
        Public ReadOnly Property CardDriverActivity() As CardDriverActivity
            Get
                Return moCardDriverActivity
            End Get
        End Property

    End Class

End Namespace
