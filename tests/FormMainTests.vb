Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test loads Form_Main as the program does and runs a job through the form's own methods.
''' Settings and rules files are written beside the executable and put back afterwards.
''' </summary>
Public Class FormMainTests
    Implements IDisposable

    Private Const Members As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    Private ReadOnly ExeDir As String = Path.GetDirectoryName(GetType(Form_Main).Assembly.Location)
    Private ReadOnly CfgFile As String = Path.Combine(ExeDir, "KML-Strukturierer.cfg")
    Private ReadOnly IniFile As String = Path.Combine(ExeDir, "KML-Strukturierer.ini")
    Private ReadOnly ShippedCfg As String = File.ReadAllText(CfgFile)
    Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private Form As Form_Main

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        File.WriteAllText(CfgFile, ShippedCfg)
        File.Delete(IniFile)
        Directory.Delete(WorkDir, True)
    End Sub

    ''' <summary>Writes the given rules and settings beside the executable, then shows the form, which loads them.</summary>
    Private Sub Start(Optional cfg As String = Nothing, Optional ini As String = Nothing)
        If cfg IsNot Nothing Then File.WriteAllText(CfgFile, cfg)
        If ini IsNot Nothing Then File.WriteAllText(IniFile, ini)
        Form = New Form_Main
        Form.Show()
    End Sub

    Private Function Member(name As String) As Object
        Dim field = GetType(Form_Main).GetField(name, Members)
        If field IsNot Nothing Then Return field.GetValue(Form)
        Return GetType(Form_Main).GetProperty(name, Members).GetValue(Form, Nothing)
    End Function

    <Fact>
    Public Sub Start_ReadsRulesAndSettingsBesideTheExecutable()
        Start(ini:="[Navigation]" & vbLf & "RootFolder-Name = Meine POIs" & vbLf)

        Assert.True(Form.Visible)
        Assert.False(CBool(Member("Flag_Exit")))
        Assert.Equal("Meine POIs", Member("POI_RootFolderName"))
        Assert.Equal("\iGO8\CONTENT\USERDATA\POI\", Member("KML_FileFolder"))
        Assert.Equal("nichts zu tun", Member("Label_Job").Text)
    End Sub
End Class
