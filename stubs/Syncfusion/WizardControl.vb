' Stand-in for Syncfusion Essential Studio's Windows Forms wizard controls (Syncfusion.Tools.Windows:
' WizardControl, WizardContainer, WizardControlPage and GradientPanel), which are commercial and not
' to be had here. Only the members that the tray program's firmware wizard sets or handles exist.
' They work as ordinary Windows Forms controls: the wizard holds its Back, Next, Finish, Cancel and
' Help buttons as child buttons that raise Click as usual, and shows the selected page inside its
' page container.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Tools

    ''' <summary>
    ''' A wizard: a banner panel, a container showing the selected page, and a row of buttons.
    ''' A UserControl, so it raises Load like the control it stands in for.
    ''' </summary>
    Public Class WizardControl
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly backButtonField As New Button
        Private ReadOnly nextButtonField As New Button
        Private ReadOnly finishButtonField As New Button
        Private ReadOnly cancelButtonField As New Button
        Private ReadOnly helpButtonField As New Button
        Private ReadOnly gridBagLayoutField As New GridBagLayout
        Private selectedWizardPageField As WizardControlPage
        Private wizardPageContainerField As WizardContainer

        Public Sub New()
            For Each b As Button In New Button() {backButtonField, nextButtonField, finishButtonField, cancelButtonField, helpButtonField}
                b.Size = New Size(75, 23)
                b.AutoSize = True
                Controls.Add(b)
            Next
        End Sub

        ' The buttons are the wizard's own children: the designer only moves, names and labels
        ' them. Visual Basic lets a form write "Handles WizardControl1.NextButton.Click" only for a
        ' property marked with DesignerSerializationVisibility Content, as the Next and Cancel
        ' buttons are.
        Public ReadOnly Property BackButton As Button
            Get
                Return backButtonField
            End Get
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property NextButton As Button
            Get
                Return nextButtonField
            End Get
        End Property

        Public ReadOnly Property FinishButton As Button
            Get
                Return finishButtonField
            End Get
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property CancelButton As Button
            Get
                Return cancelButtonField
            End Get
        End Property

        Public ReadOnly Property HelpButton As Button
            Get
                Return helpButtonField
            End Get
        End Property

        Public ReadOnly Property GridBagLayout As GridBagLayout
            Get
                Return gridBagLayoutField
            End Get
        End Property

        Public Property Banner As Image
        Public Property BannerPanel As Control
        Public Property Description As String
        Public Property Title As String
        Public Property WizardPages As WizardControlPage()

        ''' <summary>The container in which the selected page is shown.</summary>
        Public Property WizardPageContainer As WizardContainer
            Get
                Return wizardPageContainerField
            End Get
            Set(value As WizardContainer)
                wizardPageContainerField = value
                ShowSelectedPage()
            End Set
        End Property

        ''' <summary>The page shown: it is brought to the front of the container, the others hidden.</summary>
        Public Property SelectedWizardPage As WizardControlPage
            Get
                Return selectedWizardPageField
            End Get
            Set(value As WizardControlPage)
                selectedWizardPageField = value
                ShowSelectedPage()
            End Set
        End Property

        Private Sub ShowSelectedPage()
            If wizardPageContainerField Is Nothing OrElse selectedWizardPageField Is Nothing Then Return
            For Each c As Control In wizardPageContainerField.Controls
                If TypeOf c Is WizardControlPage Then c.Visible = c Is selectedWizardPageField
            Next
            selectedWizardPageField.BringToFront()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>The designer adds the pages to the container after setting SelectedWizardPage.</summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ShowSelectedPage()
        End Sub
    End Class

    ''' <summary>The layout object the designer initialises and points at the wizard.</summary>
    Public Class GridBagLayout
        Implements ISupportInitialize

        Public Property ContainerControl As Control

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>The panel that holds the wizard's pages.</summary>
    Public Class WizardContainer
        Inherits Panel
    End Class

    ''' <summary>One page of a wizard: a panel with the page's own controls.</summary>
    Public Class WizardControlPage
        Inherits Panel
        Implements ISupportInitialize

        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Property BackVisible As Boolean = True
        Public Property HelpVisible As Boolean = True
        Public Property FullPage As Boolean
        Public Property Description As String
        Public Property Title As String
        Public Property LayoutName As String
        Public Property NextPage As WizardControlPage
        Public Property PreviousPage As WizardControlPage

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>The wizard's banner: a panel.</summary>
    Public Class GradientPanel
        Inherits Panel
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
