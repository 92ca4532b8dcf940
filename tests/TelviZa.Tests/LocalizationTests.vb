Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports TelviZa
Imports TelviZa.Core

Public Class LocalizationTests
    ''' <summary>
    ''' The checkout's root (the folder holding src/TelviZa.vbproj), found upwards from the test's
    ''' output folder.
    ''' </summary>
    Private Shared Function Root() As String
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(Folder, "src", "TelviZa.vbproj"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Folder
    End Function

    <Fact>
    Public Sub LanguageFallsBackToNeutralAndLineBreaksAreNewLine()
        Dim L As New LocalizationFile()
        L.Load(New MemoryStream(Encoding.UTF8.GetBytes(
            "<Localization><Language Code=""""><String Key=""A"">one&#13;&#10;two</String><String Key=""B"">English</String></Language>" &
            "<Language Code=""de""><String Key=""A"">eins</String></Language></Localization>")))
        Assert.Equal("en", L.Language)
        Assert.Equal("one" & Environment.NewLine & "two", L("A"))

        L.Language = "de"
        Assert.Equal("de", L.Language)
        Assert.Equal("eins", L("A"))
        Assert.Equal("English", L("B"))

        ' Mono gives "iv" as the language under LANG=C (App.vb sets it from CurrentCulture).
        L.Language = "iv"
        Assert.Equal("en", L.Language)
        Assert.Equal("one" & Environment.NewLine & "two", L("A"))
    End Sub

    ''' <summary>
    ''' Every key the code reads by name is in the neutral set, and every neutral text has a "de"
    ''' text with the same placeholders, filter pairs, accelerators and number of lines.
    ''' </summary>
    <Fact>
    Public Sub EveryUsedKeyIsInBothLanguagesWithTheSameShape()
        Dim Sets As Dictionary(Of String, Dictionary(Of String, String)) =
            XDocument.Load(GetType(App).Assembly.GetManifestResourceStream("TelviZa.Application.loc")).Root.Elements("Language").ToDictionary(
                Function(x) x.Attribute("Code").Value, Function(x) x.Elements("String").ToDictionary(Function(s) s.Attribute("Key").Value, Function(s) s.Value))
        Dim Used As List(Of String) = Directory.GetFiles(Path.Combine(Root(), "src"), "*.vb", SearchOption.AllDirectories).SelectMany(
            Function(f) Regex.Matches(File.ReadAllText(f), "\bL(?:\.Item)?\(""([^""]+)""\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)).Distinct().ToList()
        Assert.True(Used.Count > 300)
        For Each Key As String In Used
            Assert.True(Sets("").ContainsKey(Key), Key)
        Next
        For Each Entry As KeyValuePair(Of String, String) In Sets("")
            Assert.True(Sets("de").ContainsKey(Entry.Key), Entry.Key)
            Assert.Equal(Entry.Key & Shape(Entry.Value), Entry.Key & Shape(Sets("de")(Entry.Key)))
        Next
    End Sub

    Private Shared Function Shape(ByVal Text As String) As String
        Return " " & String.Join("", Regex.Matches(Text, "\{\d+[^}]*\}").Cast(Of Match)().Select(Function(m) m.Value).OrderBy(Function(s) s)) &
            " |" & Text.Count(Function(c) c = "|"c) & " &" & Text.Count(Function(c) c = "&"c) & " lines " & Text.Split(ControlChars.Lf).Length
    End Function

    ''' <summary>
    ''' Help decodes the page of the current language to its temporary file (Mono's WebBrowser shows
    ''' nothing here); the decoded file is the page kept in help/. Closing the window deletes it.
    ''' </summary>
    <Theory>
    <InlineData("en", "Help_EN.mht")>
    <InlineData("de", "Help_DE.mht")>
    Public Sub HelpDecodesThePageOfTheLanguage(ByVal Language As String, ByVal Page As String)
        Program.Start()
        App.L.Language = Language
        Try
            Using Form As New UI.HelpForm()
                Dim FileName As String = CStr(Program.Member(Form, "TempFile"))
                Assert.Equal(File.ReadAllBytes(Path.Combine(Root(), "help", Page)), File.ReadAllBytes(FileName))
                Form.Show()
                Form.Close()
                Assert.False(File.Exists(FileName))
                ' The empty file that GetTempFileName made beside it.
                File.Delete(FileName.Substring(0, FileName.Length - 4))
            End Using
        Finally
            App.L.Language = "en"
        End Try
    End Sub
End Class
