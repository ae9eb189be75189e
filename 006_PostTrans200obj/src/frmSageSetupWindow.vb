Partial Public Class frmSageSetupWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because these fields are declared WithEvents, assigning a new control to one moves every
    ''' Handles-bound handler onto the new instance and detaches it from the old one, so a swapped
    ''' control needs no manual re-wiring.
    ''' </summary>
    Friend WithEvents txtSmallHelp As System.Windows.Forms.Label
    ''' <summary>
    ''' Friend access exposes each of these controls to any code in the same assembly, not just this
    ''' form, so renaming or retyping one can break callers outside the class.
    ''' </summary>
    Friend WithEvents Label40 As System.Windows.Forms.Label
    ''' <summary>
    ''' Setting Enabled to False on a GroupBox also disables every control placed inside it, which
    ''' locks a whole block of settings at once.
    ''' </summary>
    Friend WithEvents GroupBox14 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' A TabPage is shown only while it sits in a TabControl's TabPages collection, and removing it
    ''' from that collection hides it without disposing its child controls.
    ''' </summary>
    Friend WithEvents TabJournal As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox31 As System.Windows.Forms.GroupBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    ''' <summary>
    ''' In a CheckedListBox, the checked state is held per item index. Reordering or inserting items
    ''' shifts which option each check applies to.
    ''' </summary>
    Friend WithEvents CheckedListJournal As System.Windows.Forms.CheckedListBox
    ''' <summary>
    ''' Until a control is assigned to one of these fields, the field holds Nothing, and reading any
    ''' member through it raises a NullReferenceException.
    ''' </summary>
    Friend WithEvents Button94 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    ''' <summary>
    ''' txtA14, txtA1, txtA13 and txtRegistration are Labels, while txtA6, txtA67, txtA66, txtA16
    ''' and txtA11 are TextBoxes. Only the TextBoxes accept typed input.
    ''' </summary>
    Friend WithEvents txtA14 As System.Windows.Forms.Label
    Friend WithEvents Button68 As System.Windows.Forms.Button
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' ItemCheck on a CheckedListBox fires before the checked state changes, so a handler must read
    ''' e.NewValue rather than GetItemChecked to see the new state.
    ''' </summary>
    Friend WithEvents CheckedListBoxConformation As System.Windows.Forms.CheckedListBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' With CheckOnClick left False, the first click on an item only selects it, and a second click
    ''' toggles its box.
    ''' </summary>
    Friend WithEvents CheckedListBoxLineOptions As System.Windows.Forms.CheckedListBox
    Friend WithEvents TabAdj As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox33 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckedListADJ As System.Windows.Forms.CheckedListBox
    Friend WithEvents Button95 As System.Windows.Forms.Button
    Friend WithEvents TabSwitches As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Button71 As System.Windows.Forms.Button
    Friend WithEvents CheckedListBoxHeaderOptions As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtA1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox29 As System.Windows.Forms.GroupBox
    Friend WithEvents Button85 As System.Windows.Forms.Button
    Friend WithEvents TabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Button70 As System.Windows.Forms.Button
    ''' <summary>
    ''' With UseMnemonic on, which is the default, a single ampersand in a Label's Text is drawn as
    ''' an underline under the next character, so a literal ampersand must be doubled.
    ''' </summary>
    Friend WithEvents txtRegistration As System.Windows.Forms.Label
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' MaxLength limits only what the user types (32767 characters by default), and text assigned
    ''' from code is not cut short by it.
    ''' </summary>
    Friend WithEvents txtA6 As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents txtA13 As System.Windows.Forms.Label
    ''' <summary>
    ''' Setting SelectedIndex or SelectedTab from code raises SelectedIndexChanged, so choosing the
    ''' starting tab also runs any handler bound to that event.
    ''' </summary>
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabOrder As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox20 As System.Windows.Forms.GroupBox
    Friend WithEvents Button62 As System.Windows.Forms.Button
    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents Label57 As System.Windows.Forms.Label
    Friend WithEvents txtA67 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox19 As System.Windows.Forms.GroupBox
    Friend WithEvents Button83 As System.Windows.Forms.Button
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents Button39 As System.Windows.Forms.Button
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents txtA66 As System.Windows.Forms.TextBox
    Friend WithEvents TabLookup As System.Windows.Forms.TabPage
    Friend WithEvents TabControl2 As System.Windows.Forms.TabControl
    Friend WithEvents TabLSwitches As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox22 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' CheckedItems holds only the checked entries, in list order, so its indexes drift from item
    ''' indexes whenever an unchecked item comes first: with items A, B, C and only C checked,
    ''' CheckedItems(0) is C while C's item index is 2.
    ''' </summary>
    Friend WithEvents CheckedListBoxStockLookup As System.Windows.Forms.CheckedListBox
    Friend WithEvents GroupBox21 As System.Windows.Forms.GroupBox
    Friend WithEvents Button84 As System.Windows.Forms.Button
    Friend WithEvents CheckedListBoxAccountLookup As System.Windows.Forms.CheckedListBox
    Friend WithEvents TabLAccount As System.Windows.Forms.TabPage
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtA16 As System.Windows.Forms.TextBox
    Friend WithEvents Label115 As System.Windows.Forms.Label
    Friend WithEvents Button86 As System.Windows.Forms.Button
    Friend WithEvents TabLStock As System.Windows.Forms.TabPage
    Friend WithEvents Button87 As System.Windows.Forms.Button
    Friend WithEvents Label74 As System.Windows.Forms.Label
    Friend WithEvents TabLAddressLookup As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox26 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' The Text of a TextBox is free text that may not parse as a number, and Integer.Parse throws
    ''' on such input where Integer.TryParse returns False instead.
    ''' </summary>
    Friend WithEvents txtA11 As System.Windows.Forms.TextBox
End Class
