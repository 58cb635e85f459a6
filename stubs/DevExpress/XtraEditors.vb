' Stand-in for the DevExpress WinForms editors (not served by any registry): each editor is the
' plain Windows Forms control it looks like, with only the members that BrireNix's forms call.
Imports System.ComponentModel

Namespace DevExpress.XtraEditors

    Public Class XtraForm
        Inherits Form
    End Class

    Public Class LabelControl
        Inherits Label
    End Class

    Public Class SimpleButton
        Inherits Button
    End Class

    Public Class MemoEdit
        Inherits TextBox

        Public Sub New()
            Multiline = True
            ScrollBars = ScrollBars.Vertical
        End Sub

        Public ReadOnly Property Properties As New EditorProperties()
    End Class

    Public Class TextEdit
        Inherits TextBox

        Public Sub New()
            Properties = New TextEditProperties(Me)
        End Sub

        Public ReadOnly Property Properties As TextEditProperties
    End Class

    Public Class CheckEdit
        Inherits CheckBox

        Public Sub New()
            Properties = New CheckEditProperties(Me)
            AutoSize = True
        End Sub

        Public ReadOnly Property Properties As CheckEditProperties
    End Class

    Public Class ComboBoxEdit
        Inherits ComboBox

        Public Sub New()
            Properties = New ComboBoxProperties(Me)
        End Sub

        Public ReadOnly Property Properties As ComboBoxProperties

        ''' <summary>The chosen or typed text; Nothing while the box is empty.</summary>
        Public Property EditValue As Object
            Get
                Return If(String.IsNullOrEmpty(Text), Nothing, Text)
            End Get
            Set(value As Object)
                Text = If(value Is Nothing, String.Empty, value.ToString())
            End Set
        End Property
    End Class

    ''' <summary>An editor's Properties: the settings that the designer code sets on it.</summary>
    Public Class EditorProperties
        Implements ISupportInitialize

        ''' <summary>
        ''' BeginInit and EndInit do nothing in this stub, whereas DevExpress repository items hold
        ''' back their change notifications between the two calls.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class TextEditProperties
        Inherits EditorProperties

        Private ReadOnly _owner As TextBox

        Public Sub New(owner As TextBox)
            _owner = owner
        End Sub

        Public Property [ReadOnly] As Boolean
            Get
                Return _owner.ReadOnly
            End Get
            Set(value As Boolean)
                _owner.ReadOnly = value
            End Set
        End Property
    End Class

    Public Class CheckEditProperties
        Inherits EditorProperties

        Private ReadOnly _owner As CheckBox

        Public Sub New(owner As CheckBox)
            _owner = owner
        End Sub

        Public Property Caption As String
            Get
                Return _owner.Text
            End Get
            Set(value As String)
                _owner.Text = value
            End Set
        End Property
    End Class

    Public Class ComboBoxProperties
        Inherits EditorProperties

        Public Sub New(owner As ComboBox)
            Items = owner.Items
        End Sub

        Public ReadOnly Property Items As ComboBox.ObjectCollection
        ''' <summary>
        ''' Buttons added here are only stored and never drawn, whereas DevExpress draws each
        ''' EditorButton inside the editor.
        ''' </summary>
        Public ReadOnly Property Buttons As New List(Of Controls.EditorButton)()
    End Class

    Public NotInheritable Class XtraMessageBox
        Public Shared Function Show(owner As IWin32Window, text As String, caption As String,
                                    buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(owner, text, caption, buttons, icon)
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Controls

    Public Enum ButtonPredefines
        Combo
    End Enum

    ''' <summary>A button drawn in an editor; the combo box's own drop-down arrow stands for it.</summary>
    Public Class EditorButton
        Public Sub New(kind As ButtonPredefines)
            Me.Kind = kind
        End Sub

        Public ReadOnly Property Kind As ButtonPredefines
    End Class

End Namespace
