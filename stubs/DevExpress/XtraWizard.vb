' Stand-in for DevExpress, written for this project: the XtraWizard page walker its main form is built on.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Utils

Namespace DevExpress.XtraWizard

    Public Enum Direction
        Forward
        Backward
    End Enum

    Public Class WizardPageValidatingEventArgs
        Inherits EventArgs

        Friend Sub New(way As Direction)
            Direction = way
        End Sub

        Public ReadOnly Property Direction As Direction
        Public Property Valid As Boolean = True
        Public Property ErrorText As String
    End Class

    Public Class WizardPageChangingEventArgs
        Inherits EventArgs

        Friend Sub New(prevPage As BaseWizardPage, page As BaseWizardPage, way As Direction)
            Me.PrevPage = prevPage
            Me.Page = page
            Direction = way
        End Sub

        Public ReadOnly Property PrevPage As BaseWizardPage
        ''' <summary>The page to show; a handler may send the wizard elsewhere.</summary>
        Public Property Page As BaseWizardPage
        Public ReadOnly Property Direction As Direction
    End Class

    ''' <summary>A page: a panel holding the Designer's controls, shown by its WizardControl.</summary>
    Public Class BaseWizardPage
        Inherits Panel

        Private _allowBack As Boolean = True
        Private _allowFinish As Boolean = True
        Private _allowCancel As Boolean = True
        Friend Owner As WizardControl

        Public Event PageInit As EventHandler
        Public Event PageCommit As EventHandler
        Public Event PageValidating(sender As Object, e As WizardPageValidatingEventArgs)

        Public Property AllowBack As Boolean
            Get
                Return _allowBack
            End Get
            Set(allow As Boolean)
                _allowBack = allow
                Owner?.UpdateButtons()
            End Set
        End Property

        Public Property AllowFinish As Boolean
            Get
                Return _allowFinish
            End Get
            Set(allow As Boolean)
                _allowFinish = allow
                Owner?.UpdateButtons()
            End Set
        End Property

        Public Property AllowCancel As Boolean
            Get
                Return _allowCancel
            End Get
            Set(allow As Boolean)
                _allowCancel = allow
                Owner?.UpdateButtons()
            End Set
        End Property

        ''' <summary>The line shown under the page title in the wizard's header.</summary>
        Friend Overridable ReadOnly Property Description As String
            Get
                Return ""
            End Get
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Owner?.UpdateHeader()
        End Sub

        Friend Sub RaisePageInit()
            RaiseEvent PageInit(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaisePageCommit()
            RaiseEvent PageCommit(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaisePageValidating(e As WizardPageValidatingEventArgs)
            RaiseEvent PageValidating(Me, e)
        End Sub
    End Class

    Public Class WizardPage
        Inherits BaseWizardPage

        Private _descriptionText As String = ""

        Public Property DescriptionText As String
            Get
                Return _descriptionText
            End Get
            Set(text As String)
                _descriptionText = text
                Owner?.UpdateHeader()
            End Set
        End Property

        Friend Overrides ReadOnly Property Description As String
            Get
                Return _descriptionText
            End Get
        End Property
    End Class

    Public Class WelcomeWizardPage
        Inherits BaseWizardPage

        Public Property IntroductionText As String = ""

        Friend Overrides ReadOnly Property Description As String
            Get
                Return IntroductionText
            End Get
        End Property
    End Class

    Public Class CompletionWizardPage
        Inherits BaseWizardPage

        Public Property FinishText As String = ""
        Public Property ProceedText As String = ""

        Friend Overrides ReadOnly Property Description As String
            Get
                Return String.Join(" ", {FinishText, ProceedText}.Where(Function(t) Not String.IsNullOrEmpty(t)))
            End Get
        End Property
    End Class

    Public Class WizardPageCollection
        Inherits RangeCollection(Of BaseWizardPage)

        Private ReadOnly _owner As WizardControl

        Friend Sub New(owner As WizardControl)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As BaseWizardPage)
            MyBase.InsertItem(index, item)
            _owner.Attach(item)
        End Sub
    End Class

    ''' <summary>
    ''' Shows its Pages one at a time, in order, under a header with the page's title and description,
    ''' above a bar of Back, Next (Finish on the last page) and Cancel buttons.
    ''' </summary>
    Public Class WizardControl
        Inherits Control
        Implements ISupportInitialize

        Private Const HeaderHeight As Integer = 70
        Private Const BarHeight As Integer = 46
        Private Const ExteriorBandWidth As Integer = 185
        Private ReadOnly _header As New Panel With {.BackColor = SystemColors.Window}
        Private ReadOnly _title As New Label With {.Location = New Point(16, 12), .AutoSize = True, .UseMnemonic = False}
        Private ReadOnly _description As New Label With {.Location = New Point(28, 36), .AutoEllipsis = True, .UseMnemonic = False}
        Private ReadOnly _bar As New Panel
        Private ReadOnly _back As New Button With {.Text = "< &Back"}
        Private ReadOnly _next As New Button With {.Text = "&Next >"}
        Private ReadOnly _finish As New Button With {.Text = "&Finish"}
        Private ReadOnly _cancel As New Button With {.Text = "Cancel"}
        Private _selected As BaseWizardPage

        Public Event SelectedPageChanging(sender As Object, e As WizardPageChangingEventArgs)
        Public Event CancelClick As CancelEventHandler
        Public Event FinishClick As CancelEventHandler

        Public Sub New()
            Pages = New WizardPageCollection(Me)
            _title.Font = New Font(Font.FontFamily, 11, FontStyle.Bold)
            _header.Controls.AddRange(New Control() {_title, _description})
            _bar.Controls.AddRange(New Control() {_back, _next, _finish, _cancel})
            Controls.AddRange(New Control() {_header, _bar})
            AddHandler _header.Paint, Sub(s As Object, e As PaintEventArgs) e.Graphics.DrawLine(SystemPens.ControlDark, 0, HeaderHeight - 1, _header.Width, HeaderHeight - 1)
            AddHandler _bar.Paint, Sub(s As Object, e As PaintEventArgs) e.Graphics.DrawLine(SystemPens.ControlDark, 0, 0, _bar.Width, 0)
            AddHandler _back.Click, Sub() Navigate(Direction.Backward)
            AddHandler _next.Click, Sub() Navigate(Direction.Forward)
            AddHandler _finish.Click, AddressOf OnFinishClick
            AddHandler _cancel.Click, AddressOf OnCancelClick
        End Sub

        Public ReadOnly Property Pages As WizardPageCollection

        Public Property CancelText As String
            Get
                Return _cancel.Text
            End Get
            Set(text As String)
                _cancel.Text = text
            End Set
        End Property

        Public Property FinishText As String
            Get
                Return _finish.Text
            End Get
            Set(text As String)
                _finish.Text = text
            End Set
        End Property

        ''' <summary>Setting it shows that page straight away and raises its PageInit.</summary>
        Public Property SelectedPage As BaseWizardPage
            Get
                Return _selected
            End Get
            Set(page As BaseWizardPage)
                ShowPage(page)
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Friend Sub Attach(page As BaseWizardPage)
            page.Owner = Me
            page.Visible = page Is _selected
            If page.Parent IsNot Me Then Controls.Add(page)
            PerformLayout()
        End Sub

        ' The first page is shown once the form is up, so its PageInit runs after the form's Load.
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            If _selected Is Nothing AndAlso Pages.Count > 0 Then ShowPage(Pages(0))
        End Sub

        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            _header.SetBounds(0, 0, Width, HeaderHeight)
            _description.SetBounds(28, 36, Math.Max(0, Width - 44), HeaderHeight - 40)
            _bar.SetBounds(0, Height - BarHeight, Width, BarHeight)
            ' Welcome and completion pages leave a band on the left, as the real ones do for their
            ' picture, so their controls keep the width they were designed with.
            For Each page In Pages
                Dim band = If(TypeOf page Is WizardPage, 0, ExteriorBandWidth)
                page.SetBounds(16 + band, HeaderHeight + 10, Math.Max(0, Width - 32 - band), Math.Max(0, Height - HeaderHeight - BarHeight - 18))
            Next
            UpdateButtons()
        End Sub

        ' SelectedPageChanging, then the current page's PageValidating (an invalid page stays and
        ' shows its ErrorText), PageCommit when moving forward, then PageInit on the page shown.
        Private Sub Navigate(way As Direction)
            Dim index = Pages.IndexOf(_selected) + If(way = Direction.Forward, 1, -1)
            If index < 0 OrElse index >= Pages.Count Then Return
            Dim changing As New WizardPageChangingEventArgs(_selected, Pages(index), way)
            RaiseEvent SelectedPageChanging(Me, changing)
            Dim validating As New WizardPageValidatingEventArgs(way)
            _selected.RaisePageValidating(validating)
            If Not validating.Valid Then
                If Not String.IsNullOrEmpty(validating.ErrorText) Then
                    MessageBox.Show(FindForm(), validating.ErrorText, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                Return
            End If
            If way = Direction.Forward Then _selected.RaisePageCommit()
            ShowPage(changing.Page)
        End Sub

        Private Sub ShowPage(page As BaseWizardPage)
            _selected = page
            For Each other In Pages
                other.Visible = other Is page
            Next
            UpdateHeader()
            UpdateButtons()
            page.RaisePageInit()
        End Sub

        Private Sub OnFinishClick(sender As Object, e As EventArgs)
            ' A FinishClick handler can set Cancel, but this stub never reads it, so nothing
            ' follows from the click here. In DevExpress, a Finish click closes the form holding
            ' the wizard unless a FinishClick handler sets Cancel to True.
            RaiseEvent FinishClick(Me, New CancelEventArgs())
        End Sub

        Private Sub OnCancelClick(sender As Object, e As EventArgs)
            ' A CancelClick handler's Cancel value is never read either, so nothing happens after
            ' the event is raised. In DevExpress, the Cancel button closes the wizard's form
            ' unless a CancelClick handler sets Cancel to True.
            RaiseEvent CancelClick(Me, New CancelEventArgs())
        End Sub

        Friend Sub UpdateHeader()
            _title.Text = _selected?.Text
            _description.Text = _selected?.Description
        End Sub

        Friend Sub UpdateButtons()
            If _selected Is Nothing Then Return
            Dim index = Pages.IndexOf(_selected)
            Dim last = index = Pages.Count - 1
            _back.Enabled = index > 0 AndAlso _selected.AllowBack
            _next.Visible = Not last
            _finish.Visible = last
            _finish.Enabled = _selected.AllowFinish
            _cancel.Enabled = _selected.AllowCancel
            ' Right to left: Cancel, then Next or Finish, then Back.
            Dim x = _bar.Width - 12
            For Each button In If(last, {_cancel, _finish, _back}, {_cancel, _next, _back})
                x -= 80
                button.SetBounds(x, 11, 80, 25)
                x -= 6
            Next
        End Sub
    End Class

End Namespace
