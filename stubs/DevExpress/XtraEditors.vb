' Stand-in for DevExpress, written for this project: the XtraEditors controls and repository items its
' main form uses, drawn with Windows Forms.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors.Controls

    Public Enum ButtonPredefines
        Combo
        Glyph
    End Enum

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
    End Enum

    Public Class EditorButtonImageOptions
    End Class

    Public Class EditorButton
        ''' <summary>
        ''' The button kind is ignored here, so the button keeps an empty caption and stays enabled
        ''' and visible, whereas DevExpress builds a combo-arrow or glyph button from it.
        ''' </summary>
        Public Sub New(kind As ButtonPredefines)
        End Sub

        ''' <summary>
        ''' Only the caption, enabled and visible flags and tool tip are kept; the kind, width,
        ''' side, image, shortcut, appearances, tag and super tip are ignored, unlike DevExpress,
        ''' which applies each of them to the button.
        ''' </summary>
        Public Sub New(kind As ButtonPredefines, caption As String, width As Integer, enabled As Boolean, visible As Boolean, isLeft As Boolean,
                       imageOptions As EditorButtonImageOptions, shortcut As KeyShortcut,
                       appearance As AppearanceObject, appearanceHovered As AppearanceObject, appearancePressed As AppearanceObject, appearanceDisabled As AppearanceObject,
                       toolTip As String, tag As Object, superTip As SuperToolTip, toolTipAnchor As ToolTipAnchor)
            Me.Caption = caption
            Me.Enabled = enabled
            Me.Visible = visible
            Me.ToolTip = toolTip
        End Sub

        Friend ReadOnly Property Caption As String = ""
        Friend ReadOnly Property Enabled As Boolean = True
        Friend ReadOnly Property Visible As Boolean = True
        Friend ReadOnly Property ToolTip As String = ""
    End Class

    Public Class CustomDisplayTextEventArgs
        Inherits EventArgs

        Friend Sub New(value As Object, displayText As String)
            Me.Value = value
            Me.DisplayText = displayText
        End Sub

        Public ReadOnly Property Value As Object
        Public Property DisplayText As String
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>Settings of an editor, kept apart from the control (the Designer's "Properties").</summary>
    Public Class RepositoryItem
        Implements ISupportInitialize

        Public Property Name As String
        Public Property AutoHeight As Boolean = True
        Public ReadOnly Property Appearance As New AppearanceObject()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>An editor made of buttons; in a grid cell its Click is raised when the user clicks the cell's button.</summary>
    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItem

        Public ReadOnly Property Buttons As New RangeCollection(Of EditorButton)
        Public Property TextEditStyle As TextEditStyles
        Public Event Click As EventHandler

        Friend Sub RaiseClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemButtonEdit

        ''' <summary>False keeps the last date when the text is cleared.</summary>
        Public Property AllowNullInput As DefaultBoolean
        Public ReadOnly Property CalendarTimeProperties As New RepositoryItemTimeEdit()
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem

        Private ReadOnly _owner As Control
        Private _maximum As Integer = 100

        Friend Sub New(owner As Control)
            _owner = owner
        End Sub

        Public Property Maximum As Integer
            Get
                Return _maximum
            End Get
            Set(max As Integer)
                _maximum = max
                _owner.Invalidate()
            End Set
        End Property

        Public Property [Step] As Integer = 10
        ''' <summary>True shows the title as a percentage, False as the position.</summary>
        Public Property PercentView As Boolean = True
        Public Property ShowTitle As Boolean
    End Class

End Namespace

Namespace DevExpress.XtraEditors

    ''' <summary>A label whose text may be HTML: line breaks are kept, other tags dropped. It sizes itself to its text.</summary>
    Public Class LabelControl
        Inherits Control

        Private _allowHtmlString As Boolean

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
            SetStyle(ControlStyles.Selectable, False)
            BackColor = Color.Transparent
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()

        Public Property AllowHtmlString As Boolean
            Get
                Return _allowHtmlString
            End Get
            Set(allow As Boolean)
                _allowHtmlString = allow
                FitText()
            End Set
        End Property

        Private ReadOnly Property Shown As String
            Get
                If Not _allowHtmlString Then Return Text
                ' Only line breaks survive and every other tag is stripped, so bold, italic,
                ' colour and size tags show as plain text, unlike DevExpress, which renders those
                ' tags when AllowHtmlString is on.
                Dim plain = Regex.Replace(Text, "<br\s*/?>", vbLf, RegexOptions.IgnoreCase)
                Return WebUtility.HtmlDecode(Regex.Replace(plain, "<[^>]*>", ""))
            End Get
        End Property

        Private ReadOnly Property Flags As TextFormatFlags
            Get
                Return TextFormatFlags.NoPrefix Or If(Appearance.TextOptions.WordWrap = WordWrap.Wrap, TextFormatFlags.WordBreak, TextFormatFlags.Default)
            End Get
        End Property

        Private Sub FitText()
            Size = TextRenderer.MeasureText(Shown, Font, Size.Empty, Flags)
            Invalidate()
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            FitText()
        End Sub

        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            FitText()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' The control's own Font and ForeColor are used; Appearance is read only for its
            ' word-wrap setting, whereas DevExpress draws with the appearance font and colours
            ' when their Use options are set.
            TextRenderer.DrawText(e.Graphics, Shown, Font, ClientRectangle, ForeColor, Flags)
        End Sub
    End Class

    ''' <summary>A date box: typed text or a date picked from the drop-down calendar; empty means no date.</summary>
    Public Class DateEdit
        Inherits Control

        Private ReadOnly _box As New TextBox With {.Dock = DockStyle.Fill}
        Private ReadOnly _drop As New Button With {.Dock = DockStyle.Right, .Width = 20, .TabStop = False}
        Private ReadOnly _calendar As New MonthCalendar With {.MaxSelectionCount = 1}
        Private ReadOnly _popup As New ToolStripDropDown With {.Padding = Padding.Empty}
        Private _value As Object

        Public Sub New()
            SetStyle(ControlStyles.Selectable, False)
            Controls.AddRange(New Control() {_box, _drop})
            _popup.Items.Add(New ToolStripControlHost(_calendar))
            AddHandler _drop.Paint, AddressOf PaintArrow
            AddHandler _drop.Click, AddressOf DropCalendar
            AddHandler _calendar.DateSelected, AddressOf PickDate
            AddHandler _box.Validated, Sub() Text = _box.Text
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemDateEdit()

        ''' <summary>A Date, or Nothing when the box is empty.</summary>
        Public Property EditValue As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                _value = If(TypeOf value Is Date, value, Nothing)
                _box.Text = If(_value Is Nothing, "", CDate(_value).ToShortDateString())
            End Set
        End Property

        ''' <summary>The date, or Date.MinValue when there is none.</summary>
        Public ReadOnly Property DateTime As Date
            Get
                Return If(_value Is Nothing, Date.MinValue, CDate(_value))
            End Get
        End Property

        ' Text that reads as a date sets it; blank text clears it unless AllowNullInput is False;
        ' anything else puts the last date back.
        Public Overrides Property Text As String
            Get
                Return If(_box Is Nothing, "", _box.Text)
            End Get
            Set(typed As String)
                If _box Is Nothing Then Return
                Dim parsed As Date
                If Date.TryParse(typed, parsed) Then
                    EditValue = parsed
                ElseIf String.IsNullOrWhiteSpace(typed) AndAlso Properties.AllowNullInput <> DefaultBoolean.False Then
                    EditValue = Nothing
                Else
                    EditValue = _value
                End If
            End Set
        End Property

        Private Sub PaintArrow(sender As Object, e As PaintEventArgs)
            Dim x = _drop.Width \ 2, y = _drop.Height \ 2
            e.Graphics.FillPolygon(If(_drop.Enabled, SystemBrushes.ControlText, SystemBrushes.GrayText),
                                   {New Point(x - 4, y - 2), New Point(x + 4, y - 2), New Point(x, y + 2)})
        End Sub

        Private Sub DropCalendar(sender As Object, e As EventArgs)
            _calendar.SetDate(If(_value Is Nothing, Date.Today, CDate(_value)))
            _popup.Show(Me, New Point(0, Height))
        End Sub

        Private Sub PickDate(sender As Object, e As DateRangeEventArgs)
            EditValue = e.Start
            _popup.Close()
        End Sub
    End Class

    ''' <summary>A time of day with up/down arrows.</summary>
    Public Class TimeEdit
        Inherits DateTimePicker

        Public Sub New()
            Format = DateTimePickerFormat.Time
            ShowUpDown = True
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemTimeEdit()

        Public Property EditValue As Object
            Get
                Return Time
            End Get
            Set(edit As Object)
                ' A null EditValue is not kept as an empty box: CDate(Nothing) is Date.MinValue,
                ' which Time then moves to midnight on the picker's earliest day, whereas a
                ' DevExpress TimeEdit can hold no value.
                Time = CDate(edit)
            End Set
        End Property

        ' Only the time of day matters; a date before the picker's range keeps its time on the earliest day.
        Public Property Time As Date
            Get
                Return Me.Value
            End Get
            Set(t As Date)
                Me.Value = If(t < MinDate, MinDate.Date.Add(t.TimeOfDay), t)
            End Set
        End Property
    End Class

    ''' <summary>A bar filled to Position out of Properties.Maximum, with an optional title.</summary>
    Public Class ProgressBarControl
        Inherits Control

        Private _position As Integer

        Public Event CustomDisplayText(sender As Object, e As CustomDisplayTextEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            SetStyle(ControlStyles.Selectable, False)
            Properties = New RepositoryItemProgressBar(Me)
        End Sub

        Public ReadOnly Property Properties As RepositoryItemProgressBar

        Public Property Position As Integer
            Get
                Return _position
            End Get
            Set(pos As Integer)
                ' The lower bound is always 0, since this stub has no Minimum, unlike DevExpress,
                ' which clamps Position between Properties.Minimum and Properties.Maximum.
                _position = Math.Max(0, Math.Min(pos, Properties.Maximum))
                Invalidate()
            End Set
        End Property

        Public Property EditValue As Object
            Get
                Return _position
            End Get
            Set(edit As Object)
                Position = CInt(edit)
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim bounds = ClientRectangle
            e.Graphics.Clear(SystemColors.Window)
            Dim max = Properties.Maximum
            If max > 0 Then e.Graphics.FillRectangle(SystemBrushes.Highlight, 1, 1, CInt((bounds.Width - 2) * _position / max), bounds.Height - 2)
            ControlPaint.DrawBorder(e.Graphics, bounds, SystemColors.ControlDark, ButtonBorderStyle.Solid)
            If Not Properties.ShowTitle Then Return
            Dim title = If(Properties.PercentView, $"{If(max > 0, Math.Round(_position * 100.0 / max), 0)}%", _position.ToString())
            Dim args As New CustomDisplayTextEventArgs(_position, title)
            RaiseEvent CustomDisplayText(Me, args)
            TextRenderer.DrawText(e.Graphics, args.DisplayText, Font, bounds, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub
    End Class

End Namespace
