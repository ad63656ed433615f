' Presents a map tag as an editable form built from an XML layout file, and writes each edit
' straight back into the map file. Run picks the XML by the selected tag's type. LoadPlugin parses
' it into plugin_struct, ReadTagForPlugin fills the first struct's values from the map, and
' LoadPluginUI builds one panel per struct, with a combo box for choosing an element of each
' reflexive struct. Every editable control routes to SomethingEdited, which stores the new value
' through SetValue or SetOption. It then rewrites either the whole main struct with WriteTag or
' the chosen element with WriteReflexive. Control names carry the value and struct names, and the
' handler recovers them by cutting at fixed suffixes, so the naming in LoadPluginUI and the
' parsing in SomethingEdited must stay in step.
Imports System.Xml
Imports System.IO
Imports H2Map
'This is an example plugin. Plugin developers can use this as a guide to creating functional plugins
Partial Public Class ExampleLibrary
    Inherits entity.EntityPlugin
#Region "Variables"
    Public EntityPluginAuthor As String = "Example Author"
    Public EntityPluginName As String = "Standard XML Plugin"
    Public EntityPluginTagType As String = "!*.*"
    Public EntityPluginDiscription As Object = "This plugin will load the a standard XML plugin, in an easy to view format."
    ''' <summary>
    ''' Index into entity.Maps.map for the map being edited. It is set on every Run and used by each
    ''' read and write to find the file path and the selected tag's offset.
    ''' </summary>
    Public EntityPluginMapNumber As Integer
    ''' <summary>
    ''' Loaded in Run from the selected map's path. Its mapMagic is subtracted from stored pointers
    ''' in ReadReflexive and WriteReflexive to get file positions.
    ''' </summary>
    Public halomap As New H2Map.Halo2Map 'This is for connecting to the main applications map class
    'Set changes made to false on load and true when some part of the UI is changed (Must be applied on every editable control)
    Public changesMade As Boolean = False 'This is used to see if changes have been made and warn the user before running another tag
    ''' <summary>
    ''' Structs parsed from the XML in file order. Index 0 is treated as the tag itself:
    ''' ReadTagForPlugin and WriteTag touch only plugin_struct(0), and the reflexive values found
    ''' there give each other struct its element count and pointer.
    ''' </summary>
    Public plugin_struct() As TAG_STRUCT
    ''' <summary>
    ''' Set by a combo box Click, so SomethingEdited can tell a user's selection from the one it
    ''' restores itself after rebuilding the UI.
    ''' </summary>
    Public userDidIt As Boolean
    ''' <summary>
    ''' One struct element from the XML. Its name matches a reflexive in struct 0 or names the main
    ''' tag, and size is the byte length of one element, used to step to element num in the
    ''' reflexive offset math.
    ''' </summary>
    Structure TAG_STRUCT
        Public name As String
        Public size As Integer
        Public values() As VALUE_STRUCT
        Function Value(ByVal index As Integer) As VALUE_STRUCT
            Return values(index)
        End Function
        ''' <summary>
        ''' Linear search by exact name, where the first match wins on duplicates. With no match, x
        ''' reaches values.Length and the result is a default VALUE_STRUCT whose name and data are
        ''' Nothing, so callers must check for that rather than expect an exception.
        ''' </summary>
        Function Value(ByVal name As String) As VALUE_STRUCT
            Dim x As Integer
            While (x < values.Length AndAlso values(x).name <> name)
                x += 1
            End While
            If (x = values.Length) Then
                Return Nothing
            Else
                Return values(x)
            End If
        End Function
    End Structure

    ''' <summary>
    ''' One option or bitmask child of a value. For id radio buttons, op_value is compared with
    ''' data; for bitmask check boxes, it is passed as the bit to BitOn and ToggleBit.
    ''' </summary>
    Structure OFFSET_OPTIONS
        Public op_value As Integer
        Public op_name As String
    End Structure
    ''' <summary>
    ''' offset is relative to the start of the tag or element. data holds what the read routines
    ''' stored (a Single, String, Integer, Short or BitMask, or for a reflexive the stored pointer)
    ''' and becomes a text-box string once edited. count is used only by reflexive entries.
    ''' </summary>
    Structure VALUE_STRUCT
        Public name As String
        Public offset As Integer
        Public type As String
        Public data As Object
        Public count As Integer
        Public offset_options() As OFFSET_OPTIONS
    End Structure
#End Region


    ''' <summary>
    ''' Field initializers run before this body, so the name, author and tag type copied into the
    ''' base plugin come from the Public fields above.
    ''' </summary>
    Sub New()
        Me.Dock = DockStyle.Fill
        PluginName = EntityPluginName
        Author = EntityPluginAuthor
        tagtype = EntityPluginTagType
        InitializeComponent()
    End Sub
    Private Sub ExampleLibrary_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

