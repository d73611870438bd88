Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test loads Form_Main as the program does and runs a job through the form's own methods.
''' Settings and rules files are written beside the executable and put back afterwards.
''' </summary>
Public Class FormMainTests
    Implements IDisposable

    ''' <summary>
    ''' Binding flags used by every reflection helper below, so that private and shared members of
    ''' Form_Main are reached as well as public ones.
    ''' </summary>
    Private Const Members As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' The form reads its rules and settings from the folder of the assembly that holds Form_Main,
    ''' so test files must be written there and not in the working directory.
    ''' </summary>
    Private ReadOnly ExeDir As String = Path.GetDirectoryName(GetType(Form_Main).Assembly.Location)
    Private ReadOnly CfgFile As String = Path.Combine(ExeDir, "KML-Strukturierer.cfg")
    Private ReadOnly IniFile As String = Path.Combine(ExeDir, "KML-Strukturierer.ini")
    ''' <summary>
    ''' This is read when the instance is built, before any test can overwrite the file, and Dispose
    ''' writes it back. xUnit builds a new instance for each test, so each test starts from the
    ''' shipped rules.
    ''' </summary>
    Private ReadOnly ShippedCfg As String = File.ReadAllText(CfgFile)
    ''' <summary>
    ''' A fresh random folder for each test instance holds the KML and its side files, and Dispose
    ''' deletes it with everything in it.
    ''' </summary>
    Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly KmlFile As String = Path.Combine(WorkDir, "overlays.kml")
    Private Form As Form_Main

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        File.WriteAllText(CfgFile, ShippedCfg)
        ' The ini is deleted, not restored, and File.Delete does not throw when the file is
        ' absent, so tests that wrote no ini pass here too.
        File.Delete(IniFile)
        Directory.Delete(WorkDir, True)
    End Sub

    ''' <summary>Writes the given rules and settings beside the executable, then shows the form, which loads them.</summary>
    Private Sub Start(Optional cfg As String = Nothing, Optional ini As String = Nothing)
        ' A parameter left as Nothing leaves that file as it is: the cfg keeps the shipped rules
        ' and the ini stays absent.
        If cfg IsNot Nothing Then File.WriteAllText(CfgFile, cfg)
        If ini IsNot Nothing Then File.WriteAllText(IniFile, ini)
        ' Form is assigned before Show, so Dispose can still release it if showing throws.
        Form = New Form_Main
        Form.Show()
    End Sub

    ''' <summary>
    ''' A field is tried first, then a property. The value is returned as Object, so callers reach
    ''' .Checked or .Text by late binding. A name that is neither makes GetProperty return Nothing,
    ''' and the call then throws.
    ''' </summary>
    Private Function Member(name As String) As Object
        Dim field = GetType(Form_Main).GetField(name, Members)
        If field IsNot Nothing Then Return field.GetValue(Form)
        Return GetType(Form_Main).GetProperty(name, Members).GetValue(Form, Nothing)
    End Function

    Private Sub SetMember(name As String, value As Object)
        ' This handles fields only. A property name makes GetField return Nothing, and the call
        ' throws.
        GetType(Form_Main).GetField(name, Members).SetValue(Form, value)
    End Sub

    ''' <summary>
    ''' Reflection wraps anything the invoked method throws in TargetInvocationException. The inner
    ''' exception is rethrown, so a failing form method surfaces as its own exception. GetMethod by
    ''' name alone needs the name to be unique among Form_Main's methods.
    ''' </summary>
    Private Function Invoke(name As String, ParamArray args As Object()) As Object
        Try
            Return GetType(Form_Main).GetMethod(name, Members).Invoke(Form, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>A flat KML: a folder for each "name|placemark|placemark" entry; "placemark#text" gives it a description.</summary>
    Private Shared Function FlatKml(ParamArray folders As String()) As String
        ' Every folder sits directly under Document. For example, "Hotel Park Inn|H1|H2" gives the
        ' folder "Hotel Park Inn" with placemarks H1 and H2. Text is concatenated without XML
        ' escaping, so entries must not contain "<" or "&".
        Dim kml As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<kml xmlns=""http://earth.google.com/kml/2.0""><Document><name>flat</name>")
        For Each folder In folders
            Dim parts = folder.Split("|"c)
            kml.Append(vbCrLf & "<Folder><name>" & parts(0) & "</name>")
            For Each placemark In parts.Skip(1)
                ' Only nameAndText(1) is used, so any text after a second "#" is dropped.
                Dim nameAndText = placemark.Split("#"c)
                kml.Append(vbCrLf & "<Placemark><name>" & nameAndText(0) & "</name>")
                If nameAndText.Length > 1 Then kml.Append("<description>" & nameAndText(1) & "</description>")
                kml.Append("<Point><coordinates>8.4,49.0,0</coordinates></Point></Placemark>")
            Next
            kml.Append("</Folder>")
        Next
        Return kml.Append(vbCrLf & "</Document></kml>").ToString()
    End Function

    ''' <summary>
    ''' Overlays strukturieren on the given KML, as JustDoIt starts it once the dialog has a file:
    ''' the options as the boxes stand, then the worker and its completion. Returns the rewritten file.
    ''' </summary>
    Private Function Strukturieren(kml As String) As String
        File.WriteAllText(KmlFile, kml)
        ' Setting the dialog's FileName directly lets the worker find the file without the dialog
        ' being shown.
        Member("OpenFileDialog1").FileName = KmlFile
        Member("CheckBox_ShowTXTfile").Checked = False
        ' The flags are copied from the boxes on every call, so unchecking a box between two
        ' calls, as the PLZ test does, changes the next run.
        SetMember("Flag_ExtractPhoneNo", Member("CheckBox_TelNoExtract").Checked)
        SetMember("Flag_RemovePLZOrt", Member("CheckBox_RemovePLZOrt").Checked)
        ' The DoWork handler runs synchronously on the test thread rather than through a
        ' BackgroundWorker, so the completion handler called next sees the finished work.
        Invoke("BckGndWk_OverlayStruct_DoWork", Nothing, New ComponentModel.DoWorkEventArgs(Nothing))
        Invoke("BckGndWk_OverlayStruct_RunWorkerCompleted", Nothing, New ComponentModel.RunWorkerCompletedEventArgs(Nothing, Nothing, False))
        Return File.ReadAllText(KmlFile)
    End Function

    ''' <summary>Each placemark of a KML as "folder/folder:placemark", in file order.</summary>
    Private Shared Function Placemarks(kml As String) As String()
        ' Descendants come in document order. Ancestors yields the nearest folder first, hence
        ' Reverse. A placemark in Inn inside Park inside Hotel gives "Hotel/Park/Inn:H1". Matching
        ' by LocalName ignores the KML namespace.
        Return XDocument.Parse(kml).Descendants().Where(Function(e) e.Name.LocalName = "Placemark").Select(
            Function(p) String.Join("/", p.Ancestors().Where(Function(a) a.Name.LocalName = "Folder").Reverse().Select(Function(a) ElementName(a))) & ":" & ElementName(p)).ToArray()
    End Function

    Private Shared Function ElementName(element As XElement) As String
        ' First throws if a Folder or Placemark has no name child.
        Return element.Elements().First(Function(e) e.Name.LocalName = "name").Value
    End Function

    Private Function Report() As String()
        ' Trailing spaces are trimmed, so the expected lines need no padding at their ends.
        Return File.ReadAllLines(KmlFile & ".txt").Select(Function(line) line.TrimEnd()).ToArray()
    End Function

    <Fact>
    Public Sub Start_ReadsRulesAndSettingsBesideTheExecutable()
        ' The ini here has spaces around "=", while the next test has none, so both spellings must
        ' yield the trimmed value "Meine POIs".
        Start(ini:="[Navigation]" & vbLf & "RootFolder-Name = Meine POIs" & vbLf)

        Assert.True(Form.Visible)
        Assert.False(CBool(Member("Flag_Exit")))
        Assert.Equal("Meine POIs", Member("POI_RootFolderName"))
        ' No KML-File-Folder key is given, so this value is the form's own default.
        Assert.Equal("\iGO8\CONTENT\USERDATA\POI\", Member("KML_FileFolder"))
        Assert.Equal("nichts zu tun", Member("Label_Job").Text)
    End Sub

    <Fact>
    Public Sub OverlaysStrukturieren_RewritesTheFileAsASortedTreeWithReport()
        Start(ini:="[Navigation]" & vbLf & "RootFolder-Name=Meine POIs" & vbLf)
        ' The name has no spaces, so it stays a single level, since hyphens do not split. At 59
        ' characters it also overruns the report's label column.
        Dim longName = "Tagungs-und-Wellnesshotel-Schloss-Hohenlohe-am-Bodenseeufer"
        Dim input = FlatKml("Restaurant Pizza|P1", "Hotel Park Inn|H1|H2", "Restaurant Italian Pasta|I1", "Hotel " & longName & "|W1")

        Dim output = Strukturieren(input)

        ' Folder names split at spaces into levels, and each level is sorted: Hotel before
        ' Restaurant, Park before Tagungs, Italian before Pizza.
        Assert.Equal({"Hotel/Park/Inn:H1", "Hotel/Park/Inn:H2", "Hotel/" & longName & ":W1", "Restaurant/Italian/Pasta:I1", "Restaurant/Pizza:P1"}, Placemarks(output))
        ' The Document name is replaced by the ini's root folder name; without an ini it is "POI
        ' FINDER".
        Assert.Contains("<Document><name>Meine POIs</name>", output)
        Assert.Equal(input, File.ReadAllText(KmlFile & ".original"))
        ' Each level indents by "|  ". A leaf's original folder name starts at column 55: "|  |
        ' Inn" is 9 characters plus 46 spaces. The 62-character line for longName gets no padding
        ' at all.
        Assert.Equal({"Hotel", "|  Park", "|  |  Inn" & Space(46) & "Hotel Park Inn   (2 POIs)", "|  " & longName & "Hotel " & longName & "   (1 POIs)", "Restaurant", "|  Italian",
                      "|  |  Pasta" & Space(44) & "Restaurant Italian Pasta   (1 POIs)", "|  Pizza" & Space(47) & "Restaurant Pizza   (1 POIs)"}, Report())
        Assert.Equal("fertig!", Member("Label_Job").Text)
        Assert.True(Member("Button_POI_struct").Enabled)
    End Sub

    <Fact>
    Public Sub TelNrExtrahieren_MovesTheNumberIntoMetadataWhereverTheLabelStands()
        Start()

        ' Each placemark puts its label, "Tel:", "Tel." or "Phone:", in a different place. This
        ' relies on the phone option being checked by default.
        Dim output = Strukturieren(FlatKml("Pizza|A#Pizzeria Tel: 0711 123456|B#Tel. 0711 654321|C#Phone: 089 1 (2) Fax"))

        Assert.Contains("<description>Pizzeria </description><metadata><telephone>0711 123456</telephone></metadata>", output)
        Assert.Contains("<description></description><metadata><telephone>0711 654321</telephone></metadata>", output)
        ' The brackets stay part of the number, while the trailing word Fax stays in the
        ' description.
        Assert.Contains("<description>Fax</description><metadata><telephone>089 1 (2)</telephone></metadata>", output)
        ' The single folder gives one report line, which counts the extracted numbers.
        Assert.Equal("Pizza" & Space(50) & "Pizza   (3 POIs, 3TelNrn.)", Report().Single())
    End Sub

    <Fact>
    Public Sub Rules_ExchangeRegroupKeepTheRestAndKeepTogether()
        ' Lines starting with ";" are ignored. The exchange rules chain: Pizzeria becomes
        ' Restaurant Pizzeria, then Restaurant Pizza. Under NEWHIERARCHY, the first line names the
        ' group and "old | prefix" lines move entries into it, replacing the prefix. Imbiss Doener
        ' appears in both groups and goes to the first. The KEEP2GETHER entry starts with a tab
        ' and still matches.
        Start(cfg:=String.Join(vbLf, "; Regeln", "[EXCHANGENAME]", "Pizzeria | Restaurant Pizzeria", "Restaurant Pizzeria | Restaurant Pizza",
                               "[NEWHIERARCHY]", "Essen", "Imbiss Doener | Imbiss", "[NEWHIERARCHY]", "Snacks", "; erste Gruppe gewinnt",
                               "Imbiss Doener | Imbiss", "Imbiss Pommes | Imbiss", "[NOSPLITAFTER]", "Camping", "[KEEP2GETHER]", vbTab & "Bed and Breakfast"))

        Dim output = Strukturieren(FlatKml("Pizzeria|P", "Imbiss Doener|D", "Imbiss Pommes|F", "Camping Am See Nord|C",
                                           "Bed and Breakfast Rose|R", "Hotel Bed and Breakfast Linde|L"))

        ' Camping keeps its remainder "Am See Nord" as one level. "Bed and Breakfast" stays whole
        ' at the start of a name and in the middle of one.
        Assert.Equal({"Bed and Breakfast/Rose:R", "Camping/Am See Nord:C", "Essen/Doener:D", "Hotel/Bed and Breakfast/Linde:L",
                      "Restaurant/Pizza:P", "Snacks/Pommes:F"}, Placemarks(output))
        ' The report shows the exchanged name, not the input "Pizzeria".
        Assert.Contains("|  Pizza" & Space(47) & "Restaurant Pizza   (1 POIs)", Report())
    End Sub

    <Fact>
    Public Sub Rules_ALineBeforeTheFirstSectionEndsTheReading()
        ' The line before any section header stops the reading, so the KEEP2GETHER rule is ignored
        ' and the name splits at every space.
        Start(cfg:=String.Join(vbLf, "Bed and Breakfast", "[KEEP2GETHER]", "Bed and Breakfast"))

        Assert.Equal({"Bed/and/Breakfast/Rose:R"}, Placemarks(Strukturieren(FlatKml("Bed and Breakfast Rose|R"))))
    End Sub

    <Fact>
    Public Sub FlacheKmlStrukturieren_IndentsByTheTokenTablesIntoANewFile()
        Start()
        Dim input = Path.Combine(WorkDir, "a.kml")
        File.WriteAllText(input, "<kml><Document><name>D</name><Folder><name>F</name><Placemark><name>P</name><description>T</description><Point><coordinates>1,2,0</coordinates></Point></Placemark></Folder></Document></kml>")

        ' Running twice on the same input must give the output of a single pass, so the second run
        ' replaces "_structured.kml" rather than appending to it.
        Invoke("LoadAndComputeFile", input)
        Invoke("LoadAndComputeFile", input)

        ' Only CR is replaced, so lines end in CR alone. Each level indents three spaces, Point
        ' stays on one line, and an empty line precedes </Document>.
        Assert.Equal("<kml>|<Document>|   <name>D</name>|   <Folder>|      <name>F</name>|      <Placemark>|         <name>P</name>|         <description>T</description>|" &
                     "         <Point><coordinates>1,2,0</coordinates></Point>|      </Placemark>|   </Folder>||</Document>|</kml>", File.ReadAllText(input & "_structured.kml").Replace(vbCr, "|"))
    End Sub

    <Fact>
    Public Sub Sort_OrdersEachLevelWithinItsParentIgnoringCase()
        Start()

        Dim output = Strukturieren(FlatKml("Zoo Nord|Z", "Bar Sued Ost|O", "apotheke|A", "Bar Nord|N", "Bar Sued Amt|S", "Bar|B"))

        ' Case is ignored, so "apotheke" sorts before "Bar". Within Bar, the subfolders come
        ' before placemark B, and Amt precedes Ost even though Ost was read first.
        Assert.Equal({"apotheke:A", "Bar/Nord:N", "Bar/Sued/Amt:S", "Bar/Sued/Ost:O", "Bar:B", "Zoo/Nord:Z"}, Placemarks(output))
        Assert.Contains("<Document><name>POI FINDER</name>", output)
    End Sub

    <Fact>
    Public Sub PlzUndOrtEntfernen_DropsBracketedTextOnlyWithTheOptionOn()
        Start()
        Dim input = FlatKml("Pizza|A#Pizzeria [70173 Stuttgart] Mitte")

        ' The option is on by default. The bracketed text is removed and both spaces around it
        ' remain.
        Assert.Contains("<description>Pizzeria  Mitte</description>", Strukturieren(input))
        Member("CheckBox_RemovePLZOrt").Checked = False
        ' Strukturieren writes the input afresh, so this second run starts from the same text.
        Assert.Contains("<description>Pizzeria [70173 Stuttgart] Mitte</description>", Strukturieren(input))
    End Sub

    <Fact>
    Public Sub Abbruch_DuringTheWriteRestoresTheInputAndLeavesNoReport()
        Start()
        Dim kml = FlatKml("Hotel Park|H", "Bar|B")
        File.WriteAllText(KmlFile, kml)

        ' The steps run one by one, so Flag_Cancel can be set between sorting and writing.
        Invoke("ReadFile", KmlFile)
        Invoke("SortPOIs")
        SetMember("Flag_Cancel", True)
        Try
            Invoke("WriteFile", KmlFile)
            Invoke("BckGndWk_OverlayStruct_RunWorkerCompleted", Nothing, New ComponentModel.RunWorkerCompletedEventArgs(Nothing, Nothing, False))
        Finally
            ' The flag is reset even if a step throws.
            SetMember("Flag_Cancel", False)
        End Try

        Assert.Equal(kml, File.ReadAllText(KmlFile))
        ' GetFiles returns full paths, since WorkDir is absolute. Only the input is left, with no
        ' ".original" or ".txt" file.
        Assert.Equal({KmlFile}, Directory.GetFiles(WorkDir))
        Assert.Equal("Abbruch!", Member("Label_Job").Text)
    End Sub

    ''' <summary>Under Mono a drive is a folder such as "G:" in the current directory.</summary>
    <Fact>
    Public Sub SeekNavi_ReturnsTheFirstDriveHoldingThePoiFolder()
        Start(ini:="[Navigation]" & vbLf & "KML-File-Folder=/Navi/POI/" & vbLf)
        Dim current = Environment.CurrentDirectory
        ' The current directory is process-wide and is restored in Finally. The assembly attribute
        ' keeps tests from running in parallel while it is changed.
        Environment.CurrentDirectory = WorkDir
        Try
            ' With no drive holding the folder, SeekNavi returns an empty string.
            Assert.Equal("", Invoke("SeekNavi"))
            Directory.CreateDirectory("K:/Navi/POI")
            Directory.CreateDirectory("G:/Navi/POI")
            ' Both K: and G: hold the folder, and G: is returned.
            Assert.Equal("G:/Navi/POI/", Invoke("SeekNavi"))
        Finally
            Environment.CurrentDirectory = current
        End Try
    End Sub

    <Fact>
    Public Sub KmlAusPoiListe_GivesAFolderWithIconForEachRunOfPointsWithTheSameIcon()
        Start()
        Dim input = Path.Combine(WorkDir, "list.txt")
        ' The ICON keyword is read in any case, with or without spaces around "|". A point line
        ' reads "lon,lat,alt [hours] (icon) name [link]".
        File.WriteAllLines(input, {"; eigene POIs", "ICON: Cafe | cafe.bmp", "icon: Bar|bar.bmp", "8.40,49.00,x [Mo-Fr] (Cafe) Cafe Mitte [www.cafe.de]",
                                   "8.41,49.01,0 [Sa] (Cafe) Cafe Ost [l2]", "", "8.42,49.02,0 [So] (Bar) Bar Nord [l3]"})

        Invoke("KMLfile_from_POItxt", input)

        ' The description is rebuilt as "[link] name [hours]", and the altitude is always written
        ' as 0, even the "x" in the first point.
        Dim point = "<Placemark><name>{0}</name><description>[{1}] {2} [{3}]</description><Point><coordinates>{4},0</coordinates></Point></Placemark>"
        ' A change of icon starts a new folder. The output takes the input's name with the
        ' extension .kml.
        Assert.EndsWith("</name><Folder><name>Cafe</name><metadata><igoicon><filename>cafe.bmp</filename></igoicon></metadata>" &
                        String.Format(point, "Cafe Mitte", "www.cafe.de", "Cafe Mitte", "Mo-Fr", "8.40,49.00") & String.Format(point, "Cafe Ost", "l2", "Cafe Ost", "Sa", "8.41,49.01") &
                        "</Folder><Folder><name>Bar</name><metadata><igoicon><filename>bar.bmp</filename></igoicon></metadata>" &
                        String.Format(point, "Bar Nord", "l3", "Bar Nord", "So", "8.42,49.02") & "</Folder></Document></kml>", File.ReadAllText(Path.Combine(WorkDir, "list.kml")))
    End Sub

    <Fact>
    Public Sub ExecCommand_HiddenIsTrueForACommandThatEndsCleanly()
        ' Form_Main.ExecCommand is shared, so no form is needed. The test relies on "sh" being on
        ' the path and expects True when the command exits with code 0.
        Assert.True(Form_Main.ExecCommand("sh", "-c ""exit 0""", True))
    End Sub
End Class

