' Wraps one Windows Forms form and re-raises its click, resize and closing events, plus clicks on
' menu items it builds, as this class's own events. Each relayed event passes a two-element array
' (this wrapper and the event's name) as sender and Nothing as arguments. A Closing handler can
' veto the close by calling CancelClose while it runs. Menus are built in order: MainMenuStart,
' then for each top-level item ItemMenuStart, AddMenuItem as needed and ItemMenuEnd, then
' MainMenuEnd to attach the menu. Run starts the message loop on the wrapped form.
Imports System.ComponentModel
Public Class DesktopWindow
    Implements IDisposable

    ''' <summary>
    ''' Only meaningful while Closing handlers run, because dzForm_Closing resets it before raising
    ''' Closing and reads it afterwards.
    ''' </summary>
    Private blCancelClose As Boolean = False
    Private WithEvents dzForm As New Form
    Public Event Click As EventHandler
    Public Event Closing As EventHandler
    Public Event MenuClick As EventHandler
    Public Event SizeChanged As EventHandler

    ''' <summary>
    ''' Built once in the constructor, so every raise of the same event passes the same array
    ''' instance.
    ''' </summary>
    Private eventObjectClick() As Object
    Private eventObjectClosing() As Object
    Private eventObjectSizeChanged() As Object
    Private eventObjectMenuClick() As Object
    Private strName As String
    Private strTitle As String
    ''' <summary>
    ''' Stays Nothing until the first menu click.
    ''' </summary>
    Private strMenuClickedText As String

    Public Sub New(ByVal Width As Integer, _
                   ByVal Height As Integer, _
                   ByVal Name As String, _
                   ByVal Title As String, _
                   ByVal IsMDI As Boolean)

        strName = Name
        strTitle = Title
        dzForm.Name = Name
        dzForm.Text = Title
        dzForm.Width = Width
        dzForm.Height = Height

        ' Only ever sets True; a False argument leaves the form's default.
        If IsMDI Then
            dzForm.IsMdiContainer = True
        End If

        eventObjectClick = New Object() {Me, "Click"}
        eventObjectClosing = New Object() {Me, "Closing"}
        eventObjectSizeChanged = New Object() {Me, "SizeChanged"}
        eventObjectMenuClick = New Object() {Me, "MenuClick"}
    End Sub

    Public Sub Run()
        ' Blocks until the form closes, with the form as the loop's main form.
        Application.Run(dzForm)
    End Sub

    ''' <summary>
    ''' Has effect only when called from a Closing handler; at other times the next close resets the
    ''' flag.
    ''' </summary>
    Public Sub CancelClose()
        blCancelClose = True
    End Sub

    Private Sub dzForm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles dzForm.Click
        RaiseEvent Click(Me.eventObjectClick, Nothing)
    End Sub

    Private Sub dzForm_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dzForm.SizeChanged
        RaiseEvent SizeChanged(Me.eventObjectSizeChanged, Nothing)
    End Sub

    Private Sub dzForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dzForm.Closing
        ' Reset first so a veto from an earlier attempt does not carry over: if the first close
        ' was cancelled and the second attempt's handlers do not call CancelClose, the form
        ' closes.
        blCancelClose = False
        RaiseEvent Closing(Me.eventObjectClosing, Nothing)
        e.Cancel = blCancelClose
    End Sub

    Private mmenu As MainMenu
    Private imenu As MenuItem

    Public Sub dzForm_MenuClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Late-bound Text works because AddMenuItem registers this handler on MenuItem objects. It
        ' is stored before raising so MenuSelectedText gives the caption inside MenuClick
        ' handlers.
        strMenuClickedText = CStr(sender.Text)
        RaiseEvent MenuClick(Me.eventObjectMenuClick, Nothing)
    End Sub

    Public Sub MakeFormMDIChild(ByVal frm As Form)
        frm.MdiParent = dzForm
    End Sub

    Public Sub AddForm(ByVal frm As Form)
        dzForm.AddOwnedForm(frm)
    End Sub

    Public Sub AddControl(ByVal ctrl As Control)
        dzForm.Controls.Add(ctrl)
    End Sub

    Public Sub MainMenuStart()
        mmenu = New MainMenu
    End Sub

    Public Sub ItemMenuStart(ByVal Text As String)
        ' Replaces any earlier item, so each top-level item must be finished with ItemMenuEnd
        ' before starting the next.
        imenu = New MenuItem(Text)
    End Sub

    Public Sub AddMenuItem(ByVal Text As String)
        ' Needs ItemMenuStart first, since imenu is Nothing until then.
        imenu.MenuItems.Add(Text, AddressOf dzForm_MenuClick)
    End Sub

    Public Sub ItemMenuEnd()
        ' Needs MainMenuStart first to create mmenu.
        mmenu.MenuItems.Add(imenu)
    End Sub

    Public Sub MainMenuEnd()
        ' The menu appears on the form only after this call.
        dzForm.Menu = mmenu
    End Sub

    Public Sub Show()
        dzForm.Show()
    End Sub

    Public Sub Hide()
        dzForm.Hide()
    End Sub

    Public Sub BringToFront()
        dzForm.BringToFront()
    End Sub

    Public ReadOnly Property MenuSelectedText() As String
        Get
            Return strMenuClickedText
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the cached value, so renaming through the Form property is not reflected
    ''' here.
    ''' </summary>
    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
            dzForm.Name = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal Value As String)
            strTitle = Value
            dzForm.Text = Value
        End Set
    End Property

    Public Property Left() As Integer
        Get
            Return dzForm.Left
        End Get
        Set(ByVal Value As Integer)
            dzForm.Left = Value
        End Set
    End Property

    ''' <summary>
    ''' Client size excludes borders, title bar and menu, so it is smaller than Width.
    ''' </summary>
    Public ReadOnly Property ClientAreaWidth() As Integer
        Get
            Return dzForm.ClientSize.Width
        End Get
    End Property

    Public ReadOnly Property ClientAreaHeight() As Integer
        Get
            Return dzForm.ClientSize.Height
        End Get
    End Property

    Public Property Top() As Integer
        Get
            Return dzForm.Top
        End Get
        Set(ByVal Value As Integer)
            dzForm.Top = Value
        End Set
    End Property

    Public Property HasMinimizeBox() As Boolean
        Get
            Return dzForm.MinimizeBox
        End Get
        Set(ByVal Value As Boolean)
            dzForm.MinimizeBox = Value
        End Set
    End Property

    Public Property HasMaximizeBox() As Boolean
        Get
            Return dzForm.MaximizeBox
        End Get
        Set(ByVal Value As Boolean)
            dzForm.MaximizeBox = Value
        End Set
    End Property

    ''' <summary>
    ''' Only Sizable reads as True; other styles such as FixedSingle read False, and setting False
    ''' always chooses Fixed3D.
    ''' </summary>
    Public Property IsSizable() As Boolean
        Get
            Return dzForm.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        End Get
        Set(ByVal Value As Boolean)
            If Value Then dzForm.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable Else dzForm.FormBorderStyle = Windows.Forms.FormBorderStyle.Fixed3D
        End Set
    End Property



    ''' <summary>
    ''' Changing Text or Name through this form bypasses strTitle and strName, so Title and Name may
    ''' then differ from the form.
    ''' </summary>
    Public ReadOnly Property Form() As Form
        Get
            Return dzForm
        End Get
    End Property

    Public Property Height() As Integer
        Get
            Return dzForm.Height
        End Get
        Set(ByVal Value As Integer)
            dzForm.Height = Value
        End Set

    End Property

    Public Property Width() As Integer
        Get
            Return dzForm.Width
        End Get
        Set(ByVal Value As Integer)
            dzForm.Width = Value
        End Set
    End Property

    Public ReadOnly Property DLLVersion() As Double
        Get
            Return 1.0
        End Get
    End Property

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not dzForm Is Nothing Then dzForm.Dispose()
    End Sub

End Class
