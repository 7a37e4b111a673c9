Imports System.Xml

Namespace Global.GARTENIA

    ''' <summary>
    ''' Lokalisierte Texte aus einer XML-Datei:
    ''' &lt;Strings&gt;&lt;String ID="..."&gt;&lt;EN&gt;...&lt;/EN&gt;&lt;DE&gt;...&lt;/DE&gt;&lt;/String&gt;&lt;/Strings&gt;
    ''' </summary>
    Public Class Strings

        Private moXml As New XmlDocument
        Private msLanguage As String = "EN"

        ''' <summary>
        ''' Die Texttabelle laden
        ''' </summary>
        Public Sub New(ByVal FileName As String)
            moXml.Load(FileName)
        End Sub

        ''' <summary>
        ''' Sprache der Texte (Name des Elements, z.B. EN oder DE)
        ''' </summary>
        Public Property Language() As String
            Get
                Return msLanguage
            End Get
            Set(ByVal Value As String)
                msLanguage = Value
            End Set
        End Property

        ''' <summary>
        ''' Text des Eintrags ID in Language
        ''' </summary>
        Public Function GetString(ByVal ID As String) As String
            Return moXml.DocumentElement.SelectSingleNode("String[@ID='" & ID & "']/" & msLanguage).InnerText
        End Function

    End Class

End Namespace
