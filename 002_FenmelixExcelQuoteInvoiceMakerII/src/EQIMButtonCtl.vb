' Wraps one inner button, Button1, in a user control so a layout can host it as a single custom
' control. The appearance properties store nothing themselves and read and write straight through
' to Button1. The behaviour settings (template path, autonumber scheme and default-file-format
' flag) are kept in private fields, which the derived button reads when clicked. A resize handler
' keeps Button1 the same size as the control.
Imports Fenmelix.ACTExpoTools
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports System.IO
Imports Act.Framework.ComponentModel

Public Class EQIMButtonCtl
    Inherits System.Windows.Forms.UserControl

    Private _Template As String
    Private _AutoNumber As String
    ''' <summary>
    ''' Starts False, while the two string fields have no initializer and stay Nothing until first
    ''' set.
    ''' </summary>
    Private _UseDefaultFileFormat As Boolean = False

    ''' <summary>
    ''' InitializeComponent runs here so the inner button is set up before any pass-through property
    ''' below reaches it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub BrowseButtonCtl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The inner button fills the whole control on each resize; for example, resizing the
        ' control to 120 by 30 gives Button1 a size of 120 by 30.
        Button1.Size = Size
    End Sub

    ''' <summary>
    ''' Get and Set go directly to Button1, so the designer shows and saves the inner button's own
    ''' state for this property.
    ''' </summary>
    <Category("Appearance"), Description("Determines the display of the control when users move the mouse over the control and click.")> _
    Public Property FlatStyle() As System.Windows.Forms.FlatStyle
        Get
            Return Me.Button1.FlatStyle
        End Get
        Set(ByVal Value As System.Windows.Forms.FlatStyle)
            Me.Button1.FlatStyle = Value
        End Set
    End Property

    <Category("Appearance"), Description("The text that will be displayed on the face of the button.")> _
    Public Property ButtonText() As String
        Get
            Return Me.Button1.Text
        End Get
        Set(ByVal Value As String)
            Me.Button1.Text = Value
        End Set
    End Property

    <Category("Appearance"), Description("The image that will be displayed on the face of the button.")> _
   Public Property Image() As System.Drawing.Image
        Get
            Return Me.Button1.Image
        End Get
        Set(ByVal Value As System.Drawing.Image)
            Me.Button1.Image = Value
        End Set
    End Property

    <Category("Appearance"), Description("The alignement of the image that will be displayed in the face of the button.")> _
    Public Property ImageAlign() As System.Drawing.ContentAlignment
        Get
            Return Me.Button1.ImageAlign
        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            Me.Button1.ImageAlign = Value
        End Set
    End Property

    <Category("Appearance"), Description("The alignement of the text that will be displayed in the face of the botton.")> _
    Public Property TextAlign() As System.Drawing.ContentAlignment
        Get
            Return Me.Button1.TextAlign
        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            Me.Button1.TextAlign = Value
        End Set
    End Property

    <Category("Behavior"), Description("The template to run when clicking the button."), Editor(GetType(FileNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property Template() As String
        Get
            Return _Template
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing is ignored and keeps the previous path, so only an empty string
            ' clears it. The template picker treats an empty string as no template chosen.
            If value IsNot Nothing Then _Template = value
        End Set
    End Property
    <Category("Behavior"), Description("The autonumbering scheme to use when running the template."), Editor(GetType(AutoNumberEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property AutoNumber() As String
        Get
            Return _AutoNumber
        End Get
        Set(ByVal value As String)
            ' Follows the same rule as Template: Nothing is ignored, so an editor or picker that
            ' returns Nothing leaves the existing scheme unchanged.
            If value IsNot Nothing Then _AutoNumber = value
        End Set
    End Property
    <Category("Behavior"), Description("Whether to always use Default File Format as set under Template Settings.")> _
    Public Property UseDefaultFileFormat() As Boolean
        Get
            Return _UseDefaultFileFormat
        End Get
        Set(ByVal value As Boolean)
            _UseDefaultFileFormat = value
        End Set
    End Property

End Class
