' Each test does the editor's part as the example does: a copy of the sample map as map 0, the
' sample layout where the plug-in looks for it, then Run on a new ExampleLibrary.
Public Class PluginTests
    Implements IDisposable
    ''' <summary>
    ''' Position of the sample tag in the map file; each main value is expected at TagOffset plus
    ''' its own offset, e.g. Health at &amp;H100 + &amp;H64 = &amp;H164.
    ''' </summary>
    Private Const TagOffset As Integer = &H100
    ''' <summary>
    ''' Position of the first Wheel element; element n's field is expected at Elements + n * 12 +
    ''' field offset, so element 1's Grip is at &amp;H180 + 12 + 4 = &amp;H190.
    ''' </summary>
    Private Const Elements As Integer = &H180
    ''' <summary>
    ''' GetTempFileName already creates the file, so the constructor's copy must overwrite it; each
    ''' test instance gets its own copy, so one test's writes never reach another.
    ''' </summary>
    Private ReadOnly mapFile As String = Path.GetTempFileName()
    ''' <summary>
    ''' The file is named after the tag type, so a TagMeta of type "vehi" finds this layout and type
    ''' "none" finds nothing.
    ''' </summary>
    Private ReadOnly layoutFile As String = Path.Combine(Application.StartupPath, "plugins", "xml", "vehi.xml")
    ''' <summary>
    ''' Snapshot of the untouched map; AssertMapHolds patches it with the expected changes, so any
    ''' other changed byte fails the comparison.
    ''' </summary>
    Private ReadOnly expected As Byte()

    Public Sub New()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.map"), mapFile, True)
        expected = File.ReadAllBytes(mapFile)
        ' CreateDirectory does nothing if the folder exists.
        Directory.CreateDirectory(Path.GetDirectoryName(layoutFile))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vehi.xml"), layoutFile, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit builds a new instance for each test and disposes it afterwards, so every test
        ' starts from a fresh map and layout.
        File.Delete(layoutFile)
        File.Delete(mapFile)
    End Sub

    Private Function RunPlugin(ByVal meta As entity.TagMeta) As ExampleLibrary
        ' Run is given map number 0, so this entry of the shared array must be set before Run is
        ' called.
        entity.Maps.map(0) = New entity.OpenMap With {.filePath = mapFile, .SelectedMeta = meta}
        Dim plugin As New ExampleLibrary
        plugin.Run(0, New ToolStripProgressBar)
        Return plugin
    End Function

    Private Function RunOnSampleTag() As ExampleLibrary
        Return RunPlugin(New entity.TagMeta With {.type = "vehi", .offset = TagOffset})
    End Function

    Private Shared Function Find(Of T As Control)(ByVal plugin As ExampleLibrary, ByVal name As String) As T
        ' Find with True also searches nested controls; Single throws when the name is missing or
        ' used twice, so each lookup also checks uniqueness.
        Return CType(plugin.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>What a click on the reflexive's ComboBox and a choice of element n do.</summary>
    Private Shared Sub ChooseWheel(ByVal plugin As ExampleLibrary, ByVal n As Integer)
        ' Set before the index changes, so the change counts as the user's choice.
        plugin.userDidIt = True
        Find(Of ComboBox)(plugin, "WheelComboBox").SelectedIndex = n
    End Sub

    Private Sub AssertMapHolds(ByVal changes As Dictionary(Of Integer, Byte()))
        For Each change In changes
            ' CopyTo writes the expected bytes into the snapshot at the change's file position.
            change.Value.CopyTo(expected, change.Key)
        Next
        Assert.Equal(expected, File.ReadAllBytes(mapFile))
    End Sub

    <Fact>
    Public Sub RunWithNoTagSelectedAsksForOne()
        ' Single also fails if the plug-in shows anything besides the prompt.
        Assert.Equal("Please select a tag", RunPlugin(Nothing).Controls.Cast(Of Control).Single().Text)
    End Sub

    <Fact>
    Public Sub RunOnTagTypeWithoutLayoutSaysSo()
        Dim plugin = RunPlugin(New entity.TagMeta With {.type = "none", .offset = TagOffset})
        Assert.Equal("There is no plugin for this tag", plugin.Controls.Cast(Of Control).Single().Text)
    End Sub

    <Fact>
    Public Sub RunShowsEveryMainValueOfTheMap()
        Dim plugin = RunOnSampleTag()
        Assert.Equal("2.5", Find(Of TextBox)(plugin, "SpeedTextBox").Text)
        Assert.Equal("warthog", Find(Of TextBox)(plugin, "Model NameTextBox").Text)
        Assert.Equal("Warthog", Find(Of TextBox)(plugin, "Display NameTextBox").Text)
        Assert.Equal("450", Find(Of TextBox)(plugin, "HealthTextBox").Text)
        Assert.Equal("3", Find(Of TextBox)(plugin, "SeatsTextBox").Text)
        ' Of the options, only Blue starts selected.
        Assert.Equal({False, True, False}, {"Red", "Blue", "Neutral"}.Select(Function(n) Find(Of RadioButton)(plugin, n + "RadioButton").Checked))
        Assert.Equal({True, False, True}, {"CanFly", "HasHorn", "IsArmored"}.Select(Function(n) Find(Of CheckBox)(plugin, n + "CheckBox").Checked))
        Assert.Equal({0, 1, 2}, Find(Of ComboBox)(plugin, "WheelComboBox").Items.Cast(Of Integer))
    End Sub

    <Fact>
    Public Sub EditingMainTextBoxesWritesTheirValuesAtTagOffsetPlusValueOffset()
        Dim plugin = RunOnSampleTag()
        Find(Of TextBox)(plugin, "HealthTextBox").Text = "777"
        ' Empty text is expected to write 0 into the two-byte Seats field at &H68.
        Find(Of TextBox)(plugin, "SeatsTextBox").Text = ""
        Find(Of TextBox)(plugin, "Model NameTextBox").Text = "jeep"
        AssertMapHolds(New Dictionary(Of Integer, Byte()) From {
            {TagOffset + &H64, BitConverter.GetBytes(777)},
            {TagOffset + &H68, BitConverter.GetBytes(0S)},
            {TagOffset + &H4, Text.Encoding.ASCII.GetBytes("jeep" + New String(ChrW(0), 28))}})
        ' Text that is no number fails the write, and the map is not left locked.
        plugin.SetValue("Speed", "fast")
        Assert.Throws(Of InvalidCastException)(Function() plugin.WriteTag())
        ' Opening with FileShare.None succeeds only if no handle to the map stayed open after the
        ' failed write.
        File.Open(mapFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
    End Sub

    <Fact>
    Public Sub ChoosingAnOptionWritesItsValueAndTickingAFlagTogglesItsBit()
        Dim plugin = RunOnSampleTag()
        Find(Of RadioButton)(plugin, "RedRadioButton").Checked = True
        Find(Of CheckBox)(plugin, "HasHornCheckBox").Checked = True
        Find(Of CheckBox)(plugin, "CanFlyCheckBox").Checked = False
        ' Red writes 0 as two bytes at &H6A, and the two flag toggles leave the four-byte field at
        ' &H6C holding &H28.
        AssertMapHolds(New Dictionary(Of Integer, Byte()) From {
            {TagOffset + &H6A, BitConverter.GetBytes(0S)},
            {TagOffset + &H6C, BitConverter.GetBytes(&H28)}})
    End Sub

    <Fact>
    Public Sub ChoosingAnElementShowsItsValues()
        Dim plugin = RunOnSampleTag()
        ChooseWheel(plugin, 2)
        Assert.Equal(2, Find(Of ComboBox)(plugin, "WheelComboBox").SelectedIndex)
        Assert.Equal("3", Find(Of TextBox)(plugin, "Wheel IdTextBox").Text)
        Assert.Equal("30", Find(Of TextBox)(plugin, "GripTextBox").Text)
        Assert.Equal("1.25", Find(Of TextBox)(plugin, "RadiusTextBox").Text)
    End Sub

    <Fact>
    Public Sub EditingAnElementFieldWritesThatElementOnly()
        Dim plugin = RunOnSampleTag()
        ' With no element chosen yet there is nothing to write to.
        Find(Of TextBox)(plugin, "GripTextBox").Text = "7"
        ChooseWheel(plugin, 1)
        Find(Of TextBox)(plugin, "GripTextBox").Text = "99"
        ' Only the two bytes of element 1's Grip change; elements 0 and 2 stay as the snapshot
        ' holds them.
        AssertMapHolds(New Dictionary(Of Integer, Byte()) From {{Elements + 12 + 4, BitConverter.GetBytes(99S)}})
        plugin.SetValue("Grip", "")
        ' Unlike the main Seats field, empty text in an element field is expected to fail the
        ' write.
        Assert.Throws(Of InvalidCastException)(Function() plugin.WriteReflexive("Wheel", 1))
        File.Open(mapFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
    End Sub

    <Fact>
    Public Sub LookupsFindByNameAndIndexAndGiveNothingForAMissingName()
        Dim plugin = RunOnSampleTag()
        Assert.Equal(12, plugin.Structs("Wheel").size)
        Assert.Equal("Wheel", plugin.Structs(1).name)
        Assert.Equal(&H64, plugin.Structs("Main").Value("Health").offset)
        Assert.Equal("Speed", plugin.Structs(0).Value(0).name)
        ' A missing name gives an entry whose name is Nothing rather than throwing.
        Assert.Null(plugin.Structs("Missing").name)
        Assert.Null(plugin.Structs(0).Value("Missing").name)
    End Sub
End Class