#Region "REQUIRED: Entity Plugin Variables/Sub/Functions"
    ''' <summary>
    ''' Rebuilds the whole form on each run, and the order matters. The map is loaded for mapMagic,
    ''' and the XML must be parsed before ReadTagForPlugin can seek to its offsets. The read must
    ''' finish before LoadPluginUI, which shows data and sizes the combo boxes from the reflexive
    ''' counts.
    ''' </summary>
    Overrides Sub Run(ByVal mapnum As Integer, ByRef progress As ToolStripProgressBar)
        EntityPluginMapNumber = mapnum
        ' Cleared first, so a message label below replaces any previous tag's form.
        Me.Controls.Clear()
        If (entity.Maps.map(EntityPluginMapNumber).SelectedMeta Is Nothing) Then
            Dim tla As New Label
            tla.Location = New Point(2, 0)
            tla.AutoSize = True
            tla.Text = "Please select a tag"
            Me.Controls.Add(tla)
            Exit Sub
        Else
            ' The plugin file is the selected tag's type plus .xml under plugins\xml beside the
            ' executable; with no such file, only a message is shown.
            If Not File.Exists(Application.StartupPath + "\plugins\xml\" + entity.Maps.map(EntityPluginMapNumber).SelectedMeta.type + ".xml") Then
                Dim tla As New Label
                tla.Location = New Point(2, 0)
                tla.AutoSize = True
                tla.Text = "There is no plugin for this tag"
                Me.Controls.Add(tla)
                Exit Sub
            End If
        End If
        ' Reached only when both checks above have passed; halomap is reloaded from the map's path
        ' each time.
        If File.Exists(Application.StartupPath + "\plugins\xml\" + entity.Maps.map(EntityPluginMapNumber).SelectedMeta.type + ".xml") And entity.Maps.map(EntityPluginMapNumber).SelectedMeta IsNot Nothing Then
            halomap.MapLocation = entity.Maps.map(EntityPluginMapNumber).filePath
            halomap.LoadH2Map()
            LoadPlugin(Application.StartupPath + "\plugins\xml\" + entity.Maps.map(EntityPluginMapNumber).SelectedMeta.type + ".xml")
            ReadTagForPlugin()
            LoadPluginUI()
            ' DoEvents lets the newly added controls paint before Run returns.
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Children are read by position, not by element name. Each struct has its name as child 0, its
    ''' size as child 1 and values from child 2 on. Each value has type, offset and name as children
    ''' 0 to 2, followed by option or bitmask children, each holding a number and then a name.
    ''' </summary>
    Function LoadPlugin(ByVal plugClass)
        Dim X As New XmlDocument
        X.Load(plugClass) 'Load the selected Class File
        Dim entries = X.GetElementsByTagName("struct")
        ' Replaces any earlier parse, so structs from a previous tag do not linger.
        ReDim plugin_struct(entries.Count - 1)
        For plug_struct = 0 To entries.Count - 1
            Dim nodeList As XmlNodeList = entries(plug_struct).ChildNodes
            plugin_struct(plug_struct).name = nodeList(0).InnerText
            ' Val reads leading digits and gives 0 for text it cannot parse, so a bad size quietly
            ' becomes 0.
            plugin_struct(plug_struct).size = Val(nodeList(1).InnerText)
            ' An upper bound of Count - 3 gives one slot per child after the first two; a struct
            ' with only a name and a size gets a bound of -1, an empty array.
            ReDim plugin_struct(plug_struct).values(nodeList.Count - 3)
            For value_entry = 0 To nodeList.Count - 3
                Dim valueLists As XmlNodeList = nodeList(value_entry + 2).ChildNodes
                plugin_struct(plug_struct).values(value_entry).type = valueLists.Item(0).InnerText
                ' Mid from position 3 drops the first two characters, the 0x prefix, and the rest
                ' is parsed as hex: "0x1C" becomes "1C", which is offset 28. An offset written
                ' without the prefix loses its first two digits.
                plugin_struct(plug_struct).values(value_entry).offset = Int32.Parse(Mid(valueLists(1).InnerText, 3), System.Globalization.NumberStyles.HexNumber)
                plugin_struct(plug_struct).values(value_entry).name = valueLists(2).InnerText
                ' A value with only type, offset and name keeps offset_options as Nothing.
                If valueLists.Count - 3 > 0 Then
                    ReDim plugin_struct(plug_struct).values(value_entry).offset_options(valueLists.Count - 4)
                    For cur_opt = 3 To valueLists.Count - 1
                        ' A child with any other name leaves its slot at the default (op_value 0,
                        ' op_name Nothing), because the slot index follows child position.
                        Select Case valueLists(cur_opt).Name
                            Case "option"
                                plugin_struct(plug_struct).values(value_entry).offset_options(cur_opt - 3).op_value = Val(valueLists(cur_opt).ChildNodes(0).InnerText)
                                plugin_struct(plug_struct).values(value_entry).offset_options(cur_opt - 3).op_name = valueLists(cur_opt).ChildNodes(1).InnerText
                            Case "bitmask"
                                plugin_struct(plug_struct).values(value_entry).offset_options(cur_opt - 3).op_value = Val(valueLists(cur_opt).ChildNodes(0).InnerText)
                                plugin_struct(plug_struct).values(value_entry).offset_options(cur_opt - 3).op_name = valueLists(cur_opt).ChildNodes(1).InnerText
                        End Select
                    Next
                End If

            Next
        Next
    End Function
    ''' <summary>
    ''' Lays out controls from top to bottom. posy is the cursor on the plugin itself, offsx and
    ''' offsy are the cursor inside the current panel, and ctrlid is the running tab index. Each
    ''' control is named after its value or struct plus a fixed suffix (TextBox, Group, GroupBox or
    ''' ComboBox), which SomethingEdited strips off to find what was edited.
    ''' </summary>
    Function LoadPluginUI()
        Const posx As Integer = 2
        Dim count As Integer
        Dim posy As Integer = 0
        Dim ctrlid As Integer = 0
        For tagstruct = 0 To plugin_struct.Length - 1
            Dim gb As New Panel
            gb.BackColor = Color.FromArgb(169, 169, 128)
            gb.Text = plugin_struct(tagstruct).name
            gb.BorderStyle = BorderStyle.Fixed3D
            gb.Name = plugin_struct(tagstruct).name + "GroupBox"
            Dim combo As ComboBox
            ' A struct not named Main is treated as an element of a reflexive, so it gets a label
            ' and a combo box above its panel.
            If plugin_struct(tagstruct).name <> "Main" Then
                combo = New ComboBox
                Dim lab As New Label
                lab.Text = plugin_struct(tagstruct).name
                lab.Location = New Point(posx, posy)
                ' Allows roughly 7 pixels per character; the combo box then starts 10 pixels past
                ' the label.
                lab.Width = plugin_struct(tagstruct).name.Length * 7
                lab.BackColor = Color.Transparent
                combo.Name = plugin_struct(tagstruct).name + "ComboBox"
                combo.Location = New Point(lab.Width + 10, posy)
                AddHandler combo.SelectedIndexChanged, AddressOf SomethingEdited
                ' Only a click marks the next selection change as the user's; see SomethingEdited.
                AddHandler combo.Click, AddressOf SetUserDidIt
                ' Items run from 0 to count - 1, where count was read by ReadTagForPlugin for the
                ' struct-0 reflexive that shares this struct's name; a count of 3 gives items 0, 1
                ' and 2. No match, or a count of 0, leaves the list empty.
                For Each ts In plugin_struct(0).values
                    If ((plugin_struct(tagstruct).name = ts.name) And (ts.type = "reflexive")) Then
                        For count = 0 To ts.count - 1
                            combo.Items.Add(count)
                        Next
                    End If
                Next
                Me.Controls.Add(lab)
                Me.Controls.Add(combo)
                posy += 30
            End If
            gb.Location = New Point(posx, posy + 10)
            ' The inner cursor restarts at 10, 25 in each new panel, leaving room above the first
            ' row.
            Dim offsx = 10, offsy As Integer = 25
            For value = 0 To plugin_struct(tagstruct).values.Length - 1
                Select Case plugin_struct(tagstruct).values(value).type
                    ' Each text value gets a label on the left and a text box running from half
                    ' the plugin's width to 30 pixels short of its right edge, one 25-pixel row
                    ' per value.
                    Case "float", "string32", "integer", "short", "string256", "unicode64", "unicode256"
                        Dim tb As New TextBox
                        Dim tl As New Label
                        tb.Name = plugin_struct(tagstruct).values(value).name + "TextBox"
                        tb.Tag = plugin_struct(tagstruct).values(value).offset
                        ' Text is set before the TextChanged handler is attached, so filling the
                        ' form does not trigger a write.
                        If plugin_struct(tagstruct).values(value).data IsNot Nothing Then
                            tb.Text = plugin_struct(tagstruct).values(value).data
                        End If
                        tl.Name = plugin_struct(tagstruct).values(value).name + "Label"
                        tl.Text = plugin_struct(tagstruct).values(value).name
                        tl.TabIndex = ctrlid
                        tb.TabIndex = ctrlid + 1
                        tl.AutoSize = True
                        tl.Location = New Point(offsx, offsy)
                        tl.BackColor = Color.Transparent
                        offsx = CType(Me.Width / 2, Integer)
                        tb.Size = New Size(Me.Width - offsx - 30, 20)
                        tb.Location = New Point(offsx, offsy)
                        AddHandler tb.TextChanged, AddressOf SomethingEdited
                        gb.Controls.Add(tl)
                        gb.Controls.Add(tb)
                        tb.BringToFront()
                        offsy += 25
                        offsx = 10
                        ctrlid += 2
                    Case "id32", "id16"
                        Dim groupb As New GroupBox
                        groupb.Tag = plugin_struct(tagstruct).values(value).offset
                        groupb.Name = plugin_struct(tagstruct).values(value).name.Replace(" ", "") + "Group"
                        groupb.Text = plugin_struct(tagstruct).values(value).name
                        groupb.Width = Me.Width - 37
                        ' Radio buttons sit two per row, so the row count is n \ 2 + n Mod 2,
                        ' which rounds n / 2 up. Five options give 2 + 1 = 3 rows and a height of
                        ' 30 + 75 + 5 = 110.
                        groupb.Height = 30 + ((plugin_struct(tagstruct).values(value).offset_options.Length \ 2) + (plugin_struct(tagstruct).values(value).offset_options.Length Mod 2)) * 25 + 5
                        groupb.Location = New Point(offsx, offsy)
                        groupb.TabIndex = ctrlid
                        ctrlid += 1
                        Dim spac As Integer = 10
                        Dim lnspac As Integer = 25
                        For option_ = 0 To plugin_struct(tagstruct).values(value).offset_options.Length - 1
                            Dim radbut As New RadioButton
                            radbut.Name = plugin_struct(tagstruct).values(value).offset_options(option_).op_name.Replace(" ", "") + "RadioButton"
                            radbut.Text = plugin_struct(tagstruct).values(value).offset_options(option_).op_name
                            radbut.Tag = plugin_struct(tagstruct).values(value).offset_options(option_).op_value
                            ' The stored number selects the option with an equal op_value; with no
                            ' match, every button starts unchecked. Checked is set before the
                            ' handler is attached.
                            If plugin_struct(tagstruct).values(value).offset_options(option_).op_value = plugin_struct(tagstruct).values(value).data Then
                                radbut.Checked = True
                            Else
                                radbut.Checked = False
                            End If
                            radbut.BackColor = Color.Transparent
                            radbut.Location = New Point(spac, lnspac)
                            ' The width allows about 5 pixels per character of the control name
                            ' plus 15.
                            radbut.Size = New Size(radbut.Name.Length * 5 + 15, 15)
                            radbut.TabIndex = ctrlid + option_
                            AddHandler radbut.CheckedChanged, AddressOf SomethingEdited
                            groupb.Controls.Add(radbut)
                            radbut.BringToFront()
                            ' An even option index sits in the left column at x 10 and moves the
                            ' next option to half width; an odd index ends the row and moves
                            ' lnspac down 25.
                            If option_ Mod 2 = 1 Then
                                spac = 10
                                lnspac += 25
                            Else
                                spac = CType(Me.Width / 2, Integer)
                            End If
                        Next
                        gb.Controls.Add(groupb)
                        offsy += groupb.Height + 5
                        offsx = 10

                        ' Reserves one tab index per option after the group's own.
                        ctrlid += plugin_struct(tagstruct).values(value).offset_options.Length
                    Case "bitmask32"
                        Dim groupb As New GroupBox
                        groupb.Tag = plugin_struct(tagstruct).values(value).offset
                        groupb.Name = plugin_struct(tagstruct).values(value).name.Replace(" ", "") + "Group"
                        groupb.Text = plugin_struct(tagstruct).values(value).name
                        groupb.Width = Me.Width - 37
                        ' Uses the same two-column row count as the id groups, but with a 25-pixel
                        ' header and no bottom margin: 3 options give 2 rows and a height of 75.
                        groupb.Height = 25 + ((plugin_struct(tagstruct).values(value).offset_options.Length \ 2) + (plugin_struct(tagstruct).values(value).offset_options.Length Mod 2)) * 25
                        groupb.TabIndex = ctrlid
                        groupb.Location = New Point(offsx, offsy)
                        groupb.FlatStyle = FlatStyle.System
                        Dim spac As Integer = 10
                        Dim lnspac As Integer = 25
                        ctrlid += 1
                        For option_ = 0 To plugin_struct(tagstruct).values(value).offset_options.Length - 1
                            Dim check As New CheckBox
                            check.Name = plugin_struct(tagstruct).values(value).offset_options(option_).op_name.Replace(" ", "") + "CheckBox"
                            check.Text = plugin_struct(tagstruct).values(value).offset_options(option_).op_name
                            check.Tag = plugin_struct(tagstruct).values(value).offset_options(option_).op_value
                            check.Location = New Point(spac, lnspac)
                            check.Size = New Size(check.Name.Length * 5 + 28, 20)
                            check.TabIndex = ctrlid + option_
                            check.BackColor = Color.Transparent
                            If plugin_struct(tagstruct).values(value).data IsNot Nothing Then
                                ' A box starts ticked when the stored BitMask reports its op_value
                                ' bit as on; with no data, every box starts clear.
                                If plugin_struct(tagstruct).values(value).data.BitOn(plugin_struct(tagstruct).values(value).offset_options(option_).op_value) Then
                                    check.Checked = True
                                End If
                            End If
                            AddHandler check.CheckedChanged, AddressOf SomethingEdited
                            groupb.Controls.Add(check)
                            check.BringToFront()
                            If option_ Mod 2 = 1 Then
                                spac = 10
                                lnspac += 25
                            Else
                                spac = CType(Me.Width / 2, Integer)
                            End If
                        Next
                        gb.Controls.Add(groupb)
                        offsy += groupb.Height + 5
                        ctrlid += plugin_struct(tagstruct).values(value).offset_options.Length
                        offsx = 10

                End Select
            Next
            ' The panel's height follows the inner cursor plus 20. posy then skips the panel and a
            ' 15-pixel gap, so the next struct's combo box or panel starts below it.
            gb.Size = New Size(Me.Width - 22, offsy + 20)
            posy += gb.Height + 15
            Me.Controls.Add(gb)
            Me.Refresh()
        Next
    End Function
    Private Sub SetUserDidIt(ByVal sender As Object, ByVal e As System.EventArgs)
        userDidIt = True
    End Sub
    ''' <summary>
    ''' Central handler for every editable control. It finds the value from the control's name,
    ''' updates plugin_struct, then writes. A panel named MainGroupBox goes through WriteTag; any
    ''' other goes through WriteReflexive, at the index selected in the combo box named after the
    ''' panel's prefix plus ComboBox. Paths that end in Exit Sub return before changesMade is set.
    ''' </summary>
    Private Sub SomethingEdited(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cont As Integer
            If TypeOf sender Is ComboBox = True Then
                ' Combo changes made by code, including the restore below, are ignored unless a
                ' click has set the flag.
                If userDidIt = True Then
                    Dim compsender As ComboBox = CType(sender, ComboBox)
                    Dim comboName As String = compsender.Name
                    Dim elementIndex As Integer = compsender.SelectedIndex
                    ' IndexOf gives the zero-based position of the suffix, which equals the prefix
                    ' length Mid needs: "WeaponsComboBox" has it at 7, so Mid(name, 1, 7) is
                    ' "Weapons", the struct and reflexive name.
                    ReadReflexive(Mid(compsender.Name, 1, compsender.Name.IndexOf("ComboBox")), elementIndex)
                    ' The UI is rebuilt so the newly read element data is shown; the rebuilt combo
                    ' box starts with no selection.
                    Me.Controls.Clear()
                    LoadPluginUI()
                    For cont = 0 To Me.Controls.Count - 1
                        If Me.Controls(cont).Name = comboName Then
                            compsender = CType(Me.Controls(cont), ComboBox)
                            ' Cleared before SelectedIndex is set, so the SelectedIndexChanged
                            ' this raises is skipped rather than reading and rebuilding again.
                            userDidIt = False
                            compsender.SelectedIndex = elementIndex
                            Exit Sub
                        End If
                    Next
                End If
            ElseIf TypeOf sender Is TextBox = True Then
                Dim compsender As TextBox = CType(sender, TextBox)
                ' SetValue compares names with spaces removed, so a value whose name has spaces
                ' still matches its text box.
                SetValue(Mid(compsender.Name, 1, compsender.Name.IndexOf("TextBox")), compsender.Text)
                If compsender.Parent.Name = "MainGroupBox" Then
                    WriteTag()
                Else
                    For cont = 0 To Me.Controls.Count - 1
                        ' A panel named "WeaponsGroupBox" yields "Weapons" + "ComboBox", the combo
                        ' box that holds the element index to write.
                        If Mid(compsender.Parent.Name, 1, compsender.Parent.Name.IndexOf("GroupBox")) + "ComboBox" = Me.Controls(cont).Name Then
                            Dim msender As ComboBox = CType(Me.Controls(cont), ComboBox)
                            WriteReflexive(Mid(compsender.Parent.Name, 1, compsender.Parent.Name.IndexOf("GroupBox")), msender.SelectedIndex)
                            Exit Sub
                        End If
                    Next
                End If

            ElseIf TypeOf sender Is CheckBox = True Then
                Dim cbox As CheckBox = CType(sender, CheckBox)
                ' The check box's parent is the value's GroupBox (value name + "Group"). SetOption
                ' toggles that bit, and the box is set to the resulting state so it shows what the
                ' BitMask now holds. Assigning an unchanged Checked value raises no further
                ' CheckedChanged.
                cbox.Checked = SetOption(Mid(cbox.Parent.Name, 1, cbox.Parent.Name.IndexOf("Group")), cbox.Tag)
                ' Parent.Parent is the struct panel, one level above the value's group.
                If cbox.Parent.Parent.Name = "MainGroupBox" Then
                    WriteTag()
                Else
                    For cont = 0 To Me.Controls.Count - 1
                        If Mid(cbox.Parent.Parent.Name, 1, cbox.Parent.Parent.Name.IndexOf("GroupBox")) + "ComboBox" = Me.Controls(cont).Name Then
                            Dim msender As ComboBox = CType(Me.Controls(cont), ComboBox)
                            WriteReflexive(Mid(cbox.Parent.Parent.Name, 1, cbox.Parent.Parent.Name.IndexOf("GroupBox")), msender.SelectedIndex)
                            Exit Sub
                        End If
                    Next
                End If
            ElseIf TypeOf sender Is RadioButton = True Then
                Dim radbut As RadioButton = CType(sender, RadioButton)
                ' Only the newly checked button stores its Tag; the button losing its check also
                ' fires, but it only repeats the write with unchanged data.
                If radbut.Checked = True Then
                    radbut.Checked = SetValue(Mid(radbut.Parent.Name, 1, radbut.Parent.Name.IndexOf("Group")), radbut.Tag)
                End If
                If radbut.Parent.Parent.Name = "MainGroupBox" Then
                    WriteTag()
                Else

                    For cont = 0 To Me.Controls.Count - 1
                        If Mid(radbut.Parent.Parent.Name, 1, radbut.Parent.Parent.Name.IndexOf("GroupBox")) + "ComboBox" = Me.Controls(cont).Name Then
                            Dim msender As ComboBox = CType(Me.Controls(cont), ComboBox)
                            WriteReflexive(Mid(radbut.Parent.Parent.Name, 1, radbut.Parent.Parent.Name.IndexOf("GroupBox")), msender.SelectedIndex)
                            Exit Sub
                        End If
                    Next
                End If
            Else
                Exit Sub
            End If
        Catch err As Exception
            ' A value that will not convert, or a name with no matching struct or control, ends up
            ' here; the method then still sets changesMade.
            MessageBox.Show("Input Not Sucessful, Please Check your XML Plugins.", "Plugin Error")
        End Try
        changesMade = True
    End Sub
    ''' <summary>
    ''' Reads up to size characters through the reader's encoding and stops after a null. The array
    ''' has size + 1 slots and is returned whole, so the string is size + 1 characters long, with
    ''' unused slots holding null characters: string32 gives 33.
    ''' </summary>
    Function ReadString(ByRef br As IO.BinaryReader, ByVal size As Int64) As String
        Dim x As Int64
        Dim vals(size) As Char
        While x < size
            vals(x) = br.ReadChar
            If vals(x) = Chr(0) Then Exit While
            x += 1
        End While
        Return vals
    End Function
    ''' <summary>
    ''' Fills data for each value of struct 0 by seeking to the selected tag's offset plus the
    ''' value's offset. A reflexive reads two Int32s, count and then pointer, which LoadPluginUI and
    ''' the reflexive routines depend on. Finally closes the file even when a read fails.
    ''' </summary>
    Function ReadTagForPlugin()
        Dim fs As New FileStream(entity.Maps.map(EntityPluginMapNumber).filePath, FileMode.Open)
        Dim br As New BinaryReader(fs)
        Try
        For value = 0 To plugin_struct(0).values.Length - 1
            ' The tag's offset is used as a file position as it stands, whereas reflexive pointers
            ' have mapMagic removed first.
            br.BaseStream.Seek(entity.Maps.map(EntityPluginMapNumber).SelectedMeta.offset + plugin_struct(0).values(value).offset, SeekOrigin.Begin)
            Select Case plugin_struct(0).values(value).type
                Case "float"
                    plugin_struct(0).values(value).data = br.ReadSingle()
                Case "string32"
                    plugin_struct(0).values(value).data = ReadString(br, 32)
                Case "string256"
                    plugin_struct(0).values(value).data = ReadString(br, 256)
                Case "unicode64"
                    plugin_struct(0).values(value).data = ReadUnicodeString(br, 64)
                Case "unicode256"
                    plugin_struct(0).values(value).data = ReadUnicodeString(br, 256)
                Case "id32"
                    plugin_struct(0).values(value).data = br.ReadInt32()
                Case "integer"
                    plugin_struct(0).values(value).data = br.ReadInt32()
                Case "short", "id16"
                    plugin_struct(0).values(value).data = br.ReadInt16()
                Case "reflexive"
                    plugin_struct(0).values(value).count = br.ReadInt32()
                    plugin_struct(0).values(value).data = br.ReadInt32()
                Case "bitmask32"
                    ' BitMask wraps the raw Int32; the write routines get it back through ToInt.
                    plugin_struct(0).values(value).data = New BitMask(br.ReadInt32())
            End Select

        Next
        Finally
        br.Close()
        br = Nothing
        fs.Close()
        fs = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes back every value of struct 0, not only the edited one, at the positions
    ''' ReadTagForPlugin read from. Edited numbers arrive as text-box strings, so an empty string
    ''' becomes 0 before conversion; other text that will not convert throws to SomethingEdited.
    ''' </summary>
    Function WriteTag()
        Dim fs As New FileStream(entity.Maps.map(EntityPluginMapNumber).filePath, FileMode.Open)
        Dim bw As New BinaryWriter(fs)
        Try
        For value = 0 To plugin_struct(0).values.Length - 1
            bw.BaseStream.Seek(entity.Maps.map(EntityPluginMapNumber).SelectedMeta.offset + plugin_struct(0).values(value).offset, SeekOrigin.Begin)
            Select Case plugin_struct(0).values(value).type
                Case "float"
                    If TypeOf plugin_struct(0).values(value).data Is String = True Then
                        If plugin_struct(0).values(value).data = "" Then
                            plugin_struct(0).values(value).data = 0
                        End If
                    End If
                    Dim my_writer As Single = CType(plugin_struct(0).values(value).data, Single)
                    bw.Write(my_writer)
                Case "string32", "string256"
                    Dim my_writer As String = CType(plugin_struct(0).values(value).data, String)
                    Dim str_size As Integer = If(plugin_struct(0).values(value).type = "string32", 32, 256)
                    For mcount = 0 To str_size - 1
                        ' Pads to exactly 32 or 256 characters with zero bytes and drops anything
                        ' longer; each Char goes through the writer's encoding.
                        If mcount >= my_writer.Length Then
                            bw.Write(CByte(0))
                        Else
                            bw.Write(my_writer.Chars(mcount))
                        End If
                    Next
                Case "unicode64"
                    ' WriteUnicodeString counts characters at two bytes each, so 32 and 128 fill
                    ' the 64 and 256 bytes that ReadUnicodeString reads.
                    WriteUnicodeString(bw, CType(plugin_struct(0).values(value).data, String), 32)
                Case "unicode256"
                    WriteUnicodeString(bw, CType(plugin_struct(0).values(value).data, String), 128)
                Case "id32", "integer"
                    If TypeOf plugin_struct(0).values(value).data Is String = True Then
                        If plugin_struct(0).values(value).data = "" Then
                            plugin_struct(0).values(value).data = 0
                        End If
                    End If
                    Dim my_writer As Integer = CType(plugin_struct(0).values(value).data, Integer)
                    bw.Write(my_writer)
                Case "short", "id16"
                    If TypeOf plugin_struct(0).values(value).data Is String = True Then
                        If plugin_struct(0).values(value).data = "" Then
                            plugin_struct(0).values(value).data = 0
                        End If
                    End If
                    Dim my_writer As Short = CType(plugin_struct(0).values(value).data, Short)
                    bw.Write(my_writer)
                Case "reflexive"
                    If TypeOf plugin_struct(0).values(value).data Is String = True Then
                        If plugin_struct(0).values(value).data = "" Then
                            plugin_struct(0).values(value).data = 0
                        End If
                    End If
                    ' Writes count first and pointer second, the order ReadTagForPlugin reads
                    ' them.
                    Dim my_writer1 As Integer = plugin_struct(0).values(value).count
                    Dim my_writer2 As Integer = CType(plugin_struct(0).values(value).data, Integer)
                    bw.Write(my_writer1)
                    bw.Write(my_writer2)
                Case "bitmask32"
                    Dim my_writer As Integer = CType(plugin_struct(0).values(value).data.ToInt, Integer)
                    bw.Write(my_writer)
            End Select

        Next
        Finally
        bw.Close()
        bw = Nothing
        fs.Close()
        fs = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes one element of a reflexive back to the map. type is both the reflexive's name in
    ''' struct 0 and the name of the struct describing its elements, and num is the element index.
    ''' </summary>
    Function WriteReflexive(ByVal type As String, ByVal num As Integer)
        ' num is the ComboBox's SelectedIndex, -1 while no element is chosen: nothing to write to.
        If num < 0 Then Exit Function
        Dim fs As New FileStream(entity.Maps.map(EntityPluginMapNumber).filePath, FileMode.Open)
        Dim bw As New BinaryWriter(fs)
        Dim offset_
        Try
        For cont = 0 To plugin_struct(0).values.Length - 1
            ' When several struct-0 values share the name, the last one's pointer is used.
            If plugin_struct(0).values(cont).name = type Then
                offset_ = plugin_struct(0).values(cont).data
            End If
        Next
        Dim counter As Integer
        For tagstruct = 0 To plugin_struct.Length - 1
            ' counter stays 0 when no struct has this name, so struct 0's layout would be used.
            If plugin_struct(tagstruct).name = type Then counter = tagstruct
        Next
        ' The stored pointer becomes a file position by subtracting mapMagic, then whole struct
        ' sizes skip to element num: pointer 5000, mapMagic 1000, num 2 and size 16 give 4000 + 32
        ' = 4032.
        offset_ = offset_ - halomap.mapMagic + (num * plugin_struct(counter).size)
        For value = 0 To plugin_struct(counter).values.Length - 1
            bw.BaseStream.Seek(offset_ + plugin_struct(counter).values(value).offset, SeekOrigin.Begin)
            Select Case plugin_struct(counter).values(value).type
                Case "float"
                    Dim my_writer As Single = CType(plugin_struct(counter).values(value).data, Single)
                    bw.Write(my_writer)
                Case "string32"
                    Dim my_writer As Byte = 0
                    Dim mcount As Integer = 0
                    ' Writes exactly 32 units, characters first and then zero bytes; longer text
                    ' is cut at 32.
                    While mcount <= 31
                        If mcount >= plugin_struct(counter).values(value).data.Length OrElse plugin_struct(counter).values(value).data.Chars(mcount) Is Nothing Then
                            bw.Write(my_writer)
                        Else
                            bw.Write(plugin_struct(counter).values(value).data.Chars(mcount))
                        End If
                        mcount += 1
                    End While
                Case "string256"
                    Dim my_writer As Byte = 0
                    Dim mcount As Integer = 0
                    While mcount <= 255
                        If mcount >= plugin_struct(counter).values(value).data.Length OrElse plugin_struct(counter).values(value).data.Chars(mcount) Is Nothing Then
                            bw.Write(my_writer)
                        Else
                            bw.Write(plugin_struct(counter).values(value).data.Chars(mcount))
                        End If
                        mcount += 1
                    End While
                Case "unicode64"
                    WriteUnicodeString(bw, CType(plugin_struct(counter).values(value).data, String), 32)
                Case "unicode256"
                    WriteUnicodeString(bw, CType(plugin_struct(counter).values(value).data, String), 128)
                Case "id32", "integer"
                    Dim my_writer As Integer = CType(plugin_struct(counter).values(value).data, Integer)
                    bw.Write(my_writer)
                Case "short", "id16"
                    Dim my_writer As Short = CType(plugin_struct(counter).values(value).data, Short)
                    bw.Write(my_writer)
                Case "bitmask32"
                    Dim my_writer As Integer = CType(plugin_struct(counter).values(value).data.ToInt, Integer)
                    bw.Write(my_writer)
            End Select

        Next
        Finally
        bw.Close()
        bw = Nothing
        fs.Close()
        fs = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads element num of the reflexive named type into that struct's values, using the same
    ''' pointer math as WriteReflexive. SomethingEdited calls it when a combo selection changes,
    ''' before rebuilding the UI.
    ''' </summary>
    Function ReadReflexive(ByVal type As String, ByVal num As Integer)
        Dim fs As New FileStream(entity.Maps.map(EntityPluginMapNumber).filePath, FileMode.Open)
        Dim br As New BinaryReader(fs)
        Dim i As Integer
        Dim offset_ As Object
        Try
        For cont = 0 To plugin_struct(0).values.Length - 1
            If plugin_struct(0).values(cont).name = type Then
                offset_ = plugin_struct(0).values(cont).data
            End If
        Next
        Dim counter As Integer
        For tagstruct = 0 To plugin_struct.Length - 1
            If plugin_struct(tagstruct).name = type Then counter = tagstruct
        Next
        offset_ = offset_ - halomap.mapMagic + (num * plugin_struct(counter).size)
        ' Only the listed types are read; a value of any other type, including reflexive, keeps
        ' the data it had.
        For value = 0 To plugin_struct(counter).values.Length - 1
            br.BaseStream.Seek(offset_ + plugin_struct(counter).values(value).offset, SeekOrigin.Begin)
            Select Case plugin_struct(counter).values(value).type
                Case "float"
                    plugin_struct(counter).values(value).data = br.ReadSingle()
                Case "string32"
                    plugin_struct(counter).values(value).data = ""
                    i = 0
                    ' Reads single bytes as characters until 31 are read or the next character is
                    ' a line feed or carriage return. Null bytes do not stop the read and end up
                    ' in the string; string256 below does the same up to 255.
                    While i < 31 And br.PeekChar <> 10 And br.PeekChar <> 13
                        plugin_struct(counter).values(value).data = plugin_struct(counter).values(value).data & Chr(br.ReadByte())
                        i += 1
                    End While
                Case "string256"
                    plugin_struct(counter).values(value).data = ""
                    i = 0
                    While i < 255 And br.PeekChar <> 10 And br.PeekChar <> 13
                        plugin_struct(counter).values(value).data = plugin_struct(counter).values(value).data & Chr(br.ReadByte())
                        i += 1
                    End While
                Case "unicode64"
                    plugin_struct(counter).values(value).data = ReadUnicodeString(br, 64)
                Case "unicode256"
                    plugin_struct(counter).values(value).data = ReadUnicodeString(br, 256)
                Case "id32", "integer"
                    plugin_struct(counter).values(value).data = br.ReadInt32()
                Case "short", "id16"
                    plugin_struct(counter).values(value).data = br.ReadInt16()
                Case "bitmask32"
                    plugin_struct(counter).values(value).data = New BitMask(br.ReadInt32())
            End Select

        Next
        Finally
        br.Close()
        br = Nothing
        fs.Close()
        fs = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stores val in the first value, in any struct, whose name matches with spaces ignored, and
    ''' returns False when nothing matches. Duplicate names across structs resolve to the earlier
    ''' struct. The result decides whether a clicked radio button stays checked.
    ''' </summary>
    Function SetValue(ByVal valName As String, ByVal val As Object) As Boolean
        For tagstruct = 0 To plugin_struct.Length - 1
            For value = 0 To plugin_struct(tagstruct).values.Length - 1
                If plugin_struct(tagstruct).values(value).name.Replace(" ", "") = valName.Replace(" ", "") Then
                    plugin_struct(tagstruct).values(value).data = val
                    Return True
                End If
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Toggles bit val of the first matching bitmask32 value and returns that bit's new state. A
    ''' matching value with no data gives False at once; a match that is not a bitmask is passed
    ''' over. With no bitmask match, the function ends with the Boolean default, False.
    ''' </summary>
    Function SetOption(ByVal valName As String, ByVal val As Object) As Boolean
        For tagstruct = 0 To plugin_struct.Length - 1
            For value = 0 To plugin_struct(tagstruct).values.Length - 1
                If plugin_struct(tagstruct).values(value).name.Replace(" ", "") = valName.Replace(" ", "") Then
                    If plugin_struct(tagstruct).values(value).data Is Nothing = True Then Return False
                    If plugin_struct(tagstruct).values(value).type = "bitmask32" Then
                        plugin_struct(tagstruct).values(value).data.ToggleBit(val)
                        Return plugin_struct(tagstruct).values(value).data.BitOn(val)
                    End If
                End If
            Next
        Next
    End Function
    Function Structs(ByVal index As Integer) As TAG_STRUCT
        Return plugin_struct(index)
    End Function
    ''' <summary>
    ''' Linear search by exact name; with no match, the result is a default TAG_STRUCT whose name
    ''' and values are Nothing.
    ''' </summary>
    Function Structs(ByVal name As String) As TAG_STRUCT
        Dim x As Integer
        While (x < plugin_struct.Length AndAlso plugin_struct(x).name <> name)
            x += 1
        End While
        If (x = plugin_struct.Length) Then
            Return Nothing
        Else
            Return plugin_struct(x)
        End If
    End Function

    ''' <summary>
    ''' size is in bytes, and size / 2 UTF-16 units are read as Int16. Reading stops at the first
    ''' zero or negative unit, so units at or above 0x8000 also end the string. The array has size /
    ''' 2 + 1 slots and is returned whole, so unicode64 gives a 33-character string padded with
    ''' nulls.
    ''' </summary>
    Function ReadUnicodeString(ByRef br As IO.BinaryReader, ByVal size As Int64) As String
        Dim x As Int64
        Dim vals(size / 2) As Char
        Dim temp As Int16
        While x < (size / 2)
            temp = br.ReadInt16()
            If temp <= 0 Then Exit While
            vals(x) = ChrW(temp)

            x += 1
        End While
        Return New String(vals)
    End Function
    ''' <summary>
    ''' size counts characters. Each one is written as a two-byte UShort code, and a shorter string
    ''' is padded with two zero bytes per missing character, so size 32 writes 64 bytes. A longer
    ''' string is cut at size characters.
    ''' </summary>
    Sub WriteUnicodeString(ByRef bw As IO.BinaryWriter, ByVal str As String, ByVal size As Int64)
        Dim zero_val As Byte = 0
        Dim i As Int64
        For i = 0 To size - 1
            If i >= str.Length Then
                bw.Write(zero_val)
                bw.Write(zero_val)
            Else
                Dim my_let As UShort = CUShort(AscW(str.Chars(i)))
                bw.Write(my_let)
            End If
        Next
    End Sub
#End Region

End Class
