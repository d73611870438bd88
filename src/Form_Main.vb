' Windows Forms tool that rewrites KML point-of-interest files in three jobs, chosen by buttons
' through JustDoIt. The first re-indents a KML file into a "_structured.kml" copy using the tag
' tables from DefTokens. The second turns a flat KML, whose folders each hold one category, into
' nested folders by splitting the folder names into words; it runs on a BackgroundWorker in three
' stages sharing the Overlay array: ReadFile parses each folder's name and content into it,
' SortPOIs orders it by level names, and WriteFile writes the nested folders plus a tree report.
' The third builds a KML from a text list of POIs. Splitting follows rules that LoadHierarchy
' reads from the .cfg file at form load, after LoadINI has read paths and names from the .ini
' file; progress travels through the Progress_* fields to SetProgress, and the long loops poll the
' shared Flag_Cancel.
Imports System.IO
Imports System.Text

Imports System.ComponentModel
Imports System.Runtime
Imports System.Diagnostics

Imports System.Reflection
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Math

Public Class Form_Main

    ''' <summary>
    ''' Both file names are resolved by GetActCompletePath against the executable's folder, not the
    ''' current directory.
    ''' </summary>
    Const Dateiname_INI = "KML-Strukturierer.ini"
    Const Dateiname_Config = "KML-Strukturierer.cfg"
    ''' <summary>
    ''' Job codes passed from the three buttons to JustDoIt, which picks the dialog filter and the
    ''' job by them.
    ''' </summary>
    Const DoIt_DateiStruct = 1
    Const DoIt_POIsStruct = 2
    Const DoIt_eigenePOIs = 3

    ''' <summary>
    ''' SetProgress hands itself to Control.Invoke through this delegate when it is called from the
    ''' worker thread.
    ''' </summary>
    Delegate Sub MethodInvoker()
    ''' <summary>
    ''' Blocks read from [NEWHIERARCHY] sections of the config; List is used from index 1 to count,
    ''' one Container_Struct per section header.
    ''' </summary>
    Structure NewOrder_Struct
        Dim count As Integer
        Dim List() As Container_Struct
    End Structure
    ''' <summary>
    ''' count starts at -1 at the section header and reaches 0 on the first line, which becomes
    ''' NewOrder; after that it numbers the "name | root" pairs held in Overlay and OverlayRoot from
    ''' index 1.
    ''' </summary>
    Structure Container_Struct
        Dim count As Integer
        Dim NewOrder As String
        Dim OverlayRoot() As String
        Dim Overlay() As String
    End Structure
    ''' <summary>
    ''' One source folder: Content is its inner KML except its own name element, POI_count counts
    ''' its placemarks and TelNo_count the telephone elements added while reading.
    ''' </summary>
    Structure Overlay_Struct
        Dim HBaum As Overlay_HBaum_Struct
        Dim Content As String
        Dim POI_count As Long
        Dim TelNo_count As Long
    End Structure
    ''' <summary>
    ''' Dept is the number of levels in use and LevelName(1..Dept) holds them, index 0 stays unused;
    ''' FullName keeps the folder name after the name exchange but before any new-hierarchy
    ''' renaming.
    ''' </summary>
    Structure Overlay_HBaum_Struct
        Dim Dept As Integer
        Dim LevelName() As String
        Dim FullName As String
    End Structure
    ''' <summary>
    ''' i holds the folders from index 1 up to OverlayMaxIndex; index 0 only collects placemark
    ''' counts met before any folder. PhoneNo is scratch for the number found in the current
    ''' description.
    ''' </summary>
    Structure i_Struct
        Dim i() As Overlay_Struct
        Dim PhoneNo As String
    End Structure
    ''' <summary>
    ''' Pairs from [EXCHANGENAME], used from index 1 to count.
    ''' </summary>
    Structure ExchangeNameStruct
        Dim count As Integer
        Dim Name() As ExchangeNameStruct2
    End Structure

    Structure ExchangeNameStruct2
        Dim OrigName As String
        Dim ExchangeName As String
    End Structure

    ''' <summary>
    ''' Which config section the current line belongs to; None until the first header is read.
    ''' </summary>
    Private Enum HBaumRule As Integer
        Keep2gether = 0
        NoSplitAfter = 1
        NewHierarchy = 2
        ExchangeName = 3
        None = 4
    End Enum

    ''' <summary>
    ''' LevelName arrays run from 0 to this value, and SortPOIs sorts levels 1 to this value only.
    ''' </summary>
    Const MaxSubIndex As Integer = 10
    ''' <summary>
    ''' Shared between the UI thread and the worker: Cancel sets Flag_Cancel and the long loops poll
    ''' it; Flag_Exit is set when the config can't be read and makes the load handler close the
    ''' form.
    ''' </summary>
    Shared Flag_Cancel As Boolean = False
    Shared Flag_Exit As Boolean = False
    ''' <summary>
    ''' Written by the running job and copied to the progress bar and labels by SetProgress;
    ''' Progress_value is a percentage from 0 to 100.
    ''' </summary>
    Dim Progress_value As Single
    Dim Progress_Text As String
    Dim Progress_Job As String
    ''' <summary>
    ''' Filled from ICON: lines of a POI text file: _o holds the folder name and _f its icon file,
    ''' at the same index from 1; room for 500 entries.
    ''' </summary>
    Dim OverlayFileName_f(500) As String
    Dim OverlayFileName_o(500) As String

    ''' <summary>
    ''' Shared by the folder job: ReadFile fills it, SortPOIs reorders entries 1 to OverlayMaxIndex,
    ''' and WriteFile writes them in that order.
    ''' </summary>
    Dim Overlay As i_Struct = New i_Struct
    Dim OverlayMaxIndex As Long
    Dim NewOrders As NewOrder_Struct = New NewOrder_Struct

    'Variablen für Def. von Insert-CrLf
    Dim Token_CRCR_after_count As Integer
    ''' <summary>
    ''' Each table pairs with the count above it; LoadAndComputeFile compares tags only against
    ''' entries 1 to that count.
    ''' </summary>
    Dim Token_CRCR_after(30) As String
    Dim Token_CR_after_count As Integer
    Dim Token_CR_after(30) As String
    Dim Token_CR_IncIntent_after_count As Integer
    Dim Token_CR_IncIntent_after(30) As String
    Dim Token_DecIntent_before_CR_after_count As Integer
    Dim Token_DecIntent_before_CR_after(30) As String
    ''' <summary>
    ''' Folder path without a drive letter, taken from the INI file; SeekNavi puts drive letters in
    ''' front of it.
    ''' </summary>
    Dim KML_FileFolder As String
    ''' <summary>
    ''' Written by WriteFile into the output: the icon file for intermediate folders, and the name
    ''' and icon of the root document.
    ''' </summary>
    Dim POI_FolderIconFile As String
    Dim POI_RootFolderName As String
    Dim POI_RootFolderIcon As String
    ''' <summary>
    ''' Prefix lists from [KEEP2GETHER] and [NOSPLITAFTER], used from index 1 to their counts, with
    ''' room for 200 entries each.
    ''' </summary>
    Dim H_keep2gether(200) As String
    Dim H_keep2gether_count As Integer
    Dim H_NoSplitAfter(200) As String
    Dim H_NoSplitAfter_count As Integer

    Dim H_ExchangeName As ExchangeNameStruct
    ''' <summary>
    ''' True while a job runs; FormClosing refuses to close the window meanwhile.
    ''' </summary>
    Dim Flag_processing As Boolean = False
    ''' <summary>
    ''' Copied from the check boxes by JustDoIt at the start of each job, so toggling a box during a
    ''' run doesn't change these two.
    ''' </summary>
    Dim Flag_RemovePLZOrt As Boolean = False
    Dim Flag_ExtractPhoneNo As Boolean = False
    ''' <summary>
    ''' Runs the re-indenting job synchronously on the UI thread.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        JustDoIt(DoIt_DateiStruct)

    End Sub

    Private Sub Button_POI_struct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_POI_struct.Click
        JustDoIt(DoIt_POIsStruct)
    End Sub

    ''' <summary>
    ''' Only sets the shared flag; the running loop notices it at its next poll, so the job stops a
    ''' little after the answer. The button stays disabled so the request can't be repeated, and
    ''' ActionScreen restores its caption.
    ''' </summary>
    Private Sub Button_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Cancel.Click
        Dim MsgBox_Answer As Integer
        MsgBox_Answer = MsgBox("Wollen Sie wirklich abbrechen?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo)
        If MsgBox_Answer = MsgBoxResult.Yes Then
            Flag_Cancel = True
            Button_Cancel.Enabled = False
            Button_Cancel.Text = "abbrechen..."

        End If
    End Sub

    Private Sub Button_POItxtToKML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_POItxtToKML.Click
        JustDoIt(DoIt_eigenePOIs)
    End Sub
    ''' <summary>
    ''' Configures OpenFileDialog1 for the job, then starts it on OK. The re-indenting and
    ''' text-to-KML jobs run on the UI thread and reset the screen themselves; the folder job
    ''' returns at once, and BckGndWk_OverlayStruct_RunWorkerCompleted later resets the screen and
    ''' Flag_processing.
    ''' </summary>
    Sub JustDoIt(ByVal WhatToDo As Integer)
        Dim CurrDir As String
        ' Discards folders from a previous run; ReadFile sizes the array again before reading.
        ReDim Overlay.i(50000)
        Flag_ExtractPhoneNo = CheckBox_TelNoExtract.Checked
        Flag_RemovePLZOrt = CheckBox_RemovePLZOrt.Checked
        Select Case WhatToDo
            Case DoIt_POIsStruct
                ' The dialog opens in the navigation folder on the first drive from D to Z that
                ' has it, or in its default folder when none does.
                CurrDir = SeekNavi()
                If CurrDir <> "" Then
                    OpenFileDialog1.InitialDirectory = CurrDir
                End If
                OpenFileDialog1.Filter = "KML files (*.kml)|*.kml"
                OpenFileDialog1.Title = "KML Datei mit Overlays, die Strukturiert werden soll"
            Case DoIt_DateiStruct
                OpenFileDialog1.Filter = "KML files (*.kml)|*.kml"
                OpenFileDialog1.Title = "KML Datei, die struklturiert werden soll"
            Case DoIt_eigenePOIs
                OpenFileDialog1.Filter = "TXT files (*.txt)|*.txt"
                OpenFileDialog1.Title = "Text Datei mit POIs im Pocketnavigator.de Syntax für KML Erstellung"
        End Select

        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Reset only when a file was chosen, so a dismissed dialog leaves the flag as it was.
            Flag_Cancel = False
            If WhatToDo = DoIt_DateiStruct Then
                ActionScreen(True)
                Flag_processing = True

                Call LoadAndComputeFile(OpenFileDialog1.FileName)

                ActionScreen(False)
                Flag_processing = False
                MsgBox("Fertig")
            ElseIf WhatToDo = DoIt_POIsStruct Then

                ActionScreen(True)
                Flag_processing = True
                ' The worker takes the chosen path from OpenFileDialog1.FileName itself, so the
                ' dialog must not be reused while it runs.
                BackgroundWorker_OverlayStruct.RunWorkerAsync()
                WhatToDo = 0

            ElseIf WhatToDo = DoIt_eigenePOIs Then

                ActionScreen(True)
                Flag_processing = True
                ' Output goes to a .kml file named after the text file, as KMLfile_from_POItxt
                ' derives it.
                Call KMLfile_from_POItxt(OpenFileDialog1.FileName)
                ActionScreen(False)
                Flag_processing = False
                WhatToDo = 0
            End If
        End If


    End Sub

    ''' <summary>
    ''' Probes the letters D to Z (character codes 68 to 90), with KML_FileFolder appended after the
    ''' colon, and returns the first existing path, or "" when none exists. An exception, such as
    ''' from a drive that isn't ready, counts as not found. Example: with the folder only on F, D
    ''' and E fail and "F:" plus the folder is returned.
    ''' </summary>
    Private Function SeekNavi() As String
        Dim basis As Integer
        Dim FolderFound As Boolean
        Dim DriveFolder As DirectoryInfo
        Dim e As Exception
        Dim Path As String

        FolderFound = False
        basis = Asc("D")

        Do
            Try
                DriveFolder = New DirectoryInfo(Chr(basis) + ":" + KML_FileFolder)
                FolderFound = DriveFolder.Exists
            Catch e
                FolderFound = False
            End Try


            ' Leaving before the increment keeps basis on the letter that was found.
            If FolderFound = True Then Exit Do
            basis = basis + 1
        Loop Until basis > 90

        ' After a full unsuccessful loop basis is 91, so the flag, not basis, decides the result.
        If FolderFound = True Then
            Path = Chr(basis) + ":" + KML_FileFolder
        Else
            Path = ""
        End If

        Return Path

    End Function

    ''' <summary>
    ''' True locks the inputs and enables the progress controls for a job, False reverses that; both
    ''' reset the progress display to zero and "nichts zu tun".
    ''' </summary>
    Private Sub ActionScreen(ByVal state As Boolean)
        ProgressBar1.Enabled = state
        Label_Job.Enabled = state
        Label_Percent.Enabled = state
        Button_POI_struct.Enabled = Not state
        Button_Cancel.Enabled = state
        Button_POItxtToKML.Enabled = Not state
        CheckBox_TelNoExtract.Enabled = Not state
        CheckBox_Semicol_CR.Enabled = Not state
        Label_Percent.Text = "-- %"
        Label_Percent.Update()

        ProgressBar1.Value = 0
        Label_Job.Text = "nichts zu tun"
        Label_Job.Update()
        Button_Cancel.Text = "Abbruch"
    End Sub

    ''' <summary>
    ''' Runs on the worker thread: read, sort, write, then optionally open the report. Each stage
    ''' after reading is skipped once Flag_Cancel or Flag_Exit is set, which ReadFile does when the
    ''' user declines a nested file.
    ''' </summary>
    Private Sub BckGndWk_OverlayStruct_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker_OverlayStruct.DoWork

        Dim Kommando, Kommando_Para As String
        Dim Flag_CMD_ok As Boolean

        Backgroundworker_OverlayStruct.WorkerSupportsCancellation = True

        Call ReadFile(OpenFileDialog1.FileName)

        If Not Flag_Cancel And Not Flag_Exit Then
            Call SortPOIs()
        End If

        If Not Flag_Cancel And Not Flag_Exit Then
            Call WriteFile(OpenFileDialog1.FileName)
        End If

        If Not Flag_Cancel And Not Flag_Exit And CheckBox_ShowTXTfile.Checked Then
            ' WriteFile saves the tree report under the KML name plus ".txt"; ExecCommand opens it
            ' with the shell's Open verb and doesn't wait.
            Kommando = OpenFileDialog1.FileName & ".txt"
            Kommando_Para = ""
            Flag_CMD_ok = ExecCommand(Kommando, Kommando_Para, False)
        End If
        Backgroundworker_OverlayStruct.CancelAsync()

    End Sub


    ''' <summary>
    ''' Runs on the UI thread after DoWork ends; an exception from DoWork arrives in e.Error and is
    ''' shown before any cancel status is considered.
    ''' </summary>
    Private Sub BckGndWk_OverlayStruct_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker_OverlayStruct.RunWorkerCompleted
        ActionScreen(False)
        If Not e.Error Is Nothing Then
            MessageBox.Show(e.Error.Message)
        ElseIf e.Cancelled Or Flag_Cancel Then
            Label_Job.Text = "Abbruch!"
            Label_Job.Refresh()
        Else
            Label_Job.Text = "fertig!"
            Label_Job.Refresh()

        End If
        Flag_processing = False
    End Sub

    ''' <summary>
    ''' Reads the KML one character at a time. Characters from "&lt;" to "&gt;" collect in sb_Tag,
    ''' and each finished tag updates the flags for folder, name, placemark and description. Inside
    ''' a folder, tags and text collect in sb_Content until "&lt;/Folder&gt;" stores them as that
    ''' folder's Content, while the folder's own name goes to GetHierarchie; text outside folders is
    ''' dropped. Optionally, text in square brackets is skipped and numbers after a TEL or PHONE
    ''' label are moved from the description into a telephone element.
    ''' </summary>
    Private Sub ReadFile(ByVal File_Name As String)
        Dim Answer As Integer
        Dim ReadStream As StreamReader
        Dim FileSize As Long
        Dim Flag_InBracket As Boolean = False
        Dim Flag_InDescription As Boolean = False
        Dim Flag_InPlacemark As Boolean = False
        Dim Flag_InANDskipBracket As Boolean = False
        Dim Flag_phoneAsNumber As Boolean = False
        Dim Flag_InTheFolder As Boolean
        Dim Flag_InTheName As Boolean
        Dim OverlayCurrIndex As Long
        Dim POI_LoopIndex As Long
        Dim Pos As Long
        Dim PhonePos As Integer
        Dim ReadString_Einzel As String
        Dim ReadString_Name As String
        Dim ReadString_Tag As String
        Dim Desc_Upper As String
        Dim sb_Content As New StringBuilder
        Dim sb_Tag As New StringBuilder
        Dim sb_PhoneNr As StringBuilder
        Dim sb_Desc As New StringBuilder

        sb_PhoneNr = New StringBuilder
        ' Room for folders 1 to 5000 in this run.
        ReDim Overlay.i(5000)
        Dim PercentPrint As Integer
        Dim Pos_Prev As Integer
        Progress_value = 0.0F
        Progress_Text = "0 %"
        Progress_Job = "Lese KML Datei ein..."
        Call SetProgress()
        Pos_Prev = -1
        ' FileSize is in bytes while Pos counts characters, so the shown percentage is an
        ' estimate.
        FileSize = GetFileSize(File_Name)
        ReadStream = My.Computer.FileSystem.OpenTextFileReader(File_Name)
        sb_PhoneNr.Remove(0, sb_PhoneNr.Length)
        ReadString_Tag = ""
        ReadString_Name = ""
        OverlayCurrIndex = 0
        POI_LoopIndex = 1

        Pos = 0
        POI_LoopIndex = 0
        Do While ReadStream.EndOfStream = False
            ' Progress is published only when the percentage reaches a new multiple of 5. Example:
            ' 5,000 of 100,000 characters gives 5, shown once; 6 to 9 are skipped.
            PercentPrint = Int(Pos / FileSize * 100)
            If PercentPrint > Pos_Prev And (PercentPrint Mod 5) = 0 Then
                Progress_value = PercentPrint
                Progress_Text = "Overlay: " & OverlayCurrIndex & " / POI: " & POI_LoopIndex & " / " & Format(PercentPrint, "00") & " %"
                Call SetProgress()

                Pos_Prev = PercentPrint
            End If

            ReadString_Einzel = ChrW(ReadStream.Read)
            Pos = Pos + 1
            ' A new tag starts; clearing ReadString_Tag keeps the previous tag from being appended
            ' again by the content branch.
            If ReadString_Einzel = "<" Then
                Flag_InBracket = True
                ReadString_Tag = ""
            End If

            If Flag_InBracket Then
                sb_Tag.Append(ReadString_Einzel)
            End If

            ' A captured number ends at a bracket or tag boundary, and the label window restarts
            ' empty.
            If Flag_phoneAsNumber Then
                Select Case ReadString_Einzel
                    Case "[", "]", "<", ">"
                        Flag_phoneAsNumber = False
                        sb_Desc.Remove(0, sb_Desc.Length)
                End Select
            End If

            ' Tags are compared case-insensitively but as whole strings, so a tag carrying
            ' attributes matches none of these cases and is handled as ordinary content.
            If ReadString_Einzel = ">" Then
                Flag_InBracket = False
                ReadString_Tag = sb_Tag.ToString
                sb_Tag.Remove(0, sb_Tag.Length)
                Select Case UCase(ReadString_Tag)
                    Case "<FOLDER>"
                        ' A "<Folder>" while another is still open means a nested file; OK reads
                        ' on anyway, while Cancel closes the stream and sets Flag_Cancel so the
                        ' worker skips sorting and writing.
                        If Flag_InTheFolder Then
                            Answer = MsgBox("KML Datei scheint verschachtelt strukturiert zu sein!" & vbCr & "Nur flache KML Dateien (d.h. ohne Hierarchie) können strukturiert werden!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2)
                            If Answer = MsgBoxResult.Cancel Then
                                Flag_Cancel = True
                                ReadStream.Close()
                                Exit Sub
                            End If
                        End If

                        Flag_InTheFolder = True
                        ' Each folder starts at depth 1 with up to MaxSubIndex levels.
                        OverlayCurrIndex = OverlayCurrIndex + 1
                        ' Level 1 starts empty for GetHierarchie to fill, and each folder gets a
                        ' fresh level array.
                        Overlay.i(OverlayCurrIndex).HBaum.Dept = 1
                        ReDim Overlay.i(OverlayCurrIndex).HBaum.LevelName(MaxSubIndex)
                        Overlay.i(OverlayCurrIndex).HBaum.LevelName(Overlay.i(OverlayCurrIndex).HBaum.Dept) = ""
                        Overlay.i(OverlayCurrIndex).Content = ""
                        Overlay.i(OverlayCurrIndex).POI_count = 0
                        Overlay.i(OverlayCurrIndex).TelNo_count = 0

                    ' The closing tag itself isn't kept, because the folder branch below is
                    ' skipped once Flag_InTheFolder is False. With the semicolon option, each ";"
                    ' in the content becomes "<br>".
                    Case "</FOLDER>"
                        Flag_InTheFolder = False
                        If OverlayCurrIndex > 0 Then

                            Overlay.i(OverlayCurrIndex).Content = Trim(sb_Content.ToString)
                            sb_Content.Remove(0, sb_Content.Length)
                            If CheckBox_Semicol_CR.Checked Then
                                Overlay.i(OverlayCurrIndex).Content = Replace(Overlay.i(OverlayCurrIndex).Content, ";", "<br>")
                            End If
                        End If


                    ' Also fires for placemark names, but only folder names are captured, because
                    ' the capture branch requires Flag_InPlacemark to be False.
                    Case "<NAME>"
                        Flag_InTheName = True
                        ReadString_Name = ""
                    Case "</NAME>"
                        Flag_InTheName = False

                    ' Placemarks met before any folder are counted against index 0.
                    Case "<PLACEMARK>"
                        Flag_InPlacemark = True
                        POI_LoopIndex = POI_LoopIndex + 1
                        Overlay.i(OverlayCurrIndex).POI_count += 1
                    Case "</PLACEMARK>"
                        Flag_InPlacemark = False
                    ' Each description starts with an empty label window and no pending number.
                    Case "<DESCRIPTION>"
                        Flag_InDescription = True
                        sb_Desc.Remove(0, sb_Desc.Length)
                        Overlay.PhoneNo = ""
                    Case "</DESCRIPTION>"
                        Flag_InDescription = False

                End Select
            End If

            ' Only characters inside a folder are processed further; WriteFile writes its own
            ' document header instead of the source's.
            If Flag_InTheFolder Then

                ' A finished number moves from sb_PhoneNr to Overlay.PhoneNo, where the
                ' "</description>" tag picks it up.
                If Not Flag_phoneAsNumber And sb_PhoneNr.Length > 0 Then
                    Overlay.PhoneNo = sb_PhoneNr.ToString
                    sb_PhoneNr.Remove(0, sb_PhoneNr.Length)
                    Overlay.PhoneNo = Trim(Overlay.PhoneNo)
                End If

                ' Capture starts at the ">" of "<name>" and runs through "</name", so
                ' ReadString_Name holds e.g. ">Restaurant Italian</name"; GetHierarchie strips the
                ' ">" and everything from the last "<".
                If Flag_InTheName And Not Flag_InPlacemark Then
                    ReadString_Name = ReadString_Name & ReadString_Einzel
                ElseIf Not Flag_InTheName And Not Flag_InPlacemark And ReadString_Name <> "" Then
                    Call GetHierarchie(ReadString_Name, OverlayCurrIndex)
                    ReadString_Name = ""

                ElseIf Not Flag_InBracket Then

                    ' A finished tag is appended once to the content and then cleared. And binds
                    ' before Or here: inside a placemark every tag is kept, outside one every tag
                    ' except the folder tags and the folder's "</name>".
                    If Not Flag_InBracket And ReadString_Tag <> "" Then
                        If UCase(ReadString_Tag) <> "<FOLDER>" And UCase(ReadString_Tag) <> "</FOLDER>" And UCase(ReadString_Tag) <> "</NAME>" Or Flag_InPlacemark Then
                            sb_Content.Append(ReadString_Tag)
                            ' The extracted number is added right after the description as a
                            ' metadata telephone element and counted for the report.
                            If Flag_ExtractPhoneNo And UCase(ReadString_Tag) = "</DESCRIPTION>" And Overlay.PhoneNo <> "" Then
                                sb_Content.Append("<metadata><telephone>" & Overlay.PhoneNo & "</telephone></metadata>")
                                Overlay.PhoneNo = ""
                                Overlay.i(OverlayCurrIndex).TelNo_count = Overlay.i(OverlayCurrIndex).TelNo_count + 1
                            End If
                            ReadString_Tag = ""
                        End If

                    Else
                        ' With the option on, "[" and "]" and everything between them are dropped
                        ' from any text in the folder.
                        If ReadString_Einzel = "[" And Flag_RemovePLZOrt Then
                            Flag_InANDskipBracket = True
                        ElseIf ReadString_Einzel = "]" And Flag_RemovePLZOrt Then
                            Flag_InANDskipBracket = False
                        Else
                            If Not Flag_InANDskipBracket Or Not Flag_RemovePLZOrt Then
                                ' Number extraction applies only within descriptions; elsewhere
                                ' characters are copied as they are.
                                If Flag_ExtractPhoneNo And Flag_InDescription Then
                                    If Not Flag_phoneAsNumber Then
                                        sb_Content.Append(ReadString_Einzel)
                                    Else
                                        Select Case ReadString_Einzel
                                            ' Digits, space and these separators extend the
                                            ' number; any other character ends it and is kept as
                                            ' ordinary text.
                                            Case "0" To "9", ".", "-", "(", ")", "/", "+", " "
                                                sb_PhoneNr.Append(ReadString_Einzel)

                                            Case Else
                                                sb_Content.Append(ReadString_Einzel)
                                                Flag_phoneAsNumber = False
                                                sb_Desc.Remove(0, sb_Desc.Length)

                                        End Select
                                    End If

                                    ' sb_Desc is a sliding window over the last six description
                                    ' characters, uppercased for matching.
                                    If Not Flag_phoneAsNumber Then
                                        sb_Desc.Append(ReadString_Einzel)

                                        If sb_Desc.Length > 6 Then
                                            sb_Desc.Remove(0, 1)
                                        End If
                                        Desc_Upper = UCase(sb_Desc.ToString)

                                        ' Example: "Tel: 089 123, open" fills the window "TEL: 0";
                                        ' PhonePos is 4, the six window characters are removed
                                        ' from the content, the last one, "0", starts the number,
                                        ' and "89 123" follows until the comma ends it, giving
                                        ' "089 123". "PHONE:" fills the window exactly, so its
                                        ' number starts empty.
                                        If Microsoft.VisualBasic.Left(Desc_Upper, 3) = "TEL" And (Mid(Desc_Upper, 4, 1) = "." Or Mid(Desc_Upper, 4, 1) = ":") Then
                                            PhonePos = 4
                                        ElseIf Microsoft.VisualBasic.Left(Desc_Upper, 5) = "PHONE" And (Mid(Desc_Upper, 6, 1) = "." Or Mid(Desc_Upper, 6, 1) = ":") Then
                                            PhonePos = 6
                                        Else
                                            PhonePos = 0
                                        End If

                                        If PhonePos > 0 And sb_Desc.Length = 6 Then
                                            ' Only a full window: its six characters are the last
                                            ' six appended to sb_Content, so the label is cut out of
                                            ' the kept text.
                                            sb_Content.Remove(sb_Content.Length - sb_Desc.Length, 6)
                                            Flag_phoneAsNumber = True
                                            ' Clears any earlier number before the new one starts.
                                            sb_PhoneNr.Remove(0, sb_PhoneNr.Length)
                                            If PhonePos < 6 Then
                                                sb_PhoneNr.Append(Microsoft.VisualBasic.Right(Desc_Upper, Len(Desc_Upper) - PhonePos - 1))
                                            End If

                                        End If

                                    End If

                                Else
                                    sb_Content.Append(ReadString_Einzel)
                                End If
                            End If
                        End If
                    End If

                End If
            End If

            ' Cancel stops reading; the stream is still closed below and the later stages are
            ' skipped.
            If Flag_Cancel Then
                Exit Do
            End If
        Loop

        Progress_value = 0.0F
        Progress_Text = "0 %"
        Progress_Job = "nichts zu tun"
        Call SetProgress()

        ' Number of folders read; SortPOIs and WriteFile work on indices 1 to this.
        OverlayMaxIndex = OverlayCurrIndex

        ReadStream.Close()

    End Sub
    ''' <summary>
    ''' Turns one folder name into levels in Overlay.i(OverlayIndex).HBaum: tag remnants are
    ''' stripped, exchange names applied, FullName recorded, a new-hierarchy mapping applied, and
    ''' then the name is split. Expects Dept 1 and an empty level 1, as ReadFile sets them at
    ''' "&lt;Folder&gt;".
    ''' </summary>
    Private Sub GetHierarchie(ByVal ReadName As String, ByVal OverlayIndex As Long)
        If Microsoft.VisualBasic.Left(ReadName, 1) = ">" Then
            ReadName = Microsoft.VisualBasic.Right(ReadName, Microsoft.VisualBasic.Len(ReadName) - 1)
        End If
        If InStrRev(ReadName, "<") > 0 Then
            ReadName = Microsoft.VisualBasic.Left(ReadName, InStrRev(ReadName, "<") - 1)

        End If

        Dim k2g_no As Integer
        Dim FirstChar As String
        Dim HL_Counter, HL_EntryCounter As Integer
        Dim Flag_Found_Keep2Gether, Flag_Found_NewHierarchy As Boolean
        Dim NoSplitAfter_no As Integer
        Dim ReadNameLen As Integer

        ' Compared case-insensitively against every entry; later entries see the already exchanged
        ' name, so a later match replaces an earlier one.
        If H_ExchangeName.count > 0 Then
            For HL_Counter = 1 To H_ExchangeName.count
                If UCase(ReadName) = UCase(H_ExchangeName.Name(HL_Counter).OrigName) Then
                    ReadName = H_ExchangeName.Name(HL_Counter).ExchangeName
                End If
            Next
        End If

        Overlay.i(OverlayIndex).HBaum.FullName = ReadName

        Flag_Found_NewHierarchy = False
        ' The first matching entry wins. Example: NewOrder "Food" with entry "Restaurant Italian"
        ' and root "Restaurant" turns that name into "Food Italian": the root and one separator
        ' character are cut from the entry and NewOrder is put in front.
        For HL_Counter = 1 To NewOrders.count
            For HL_EntryCounter = 1 To NewOrders.List(HL_Counter).count

                If UCase(ReadName) = UCase(NewOrders.List(HL_Counter).Overlay(HL_EntryCounter)) Then
                    ReadName = NewOrders.List(HL_Counter).NewOrder & " " & Microsoft.VisualBasic.Right(NewOrders.List(HL_Counter).Overlay(HL_EntryCounter), Microsoft.VisualBasic.Len(NewOrders.List(HL_Counter).Overlay(HL_EntryCounter)) - Microsoft.VisualBasic.Len(NewOrders.List(HL_Counter).OverlayRoot(HL_EntryCounter)) - 1)
                    Flag_Found_NewHierarchy = True
                End If
                If Flag_Found_NewHierarchy Then Exit For
            Next
            If Flag_Found_NewHierarchy Then Exit For
        Next

        ' NoSplitAfter_no is the length of the first matching prefix, or 0; the split loop keeps
        ' everything after that many characters as a single last level.
        NoSplitAfter_no = 0
        For HL_Counter = 1 To H_NoSplitAfter_count
            If UCase(Microsoft.VisualBasic.Left(ReadName, Microsoft.VisualBasic.Len(H_NoSplitAfter(HL_Counter)))) = UCase(H_NoSplitAfter(HL_Counter)) Then
                NoSplitAfter_no = Microsoft.VisualBasic.Len(H_NoSplitAfter(HL_Counter))

                Exit For
            End If
        Next

        ' Checked once at the start, so a name beginning with a keep-together prefix puts it on
        ' level 1 without raising Dept.
        Call Keep2Gether_Find(ReadName, k2g_no, Flag_Found_Keep2Gether)

        ReadNameLen = Microsoft.VisualBasic.Len(ReadName)

        ' Splits at spaces, one level per word. Example: "Restaurant Italian Pizza" gives Dept 3
        ' with "Restaurant", "Italian" and "Pizza". A keep-together prefix becomes one level, the
        ' first one when the name starts with it.
        Do While Microsoft.VisualBasic.Len(ReadName) > 0

            FirstChar = Microsoft.VisualBasic.Left(ReadName, 1)

            ' A space, or a keep-together match at the current position, closes the current word.
            If FirstChar = " " Or Flag_Found_Keep2Gether Then
                ReadName = Microsoft.VisualBasic.LTrim(ReadName)

                FirstChar = Microsoft.VisualBasic.Left(ReadName, 1)
                If Not Flag_Found_Keep2Gether Then
                    Call Keep2Gether_Find(ReadName, k2g_no, Flag_Found_Keep2Gether)
                End If

                If Flag_Found_Keep2Gether Then
                    ' Dept rises only when the current level already has text, so a prefix at the
                    ' very start fills the empty level 1. The prefix is copied from the name
                    ' itself, keeping its case.
                    If Overlay.i(OverlayIndex).HBaum.LevelName(Overlay.i(OverlayIndex).HBaum.Dept) <> "" Then Overlay.i(OverlayIndex).HBaum.Dept = Overlay.i(OverlayIndex).HBaum.Dept + 1
                    Overlay.i(OverlayIndex).HBaum.LevelName(Overlay.i(OverlayIndex).HBaum.Dept) = Overlay.i(OverlayIndex).HBaum.LevelName(Overlay.i(OverlayIndex).HBaum.Dept) & Microsoft.VisualBasic.Left(ReadName, Microsoft.VisualBasic.Len(H_keep2gether(k2g_no)))
                    ReadName = Microsoft.VisualBasic.Right(ReadName, Microsoft.VisualBasic.Len(ReadName) - Microsoft.VisualBasic.Len(H_keep2gether(k2g_no)))
                Else
                    Overlay.i(OverlayIndex).HBaum.Dept = Overlay.i(OverlayIndex).HBaum.Dept + 1

                    ' Example with prefix "Shopping Mall" (13 characters) and name "Shopping Mall
                    ' North Side": at the first space 8 characters are consumed, so "Mall" starts
                    ' level 2; at the next, 14 are consumed, so level 3 becomes "North Side" and
                    ' splitting stops.
                    If (ReadNameLen - Microsoft.VisualBasic.Len(ReadName)) >= NoSplitAfter_no And NoSplitAfter_no > 0 Then
                        Overlay.i(OverlayIndex).HBaum.LevelName(Overlay.i(OverlayIndex).HBaum.Dept) = ReadName
                        Exit Do
                    End If

                    Overlay.i(OverlayIndex).HBaum.LevelName(Overlay.i(OverlayIndex).HBaum.Dept) = ""
                End If


            End If

            ' Characters move one at a time into the current level; after a prefix this is skipped
            ' because the prefix was already moved whole.
            If Not Flag_Found_Keep2Gether Then
                Overlay.i(OverlayIndex).HBaum.LevelName(Overlay.i(OverlayIndex).HBaum.Dept) = Overlay.i(OverlayIndex).HBaum.LevelName(Overlay.i(OverlayIndex).HBaum.Dept) & FirstChar
                ReadName = Microsoft.VisualBasic.Right(ReadName, Microsoft.VisualBasic.Len(ReadName) - 1)
            End If

            ' A prefix counts only at the position where it was found; later words are checked
            ' again after each space.
            Flag_Found_Keep2Gether = False

        Loop

    End Sub
    ''' <summary>
    ''' Case-insensitive prefix test of ReadName against the keep-together list in order; the first
    ''' match sets the flag and leaves its index in k2g_no. Without a match k2g_no ends one past the
    ''' count, so only the flag is meaningful. Entries are never empty, since LoadHierarchy skips
    ''' empty lines.
    ''' </summary>
    Private Sub Keep2Gether_Find(ByVal ReadName As String, ByRef k2g_no As Integer, ByRef Flag_Found_Keep2Gether As Boolean)
        Flag_Found_Keep2Gether = False
        For k2g_no = 1 To H_keep2gether_count
            If UCase(Microsoft.VisualBasic.Left(ReadName, Microsoft.VisualBasic.Len(H_keep2gether(k2g_no)))) = UCase(H_keep2gether(k2g_no)) Then
                Flag_Found_Keep2Gether = True
                Exit For
            End If

        Next


    End Sub
    Private Sub LookUpTable()
    End Sub
    ''' <summary>
    ''' Sorts level by level: for each depth Z from 1 to MaxSubIndex, every folder reaching Z is
    ''' swapped with any later folder that reaches Z, shares its level names 1 to Z-1
    ''' (SubIndicesEqual) and has a smaller uppercased name at level Z. After the depth-1 pass
    ''' folders are ordered by level 1; each later pass orders only within groups already equal
    ''' above, and folders shallower than Z keep their place. Work grows with the square of the
    ''' folder count times MaxSubIndex.
    ''' </summary>
    Sub SortPOIs()
        Dim YLoopIndex, OverlayIndex As Long
        Dim ZLoopIndex As Integer
        Dim Overlay_Exchange As Overlay_Struct
        Dim PercentPrint As Integer
        Dim Pos_Prev As Integer
        Progress_value = 0.0F
        Progress_Text = "0 %"
        Progress_Job = "Sortiere POIs..."
        Call SetProgress()


        Pos_Prev = -1
        YLoopIndex = 0
        For ZLoopIndex = 1 To MaxSubIndex
            For OverlayIndex = 1 To OverlayMaxIndex

                YLoopIndex = YLoopIndex + 1
                ' Example: 200 folders give 2,000 steps, so the display moves every 100 steps; the
                ' text shows one decimal through Int(…*1000)/10.
                PercentPrint = Int(YLoopIndex / (OverlayMaxIndex * MaxSubIndex) * 100)
                If PercentPrint > Pos_Prev And (PercentPrint Mod 5) = 0 Then
                    Progress_value = PercentPrint
                    Progress_Text = "Hierarchietiefe: " & ZLoopIndex & " / " & Format(Int(YLoopIndex / (OverlayMaxIndex * MaxSubIndex) * 1000) / 10, "00.0") & " %"
                    Call SetProgress()
                    Pos_Prev = PercentPrint
                End If

                If Overlay.i(OverlayIndex).HBaum.Dept >= ZLoopIndex Then
                    For OverlayCurrIndex = OverlayIndex To OverlayMaxIndex
                        ' Checked inside the inner loop so a cancel also interrupts a long scan.
                        If Flag_Cancel Then
                            Exit For
                        End If

                        If Overlay.i(OverlayCurrIndex).HBaum.Dept >= ZLoopIndex Then
                            ' Both names are uppercased before comparing, so letter case doesn't
                            ' affect the order at this level.
                            If UCase(Overlay.i(OverlayCurrIndex).HBaum.LevelName(ZLoopIndex)) < UCase(Overlay.i(OverlayIndex).HBaum.LevelName(ZLoopIndex)) And SubIndicesEqual(Overlay.i(OverlayIndex).HBaum, Overlay.i(OverlayCurrIndex).HBaum, ZLoopIndex - 1) Then
                                Overlay_Exchange = Overlay.i(OverlayIndex)
                                Overlay.i(OverlayIndex) = Overlay.i(OverlayCurrIndex)
                                Overlay.i(OverlayCurrIndex) = Overlay_Exchange
                            End If
                        End If
                    Next
                End If
                If Flag_Cancel Then
                    Exit For
                End If

            Next
            If Flag_Cancel Then
                Exit For
            End If
        Next

        Progress_value = 0.0F
        Progress_Text = "0 %"
        Progress_Job = "nichts zu tun"
        Call SetProgress()

    End Sub

    ''' <summary>
    ''' True when Tiefe is 0 or less; otherwise only when both trees have at least Tiefe levels and
    ''' levels 1 to Tiefe are equal, compared case-sensitively.
    ''' </summary>
    Function SubIndicesEqual(ByVal OL1 As Overlay_HBaum_Struct, ByVal OL2 As Overlay_HBaum_Struct, ByVal Tiefe As Integer) As Boolean
        Dim i As Integer
        SubIndicesEqual = True

        For i = 1 To Tiefe
            If OL1.Dept < Tiefe Or OL2.Dept < Tiefe Or OL1.LevelName(i) <> OL2.LevelName(i) Then
                SubIndicesEqual = False
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Renames the source to ".original", then writes the new KML and the ".txt" tree report.
    ''' ActualDept is the number of open folders and ThisHBaum_Struct the tree of the folder written
    ''' last. Each pass does one step: close a folder when the next tree leaves the current branch,
    ''' open one when it goes deeper, or write its content and move on, so the index advances only
    ''' on writes. On cancel the original is put back and the report deleted.
    ''' </summary>
    Private Sub WriteFile(ByVal File_Name As String)
        Dim WriteFileStream As StreamWriter
        Dim FileTxtStream As StreamWriter
        Dim OverlayCurrIndex As Long
        Dim Flag_InBranch As Boolean
        Dim Flag_downPath As Boolean
        Dim Flag_uppPath As Boolean
        Dim Flag_NewBranch As Boolean
        Dim PercentPrint As Integer
        Dim Pos_Prev As Integer
        Dim Flag_already_written As Boolean
        Dim Flag_SameBranch As Boolean
        Dim ActualDept As Integer
        Dim ThisHBaum_Struct As Overlay_HBaum_Struct
        Dim Zweig As String
        Dim TxtLine As String
        Dim NewHeader As String

        TxtLine = ""
        ' The header carries the root name and icon from the INI file; the folders follow inside
        ' the Document element.
        NewHeader = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<kml xmlns=""http://earth.google.com/kml/2.0""><Document><name>" & POI_RootFolderName & "</name><metadata><igoicon><filename>" & POI_RootFolderIcon & "</filename></igoicon></metadata>"
        Progress_value = 0.0F
        Progress_Text = "0 %"
        Progress_Job = "speichere KML-Datei..."
        Call SetProgress()

        ' File.Move fails when the target exists, so an older backup is deleted first; Delete does
        ' nothing when there is none.
        File.Delete(File_Name & ".original")
        File.Move(File_Name, File_Name & ".original")
        WriteFileStream = My.Computer.FileSystem.OpenTextFileWriter(File_Name, False)
        FileTxtStream = My.Computer.FileSystem.OpenTextFileWriter(File_Name & ".txt", False)

        WriteFileStream.Write(NewHeader)

        Flag_downPath = True
        Flag_NewBranch = False
        Flag_uppPath = False
        Flag_InBranch = False
        Pos_Prev = -1
        ActualDept = 0
        OverlayCurrIndex = 1
        ' One pass beyond the last folder closes the folders still open.
        Do While OverlayCurrIndex <= OverlayMaxIndex + 1
            PercentPrint = Int(OverlayCurrIndex / (OverlayMaxIndex + 1) * 100)
            If PercentPrint > Pos_Prev And (PercentPrint Mod 5) = 0 Then
                Progress_value = PercentPrint
                Progress_Text = "Overlay: " & OverlayCurrIndex & " / " & Format(PercentPrint, "00") & " %"
                Call SetProgress()
                Pos_Prev = PercentPrint
            End If

            ' For the first folder there is no previous tree, so only depth decides: folders are
            ' opened until ActualDept reaches its Dept.
            If OverlayCurrIndex = 1 Then
                If ActualDept >= Overlay.i(OverlayCurrIndex).HBaum.Dept Then
                    Flag_downPath = False
                    Flag_NewBranch = False
                Else
                    Flag_downPath = True
                    Flag_NewBranch = False
                End If
            ElseIf (OverlayCurrIndex > 1) And (OverlayCurrIndex < OverlayMaxIndex + 1) Then
                ' Same branch means the folder has at least ActualDept levels and levels 1 to
                ' ActualDept equal those of the previous one. Example: after "Food/Italian", a
                ' folder "Food/Asian" differs at level 2, so one folder is closed; then at
                ' ActualDept 1 the branch matches and "Asian" is opened.
                Flag_SameBranch = True
                For i = 1 To ActualDept
                    If i > Overlay.i(OverlayCurrIndex).HBaum.Dept Then
                        Flag_SameBranch = False
                        Exit For
                    ElseIf Overlay.i(OverlayCurrIndex).HBaum.LevelName(i) <> ThisHBaum_Struct.LevelName(i) Then
                        Flag_SameBranch = False
                        Exit For
                    End If
                Next
                ' Flag_uppPath stays set while descending, so freshly opened levels aren't
                ' compared against the previous tree and closed again; writing content clears it.
                If Not Flag_SameBranch And Not Flag_uppPath Then
                    Flag_downPath = False
                    Flag_NewBranch = True
                ElseIf Overlay.i(OverlayCurrIndex).HBaum.Dept > ActualDept Then
                    Flag_downPath = True
                    Flag_NewBranch = False
                    Flag_uppPath = True

                End If

            Else
                ' Beyond the end each pass closes one folder; once the depth-1 folder is being
                ' closed, the index steps past the loop bound.
                Flag_downPath = False
                Flag_NewBranch = True
                If Flag_InBranch = False Then
                    WriteFileStream.Write(Overlay.i(OverlayCurrIndex).Content)
                    ThisHBaum_Struct = Overlay.i(OverlayCurrIndex).HBaum
                End If
                Flag_InBranch = True
                If ActualDept = 1 Then OverlayCurrIndex = OverlayCurrIndex + 1
            End If

            ' Opens the next level of the current folder's tree; intermediate levels get the
            ' folder icon from the INI file.
            If Flag_downPath Then
                ActualDept = ActualDept + 1
                WriteFileStream.Write("<Folder>")
                WriteFileStream.Write("<name>")
                WriteFileStream.Write(Overlay.i(OverlayCurrIndex).HBaum.LevelName(ActualDept))
                WriteFileStream.Write("</name>")
                If ActualDept < Overlay.i(OverlayCurrIndex).HBaum.Dept Then
                    WriteFileStream.Write("<metadata><igoicon><filename>" & POI_FolderIconFile & "</filename></igoicon></metadata>")
                End If
                ' Report lines indent by "|  " per level above; TxtLine holds that indent padded
                ' so that a following "+ " entry ends at column 55.
                Zweig = StringDup(ActualDept - 1, "|  ") & Overlay.i(OverlayCurrIndex).HBaum.LevelName(ActualDept)
                TxtLine = StringDup(ActualDept - 1, "|  ")
                TxtLine = TxtLine & Microsoft.VisualBasic.Strings.StrDup(55 - Microsoft.VisualBasic.Len(TxtLine) - 2, " ")
                If ActualDept = Overlay.i(OverlayCurrIndex).HBaum.Dept Then
                    ' The report pads names to column 55. Indentation plus level name longer than
                    ' that get no padding. Example at depth 3: "|  |  Pizza", padded, then
                    ' "   (12 POIs, 3TelNrn.)".
                    Zweig = Zweig & Microsoft.VisualBasic.Strings.StrDup(Math.Max(0, 55 - Microsoft.VisualBasic.Len(Zweig)), " ")
                    Zweig = Zweig & Overlay.i(OverlayCurrIndex).HBaum.FullName
                    Zweig = Zweig & "   (" & Overlay.i(OverlayCurrIndex).POI_count & " POIs"
                    If Overlay.i(OverlayCurrIndex).TelNo_count > 0 Then
                        Zweig = Zweig & ", " & Overlay.i(OverlayCurrIndex).TelNo_count & "TelNrn."
                    End If
                    Zweig = Zweig & ")"
                    ' Marks this folder's report line as written, so the content step below
                    ' doesn't add a second one.
                    Flag_already_written = True
                End If
                FileTxtStream.WriteLine(Zweig)

            ElseIf Flag_NewBranch Then
                ' Closing never lets the depth fall below zero.
                ActualDept = ActualDept - 1
                If ActualDept < 0 Then ActualDept = 0
                WriteFileStream.Write("</Folder>")
            End If
            ' An opening or closing step leaves the index unchanged, so the same folder is
            ' examined again on the next pass.
            If Flag_downPath Or Flag_NewBranch Then
                Flag_downPath = False
                Flag_NewBranch = False
            Else
                ' Content is written at full depth; a folder whose path an earlier one already
                ' opened is reported as a "+" line under it.
                WriteFileStream.Write(Overlay.i(OverlayCurrIndex).Content)
                If ActualDept = Overlay.i(OverlayCurrIndex).HBaum.Dept And Not Flag_already_written Then
                    Zweig = TxtLine & "+ " & Overlay.i(OverlayCurrIndex).HBaum.FullName
                    Zweig = Zweig & "   (" & Overlay.i(OverlayCurrIndex).POI_count & " POIs"
                    If Overlay.i(OverlayCurrIndex).TelNo_count > 0 Then
                        Zweig = Zweig & ", " & Overlay.i(OverlayCurrIndex).TelNo_count & "TelNrn."
                    End If
                    Zweig = Zweig & ")"
                    FileTxtStream.WriteLine(Zweig)
                End If
                Flag_already_written = False
                ThisHBaum_Struct = Overlay.i(OverlayCurrIndex).HBaum
                Flag_uppPath = False
                OverlayCurrIndex = OverlayCurrIndex + 1
            End If


            If Flag_Cancel Then
                Exit Do
            End If
        Loop
        WriteFileStream.Write("</Document></kml>")

        WriteFileStream.Close()
        FileTxtStream.Close()
        ' On cancel the partial output is replaced by the original and the report removed.
        If Flag_Cancel Then
            File.Delete(File_Name)
            File.Move(File_Name & ".original", File_Name)
            File.Delete(File_Name & ".txt")

        End If

        Progress_value = 0.0F
        Progress_Text = "0 %"
        Progress_Job = "nichts zu tun"
        Call SetProgress()

    End Sub

    ''' <summary>
    ''' Re-indents a KML into File_Name &amp; "_structured.kml". Text outside tags is copied
    ''' unchanged; each tag is buffered and looked up in the four tables from DefTokens, and the
    ''' first matching table decides line breaks (carriage return only) and indentation of three
    ''' spaces per level. Flag_stop records that the last output ended with a break, so the next
    ''' listed tag doesn't add another. Example: "&lt;Folder&gt;&lt;name&gt;A&lt;/name&gt;" at level
    ''' 0 gives a break, "&lt;Folder&gt;" and a break, then "&lt;name&gt;" indented by three spaces,
    ''' "A", "&lt;/name&gt;" and a break.
    ''' </summary>
    Private Sub LoadAndComputeFile(ByVal File_Name As String)
        Dim ReadFileStream As StreamReader
        Dim WriteFileStream As StreamWriter
        Dim Flag_in_Brackets, Flag_stop As Boolean
        Dim TokenNo As Integer
        Dim CheckToken(10) As String
        Dim already_written As Boolean
        Dim insert_counter As Integer
        Dim last_insert_counter As Integer
        Dim Char_in As String

        ReadFileStream = My.Computer.FileSystem.OpenTextFileReader(File_Name)
        ' Opened anew, so an existing output file is replaced, not extended.
        WriteFileStream = My.Computer.FileSystem.OpenTextFileWriter(File_Name & "_structured.kml", False)


        Flag_in_Brackets = False
        insert_counter = 0
        last_insert_counter = 0
        Dim ReadString As String = ""
        TokenNo = 0

        Do While ReadFileStream.EndOfStream = False
            Char_in = ChrW(ReadFileStream.Read)
            If Char_in = "<" Then
                Flag_in_Brackets = True
                ReadString = ""
            End If
            If Flag_in_Brackets Then
                ReadString = ReadString & Char_in
            Else
                WriteFileStream.Write(Char_in)
            End If

            If Char_in = ">" Then
                Flag_in_Brackets = False

                ' Each tag goes into at most one table, since a match sets already_written and the
                ' later tables are skipped.
                already_written = False

                For i = 1 To Token_CRCR_after_count
                    If UCase(ReadString) = UCase(Token_CRCR_after(i)) Then
                        already_written = True
                        ' Closing tags lower the level first, never below zero, so they line up
                        ' with their opening tag.
                        If insert_counter > 0 Then
                            insert_counter = insert_counter - 1
                        End If
                        last_insert_counter = insert_counter
                        If Not Flag_stop Then WriteFileStream.Write(Chr(13))
                        WriteFileStream.Write(StrDup(insert_counter * 3, " "))
                        WriteFileStream.Write(ReadString)
                        WriteFileStream.Write(Chr(13) & Chr(13))
                        Flag_stop = True
                    End If
                Next

                If Not already_written Then
                    For i = 1 To Token_CR_IncIntent_after_count
                        If UCase(ReadString) = UCase(Token_CR_IncIntent_after(i)) Then
                            already_written = True
                            ' The tag itself is written at the old level; what follows it is one
                            ' level deeper.
                            insert_counter = insert_counter + 1
                            If Not Flag_stop Then WriteFileStream.Write(Chr(13))
                            WriteFileStream.Write(StrDup(last_insert_counter * 3, " "))
                            WriteFileStream.Write(ReadString)
                            WriteFileStream.Write(Chr(13))
                            Flag_stop = True
                            last_insert_counter = insert_counter
                        End If
                    Next
                End If
                If Not already_written Then
                    For i = 1 To Token_CR_after_count
                        If UCase(ReadString) = UCase(Token_CR_after(i)) Then
                            already_written = True

                            ' Written without indentation, since it follows the text of its
                            ' element on the same line.
                            WriteFileStream.Write(ReadString)
                            WriteFileStream.Write(Chr(13))
                            Flag_stop = True
                            last_insert_counter = insert_counter
                        End If
                    Next
                End If
                If Not already_written Then
                    For i = 1 To Token_DecIntent_before_CR_after_count
                        If UCase(ReadString) = UCase(Token_DecIntent_before_CR_after(i)) Then
                            already_written = True
                            If insert_counter > 0 Then
                                insert_counter = insert_counter - 1
                            End If
                            last_insert_counter = insert_counter
                            If Not Flag_stop Then WriteFileStream.Write(Chr(13))
                            WriteFileStream.Write(StrDup(insert_counter * 3, " "))
                            WriteFileStream.Write(ReadString)
                            WriteFileStream.Write(Chr(13))
                            Flag_stop = True
                        End If
                    Next
                End If
                If Not already_written Then
                    ' Only the first unlisted tag after a break gets the indent; resetting
                    ' last_insert_counter keeps further tags on that line unindented.
                    WriteFileStream.Write(StrDup(last_insert_counter * 3, " "))
                    last_insert_counter = 0
                    WriteFileStream.Write(ReadString)
                    Flag_stop = False
                End If

            End If

        Loop

        ReadFileStream.Close()
        WriteFileStream.Close()

    End Sub

    ''' <summary>
    ''' Builds a KML from a POI text file, written to the current directory under the input's base
    ''' name with ".kml". Lines are trimmed; empty lines and lines starting with ";" are skipped.
    ''' "ICON: name | file" lines register a folder icon and all other lines are POIs; a new folder
    ''' starts whenever the name in parentheses differs from the previous POI's, so only consecutive
    ''' POIs share a folder.
    ''' </summary>
    Private Sub KMLfile_from_POItxt(ByVal File_Name As String)
        Dim ReadTxtStream As StreamReader
        Dim WriteKMLStream As StreamWriter
        Dim P_Lon, P_Lat, P_Name As String
        Dim P_Link, P_KMLIcon As String
        Dim Pos As Integer
        Dim WriteLine As String
        Dim LastFolderName As String
        Dim KML_OverlayIcon_Name As String
        Dim OverlayIndex As Integer


        ReadTxtStream = My.Computer.FileSystem.OpenTextFileReader(File_Name)
        ' Strips the extension, then the directory, so the output path is relative.
        File_Name = Microsoft.VisualBasic.Left(File_Name, InStrRev(File_Name, ".") - 1)
        File_Name = Microsoft.VisualBasic.Right(File_Name, Len(File_Name) - InStrRev(File_Name, "\"))
        WriteKMLStream = My.Computer.FileSystem.OpenTextFileWriter(File_Name & ".kml", False)

        WriteKMLStream.Write("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<kml xmlns=""http://earth.google.com/kml/2.0"">")

        WriteKMLStream.Write("<Document><name>")
        WriteKMLStream.Write(File_Name)
        WriteKMLStream.Write("</name>")

        ' Marker for "no folder opened yet", so the first POI doesn't write a closing tag.
        LastFolderName = "|||***"
        OverlayIndex = 0
        Try
            Do While ReadTxtStream.EndOfStream = False
                WriteLine = ReadTxtStream.ReadLine
                WriteLine = Trim(WriteLine)

                If Len(WriteLine) > 0 Then
                    If Microsoft.VisualBasic.Left(WriteLine, 1) <> ";" Then

                        If UCase(Microsoft.VisualBasic.Left(WriteLine, 5)) = "ICON:" Then
                            OverlayIndex += 1
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Microsoft.VisualBasic.Len(WriteLine) - 5)
                            WriteLine = LTrim(WriteLine)
                            ' Text before the first "|" is the folder name, text after it the icon
                            ' file.
                            Pos = InStr(1, WriteLine, "|")
                            OverlayFileName_o(OverlayIndex) = Microsoft.VisualBasic.Left(WriteLine, Pos - 1)
                            OverlayFileName_o(OverlayIndex) = RTrim(OverlayFileName_o(OverlayIndex))
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Microsoft.VisualBasic.Len(WriteLine) - Pos)
                            WriteLine = Trim(WriteLine)
                            OverlayFileName_f(OverlayIndex) = WriteLine


                        Else
                            ' Example line "11.57,48.13, [info] (Food) Pizza Roma [more]":
                            ' everything before the second comma gives P_Lon "11.57,48.13,0", the
                            ' first brackets give P_Lat "info", the parentheses P_KMLIcon "Food",
                            ' the text up to the next "[" P_Name "Pizza Roma", and the last
                            ' brackets P_Link "more".
                            Pos = InStr(1, WriteLine, ",")
                            Pos = InStr(Pos + 1, WriteLine, ",")
                            P_Lon = Microsoft.VisualBasic.Left(WriteLine, Pos - 1) & ",0"
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Len(WriteLine) - Pos)
                            Pos = InStr(1, WriteLine, "[") 'Klammerauf pos
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Len(WriteLine) - Pos)

                            Pos = InStr(1, WriteLine, "]")
                            P_Lat = Microsoft.VisualBasic.Left(WriteLine, Pos - 1)
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Len(WriteLine) - Pos)

                            Pos = InStr(1, WriteLine, "(") 'Klammerauf pos
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Len(WriteLine) - Pos)
                            Pos = InStr(1, WriteLine, ")")
                            P_KMLIcon = Microsoft.VisualBasic.Left(WriteLine, Pos - 1)

                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Len(WriteLine) - Pos)

                            Pos = InStr(1, WriteLine, "[") 'Klammerauf pos
                            P_Name = Microsoft.VisualBasic.Left(WriteLine, Pos - 1)
                            P_Name = Trim(P_Name)
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Len(WriteLine) - Pos)
                            Pos = InStr(1, WriteLine, "]")
                            P_Link = Microsoft.VisualBasic.Left(WriteLine, Pos - 1)
                            WriteLine = Microsoft.VisualBasic.Right(WriteLine, Len(WriteLine) - Pos)


                            ' Folder changes are detected by exact comparison of the names only.
                            If P_KMLIcon = LastFolderName Then
                            Else
                                If LastFolderName = "|||***" Then
                                Else
                                    WriteKMLStream.Write("</Folder>")
                                End If
                                WriteKMLStream.Write("<Folder><name>")
                                WriteKMLStream.Write(P_KMLIcon)
                                WriteKMLStream.Write("</name><metadata><igoicon><filename>")
                                ' Only ICON: lines read so far are searched, so they must come
                                ' before the POIs that use them; without a match the filename
                                ' element stays empty.
                                KML_OverlayIcon_Name = KML_Overlay_filename_search(P_KMLIcon, OverlayIndex)
                                WriteKMLStream.Write(KML_OverlayIcon_Name)
                                WriteKMLStream.Write("</filename></igoicon></metadata>")

                            End If
                            WriteKMLStream.Write("<Placemark><name>")
                            WriteKMLStream.Write(P_Name)
                            WriteKMLStream.Write("</name><description>")
                            ' Description format: "[P_Link] P_Name [P_Lat]".
                            WriteKMLStream.Write("[" & P_Link & "] " & P_Name & " [" & P_Lat & "]")
                            WriteKMLStream.Write("</description><Point><coordinates>")
                            WriteKMLStream.Write(P_Lon)
                            WriteKMLStream.Write("</coordinates></Point></Placemark>")

                            LastFolderName = P_KMLIcon

                        End If

                    End If
                End If
            Loop

            WriteKMLStream.Write("</Folder></Document></kml>")
        Catch ex As Exception
            ' A line without one of the expected delimiters ends the run here.
            Call MsgBox("Fehler: " & ex.Message, MsgBoxStyle.Critical)
        End Try

        ReadTxtStream.Close()
        WriteKMLStream.Close()
    End Sub

    ''' <summary>
    ''' Case-insensitive search of entries 1 to MaxIndex; the first match wins, and "" is returned
    ''' when none matches.
    ''' </summary>
    Private Function KML_Overlay_filename_search(ByVal OverlayName As String, ByVal MaxIndex As Integer) As String
        Dim i As Integer

        KML_Overlay_filename_search = ""

        For i = 1 To MaxIndex
            If UCase(OverlayName) = UCase(OverlayFileName_o(i)) Then
                KML_Overlay_filename_search = OverlayFileName_f(i)
                Exit For
            End If
        Next

    End Function


    ''' <summary>
    ''' Tag tables for LoadAndComputeFile, matched case-insensitively; each count limits how many
    ''' entries are read.
    ''' </summary>
    Private Sub DefTokens()
        Token_CRCR_after_count = 1
        Token_CRCR_after(1) = "</Folder>"

        Token_CR_IncIntent_after_count = 4
        Token_CR_IncIntent_after(1) = "<Document>"
        Token_CR_IncIntent_after(2) = "<metadata>"
        Token_CR_IncIntent_after(3) = "<Folder>"
        Token_CR_IncIntent_after(4) = "<Placemark>"
        Token_CR_IncIntent_after(5) = "<>"
        Token_CR_IncIntent_after(6) = "<>"
        Token_CR_IncIntent_after(7) = "<>"

        Token_CR_after_count = 3
        Token_CR_after(1) = "</name>"
        Token_CR_after(2) = "</description>"
        Token_CR_after(3) = "</Point>"
        Token_CR_after(5) = "</>"
        Token_CR_after(6) = "</>"
        Token_CR_after(7) = "</>"
        Token_CR_after(8) = "</>"
        Token_CR_after(9) = "</>"

        Token_DecIntent_before_CR_after_count = 3
        Token_DecIntent_before_CR_after(1) = "</Document>"
        Token_DecIntent_before_CR_after(2) = "</metadata>"
        Token_DecIntent_before_CR_after(3) = "</Placemark>"
        Token_DecIntent_before_CR_after(4) = "</>"
        Token_DecIntent_before_CR_after(5) = "</>"
        Token_DecIntent_before_CR_after(6) = "</>"
        Token_DecIntent_before_CR_after(7) = "</>"
        Token_DecIntent_before_CR_after(8) = "</>"
        Token_DecIntent_before_CR_after(9) = "</>"

    End Sub
    ''' <summary>
    ''' Reads the .cfg file next to the executable. Lines are tab-expanded and trimmed, and empty
    ''' ones and ";" comments are skipped. A header ([KEEP2GETHER], [NOSPLITAFTER], [NEWHIERARCHY],
    ''' [EXCHANGENAME], in any case) selects the section for the following lines. If the file can't
    ''' be opened, both flags are set and the form closes after load.
    ''' </summary>
    Private Sub LoadHierarchy()
        Dim ReadConfigStream As StreamReader
        Dim ReadLine As String
        Dim Flag_Right As Boolean
        Dim LeadingName, LeadingOverlayRoot As String
        Dim H_NewHierarchy As HBaumRule
        Dim CfgPath As String


        CfgPath = GetActCompletePath(Dateiname_Config)

        Try
            ReadConfigStream = My.Computer.FileSystem.OpenTextFileReader(CfgPath)
        Catch ex As Exception
            Flag_Cancel = True
            Flag_Exit = True
            Call MsgBox("Fehler: " & ex.Message, MsgBoxStyle.Critical)
            Exit Sub

        End Try

        ' Counts are reset, so the lists reflect only this read.
        H_keep2gether_count = 0
        H_NoSplitAfter_count = 0

        NewOrders.count = 0
        ' Room for 100 [NEWHIERARCHY] blocks with 300 pairs each, and for 200 exchange pairs.
        ReDim NewOrders.List(100)

        ReDim H_ExchangeName.Name(200)
        H_ExchangeName.count = 0
        H_NewHierarchy = HBaumRule.None
        Do While ReadConfigStream.EndOfStream = False

            ReadLine = ReadConfigStream.ReadLine
            ReadLine = Replace(ReadLine, vbTab, " ")
            ReadLine = Trim(ReadLine)
            If Microsoft.VisualBasic.Left(ReadLine, 1) <> ";" And ReadLine <> "" Then
                Flag_Right = True

                Select Case UCase(ReadLine)
                    Case "[KEEP2GETHER]"
                        H_NewHierarchy = HBaumRule.Keep2gether
                    Case "[NOSPLITAFTER]"
                        H_NewHierarchy = HBaumRule.NoSplitAfter
                    Case "[NEWHIERARCHY]"
                        H_NewHierarchy = HBaumRule.NewHierarchy
                    Case "[EXCHANGENAME]"
                        H_NewHierarchy = HBaumRule.ExchangeName

                    Case Else
                        Flag_Right = False
                End Select

                ' A non-header line before any header has been seen ends reading, so all later
                ' lines are ignored.
                If H_NewHierarchy = HBaumRule.None Then Exit Do

                Select Case H_NewHierarchy
                    Case HBaumRule.Keep2gether
                        If Not Flag_Right Then
                            H_keep2gether_count = H_keep2gether_count + 1
                            H_keep2gether(H_keep2gether_count) = ReadLine

                        End If

                    Case HBaumRule.NoSplitAfter
                        If Not Flag_Right Then
                            H_NoSplitAfter_count = H_NoSplitAfter_count + 1
                            H_NoSplitAfter(H_NoSplitAfter_count) = ReadLine
                        End If

                    Case HBaumRule.NewHierarchy
                        ' Each [NEWHIERARCHY] header starts a block; the next line becomes its
                        ' NewOrder and the lines after it "name | root" pairs. Example: "Food",
                        ' then "Restaurant Italian | Restaurant".
                        If Flag_Right Then
                            NewOrders.count = NewOrders.count + 1
                            NewOrders.List(NewOrders.count).count = -1
                            ReDim NewOrders.List(NewOrders.count).Overlay(300)
                            ReDim NewOrders.List(NewOrders.count).OverlayRoot(300)
                        Else
                            NewOrders.List(NewOrders.count).count = NewOrders.List(NewOrders.count).count + 1
                            If NewOrders.List(NewOrders.count).count = 0 Then
                                NewOrders.List(NewOrders.count).NewOrder = ReadLine
                            Else
                                ' Takes the text before the first "|" and after the last "|", both
                                ' trimmed; pair lines need a "|".
                                LeadingName = Microsoft.VisualBasic.Left(ReadLine, InStr(ReadLine, "|") - 1)
                                LeadingOverlayRoot = Microsoft.VisualBasic.Right(ReadLine, Microsoft.VisualBasic.Len(ReadLine) - InStrRev(ReadLine, "|"))
                                LeadingName = Replace(LeadingName, vbTab, " ")
                                LeadingName = Trim(LeadingName)
                                LeadingOverlayRoot = Replace(LeadingOverlayRoot, vbTab, " ")
                                LeadingOverlayRoot = Trim(LeadingOverlayRoot)

                                NewOrders.List(NewOrders.count).Overlay(NewOrders.List(NewOrders.count).count) = LeadingName
                                NewOrders.List(NewOrders.count).OverlayRoot(NewOrders.List(NewOrders.count).count) = LeadingOverlayRoot

                            End If
                        End If


                    Case HBaumRule.ExchangeName
                        If Not Flag_Right Then
                            ' Same split for "original | replacement" lines.
                            LeadingName = Microsoft.VisualBasic.Left(ReadLine, InStr(ReadLine, "|") - 1)
                            LeadingOverlayRoot = Microsoft.VisualBasic.Right(ReadLine, Microsoft.VisualBasic.Len(ReadLine) - InStrRev(ReadLine, "|"))
                            LeadingName = Replace(LeadingName, vbTab, " ")
                            LeadingName = Trim(LeadingName)
                            LeadingOverlayRoot = Replace(LeadingOverlayRoot, vbTab, " ")
                            LeadingOverlayRoot = Trim(LeadingOverlayRoot)

                            H_ExchangeName.count = H_ExchangeName.count + 1

                            H_ExchangeName.Name(H_ExchangeName.count).OrigName = LeadingName
                            H_ExchangeName.Name(H_ExchangeName.count).ExchangeName = LeadingOverlayRoot
                        End If


                End Select

            End If

        Loop
        ReadConfigStream.Close()

    End Sub
    ''' <summary>
    ''' Length in bytes, used by ReadFile for its progress percentage.
    ''' </summary>
    Private Function GetFileSize(ByVal MyFilePath As String) As Long
        Dim myFile As FileInfo
        myFile = New FileInfo(MyFilePath)
        GetFileSize = myFile.Length
    End Function

    ''' <summary>
    ''' Repeats strMulti count times; a count of 0 or less gives "". Example: StringDup(2, "|  ") is
    ''' "|  |  ".
    ''' </summary>
    Private Function StringDup(ByVal count As Long, ByVal strMulti As String) As String
        Dim i As Long
        Dim sb_Temp As New StringBuilder
        If count > 0 Then
            For i = 1 To count
                sb_Temp.Append(strMulti)
            Next i
            StringDup = sb_Temp.ToString

        Else
            StringDup = ""
        End If
    End Function
    ''' <summary>
    ''' Resolves a name against the folder of the running executable.
    ''' </summary>
    Private Function GetActCompletePath(ByVal dateiname As String)
        Dim basis As String
        Dim AppDir As String

        basis = System.Reflection.Assembly.GetExecutingAssembly.Location
        AppDir = System.IO.Path.GetDirectoryName(basis)
        GetActCompletePath = System.IO.Path.Combine(AppDir, dateiname)
    End Function

    ''' <summary>
    ''' Copies the Progress_* fields to the progress bar and labels. On the worker thread each
    ''' control check sends the whole method through Invoke to the UI thread and waits until it has
    ''' run; on the UI thread the controls are set directly.
    ''' </summary>
    Sub SetProgress()
        Dim LabelShower As MethodInvoker = AddressOf SetProgress

        If ProgressBar1.InvokeRequired Then
            ProgressBar1.Invoke(LabelShower)
        Else

            ' Progress_value stays within 0 to 100, the range set at load.
            ProgressBar1.Value = Progress_value
        End If

        If Label_Job.InvokeRequired Then
            Label_Job.Invoke(LabelShower)
        Else
            Label_Job.Text = Progress_Job
            Label_Job.Refresh()
        End If

        If Label_Percent.InvokeRequired Then
            Label_Percent.Invoke(LabelShower)
        Else

            Label_Percent.Text = Progress_Text
            Label_Percent.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' The INI must be read before anything uses its paths and names, and the config before any
    ''' job; Me.Close runs when LoadHierarchy has set Flag_Exit.
    ''' </summary>
    Private Sub Form_Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call LoadINI()
        Call DefTokens()
        Call LoadHierarchy()
        Call ActionScreen(False)
        If Flag_Exit Then
            Me.Close()
        End If
        ProgressBar1.Maximum = 100
        ProgressBar1.Minimum = 0
    End Sub

    ''' <summary>
    ''' Refuses to close during a job; the user has to cancel first.
    ''' </summary>
    Private Sub Form_Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Flag_processing = True Then
            Call MsgBox("Prozess läuft gerade, bitte Prozess zuerst Abbrechen!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' With HiddenWait, runs the command without a window, polls every 50 ms until it exits or
    ''' Flag_Cancel is set, kills it on cancel, and returns False when it didn't exit or wrote to
    ''' standard error. Without HiddenWait, starts the file with the Open verb and returns False at
    ''' once.
    ''' </summary>
    Public Shared Function ExecCommand(ByVal command As String, ByVal Params As String, ByVal HiddenWait As Boolean) As Boolean
        Dim IsExited As Boolean
        Dim proc As Process = New Process()
        If HiddenWait Then
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            proc.StartInfo.CreateNoWindow = True
            proc.StartInfo.RedirectStandardError = True
            proc.StartInfo.Arguments = Params
            proc.StartInfo.UseShellExecute = False
        Else
            proc.StartInfo.Verb = "Open"
        End If
        proc.StartInfo.FileName = command
        Try
            proc.Start()
        Catch ex As Exception
            Call MsgBox("Fehler: " & ex.Message & vbCr & "Kommando: " & proc.StartInfo.FileName & " " & proc.StartInfo.Arguments, MsgBoxStyle.Critical)
        End Try

        If HiddenWait Then
            Dim ErrorText As String
            Do
                IsExited = proc.WaitForExit(50)
            Loop Until (IsExited Or Flag_Cancel)
            If Flag_Cancel Then
                proc.Kill()
            Else
                proc.WaitForExit()
            End If
            ErrorText = proc.StandardError.ReadToEnd
            If ErrorText <> "" Then
                Call MsgBox("Fehler:" & vbCr & ErrorText & vbCr & "Kommando: " & proc.StartInfo.FileName & " " & proc.StartInfo.Arguments, MsgBoxStyle.Critical)
                IsExited = False
            End If
            ExecCommand = IsExited
        Else
            ExecCommand = False
        End If
    End Function


    ''' <summary>
    ''' Missing keys come back as "!!!" from GetINIString and are replaced by built-in defaults.
    ''' </summary>
    Private Sub LoadINI()
        KML_FileFolder = GetINIString(Dateiname_INI, "Navigation", "KML-File-Folder")
        If KML_FileFolder = "!!!" Then
            KML_FileFolder = "\iGO8\CONTENT\USERDATA\POI\"
        End If

        POI_FolderIconFile = GetINIString(Dateiname_INI, "Navigation", "Folder-Icon-File")
        If POI_FolderIconFile = "!!!" Then
            POI_FolderIconFile = ""
        End If

        POI_RootFolderName = GetINIString(Dateiname_INI, "Navigation", "RootFolder-Name")
        If POI_RootFolderName = "!!!" Then
            POI_RootFolderName = "POI FINDER"
        End If
        POI_RootFolderIcon = GetINIString(Dateiname_INI, "Navigation", "RootFolder-Icon")
        If POI_RootFolderIcon = "!!!" Then
            POI_RootFolderIcon = "poicon\poi_finder.bmp"
        End If

    End Sub
    ''' <summary>
    ''' Writes one key to the INI file next to the executable; the result is the API's return value,
    ''' nonzero on success.
    ''' </summary>
    Private Function WriteINI(ByVal Dateiname As String, ByVal DieSektion As String, ByVal DerEintrag As String, ByVal Wert As String) As Integer
        Dim INIfile As String
        INIfile = GetActCompletePath(Dateiname)
        WriteINI = WritePrivateProfileString(DieSektion, DerEintrag, Wert, INIfile)
    End Function
    ''' <summary>
    ''' The API copies at most 254 characters into the 255-space buffer and returns how many it
    ''' copied; Mid cuts the buffer to that. A missing key yields the default "!!!".
    ''' </summary>
    Private Function GetINIString(ByVal Dateiname As String, ByVal DieSektion As String, ByVal DerEintrag As String) As String
        Dim INIfile As String
        Dim Rstring As String
        Dim Elemanzahl As Integer
        Dim FehlerWert As String

        INIfile = GetActCompletePath(Dateiname)
        Rstring = StrDup(255, " ")
        FehlerWert = "!!!"
        Elemanzahl = GetPrivateProfileStringKey(DieSektion, DerEintrag, FehlerWert, Rstring, 255, INIfile)
        Rstring = Mid(Rstring, 1, Elemanzahl)
        GetINIString = Rstring
    End Function

    ''' <summary>
    ''' ANSI entry points: a ByVal String passed to a Declare function is marshalled as a writable
    ''' ANSI buffer, so lpReturnedString must already hold enough characters.
    ''' </summary>
    Private Declare Function GetPrivateProfileStringKey Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "Kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Long, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

End Class
