Imports System.Security.Cryptography
Imports System.Text

Namespace Common

    ''' <summary>
    ''' Umwandlungen von byte()
    ''' </summary>
    Public Class ByteConverter

        ''' <summary>
        ''' Hex-String (zwei Ziffern je Byte) in byte() wandeln
        ''' </summary>
        Public Shared Function FromHex(ByVal Hex As String) As Byte()

            Dim arby(Hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To arby.Length - 1
                arby(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16)
            Next
            Return arby

        End Function

        ''' <summary>
        ''' Teil eines byte() ab Start mit Length Bytes
        ''' </summary>
        Public Shared Function SubArray(ByVal Buffer() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Byte()

            Dim arby(Length - 1) As Byte
            Array.Copy(Buffer, Start, arby, 0, Length)
            Return arby

        End Function

        ''' <summary>
        ''' Mit AES (CBC, PKCS7) verschlüsseln; ein Schlüssel mit 24 Bytes gibt AES-192
        ''' </summary>
        Public Shared Function AESEncrypt(ByVal Data() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()

            Using oAes As Aes = Aes.Create()
                oAes.Mode = CipherMode.CBC
                oAes.Padding = PaddingMode.PKCS7
                Using oEncryptor As ICryptoTransform = oAes.CreateEncryptor(Key, IV)
                    Return oEncryptor.TransformFinalBlock(Data, 0, Data.Length)
                End Using
            End Using

        End Function

    End Class

    ''' <summary>
    ''' Allgemeine Funktionen
    ''' </summary>
    Public Class Functions

        ''' <summary>
        ''' Zeichen löschen, die ein Windows-Dateiname nicht enthalten darf
        ''' (feste Liste, da Path.GetInvalidFileNameChars unter Mono nur / und NUL kennt)
        ''' </summary>
        Public Shared Function CleanFileName(ByVal FileName As String) As String

            Dim oResult As New StringBuilder
            For Each c As Char In FileName
                If AscW(c) >= 32 AndAlso "\/:*?""<>|".IndexOf(c) < 0 Then oResult.Append(c)
            Next
            Return oResult.ToString

        End Function

    End Class

    ''' <summary>
    ''' Kartenarten des EquipmentType
    ''' </summary>
    Public Enum Equipment
        DriverCard = 1
        WorkshopCard = 2
        ControlCard = 3
        CompanyCard = 4
    End Enum

    ''' <summary>
    ''' Liste, deren Elemente wie in einer Collection ab 1 gezählt werden
    ''' </summary>
    Public Class Records(Of T)

        Private moItems As New List(Of T)

        ''' <summary>
        ''' Anzahl der Elemente
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return moItems.Count
            End Get
        End Property

        ''' <summary>
        ''' Element Index (ab 1)
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return moItems(Index - 1)
            End Get
        End Property

        Friend Sub Add(ByVal Item As T)
            moItems.Add(Item)
        End Sub

    End Class

    ''' <summary>
    ''' Lesen aus byte()
    ''' </summary>
    Friend Module Bytes

        ''' <summary>
        ''' Vorzeichenlose Big-Endian-Zahl aus Length Bytes ab Offset
        ''' </summary>
        Friend Function ToNumber(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Long

            Dim lValue As Long = 0
            For i As Integer = Offset To Offset + Length - 1
                lValue = lValue * 256 + Buffer(i)
            Next
            Return lValue

        End Function

    End Module

End Namespace
