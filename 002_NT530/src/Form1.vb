' Declares the fields of the main window's partial class: timing values, a receive offset, a
' command dictionary, a list of named send nodes, a worker thread and the Windows Forms and
' FlexCell controls. Its reference-type fields stay Nothing until assigned. The DesignerGenerated
' attribute marks the class as Windows Forms designer code.
Imports System.Threading
Imports FlexCell

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Two DateTime stamps plus a TimeSpan, the type that subtracting one DateTime from another
    ''' yields. As value types they start at their default values rather than Nothing.
    ''' </summary>
    Private _nowTime As DateTime
    Private _lastTime As DateTime
    Private _timeInterval As TimeSpan
    Private _recvOffset As Integer
    Private periodic_reporting_switch As Byte

    Public TextBox2check As Boolean
    ''' <summary>
    ''' Maps String keys to byte arrays. If the dictionary is constructed without a comparer, keys
    ''' match case-sensitively, so two keys that differ only in case are separate entries. The field
    ''' is Nothing until a dictionary is assigned.
    ''' </summary>
    Public CommandSetDic As Dictionary(Of String, Byte())
    ''' <summary>
    ''' Each element is a named tuple. The trailing underscore in Alias_ is needed because Alias is
    ''' a reserved word in Visual Basic.
    ''' </summary>
    Public SendNodes As List(Of (Alias_ As String, SendNode As SendNode))
    Public StartSendThread As Thread
    Public RTC_Time As Date

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses in this class bind to these controls' events. Assigning a
    ''' different control to one of these fields moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents TextBox7 As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents Label28 As Label
    Friend WithEvents Label25 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents TextBox20 As TextBox
    Friend WithEvents TextBox18 As TextBox
    Friend WithEvents TextBox16 As TextBox
    Friend WithEvents TextBox19 As TextBox
    Friend WithEvents TextBox17 As TextBox
    Friend WithEvents TextBox15 As TextBox
    Friend WithEvents Label37 As Label
    Friend WithEvents Label34 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents Label36 As Label
    Friend WithEvents Label33 As Label
    Friend WithEvents Label30 As Label
    Friend WithEvents CheckBox4 As CheckBox
    Friend WithEvents TextBox21 As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents TextBox24 As TextBox
    Friend WithEvents TextBox22 As TextBox
    Friend WithEvents TextBox23 As TextBox
    Friend WithEvents Label29 As Label
    Friend WithEvents Label26 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents Label35 As Label
    Friend WithEvents Label32 As Label
    ''' <summary>
    ''' Fully qualified because Imports System.Threading also brings System.Threading.Timer into
    ''' scope, which would make a bare Timer ambiguous.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Button8 As Button
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents SplitContainer3 As SplitContainer
    Friend WithEvents Label38 As Label
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents SplitContainer4 As SplitContainer
    Friend WithEvents ToolStrip1 As ToolStrip
    ''' <summary>
    ''' Grid is resolved through the imported FlexCell namespace.
    ''' </summary>
    Friend WithEvents ProcessTable As Grid
    Friend WithEvents Grid_table As Grid
    Friend WithEvents ToolStripLabel1 As ToolStripLabel
    Friend WithEvents T_CommandAlias As ToolStripTextBox
    Friend WithEvents ToolStripLabel2 As ToolStripLabel
    Friend WithEvents ToolStripTextBox2 As ToolStripTextBox
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents ToolStripButton2 As ToolStripButton
    Friend WithEvents ToolStripButton3 As ToolStripButton
    Friend WithEvents ToolStripComboBox1 As ToolStripComboBox
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents ToolStripButton5 As ToolStripButton
    Friend WithEvents ToolStripButton6 As ToolStripButton
    Friend WithEvents ToolStripButton4 As ToolStripButton
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents Label39 As Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Button24 As Button
    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents Label40 As Label
    Friend WithEvents Label41 As Label
    Friend WithEvents ToolStripLabel3 As ToolStripLabel
    Friend WithEvents ToolStripTextBox1 As ToolStripTextBox
    Friend WithEvents CheckBox5 As CheckBox
End Class
