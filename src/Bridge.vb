Option Strict On

Imports GARTENIA.Strings
Imports GARTENIA.Tacho.Digital
Imports GARTENIA.Tacho.Common
Imports System.Security.Cryptography
Imports System.Text
Imports System.Reflection

''' -----------------------------------------------------------------------------
''' Project  : GARTENIA.Tacho.Bridge
''' Class    : Bridge
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Container in den Screendog TachoBridge-Import-Container umschreiben
''' </summary>
''' <remarks>
''' </remarks>
''' <version>1.5.0</version>
Public Class Bridge

    ''' <summary>
    ''' Source of everything GetBytes writes. A card is checked first, and the VU data is used only
    ''' when the container has no card.
    ''' </summary>
    Private moContainer As Container
    ''' <summary>
    ''' Carries the Date that GetBytes writes as the timestamp at offset 225 when it builds a new
    ''' control block from the template.
    ''' </summary>
    Private moContainerFileName As ContainerFileName

    ''' <summary>
    ''' Chooses between a plain concatenation of the raw buffers (False) and the two-layer encrypted
    ''' layout with a control block (True). Both constructors default it to True.
    ''' </summary>
    Private mbCrypt As Boolean
    ''' <summary>
    ''' Written as a single byte at offset 4 of the control block, so CByte throws an
    ''' OverflowException for values outside 0 to 255. For a reused info block it is written only
    ''' when a password is set.
    ''' </summary>
    Private miLevel As Integer
    ''' <summary>
    ''' An empty string means "leave the password field alone". A value of Nothing makes the Length
    ''' test in GetBytes throw.
    ''' </summary>
    Private msPassword As String
    ''' <summary>
    ''' An empty string means "leave the firm field alone". A value of Nothing makes the Length test
    ''' in GetBytes throw.
    ''' </summary>
    Private msFirmIdent As String
    ''' <summary>
    ''' The epoch default means "not set": GetBytes overrides the timestamp only with a date
    ''' strictly later than the epoch.
    ''' </summary>
    Private mdDownloadDate As DateTime

    ''' <summary>
    ''' Die Container-Instanz übergeben, deren Bauzeit übernommen wird
    ''' </summary>
    Public Sub New(ByVal Container As Container)

        moContainer = Container

        ' The local time at construction becomes the timestamp written into a newly built control
        ' block.
        moContainerFileName = New ContainerFileName(moContainer, Date.Now)

        mbCrypt = True
        miLevel = 5
        msPassword = ""
        msFirmIdent = ""
        ' Equal to the epoch, so the DownloadDate override in GetBytes stays off until a later
        ' date is assigned.
        mdDownloadDate = #1/1/1970#

    End Sub

    ''' <summary>
    ''' Die Container-Instanz anhand der übergebenen Datei deklarieren
    ''' Auch in Dosbox benutzen
    ''' </summary>
    Public Sub New(ByVal Container As Container, ByVal FileName As String)

        ' The date comes from the file name, not the clock. If _GetDate cannot read it,
        ' DateTime.MinValue is stored, and building a new control block later throws when that
        ' date is turned into a seconds count.
        moContainer = Container

        ' mit Dosbox gehts immer nach Orts-Zeit
        moContainerFileName = New ContainerFileName(moContainer, _GetDate(FileName))

        mbCrypt = True
        miLevel = 5
        msPassword = ""
        msFirmIdent = ""
        mdDownloadDate = #1/1/1970#

    End Sub

    ''' <summary>
    ''' Containerdateiname
    ''' </summary>
    Public ReadOnly Property ContainerFileName() As ContainerFileName
        Get
            Return moContainerFileName
        End Get
    End Property

    ''' <summary>
    ''' Container verschlüsseln
    ''' </summary>
    Public Property Crypt() As Boolean
        Get
            Return mbCrypt
        End Get
        Set(ByVal Value As Boolean)
            mbCrypt = Value
        End Set
    End Property

    ''' <summary>
    ''' Authentifizierungsgrad
    ''' Nur gültig in Verbindung mit Admin-Passwort
    ''' </summary>
    Public Property Level() As Integer
        Get
            Return miLevel
        End Get
        Set(ByVal Value As Integer)
            ' Any Integer is accepted here; the 0 to 255 range is only enforced when GetBytes
            ' converts it with CByte.
            miLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Admin-Passwort
    ''' </summary>
    Public Property Password() As String
        Get
            Return msPassword
        End Get
        Set(ByVal Value As String)
            ' Nothing is accepted here but makes GetBytes throw on the crypt path, since it reads
            ' msPassword.Length.
            msPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' FirmIdent
    ''' </summary>
    Public Property FirmIdent() As String
        Get
            Return msFirmIdent
        End Get
        Set(ByVal Value As String)
            ' Nothing is accepted here but makes GetBytes throw on the crypt path, since it reads
            ' msFirmIdent.Length.
            msFirmIdent = Value
        End Set
    End Property

    ''' <summary>
    ''' Downloaddatum
    ''' </summary>
    Public Property DownloadDate() As DateTime
        Get
            Return mdDownloadDate
        End Get
        Set(ByVal Value As DateTime)
            ' Only values after the epoch have any effect; they replace the timestamp at offset
            ' 225 in the control block.
            mdDownloadDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Container speichern       
    ''' </summary>
    ''' <version>2.5.1</version>
    Public Sub Save(ByVal FileName As String, ByVal Crypt As Boolean)

        ' The flag is stored in the instance, so later calls to Save(FileName) or GetBytes keep
        ' using it.
        mbCrypt = Crypt
        Save(FileName)

    End Sub

    ''' <summary>
    ''' Container speichern       
    ''' </summary>
    ''' <version>2.5.1</version>
    Public Sub Save(ByVal FileName As String)

        ' The whole byte array is built before the file is opened, so an exception from GetBytes
        ' leaves any existing file unchanged. Passing False overwrites rather than appends.
        My.Computer.FileSystem.WriteAllBytes(FileName, GetBytes, False)

    End Sub

    ''' <summary>
    ''' Container als byte()        
    ''' </summary>
    ''' <version>2.5.1</version>
    Public Function GetBytes() As Byte()

        ' Key (24 bytes) and IV (16 bytes) for the inner layer, which covers only the control
        ' block after its first two bytes.
        Dim arbyAESKey() As Byte = {&H0, &H0, &H0, &H0,
                                    &H0, &H0, &H0, &H0,
                                    &H0, &H0, &H0, &H0,
                                    &H0, &H0, &H0, &H0,
                                    &H0, &H0, &H0, &H0,
                                    &H0, &H0, &H0, &H0}
        Dim arbyAESIV() As Byte = {&H0, &H0, &H0, &H0,
                                   &H0, &H0, &H0, &H0,
                                   &H0, &H0, &H0, &H0,
                                   &H0, &H0, &H0, &H0}

        ' Key (24 bytes) and IV (16 bytes) for the outer layer, which covers the framed control
        ' block together with the card or VU data.
        Dim arbySecTunnelKey() As Byte = {&H0, &H0, &H0, &H0,
                                          &H0, &H0, &H0, &H0,
                                          &H0, &H0, &H0, &H0,
                                          &H0, &H0, &H0, &H0,
                                          &H0, &H0, &H0, &H0,
                                          &H0, &H0, &H0, &H0}
        Dim arbySecTunnelIV() As Byte = {&H0, &H0, &H0, &H0,
                                         &H0, &H0, &H0, &H0,
                                         &H0, &H0, &H0, &H0,
                                         &H0, &H0, &H0, &H0}

        ' Eight-byte prefix written in clear in front of the outer ciphertext; it is never
        ' encrypted.
        Dim arbyCtrlBlock1() As Byte = {&H0, &H0, &H0, &H4,
                                        &H76, &H0, &H0, &H1}
        ' Template for a new 265-byte control block. Byte 4 takes the level, and from offset 5 it
        ' is a run of 36-byte fields, each starting with a 0x01 marker followed by space padding.
        ' The code writes the password at 6, the firm ident at 46, the assembly version at 154 and
        ' a 4-byte timestamp at 225; bytes 41 to 44 and 261 to 264 are zero.
        Dim arbyCtrlBlock2() As Byte = {&H76, &HFF, &H0, &H4, &H0,
                                        &H1, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H0, &H0, &H0, &H0,
                                        &H1, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H1, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H1, &H44, &H41, &H4B, &H4F, &H2E, &H54, &H61, &H63, &H68, &H6F, &H2E,
                                        &H42, &H72, &H69, &H64, &H67, &H65, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H1, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H1, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H0, &H0, &H0, &H0}

        ' One blank 36-byte field (marker plus 35 spaces). It is copied over a field before a new
        ' value is written, so no characters from a longer earlier value remain.
        Dim arbyCtrlBlock3() As Byte = {&H1, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20,
                                        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20}

        ' Starts as Nothing; Array.Resize then allocates the first real array when the
        ' control-block frame is sized.
        Dim arby() As Byte = Nothing

        Dim arbyCtrlBlock() As Byte = Nothing

        Dim iAssemblyLen As Integer
        Dim iContainerLen As Integer
        Dim iLen As Integer

        ' Output layout depends on which data is present and on mbCrypt; with neither card nor VU
        ' data the method throws.
        If Not moContainer.Card Is Nothing Then

            If mbCrypt Then

                ' Without stored info a fresh block is built from the local template; otherwise
                ' the stored block is reused and only the overrides below are applied to it.
                If moContainer.GARTENIAInfo Is Nothing Then
                    ' The template is a local literal created on each call, so editing it here
                    ' does not carry over between calls.
                    arbyCtrlBlock = arbyCtrlBlock2
                    arbyCtrlBlock(4) = CByte(miLevel)

                    ' Each Latin-1 character becomes one byte, so up to 35 characters fit between
                    ' offsets 6 and 40. A longer password runs into the bytes that follow.
                    Dim arbyPassword() As Byte = _Password()
                    iLen = arbyPassword.Length
                    Array.Copy(arbyPassword, 0, arbyCtrlBlock, 6, iLen)

                    Dim arbyAssemblyVersion() As Byte = _AssemblyVersion()
                    iLen = arbyAssemblyVersion.Length
                    Array.Copy(arbyAssemblyVersion, 0, arbyCtrlBlock, 154, iLen)

                    ' Seconds since the epoch are formatted as an 8-digit hex string, e.g. 100
                    ' seconds gives "00000064", and FromHex turns that into the 4 bytes copied to
                    ' 225. CInt throws for counts outside Integer range, which includes the
                    ' DateTime.MinValue fallback from _GetDate.
                    iLen = CInt(DateDiff(DateInterval.Second, #1/1/1970#, moContainerFileName.Date))
                    Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iLen)), 0, arbyCtrlBlock, 225, 4)
                Else
                    arbyCtrlBlock = moContainer.GARTENIAInfo.Buffer
                End If

                ' A non-empty password also rewrites the level. Offsets 5 to 40 are reset to a
                ' blank field first, so a shorter password leaves no tail from the stored one.
                If msPassword.Length <> 0 Then
                    arbyCtrlBlock(4) = CByte(miLevel)
                    Array.Copy(arbyCtrlBlock3, 0, arbyCtrlBlock, 5, 36)

                    Dim arbyPassword() As Byte = _Password()
                    iLen = arbyPassword.Length
                    Array.Copy(arbyPassword, 0, arbyCtrlBlock, 6, iLen)
                End If

                ' The firm ident uses the field from 45 to 80, reset before writing, with text
                ' from 46 and room for 35 bytes.
                If msFirmIdent.Length <> 0 Then
                    Array.Copy(arbyCtrlBlock3, 0, arbyCtrlBlock, 45, 36)

                    Dim arbyFirmIdent() As Byte = _FirmIdent()
                    iLen = arbyFirmIdent.Length
                    Array.Copy(arbyFirmIdent, 0, arbyCtrlBlock, 46, iLen)
                End If

                ' Strictly later than the epoch, so the default never replaces the timestamp taken
                ' from the file-name date.
                If mdDownloadDate > #1/1/1970# Then
                    iLen = CInt(DateDiff(DateInterval.Second, #1/1/1970#, mdDownloadDate))
                    Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iLen)), 0, arbyCtrlBlock, 225, 4)
                End If

                ' The first two bytes of the block stay in clear; only bytes 2 to the end are
                ' AES-encrypted.
                Dim arbyCtrlBlockEncrypt() As Byte = ByteConverter.AESEncrypt(ByteConverter.SubArray(arbyCtrlBlock, 2, arbyCtrlBlock.Length - 2), arbyAESKey, arbyAESIV)

                iLen = arbyCtrlBlockEncrypt.Length
                ' Frame layout: a 4-byte length, the two clear bytes, then the ciphertext. The
                ' length counts what follows it, e.g. 272 bytes of ciphertext give a length of 274
                ' (hex 00000112) and a 278-byte frame.
                Array.Resize(arby, iLen + 6)
                ' This overload copies from index 0 of the source to index 0 of the destination,
                ' filling the 4-byte length slot.
                Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iLen + 2)), arby, 4)
                Array.Copy(arbyCtrlBlock, 0, arby, 4, 2)
                Array.Copy(arbyCtrlBlockEncrypt, 0, arby, 6, iLen)

                ' Card data is appended raw after the frame, with no length prefix, unlike the VU
                ' sections.
                iAssemblyLen = arby.Length
                iContainerLen = moContainer.Card.Buffer.Length
                Array.Resize(arby, iAssemblyLen + iContainerLen)
                Array.Copy(moContainer.Card.Buffer, 0, arby, iAssemblyLen, iContainerLen)

                ' The outer layer encrypts the frame and the card data as one unit.
                Dim arbyEncrypt() As Byte = ByteConverter.AESEncrypt(arby, arbySecTunnelKey, arbySecTunnelIV)

                ' Array.Resize gives arby a new, larger array holding the clear prefix, and the
                ' outer ciphertext is copied in after byte 8.
                arby = arbyCtrlBlock1
                iAssemblyLen = arby.Length
                iContainerLen = arbyEncrypt.Length
                Array.Resize(arby, iAssemblyLen + iContainerLen)
                Array.Copy(arbyEncrypt, 0, arby, iAssemblyLen, iContainerLen)
            Else
                ' Without encryption a card file is just the card buffer: no prefix, frame or
                ' control block.
                arby = moContainer.Card.Buffer
            End If
        ElseIf Not moContainer.VU Is Nothing Then
            ' Same control-block build and override steps as the card branch; only the data
            ' appended after the frame differs.
            If mbCrypt Then

                If moContainer.GARTENIAInfo Is Nothing Then
                    arbyCtrlBlock = arbyCtrlBlock2
                    arbyCtrlBlock(4) = CByte(miLevel)

                    Dim arbyPassword() As Byte = _Password()
                    iLen = arbyPassword.Length
                    Array.Copy(arbyPassword, 0, arbyCtrlBlock, 6, iLen)

                    Dim arbyAssemblyVersion() As Byte = _AssemblyVersion()
                    iLen = arbyAssemblyVersion.Length
                    Array.Copy(arbyAssemblyVersion, 0, arbyCtrlBlock, 154, iLen)

                    ' Same seconds count as the card branch; New Date(1970, 1, 1) is the same
                    ' moment as the epoch literal.
                    iLen = CInt(DateDiff(DateInterval.Second, New Date(1970, 1, 1), moContainerFileName.Date))
                    Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iLen)), 0, arbyCtrlBlock, 225, 4)
                Else
                    arbyCtrlBlock = moContainer.GARTENIAInfo.Buffer
                End If

                If msPassword.Length <> 0 Then
                    arbyCtrlBlock(4) = CByte(miLevel)
                    Array.Copy(arbyCtrlBlock3, 0, arbyCtrlBlock, 5, 36)

                    Dim arbyPassword() As Byte = _Password()
                    iLen = arbyPassword.Length
                    Array.Copy(arbyPassword, 0, arbyCtrlBlock, 6, iLen)
                End If

                If msFirmIdent.Length <> 0 Then
                    Array.Copy(arbyCtrlBlock3, 0, arbyCtrlBlock, 45, 36)

                    Dim arbyFirmIdent() As Byte = _FirmIdent()
                    iLen = arbyFirmIdent.Length
                    Array.Copy(arbyFirmIdent, 0, arbyCtrlBlock, 46, iLen)
                End If

                If mdDownloadDate > #1/1/1970# Then
                    iLen = CInt(DateDiff(DateInterval.Second, #1/1/1970#, mdDownloadDate))
                    Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iLen)), 0, arbyCtrlBlock, 225, 4)
                End If

                ' As for the card, bytes 0 and 1 stay in clear and the rest is AES-encrypted with
                ' the inner key.
                Dim arbyCtrlBlockEncrypt() As Byte = ByteConverter.AESEncrypt(ByteConverter.SubArray(arbyCtrlBlock, 2, arbyCtrlBlock.Length - 2), arbyAESKey, arbyAESIV)

                ' Same frame as for the card: the length of the ciphertext plus 2, the two clear
                ' bytes, then the ciphertext.
                iLen = arbyCtrlBlockEncrypt.Length
                Array.Resize(arby, iLen + 6)
                Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iLen + 2)), arby, 4)
                Array.Copy(arbyCtrlBlock, 0, arby, 4, 2)
                Array.Copy(arbyCtrlBlockEncrypt, 0, arby, 6, iLen)

                ' Generation 2 writes the VU buffer as one section; other generations write each
                ' parsed section separately.
                If moContainer.Generation = 2 Then
                    If moContainer.VU Is Nothing Then
                        Throw New Exception
                    End If

                    ' Data before the first 0x76 byte is dropped. If the buffer has no 0x76, the
                    ' index runs past the end and an IndexOutOfRangeException is thrown.
                    Dim i As Integer = 0
                    Do
                        If moContainer.VU.Buffer(i) = &H76 Then
                            Exit Do
                        End If
                        i += 1
                    Loop

                    ' Example: a 1000-byte buffer with its first 0x76 at index 3 gives a 997-byte
                    ' section.
                    iLen = moContainer.VU.Buffer.Length - i
                    Dim arbyDDD(iLen - 1) As Byte
                    Array.Copy(moContainer.VU.Buffer, i, arbyDDD, 0, iLen)

                    iAssemblyLen = arby.Length
                    iContainerLen = arbyDDD.Length
                    ' Each VU section is stored as a 4-byte length followed by its bytes, so a
                    ' reader can step from section to section.
                    Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                    Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                    Array.Copy(arbyDDD, 0, arby, iAssemblyLen + 4, iContainerLen)
                Else
                    ' The overview is the only required section for these VUs; without it a plain
                    ' Exception with no message is thrown.
                    If moContainer.VU.Overview Is Nothing Then
                        Throw New Exception
                    End If


                    ' Sections follow in a fixed order: overview, activities, events and faults,
                    ' detailed speed, technical data, then the optional extra sections. A missing
                    ' section is skipped with no placeholder, so a reader has to tell them apart
                    ' from their content.
                    Dim oVUOverview As Overview = moContainer.VU.Overview
                    iAssemblyLen = arby.Length
                    iContainerLen = oVUOverview.Buffer.Length
                    Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                    Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                    Array.Copy(oVUOverview.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)

                    If Not moContainer.VU.Activities Is Nothing Then
                        Dim iAnz As Integer
                        Dim iCount As Integer

                        ' The collection is read 1-based from 1 to Count; a Count of 0 adds
                        ' nothing.
                        iAnz = moContainer.VU.Activities.Count
                        For iCount = 1 To iAnz
                            Dim oVuActivity As Activity = moContainer.VU.Activities.Item(iCount)
                            iAssemblyLen = arby.Length
                            iContainerLen = oVuActivity.Buffer.Length
                            Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                            Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                            Array.Copy(oVuActivity.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                        Next
                    End If

                    ' Like every optional section, this one is left out entirely when Nothing,
                    ' rather than written with a zero length.
                    If Not moContainer.VU.EventsAndFaults Is Nothing Then
                        Dim oVuEventsFaults As EventsAndFaults = moContainer.VU.EventsAndFaults
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuEventsFaults.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(oVuEventsFaults.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    If Not moContainer.VU.DetailedSpeed Is Nothing Then
                        Dim ovuDetail As DetailedSpeed = moContainer.VU.DetailedSpeed
                        iAssemblyLen = arby.Length
                        iContainerLen = ovuDetail.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(ovuDetail.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    If Not moContainer.VU.TechnicalData Is Nothing Then
                        Dim oVuTechData As TechnicalData = moContainer.VU.TechnicalData
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuTechData.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(oVuTechData.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    ' nur für Teilcontainer
                    If Not moContainer.VU.VuVehicleSpeedHistogram Is Nothing Then
                        ' Appended with the same length-prefixed framing, after the technical data
                        ' and before the quarter speed section.
                        Dim oVuVehicleSpeedHistogram As VuVehicleSpeedHistogram = moContainer.VU.VuVehicleSpeedHistogram
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuVehicleSpeedHistogram.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(oVuVehicleSpeedHistogram.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    If Not moContainer.VU.VuQuarterSpeed Is Nothing Then
                        Dim oVuQuarterSpeed As VuQuarterSpeed = moContainer.VU.VuQuarterSpeed
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuQuarterSpeed.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(oVuQuarterSpeed.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    If Not moContainer.VU.VuEngineSpeedHistogram Is Nothing Then
                        Dim oVuEngineSpeedHistogram As VuEngineSpeedHistogram = moContainer.VU.VuEngineSpeedHistogram
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuEngineSpeedHistogram.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(oVuEngineSpeedHistogram.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    If Not moContainer.VU.VuD1D2Status Is Nothing Then
                        Dim oVuD1D2Status As VuD1D2Status = moContainer.VU.VuD1D2Status
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuD1D2Status.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(oVuD1D2Status.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    If Not moContainer.VU.VuExtraOdometer Is Nothing Then
                        Dim ovuMemExtraODO As VuExtraOdometer = moContainer.VU.VuExtraOdometer
                        iAssemblyLen = arby.Length
                        iContainerLen = ovuMemExtraODO.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(ovuMemExtraODO.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    If Not moContainer.VU.VuExtraSpeed Is Nothing Then
                        Dim ovuMemExtraSpeed As VuExtraSpeed = moContainer.VU.VuExtraSpeed
                        iAssemblyLen = arby.Length
                        iContainerLen = ovuMemExtraSpeed.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                        Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                        Array.Copy(ovuMemExtraSpeed.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                    End If

                    ' Unknown sections come last, each with its own length prefix, in the
                    ' collection's 1-based order.
                    If Not moContainer.VU.VuUnknownTreps Is Nothing Then
                        Dim iAnz As Integer
                        Dim iCount As Integer

                        iAnz = moContainer.VU.VuUnknownTreps.Count
                        For iCount = 1 To iAnz
                            Dim oVuUnknown As VuUnknownTrep = moContainer.VU.VuUnknownTreps.Item(iCount)
                            iAssemblyLen = arby.Length
                            iContainerLen = oVuUnknown.Buffer.Length
                            Array.Resize(arby, iAssemblyLen + iContainerLen + 4)
                            Array.Copy(ByteConverter.FromHex(String.Format("{0:X8}", iContainerLen)), 0, arby, iAssemblyLen, 4)
                            Array.Copy(oVuUnknown.Buffer, 0, arby, iAssemblyLen + 4, iContainerLen)
                        Next
                    End If
                End If

                ' Outer encryption covers the control-block frame and all length-prefixed VU
                ' sections together.
                Dim arbyEncrypt() As Byte = ByteConverter.AESEncrypt(arby, arbySecTunnelKey, arbySecTunnelIV)

                ' Final result for the VU is the 8-byte clear prefix followed by the outer
                ' ciphertext, just as for a card.
                arby = arbyCtrlBlock1
                iAssemblyLen = arby.Length
                iContainerLen = arbyEncrypt.Length
                Array.Resize(arby, iAssemblyLen + iContainerLen)
                Array.Copy(arbyEncrypt, 0, arby, iAssemblyLen, iContainerLen)
            Else
                ' Without encryption generation 2 gives only the buffer from the first 0x76 byte
                ' onward, with no length prefix.
                If moContainer.Generation = 2 Then
                    If moContainer.VU Is Nothing Then
                        Throw New Exception
                    End If

                    Dim i As Integer = 0
                    Do
                        If moContainer.VU.Buffer(i) = &H76 Then
                            Exit Do
                        End If
                        i += 1
                    Loop

                    ' The number of bytes from the first 0x76 to the end; a missing 0x76 has
                    ' already thrown in the scan above.
                    Dim iAnz As Integer = moContainer.VU.Buffer.Length - i
                    Array.Resize(arby, iAnz)
                    Array.Copy(moContainer.VU.Buffer, i, arby, 0, iAnz)
                Else
                    ' The same overview requirement applies without encryption.
                    If moContainer.VU.Overview Is Nothing Then
                        Throw New Exception
                    End If

                    ' The plain layout is the sections joined end to end in the same order as the
                    ' encrypted path, but with no length prefixes.
                    arby = moContainer.VU.Overview.Buffer
                    Dim oVuActivities As Activities = moContainer.VU.Activities

                    If Not oVuActivities Is Nothing Then
                        Dim iAnz As Integer
                        Dim iCount As Integer

                        iAnz = oVuActivities.Count
                        ' Each activity buffer is appended directly after the previous data, again
                        ' read 1-based.
                        For iCount = 1 To iAnz
                            Dim oVuActivity As Activity = oVuActivities.Item(iCount)
                            iAssemblyLen = arby.Length
                            iContainerLen = oVuActivity.Buffer.Length
                            Array.Resize(arby, iAssemblyLen + iContainerLen)
                            Array.Copy(oVuActivity.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                        Next
                    End If

                    If Not moContainer.VU.EventsAndFaults Is Nothing Then
                        Dim oVuEventsFaults As EventsAndFaults = moContainer.VU.EventsAndFaults
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuEventsFaults.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(oVuEventsFaults.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    If Not moContainer.VU.DetailedSpeed Is Nothing Then
                        Dim ovuDetail As DetailedSpeed = moContainer.VU.DetailedSpeed
                        iAssemblyLen = arby.Length
                        iContainerLen = ovuDetail.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(ovuDetail.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    If Not moContainer.VU.TechnicalData Is Nothing Then
                        Dim oVUTechnicalData As TechnicalData = moContainer.VU.TechnicalData
                        iAssemblyLen = arby.Length
                        iContainerLen = oVUTechnicalData.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(oVUTechnicalData.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    ' nur für Teilcontainer
                    If Not moContainer.VU.VuVehicleSpeedHistogram Is Nothing Then
                        Dim oVuVehicleSpeedHistogram As VuVehicleSpeedHistogram = moContainer.VU.VuVehicleSpeedHistogram
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuVehicleSpeedHistogram.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(oVuVehicleSpeedHistogram.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    If Not moContainer.VU.VuQuarterSpeed Is Nothing Then
                        Dim oVuQuarterSpeed As VuQuarterSpeed = moContainer.VU.VuQuarterSpeed
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuQuarterSpeed.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(oVuQuarterSpeed.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    If Not moContainer.VU.VuEngineSpeedHistogram Is Nothing Then
                        Dim oVuEngineSpeedHistogram As VuEngineSpeedHistogram = moContainer.VU.VuEngineSpeedHistogram
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuEngineSpeedHistogram.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(oVuEngineSpeedHistogram.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    If Not moContainer.VU.VuD1D2Status Is Nothing Then
                        Dim oVuD1D2Status As VuD1D2Status = moContainer.VU.VuD1D2Status
                        iAssemblyLen = arby.Length
                        iContainerLen = oVuD1D2Status.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(oVuD1D2Status.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    If Not moContainer.VU.VuExtraOdometer Is Nothing Then
                        Dim ovuMemExtraODO As VuExtraOdometer = moContainer.VU.VuExtraOdometer
                        iAssemblyLen = arby.Length
                        iContainerLen = ovuMemExtraODO.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(ovuMemExtraODO.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    If Not moContainer.VU.VuExtraSpeed Is Nothing Then
                        Dim ovuMemExtraSpeed As VuExtraSpeed = moContainer.VU.VuExtraSpeed
                        iAssemblyLen = arby.Length
                        iContainerLen = ovuMemExtraSpeed.Buffer.Length
                        Array.Resize(arby, iAssemblyLen + iContainerLen)
                        Array.Copy(ovuMemExtraSpeed.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                    End If

                    ' Unknown sections are again appended last, without any framing.
                    If Not moContainer.VU.VuUnknownTreps Is Nothing Then
                        Dim iAnz As Integer
                        Dim iCount As Integer

                        iAnz = moContainer.VU.VuUnknownTreps.Count
                        For iCount = 1 To iAnz
                            Dim oVuUnknown As VuUnknownTrep = moContainer.VU.VuUnknownTreps.Item(iCount)
                            iAssemblyLen = arby.Length
                            iContainerLen = oVuUnknown.Buffer.Length
                            Array.Resize(arby, iAssemblyLen + iContainerLen)
                            Array.Copy(oVuUnknown.Buffer, 0, arby, iAssemblyLen, iContainerLen)
                        Next
                    End If
                End If
            End If
        Else
            ' A container with neither a card nor a VU cannot be written; a plain Exception with
            ' no message is thrown.
            Throw New Exception
        End If

        ' Depending on the branch, this is either the prefixed outer ciphertext or the
        ' concatenated raw data.
        Return arby

    End Function

    ''' <summary>
    ''' TachoBridge-Assembly-Version als byte() zurückgeben     
    ''' </summary>
    ''' <version>2.5.1</version>
    Private Function _AssemblyVersion() As Byte()

        Dim oAssemblyName As AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName()
        Return _FromString(oAssemblyName.Version.ToString)

    End Function

    ''' <summary>
    ''' Admin-Passwort als byte() zurückgeben
    ''' </summary>
    ''' <version>2.5.1</version>
    Private Function _Password() As Byte()

        ' Converted with _FromString, so the byte count equals the character count that the
        ' 35-byte field has to hold.
        Return _FromString(msPassword)

    End Function

    ''' <summary>
    ''' FirmIdent als byte() zurückgeben     
    ''' </summary>
    ''' <version>2.5.1</version>
    Private Function _FirmIdent() As Byte()

        ' Converted with _FromString, so the byte count equals the character count that the
        ' 35-byte field has to hold.
        Return _FromString(msFirmIdent)

    End Function

    ''' <summary>
    ''' In Encoding Western European (Windows) ISO-8859-1 umkodierter String in byte()
    ''' wandeln        
    ''' </summary>
    ''' <version>2.5.1</version>
    Private Function _FromString(ByVal Buffer As String) As Byte()

        ' Code page 28591 maps each character to exactly one byte. Characters outside Latin-1
        ' become '?' under the default replacement fallback, so the length is kept.
        Return Text.Encoding.GetEncoding(28591).GetBytes(Buffer)

    End Function

    ''' <summary>
    ''' Das Datum aus dem Namen des Containers ermitteln
    ''' </summary>
    Private Function _GetDate(ByVal FileName As String) As DateTime

        ' Nothing for a DateTime is DateTime.MinValue; this value is returned when no pattern
        ' matches or parsing fails.
        Dim dDate As DateTime = Nothing

        Try
            ' Checks the start of the whole string as given, ignoring case, so a name passed with
            ' a folder path in front does not match.
            If FileName.Substring(0, 2).ToUpper = "C_" Then

                Dim arsz() As String

                ' '-' aus Dateiname löschen
                arsz = Split(Replace(FileName, "-", ""), "_")

                ' First pattern: parts 1 and 2 as yyyyMMdd and HHmm, with seconds set to 0. For
                ' example, "C_yyyy-MM-dd_HH-mm_x" loses its hyphens and splits into "C",
                ' "yyyyMMdd", "HHmm" and "x".
                If arsz(1).Length = 8 AndAlso IsInteger(arsz(1)) AndAlso _
                    arsz(2).Length = 4 AndAlso IsInteger(arsz(2)) Then

                    dDate = New DateTime(CInt(arsz(1).Substring(0, 4)), _
                                   CInt(arsz(1).Substring(4, 2)), _
                                   CInt(arsz(1).Substring(6, 2)), _
                                   CInt(arsz(2).Substring(0, 2)), _
                                   CInt(arsz(2).Substring(2, 2)), _
                                   0)

                ElseIf arsz(3).Length = 8 AndAlso IsInteger(arsz(3)) AndAlso _
                        arsz(4).Length = 6 AndAlso IsInteger(arsz(4)) Then

                    ' Second pattern: parts 3 and 4 as yyyyMMdd and HHmmss. It needs at least five
                    ' parts; with fewer, the index access throws and is caught below.
                    dDate = New DateTime(CInt(arsz(3).Substring(0, 4)), _
                                   CInt(arsz(3).Substring(4, 2)), _
                                   CInt(arsz(3).Substring(6, 2)), _
                                   CInt(arsz(4).Substring(0, 2)), _
                                   CInt(arsz(4).Substring(2, 2)), _
                                   CInt(arsz(4).Substring(4, 2)))

                ElseIf arsz(4).Length = 8 AndAlso IsInteger(arsz(4)) AndAlso _
                        arsz(5).Length = 6 AndAlso IsInteger(arsz(5)) Then

                    ' Third pattern: parts 4 and 5 as yyyyMMdd and HHmmss, tried only when the
                    ' earlier patterns did not match.
                    dDate = New DateTime(CInt(arsz(4).Substring(0, 4)), _
                                   CInt(arsz(4).Substring(4, 2)), _
                                   CInt(arsz(4).Substring(6, 2)), _
                                   CInt(arsz(5).Substring(0, 2)), _
                                   CInt(arsz(5).Substring(2, 2)), _
                                   CInt(arsz(5).Substring(4, 2)))

                End If
            End If
        Catch oEx As Exception

        End Try

        ' Every exception in the Try block is swallowed: a name shorter than two characters,
        ' missing parts or an impossible month or day. Each of these yields DateTime.MinValue.
        Return dDate

    End Function

    ''' <summary>
    ''' Test, ob/Prüfung ob übergebener String ein Integer ist
    ''' </summary>
    ''' <param name="sValue">Zeichenkette, welche geprüft werden soll</param>
    ''' <returns>True oder False</returns>        
    Private Function IsInteger(ByVal sValue As String) As Boolean

        ' Int32.Parse uses the current culture and accepts surrounding whitespace and a leading
        ' sign. The 8- and 6-digit parts checked by _GetDate always fit in Int32.
        Try
            Int32.Parse(sValue)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
