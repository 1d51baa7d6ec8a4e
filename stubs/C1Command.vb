' Stand-ins for the ComponentOne controls C1.Win.C1Command.C1DockingTab / C1DockingTabPage and
' C1.Win.C1Sizer.C1SizerLight (no registry serves them). The tab control builds on WinForms' TabControl;
' the sizer is a plain component that keeps its settings.
Imports System.ComponentModel

Namespace C1.Win.C1Command
    Public Enum TabStyleEnum
        [Default] = 0
    End Enum
    Public Enum VisualStyle
        Custom = 0
    End Enum

    Public Class C1DockingTab
        Inherits TabControl
        Implements ISupportInitialize

        Private ReadOnly mAll As New List(Of C1DockingTabPage)
        ''' <summary>
        ''' TabStyle, TabsSpacing and VisualStyleBase are only stored here and do not change how the
        ''' tabs look.
        ''' </summary>
        Public Property TabStyle As TabStyleEnum
        Public Property TabsSpacing As Integer
        Public Property VisualStyleBase As VisualStyle

        ''' <summary>Every page in the order added, hidden ones too.</summary>
        Public Shadows ReadOnly Property TabPages As IList(Of C1DockingTabPage)
            Get
                Return mAll
            End Get
        End Property

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            If Not mAll.Contains(e.Control) Then mAll.Add(DirectCast(e.Control, C1DockingTabPage))
            MyBase.OnControlAdded(e)
        End Sub

        Friend Sub SetVisible(page As C1DockingTabPage, visible As Boolean)
            If visible AndAlso Not MyBase.TabPages.Contains(page) Then
                MyBase.TabPages.Insert(Math.Min(mAll.IndexOf(page), MyBase.TabPages.Count), page)
            ElseIf Not visible Then
                MyBase.TabPages.Remove(page)
            End If
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1DockingTabPage
        Inherits TabPage

        Public Property CaptionText As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property

        Public Property TabVisible As Boolean
            Get
                Return Parent IsNot Nothing
            End Get
            Set(value As Boolean)
                Dim tab = TryCast(If(Parent, mOwner), C1DockingTab)
                If tab IsNot Nothing Then mOwner = tab : tab.SetVisible(Me, value)
            End Set
        End Property
        Private mOwner As C1DockingTab
    End Class
End Namespace

Namespace C1.Win.C1Sizer
    Public Class C1SizerLight
        Inherits Component
        Implements ISupportInitialize

        Public Property Enabled As Boolean = True
        Public Property ResizeFonts As Boolean

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>
        ''' SetAutoResize and ResizeFonts have no effect here, so controls and fonts keep their size
        ''' when the form is resized, unlike the ComponentOne sizer, which scales them.
        ''' </summary>
        Public Sub SetAutoResize(form As Form, value As Boolean)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
