Namespace Digital

    ''' <summary>
    ''' Download eines Fahrzeuggeräts: Blöcke aus 76h, TREP und Daten ohne Längenangabe
    ''' </summary>
    Public Class VU
        Inherits Block

        ''' <summary>
        ''' Generation 1: je TREP 01h..05h die Folge aus Zählerbytes (0: feste Länge) und Satzlänge
        ''' </summary>
        Private Shared ReadOnly mariLayouts()() As Integer = {
            Nothing,
            New Integer() {0, 491, 1, 98, 1, 31, 0, 128},
            New Integer() {0, 7, 2, 129, 2, 2, 1, 28, 2, 5, 0, 128},
            New Integer() {1, 82, 1, 83, 0, 9, 1, 31, 1, 98, 0, 128},
            New Integer() {2, 64, 0, 128},
            New Integer() {0, 136, 1, 167, 0, 128}}

        ''' <summary>
        ''' Set once from the second byte of the download and then used to cut every block, so all
        ''' blocks are cut with one generation's rules.
        ''' </summary>
        Private miGeneration As Integer = 1
        Private moOverview As Overview
        ''' <summary>
        ''' Created up front, so Activities and VuUnknownTreps are never Nothing, only empty when no
        ''' such blocks occur.
        ''' </summary>
        Private moActivities As New Activities
        Private moEventsAndFaults As EventsAndFaults
        Private moDetailedSpeed As DetailedSpeed
        Private moTechnicalData As TechnicalData
        Private moVuUnknownTreps As New Records(Of VuUnknownTrep)

        Friend Sub New(ByVal Data() As Byte)

            Dim iPos As Integer = 0
            Dim iEnd As Integer

            Buffer = Data

            ' Data(1) is the TREP of the first block; 00h, 21h..25h or 31h..35h there switch the
            ' whole download to generation 2.
            Select Case Data(1)
                Case &H0, &H21 To &H25, &H31 To &H35
                    miGeneration = 2
            End Select

            ' Blocks carry no length, so each pass works out iEnd from the block's content, and
            ' the next block starts at iEnd.
            Do While iPos < Data.Length
                Dim iTrep As Integer = Data(iPos + 1)
                If miGeneration = 2 Then
                    ' TREP 00h trägt 2 Bytes (Interface-Version), jeder andere Block endet mit
                    ' dem Record-Array der Signatur (08h)
                    If iTrep = 0 Then
                        ' The block is 4 bytes: 76h, 00h and the two data bytes.
                        iEnd = iPos + 4
                    Else
                        ' Start after 76h and TREP and step over record arrays; the type is read
                        ' before stepping, so the loop ends right after the array of type 08h.
                        iEnd = iPos + 2
                        Dim iType As Integer
                        Do
                            iType = Data(iEnd)
                            iEnd = Overview.NextRecordArray(Data, iEnd)
                        Loop Until iType = 8
                    End If
                ElseIf iTrep >= 1 AndAlso iTrep <= 5 Then
                    ' Layouts are pairs of counter width in bytes and record length, where a width
                    ' of 0 stands for exactly one record. Example TREP 04h {2, 64, 0, 128}: a
                    ' 2-byte count n at iPos + 2, n records of 64 bytes, then one 128-byte record,
                    ' so iEnd = iPos + 4 + 64n + 128.
                    Dim ariLayout() As Integer = mariLayouts(iTrep)
                    iEnd = iPos + 2
                    For i As Integer = 0 To ariLayout.Length - 1 Step 2
                        ' The counter is read where the previous part ended, and its own bytes are
                        ' added to iEnd together with the records.
                        Dim lCount As Long = If(ariLayout(i) = 0, 1, ToNumber(Data, iEnd, ariLayout(i)))
                        iEnd += ariLayout(i) + CInt(lCount * ariLayout(i + 1))
                    Next
                Else
                    ' Block eines Herstellers: nichts gibt seine Länge an
                    iEnd = Data.Length
                End If

                ' The block keeps its 76h and TREP bytes, so the fixed offsets in Overview count
                ' from the 76h.
                Dim arbyBlock() As Byte = ByteConverter.SubArray(Data, iPos, iEnd - iPos)
                ' A later block of the same kind replaces the earlier object. Activity blocks and,
                ' in generation 1, unknown blocks are the exception: they accumulate one per block
                ' in download order.
                Select Case iTrep
                    Case &H1, &H21, &H31
                        moOverview = New Overview(arbyBlock, miGeneration)
                    Case &H2
                        moActivities.Add(New Activity With {.Buffer = arbyBlock})
                    Case &H3
                        moEventsAndFaults = New EventsAndFaults With {.Buffer = arbyBlock}
                    Case &H4
                        moDetailedSpeed = New DetailedSpeed With {.Buffer = arbyBlock}
                    Case &H5
                        moTechnicalData = New TechnicalData With {.Buffer = arbyBlock}
                    Case Else
                        ' die übrigen Blöcke der Generation 2 schreibt Bridge mit VU.Buffer
                        If miGeneration = 1 Then moVuUnknownTreps.Add(New VuUnknownTrep With {.Buffer = arbyBlock})
                End Select
                ' Every branch sets iEnd beyond iPos, so the loop always advances; a generation 1
                ' manufacturer block takes the rest of the data and ends the loop.
                iPos = iEnd
            Loop

        End Sub

        ''' <summary>
        ''' 2 bei TREP 00h, 21h..25h oder 31h..35h im ersten Block
        ''' </summary>
        Friend ReadOnly Property Generation() As Integer
            Get
                ' Used by Container.Generation; unlike Card, it is decided by the first block
                ' alone.
                Return miGeneration
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the download has no overview block.
        ''' </summary>
        Public ReadOnly Property Overview() As Overview
            Get
                Return moOverview
            End Get
        End Property

        ''' <summary>
        ''' Aktivitäten, ein Block je Tag
        ''' </summary>
        Public ReadOnly Property Activities() As Activities
            Get
                Return moActivities
            End Get
        End Property

        ''' <summary>
        ''' Like DetailedSpeed and TechnicalData, this is Nothing when no block with that TREP
        ''' occurs.
        ''' </summary>
        Public ReadOnly Property EventsAndFaults() As EventsAndFaults
            Get
                Return moEventsAndFaults
            End Get
        End Property

        Public ReadOnly Property DetailedSpeed() As DetailedSpeed
            Get
                Return moDetailedSpeed
            End Get
        End Property

        Public ReadOnly Property TechnicalData() As TechnicalData
            Get
                Return moTechnicalData
            End Get
        End Property

        ''' <summary>
        ''' Blöcke der Hersteller ohne bekannten TREP; sie laufen bis zum Ende der Daten
        ''' </summary>
        Public ReadOnly Property VuUnknownTreps() As Records(Of VuUnknownTrep)
            Get
                Return moVuUnknownTreps
            End Get
        End Property

        ' Die Blöcke der Teilcontainer haben weder bekannten TREP noch Layout: sie bleiben
        ' Nothing, ihre Daten erreichen Bridge über VuUnknownTreps.

        Public ReadOnly Property VuVehicleSpeedHistogram() As VuVehicleSpeedHistogram
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property VuQuarterSpeed() As VuQuarterSpeed
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property VuEngineSpeedHistogram() As VuEngineSpeedHistogram
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property VuD1D2Status() As VuD1D2Status
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property VuExtraOdometer() As VuExtraOdometer
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property VuExtraSpeed() As VuExtraSpeed
            Get
                Return Nothing
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Überblick (TREP 01h, 21h oder 31h)
    ''' </summary>
    Public Class Overview
        Inherits Block

        ''' <summary>
        ''' In generation 2 each field stays Nothing when its record array is absent.
        ''' </summary>
        Private moVehicleIdentificationNumber As IA5String
        Private moVehicleRegistrationIdentification As VehicleRegistrationIdentification
        Private moCurrentDateTime As TimeReal

        Friend Sub New(ByVal Data() As Byte, ByVal Generation As Integer)

            Buffer = Data

            ' Generation 1 offsets count from the 76h byte: VIN 17 bytes at 390, nation at 407,
            ' registration number 14 bytes at 408..421, and TimeReal at 422.
            If Generation = 1 Then
                ' hinter den beiden Zertifikaten (je 194 Bytes)
                moVehicleIdentificationNumber = New IA5String(Data, 390, 17)
                moVehicleRegistrationIdentification = New VehicleRegistrationIdentification(New NationNumeric(Data(407)), Data, 408)
                moCurrentDateTime = New TimeReal(Data, 422)
                Return
            End If

            ' Record arrays begin after 76h and TREP; only the first record of each array, 5 bytes
            ' past its header start, is read.
            Dim iPos As Integer = 2
            Do While iPos < Data.Length
                Dim iRecord As Integer = iPos + 5
                Select Case Data(iPos)
                    Case &HA
                        moVehicleIdentificationNumber = New IA5String(Data, iRecord, 17)
                    Case &HB
                        ' VehicleRegistrationNumber ohne Nation
                        moVehicleRegistrationIdentification = New VehicleRegistrationIdentification(New NationNumeric(0), Data, iRecord)
                    Case &H24
                        ' Here the nation byte precedes the 14-byte number; if both 0Bh and 24h
                        ' arrays are present, the later one wins.
                        moVehicleRegistrationIdentification = New VehicleRegistrationIdentification(New NationNumeric(Data(iRecord)), Data, iRecord + 1)
                    Case &H3
                        moCurrentDateTime = New TimeReal(Data, iRecord)
                End Select
                iPos = NextRecordArray(Data, iPos)
            Loop

        End Sub

        ''' <summary>
        ''' Anfang des Record-Arrays hinter dem an Start: recordType (1), recordSize (2),
        ''' noOfRecords (2), Sätze
        ''' </summary>
        Friend Shared Function NextRecordArray(ByVal Data() As Byte, ByVal Start As Integer) As Integer
            ' The size is recordSize times noOfRecords, both big-endian 16-bit values. Example: at
            ' Start 2, recordSize 0011h and noOfRecords 0001h give 2 + 5 + 17 = 24, the start of
            ' the next array.
            Return Start + 5 + CInt(ToNumber(Data, Start + 1, 2) * ToNumber(Data, Start + 3, 2))
        End Function

        Public ReadOnly Property VehicleIdentificationNumber() As IA5String
            Get
                Return moVehicleIdentificationNumber
            End Get
        End Property

        Public ReadOnly Property VehicleRegistrationIdentification() As VehicleRegistrationIdentification
            Get
                Return moVehicleRegistrationIdentification
            End Get
        End Property

        Public ReadOnly Property CurrentDateTime() As TimeReal
            Get
                Return moCurrentDateTime
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Aktivitätsblöcke, ab 1 gezählt
    ''' </summary>
    Public Class Activities
        Inherits Records(Of Activity)
    End Class

    ''' <summary>
    ''' These Block subclasses add no fields; where VU creates them, Buffer holds the whole block,
    ''' 76h and TREP included.
    ''' </summary>
    Public Class Activity
        Inherits Block
    End Class

    Public Class EventsAndFaults
        Inherits Block
    End Class

    Public Class DetailedSpeed
        Inherits Block
    End Class

    Public Class TechnicalData
        Inherits Block
    End Class

    Public Class VuUnknownTrep
        Inherits Block
    End Class

    Public Class VuVehicleSpeedHistogram
        Inherits Block
    End Class

    Public Class VuQuarterSpeed
        Inherits Block
    End Class

    Public Class VuEngineSpeedHistogram
        Inherits Block
    End Class

    Public Class VuD1D2Status
        Inherits Block
    End Class

    Public Class VuExtraOdometer
        Inherits Block
    End Class

    Public Class VuExtraSpeed
        Inherits Block
    End Class

End Namespace
