Imports System.Xml

Namespace Core
  ''' <summary>
  ''' The program's texts in every language, read from one XML file:
  ''' &lt;Localization&gt;&lt;Language Code=""&gt;&lt;String Key="..."&gt;text&lt;/String&gt;...&lt;/Language&gt;...&lt;/Localization&gt;.
  ''' Code "" is the neutral (English) set. All sets stay in memory, so switching the language
  ''' needs no reload. After Load the sets are only read, so any thread may read texts.
  ''' </summary>
  Friend NotInheritable Class LocalizationFile
    ''' <summary>
    ''' The texts of each language by its code; "" (the neutral set) is always there.
    ''' </summary>
    Private Sets As New Dictionary(Of String, Dictionary(Of String, String)) From {{"", New Dictionary(Of String, String)}}
    Private CurrentCode As String = ""

    ''' <summary>
    ''' Reads every language of the file and makes the neutral set current. Line breaks in a
    ''' text come out as Environment.NewLine.
    ''' </summary>
    Friend Sub Load(ByVal Stream As IO.Stream)
      Dim doc As New XmlDocument
      doc.Load(Stream)
      Dim NewSets As New Dictionary(Of String, Dictionary(Of String, String))
      For Each Lang As XmlElement In doc.DocumentElement.SelectNodes("Language")
        Dim Texts As New Dictionary(Of String, String)
        For Each Entry As XmlElement In Lang.SelectNodes("String")
          Texts(Entry.GetAttribute("Key")) = Entry.InnerText.Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine)
        Next
        NewSets(Lang.GetAttribute("Code")) = Texts
      Next
      If Not NewSets.ContainsKey("") Then NewSets("") = New Dictionary(Of String, String)
      CurrentCode = ""
      Sets = NewSets
    End Sub

    ''' <summary>
    ''' Two-letter code of the current language; "en" while the neutral set is active. A code
    ''' the file does not hold selects the neutral set.
    ''' </summary>
    Friend Property Language As String
      Get
        Return If(CurrentCode = "", "en", CurrentCode)
      End Get
      Set(ByVal value As String)
        CurrentCode = If(Not String.IsNullOrEmpty(value) AndAlso Sets.ContainsKey(value), value, "")
      End Set
    End Property

    ''' <summary>
    ''' Codes of all languages in the file; "" stands for the neutral (English) set.
    ''' </summary>
    Friend ReadOnly Property Languages As IEnumerable(Of String)
      Get
        Return Sets.Keys.ToList()
      End Get
    End Property

    ''' <summary>
    ''' The text in the current language, else the neutral one, else String.Empty.
    ''' </summary>
    Default Friend ReadOnly Property Item(ByVal Key As String) As String
      Get
        Dim Value As String = Nothing
        If Sets(CurrentCode).TryGetValue(Key, Value) OrElse Sets("").TryGetValue(Key, Value) Then Return Value
        Return String.Empty
      End Get
    End Property

  End Class
End Namespace
