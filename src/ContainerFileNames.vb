' Builds file names for a downloaded card or vehicle-unit container by filling a text pattern with
' values taken from it. The constructor reads the holder or vehicle details and a timestamp once
' into private fields. Compose then replaces the bracketed tokens in any pattern with those fields
' and the Counter value. PatternCollection loads the available patterns from XML files in the
' entry assembly's folder, picking the section by the container kind the constructor set ("Card"
' or "Vu"). It returns them as Pattern objects whose ToString shows their localized name.
Option Explicit On 

Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml
Imports System.Reflection

''' ----------------------------------------------------------------------------------------------------
''' <summary>
''' объект отвечает за формирование имён файлов для контейнеров
''' </summary>
''' ----------------------------------------------------------------------------------------------------
Public Class ContainerFileName
    #Region " Constructor "
    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' создание объекта
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------
    Friend Sub New(ByVal Container As Container, ByVal DownloadDate As Date)
        ' A container with a card takes priority: the VU branch runs only when Card is Nothing,
        ' and a container with neither throws.
        moContainer = Container
        If Not moContainer.Card Is Nothing Then
            msType = "Card"
            ' Each known card type fills the same fields from its own identification block. If
            ' that block is Nothing, only the surname is set, to the card-type word, so the name
            ' part is not empty. Spaces in names become underscores, e.g. a surname "A B" gives
            ' "A_B".
            Select Case moContainer.Card.CardType.ToInt32
                ' Driver Card
                Case Equipment.DriverCard
                    If moContainer.Card.DriverCardIdentification Is Nothing Then
                        msSureName = "DriverCard"
                    Else
                        With moContainer.Card.DriverCardIdentification
                            With .DriverCardHolderIdentification.CardHolderName
                                msSureName = .HolderSurename.ToString.Trim.Replace(" ", "_")
                                msFirstNames = .HolderFirstNames.ToString.Trim.Replace(" ", "_")
                            End With
                            With .CardIdentification
                                msCardNumber = .CardNumber.ToString.Trim
                                msNation = .CardIssuingMemberState.ToAlpha.Trim
                            End With
                        End With
                    End If
                    ' Workshop Card
                Case Equipment.WorkshopCard
                    If moContainer.Card.WorkshopCardIdentification Is Nothing Then
                        msSureName = "WorkshopCard"
                    Else
                        With moContainer.Card.WorkshopCardIdentification
                            With .WorkshopCardHolderIdentification.CardHolderName
                                msSureName = .HolderSurename.ToString.Trim.Replace(" ", "_")
                                msFirstNames = .HolderFirstNames.ToString.Trim.Replace(" ", "_")
                            End With
                            With .CardIdentification
                                msCardNumber = .CardNumber.ToString.Trim
                                msNation = .CardIssuingMemberState.ToAlpha.Trim
                            End With
                        End With
                    End If
                    ' Control Card
                Case Equipment.ControlCard
                    If moContainer.Card.ControlCardIdentification Is Nothing Then
                        msSureName = "ControlCard"
                    Else
                        With moContainer.Card.ControlCardIdentification
                            With .ControlCardHolderIdentification.CardHolderName
                                msSureName = .HolderSurename.ToString.Trim.Replace(" ", "_")
                                msFirstNames = .HolderFirstNames.ToString.Trim.Replace(" ", "_")
                            End With
                            With .CardIdentification
                                msCardNumber = .CardNumber.ToString.Trim
                                msNation = .CardIssuingMemberState.ToAlpha.Trim
                            End With
                        End With
                    End If
                    ' Company Card
                Case Equipment.CompanyCard
                    If moContainer.Card.CompanyCardIdentification Is Nothing Then
                        msSureName = "CompanyCard"
                    Else
                        With moContainer.Card.CompanyCardIdentification
                            With .CompanyCardHolderIdentification
                                ' Company cards have no holder name, so the company name and
                                ' address fill the surname and first-names fields, and the
                                ' [SureName] and [FirstNames] tokens carry them.
                                msSureName = .CompanyName.ToString.Trim.Replace(" ", "_")
                                msFirstNames = .CompanyAddress.ToString.Trim.Replace(" ", "_")
                            End With
                            With .CardIdentification
                                msCardNumber = .CardNumber.ToString.Trim
                                msNation = .CardIssuingMemberState.ToAlpha.Trim
                            End With
                        End With
                    End If
                    ' Unknown
                Case Else
                    ' Any other card type value stops construction with a bare exception.
                    Throw New Exception
            End Select
            ' First Name Initial
            If msFirstNames.Length > 0 Then
                ' The length check is needed because Substring(0, 1) throws on an empty string;
                ' when no first names were read, the initial stays empty.
                msFirstNamesInitial = msFirstNames.Substring(0, 1)
            End If
            ' Date
            Try
                ' The date is found by a fallback chain: the download time recorded in the
                ' container, then the last activity change on the card, then the current time.
                ' Each step is tried only if the one before it throws.
                mdDate = moContainer.GARTENIAInfo.Download.When.ToDate
            Catch
                Try
                    With moContainer.Card.CardDriverActivity
                        ' Takes the daily record at position Count and, inside it, the change at
                        ' position Count, then adds that change's TimeOfChange minutes to the
                        ' record's midnight, e.g. a value of 90 gives 01:30 on that day.
                        With .ActivityDailyRecords.Item(.ActivityDailyRecords.Count)
                            Dim Change As ActivityChangeInfo = .ActivityChangeData.Item(.ActivityChangeData.Count)
                            mdDate = .ActivityRecordDate.ToDate.Date.AddMinutes(Change.TimeOfChange.ToInt32)
                        End With
                    End With
                Catch
                    mdDate = Now
                End Try
            End Try
        ElseIf Not moContainer.VU Is Nothing Then
            msType = "Vu"
            ' A VU container without an overview cannot be named and throws. Otherwise the
            ' identification number, registration number, nation and the unit's current time are
            ' read.
            If moContainer.VU.Overview Is Nothing Then
                Throw New Exception
            Else
                With moContainer.VU.Overview
                    msVehicleIdentificationNumber = .VehicleIdentificationNumber.ToString.Trim
                    With .VehicleRegistrationIdentification
                        msVehicleRegistrationNumber = .VehicleRegistrationNumber.ToString.Trim
                        msNation = .VehicleRegistrationNation.ToAlpha.Trim
                    End With
                    mdDate = .CurrentDateTime.ToDate
                End With
            End If
        Else
            Throw New Exception
        End If
        ' The caller's DownloadDate wins only when it is strictly later than the date found and
        ' strictly earlier than now, so a future value or an older value is ignored.
        If DownloadDate > mdDate AndAlso DownloadDate < Now Then mdDate = DownloadDate
    End Sub
    #End Region
    
    #Region " Properties "
    Private moContainer As Container
    ''' <summary>
    ''' Holds either "Card" or "Vu"; PatternCollection uses it as the XML element name that selects
    ''' the pattern section.
    ''' </summary>
    Private msType As String
    Private msSureName As String = ""
    Private msFirstNames As String = ""
    Private msFirstNamesInitial As String = ""
    Private msCardNumber As String = ""
    Private msVehicleRegistrationNumber As String = ""
    Private msVehicleIdentificationNumber As String = ""
    Private msNation As String = ""
    Private mdDate As Date
    ''' <summary>
    ''' Value put in place of a [0...] token by Compose; it starts at 0 and changes only through
    ''' Counter.
    ''' </summary>
    Private miCounter As Integer = 0

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' дата
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------
    Public Property [Date] As Date
        Get
            ' Compose reads mdDate, so setting this after construction changes every date token.
            [Date] = mdDate
        End Get
        Set(ByVal value As Date)
            mdDate = value
        End Set
    End Property

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' счётчик
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------
    Public Property Counter As Integer
        Get
            Counter = miCounter
        End Get
        Set(ByVal value As Integer)
            miCounter = value
        End Set
    End Property
    #End Region
    
    #Region " Methods "
    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' формирует имя файла по шаблону
    ''' </summary>
    ''' <param name="Pattern">шаблон</param>
    ''' ----------------------------------------------------------------------------------------------------
    Public Function Compose(ByVal Pattern As String) As String
        ' Tokens are plain text replacements applied in this order. The date tokens do not
        ' collide, since "[yyyy]" does not contain "[yy]" and "[ddd]" does not contain "[dd]".
        ' Tokens that are absent change nothing, and unknown bracketed text passes through.
        Compose = Pattern
        Compose = Compose.Replace("[yy]", String.Format("{0:yy}", mdDate))
        Compose = Compose.Replace("[yyyy]", String.Format("{0:yyyy}", mdDate))
        Compose = Compose.Replace("[MM]", String.Format("{0:MM}", mdDate))
        Compose = Compose.Replace("[dd]", String.Format("{0:dd}", mdDate))
        Compose = Compose.Replace("[HH]", String.Format("{0:HH}", mdDate))
        Compose = Compose.Replace("[mm]", String.Format("{0:mm}", mdDate))
        Compose = Compose.Replace("[ss]", String.Format("{0:ss}", mdDate))
        ' [ddd] gives the abbreviated day name, which depends on the current culture. The other
        ' date tokens are numeric with leading zeros, e.g. 14:07 gives [HH] 14 and [mm] 07.
        Compose = Compose.Replace("[ddd]", String.Format("{0:ddd}", mdDate))
        Compose = Compose.Replace("[SureName]", msSureName)
        Compose = Compose.Replace("[FirstNames]", msFirstNames)
        Compose = Compose.Replace("[FirstNamesInitial]", msFirstNamesInitial)
        Compose = Compose.Replace("[CardNumber]", msCardNumber)
        Compose = Compose.Replace("[VehicleRegistrationNumber]", msVehicleRegistrationNumber)
        Compose = Compose.Replace("[VehicleIdentificationNumber]", msVehicleIdentificationNumber)
        Compose = Compose.Replace("[Nation]", msNation)
        ' The counter token is a bracketed run of zeros whose width sets the padding: with "[000]"
        ' and Counter 7 the format string becomes {0:000} and yields 007. Only the width of the
        ' first match is used, though Replace swaps every occurrence of that exact token.
        Dim RE As New Regex("\[0+]")
        Dim Match As Match = RE.Match(Compose)
        If Match.Success Then
            Dim Counter As String = Match.Value
            Compose = Compose.Replace(Counter, String.Format("{0:" & Counter.Trim("["c, "]"c) & "}", miCounter))
        End If
        ' очистка от недопустимых символов
        Return Functions.CleanFileName(Compose)
    End Function

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' возвращает коллекцию возможных шаблонов
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------
    Public Function PatternCollection() As Collection
        ' Defaults the display language of the pattern names to "EN".
        Return PatternCollection("EN")
    End Function

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' возвращает коллекцию возможных шаблонов
    ''' </summary>
    ''' <param name="Language">Язык имён шаблонов</param>
    ''' ----------------------------------------------------------------------------------------------------
    Public Function PatternCollection(ByVal Language As String) As Collection
        Dim Patterns As New Collection
        ' Both the localized strings file and the pattern file are expected in the entry
        ' assembly's folder.
        Dim AppPath As String = Path.GetDirectoryName(Assembly.GetEntryAssembly.Location)
        Dim Strings As New GARTENIA.Strings(AppPath & "\ContainerFileNames.Strings.xml")
        Strings.Language = Language
        Dim xml As New XmlDocument
        xml.Load(AppPath & "\ContainerFileNames.xml")
        ' Each child of the section named by msType becomes one Pattern. Every attribute read here
        ' must exist, since a missing one makes Attributes(...) Nothing and the .Value access
        ' throws.
        With xml.DocumentElement.SelectSingleNode(msType)
            For Each pt As XmlNode In .ChildNodes
                Dim Pattern As New Pattern
                With Pattern
                    ' The name shown to the user is looked up by StringID in the chosen language,
                    ' while Text keeps the raw pattern for Compose.
                    .Name = Strings.GetString(pt.Attributes("StringID").Value)
                    .Nation = pt.Attributes("Nation").Value
                    ' Crypt, Date and Count are Boolean fields filled from attribute strings by
                    ' implicit conversion, so the XML must hold convertible values such as "True"
                    ' or "False".
                    .Crypt = pt.Attributes("Crypt").Value
                    .Date = pt.Attributes("Date").Value
                    .Count = pt.Attributes("Count").Value
                    .Text = pt.InnerText
                End With
                Patterns.Add(Pattern)
            Next
        End With
        Return Patterns
    End Function
    #End Region
    
End Class

''' ----------------------------------------------------------------------------------------------------
''' <summary>
''' шаблон имени файла
''' </summary>
''' ----------------------------------------------------------------------------------------------------
Public Class Pattern
    Public Name As String
    Public Nation As String
    Public Crypt As Boolean
    Public [Date] As Boolean
    Public Count As Boolean
    Public Text As String
    
    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' для элементов Combo
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        ' Returning Name lets a combo box list the patterns by their localized names.
        Return Name
    End Function
End Class
