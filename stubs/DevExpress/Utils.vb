' Stand-in for DevExpress, written for this project: the DevExpress.Utils types its Designer code sets.
Imports System.Drawing
Imports System.Windows.Forms

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum WordWrap
        [Default]
        Wrap
        NoWrap
    End Enum

    Public Enum ToolTipAnchor
        [Default]
    End Enum

    ' The Designer passes Keys.None: the project gives its editor buttons no shortcut.
    Public Class KeyShortcut
        Public Sub New(key As Keys)
        End Sub
    End Class

    Public Class SuperToolTip
    End Class

    ''' <summary>Colours and font of one visual element; the Use* options say which of them apply.</summary>
    Public Class AppearanceObject
        Public Property BackColor As Color
        Public Property Font As Font
        Public ReadOnly Property Options As New AppearanceOptions()
        Public ReadOnly Property TextOptions As New TextOptions()

        Public Sub Assign(source As AppearanceObject)
            BackColor = source.BackColor
            Font = source.Font
            Options.UseBackColor = source.Options.UseBackColor
            Options.UseFont = source.Options.UseFont
            Options.UseTextOptions = source.Options.UseTextOptions
            TextOptions.WordWrap = source.TextOptions.WordWrap
        End Sub
    End Class

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseFont As Boolean
        Public Property UseTextOptions As Boolean
    End Class

    Public Class TextOptions
        Public Property WordWrap As WordWrap
    End Class

    Public Class SerializableAppearanceObject
        Inherits AppearanceObject
    End Class

    ''' <summary>A list the Designer fills with AddRange.</summary>
    Public Class RangeCollection(Of T)
        Inherits System.Collections.ObjectModel.Collection(Of T)

        Public Sub AddRange(items As T())
            For Each entry In items
                Add(entry)
            Next
        End Sub
    End Class

End Namespace
