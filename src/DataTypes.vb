Imports System.Text

Namespace Common

    ''' <summary>
    ''' Ganzzahliger Wert eines Datenelements (EquipmentType, TimeOfChange)
    ''' </summary>
    Public Class IntegerValue

        Private miValue As Integer

        Friend Sub New(ByVal Value As Integer)
            miValue = Value
        End Sub

        ''' <summary>
        ''' Wert als Integer
        ''' </summary>
        Public Function ToInt32() As Integer
            Return miValue
        End Function

    End Class

    ''' <summary>
    ''' TimeReal: Sekunden seit 01.01.1970 00:00 UTC (4 Bytes)
    ''' </summary>
    Public Class TimeReal

        Private mlSeconds As Long

        Friend Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
            mlSeconds = ToNumber(Buffer, Offset, 4)
        End Sub

        ''' <summary>
        ''' #1/1/1970# plus die Sekunden, ohne Umrechnung der Zeitzone
        ''' </summary>
        Public Function ToDate() As Date
            Return #1/1/1970#.AddSeconds(mlSeconds)
        End Function

    End Class

    ''' <summary>
    ''' Text mit vorangestellter Codepage (Name 36 Bytes, VehicleRegistrationNumber 14 Bytes)
    ''' </summary>
    Public Class Name

        Private msText As String = ""

        Friend Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Length As Integer)

            Dim iCodePage As Integer = Buffer(Offset)
            Dim oEncoding As Encoding
            If iCodePage = 0 OrElse iCodePage = 255 Then Return
            Try
                ' Codepage n ist ISO/IEC 8859-n
                oEncoding = Encoding.GetEncoding(28590 + iCodePage)
            Catch
                ' 8859-13 und 8859-16 kennt nicht jede Laufzeit (Mono)
                oEncoding = Encoding.GetEncoding(28591)
            End Try
            msText = oEncoding.GetString(Buffer, Offset + 1, Length - 1)

        End Sub

        Public Overrides Function ToString() As String
            Return msText
        End Function

    End Class

    ''' <summary>
    ''' IA5String: ASCII fester Länge (CardNumber, VehicleIdentificationNumber)
    ''' </summary>
    Public Class IA5String

        Private msText As String

        Friend Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Length As Integer)
            msText = Encoding.ASCII.GetString(Buffer, Offset, Length)
        End Sub

        Public Overrides Function ToString() As String
            Return msText
        End Function

    End Class

    ''' <summary>
    ''' NationNumeric (1 Byte)
    ''' </summary>
    Public Class NationNumeric

        Private Shared ReadOnly marsAlpha() As String = Split(" A AL AND ARM AZ B BG BIH BY CH CY CZ D DK E EST F FIN FL FR UK GE GR H HR I IRL IS KZ L LT LV M MC MD MK N NL P PL RO RSM RUS S SK SLO TM TR UA V YU MNE", " ")

        Private miCode As Integer

        Friend Sub New(ByVal Code As Integer)
            miCode = Code
        End Sub

        ''' <summary>
        ''' NationAlpha; 00 gibt einen leeren Text
        ''' </summary>
        Public Function ToAlpha() As String
            Select Case miCode
                Case Is < marsAlpha.Length
                    Return marsAlpha(miCode)
                Case &HFD
                    Return "EC"
                Case &HFE
                    Return "EUR"
                Case &HFF
                    Return "WLD"
                Case Else
                    Return "UNK"
            End Select
        End Function

    End Class

    ''' <summary>
    ''' VehicleRegistrationIdentification: Nation und VehicleRegistrationNumber
    ''' </summary>
    Public Class VehicleRegistrationIdentification

        Public ReadOnly VehicleRegistrationNation As NationNumeric
        Public ReadOnly VehicleRegistrationNumber As Name

        Friend Sub New(ByVal Nation As NationNumeric, ByVal Buffer() As Byte, ByVal NumberOffset As Integer)
            VehicleRegistrationNation = Nation
            VehicleRegistrationNumber = New Name(Buffer, NumberOffset, 14)
        End Sub

    End Class

    ''' <summary>
    ''' ActivityChangeInfo (2 Bytes 'scpaattttttttttt')
    ''' </summary>
    Public Class ActivityChangeInfo

        ''' <summary>
        ''' Minuten seit 00:00 des Tages (die unteren 11 Bits)
        ''' </summary>
        Public ReadOnly TimeOfChange As IntegerValue

        Friend Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
            TimeOfChange = New IntegerValue(CInt(ToNumber(Buffer, Offset, 2) And &H7FF))
        End Sub

    End Class

    ''' <summary>
    ''' CardIdentification (65 Bytes)
    ''' </summary>
    Public Class CardIdentification

        Public ReadOnly CardIssuingMemberState As NationNumeric
        Public ReadOnly CardNumber As IA5String

        Friend Sub New(ByVal Buffer() As Byte)
            CardIssuingMemberState = New NationNumeric(Buffer(0))
            CardNumber = New IA5String(Buffer, 1, 16)
        End Sub

    End Class

    ''' <summary>
    ''' HolderName: HolderSurname und HolderFirstNames
    ''' </summary>
    Public Class HolderName

        Public ReadOnly HolderSurename As Name
        Public ReadOnly HolderFirstNames As Name

        Friend Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
            HolderSurename = New Name(Buffer, Offset, 36)
            HolderFirstNames = New Name(Buffer, Offset + 36, 36)
        End Sub

    End Class

    ''' <summary>
    ''' Angaben zum Inhaber einer Fahrer-, Werkstatt- oder Kontrollkarte mit CardHolderName
    ''' </summary>
    Public Class CardHolderIdentification

        Public ReadOnly CardHolderName As HolderName

        Friend Sub New(ByVal Buffer() As Byte, ByVal NameOffset As Integer)
            CardHolderName = New HolderName(Buffer, NameOffset)
        End Sub

    End Class

    ''' <summary>
    ''' CompanyCardHolderIdentification: CompanyName und CompanyAddress
    ''' </summary>
    Public Class CompanyCardHolderIdentification

        Public ReadOnly CompanyName As Name
        Public ReadOnly CompanyAddress As Name

        Friend Sub New(ByVal Buffer() As Byte)
            CompanyName = New Name(Buffer, 65, 36)
            CompanyAddress = New Name(Buffer, 101, 36)
        End Sub

    End Class

    ''' <summary>
    ''' EF Identification: CardIdentification, danach die Angaben zum Karteninhaber
    ''' </summary>
    Public MustInherit Class Identification

        Public ReadOnly CardIdentification As CardIdentification

        Friend Sub New(ByVal Data() As Byte)
            CardIdentification = New CardIdentification(Data)
        End Sub

    End Class

    Public Class DriverCardIdentification
        Inherits Identification

        Public ReadOnly DriverCardHolderIdentification As CardHolderIdentification

        Friend Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
            DriverCardHolderIdentification = New CardHolderIdentification(Data, 65)
        End Sub

    End Class

    ''' <summary>
    ''' Werkstattkarte: WorkshopName und WorkshopAddress vor dem CardHolderName
    ''' </summary>
    Public Class WorkshopCardIdentification
        Inherits Identification

        Public ReadOnly WorkshopCardHolderIdentification As CardHolderIdentification

        Friend Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
            WorkshopCardHolderIdentification = New CardHolderIdentification(Data, 137)
        End Sub

    End Class

    ''' <summary>
    ''' Kontrollkarte: ControlBodyName und ControlBodyAddress vor dem CardHolderName
    ''' </summary>
    Public Class ControlCardIdentification
        Inherits Identification

        Public ReadOnly ControlCardHolderIdentification As CardHolderIdentification

        Friend Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
            ControlCardHolderIdentification = New CardHolderIdentification(Data, 137)
        End Sub

    End Class

    Public Class CompanyCardIdentification
        Inherits Identification

        Public ReadOnly CompanyCardHolderIdentification As CompanyCardHolderIdentification

        Friend Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
            CompanyCardHolderIdentification = New CompanyCardHolderIdentification(Data)
        End Sub

    End Class

    ''' <summary>
    ''' CardActivityDailyRecord: Datum und Aktivitätswechsel eines Tages
    ''' </summary>
    Public Class CardActivityDailyRecord

        Public ReadOnly ActivityRecordDate As TimeReal
        Public ReadOnly ActivityChangeData As New Records(Of ActivityChangeInfo)

        Friend Sub New(ByVal Record() As Byte)
            ActivityRecordDate = New TimeReal(Record, 4)
            For iPos As Integer = 12 To Record.Length - 2 Step 2
                ActivityChangeData.Add(New ActivityChangeInfo(Record, iPos))
            Next
        End Sub

    End Class

    ''' <summary>
    ''' EF Driver_Activity_Data: die Tagessätze des Ringpuffers, der älteste zuerst
    ''' </summary>
    Public Class CardDriverActivity

        Public ReadOnly ActivityDailyRecords As New Records(Of CardActivityDailyRecord)

        Friend Sub New(ByVal Data() As Byte)

            Dim arbyCycle() As Byte = ByteConverter.SubArray(Data, 4, Data.Length - 4)
            Dim iPos As Integer = CInt(ToNumber(Data, 0, 2))
            Dim iNewest As Integer = CInt(ToNumber(Data, 2, 2))
            Dim iRead As Integer = 0

            ' vom ältesten bis einschließlich zum neuesten Satz; ein Satz darf über das Ende
            ' des Puffers an seinen Anfang laufen
            Do While iRead < arbyCycle.Length
                Dim iLen As Integer = CInt(ToNumber(_Cyclic(arbyCycle, iPos, 4), 2, 2))
                ' ein leerer Puffer hat keinen Satz
                If iLen < 12 Then Exit Do
                ActivityDailyRecords.Add(New CardActivityDailyRecord(_Cyclic(arbyCycle, iPos, iLen)))
                If iPos = iNewest Then Exit Do
                iPos = (iPos + iLen) Mod arbyCycle.Length
                iRead += iLen
            Loop

        End Sub

        Private Shared Function _Cyclic(ByVal Cycle() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Byte()

            Dim arby(Length - 1) As Byte
            For i As Integer = 0 To Length - 1
                arby(i) = Cycle((Start + i) Mod Cycle.Length)
            Next
            Return arby

        End Function

    End Class

End Namespace
