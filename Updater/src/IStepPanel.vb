''' <summary>
''' ProgramInfo groups the fields that describe one program to install: its names, version, install
''' location, the set of files to download, its release type and two callbacks for start and finish.
''' StepPanels defines IStepPanel, the contract a wizard-style step exposes. That contract covers
''' reasons for disabling Next and Back, flags for skipping and jumping, and setup, cleanup and skip
''' hooks. StepPanel is a UserControl base that keeps those flags in private fields with fixed
''' defaults. Every behavioural member of StepPanel throws NotImplementedException, so a concrete
''' step must override each one that gets called.
''' </summary>
Public Class ProgramInfo
    Public Name As String, _
           FriendlyName As String, _
           ProgramVersion As String, _
           InstallDirectory As String, _
           InstallFileName As String, _
           FilesToDownload As HashSet(Of String), _
           ReleaseType As String, _
           OnStartAction As Action, _
           OnFinishAction As Action
End Class

Public Module StepPanels
    Public Interface IStepPanel
        Property DisableNextReason As String
        Property DisableBackReason As String
        Property AllowSkip As Boolean
        Property GoToLastStep As Boolean
        Property SkipNext As Integer
        Function DisableNextButton() As Boolean
        Function DisableBackButton() As Boolean
        Function Setup() As Boolean
        Sub CleanUp()
        Sub Skip()
    End Interface

    ''' <summary>
    ''' MustInherit prevents a bare StepPanel from being created, and every interface property here
    ''' is a plain stored value with no validation or change notification.
    ''' </summary>
    Public MustInherit Class StepPanel
        Inherits UserControl
        Implements IStepPanel

        ''' <summary>
        ''' Both reasons start empty, and the setters accept any string, including Nothing.
        ''' </summary>
        Private _DisableNextReason As String = ""
        Private _DisableBackReason As String = ""
        ''' <summary>
        ''' Back starts allowed and skipping starts disallowed; AllowBack is not part of IStepPanel,
        ''' so callers reach it only through a StepPanel reference.
        ''' </summary>
        Private _AllowBack As Boolean = True
        Private _AllowSkip As Boolean = False
        Private _GoToLastStep As Boolean = False
        ''' <summary>
        ''' Zero by default, and the setter accepts any Integer, negative ones included, with no
        ''' range check.
        ''' </summary>
        Private _SkipNext As Integer = 0

        Property AllowSkip As Boolean Implements IStepPanel.AllowSkip
            Get
                Return _AllowSkip
            End Get
            Set(ByVal value As Boolean)
                _AllowSkip = value
            End Set
        End Property
        ''' <summary>
        ''' Anyone can read it, but only StepPanel and its subclasses can change it.
        ''' </summary>
        Public Property AllowBack() As Boolean
            Get
                Return _AllowBack
            End Get
            Protected Set(ByVal Value As Boolean)
                _AllowBack = Value
            End Set
        End Property

        Property DisableBackReason As String Implements IStepPanel.DisableBackReason
            Get
                Return _DisableBackReason
            End Get
            Set(ByVal Value As String)
                _DisableBackReason = Value
            End Set
        End Property
        Property DisableNextReason As String Implements IStepPanel.DisableNextReason
            Get
                Return _DisableNextReason
            End Get
            Set(ByVal Value As String)
                _DisableNextReason = Value
            End Set
        End Property

        Property GoToLastStep As Boolean Implements IStepPanel.GoToLastStep
            Get
                Return _GoToLastStep
            End Get
            Set(ByVal Value As Boolean)
                _GoToLastStep = Value
            End Set
        End Property
        Property SkipNext As Integer Implements IStepPanel.SkipNext
            Get
                Return _SkipNext
            End Get
            Set(ByVal Value As Integer)
                _SkipNext = Value
            End Set
        End Property

        ''' <summary>
        ''' The base versions of CleanUp, Setup and Skip throw NotImplementedException, so calling
        ''' one on a subclass that does not override it fails at run time.
        ''' </summary>
        Public Overridable Sub CleanUp() Implements IStepPanel.CleanUp
            Throw New NotImplementedException
        End Sub

        Public Overridable Function Setup() As Boolean Implements IStepPanel.Setup
            Throw New NotImplementedException
        End Function

        Public Overridable Sub Skip() Implements IStepPanel.Skip
            Throw New NotImplementedException
        End Sub

        Friend Delegate Sub NavigateNextDelegate()

        ''' <summary>
        ''' Visible only within the assembly and left Nothing until code there assigns it, so it
        ''' must be set before it is invoked.
        ''' </summary>
        Friend NavigateNext As NavigateNextDelegate

        ''' <summary>
        ''' Both button checks throw NotImplementedException unless a subclass overrides them.
        ''' </summary>
        Public Overridable Function DisableBackButton() As Boolean Implements IStepPanel.DisableBackButton
            Throw New NotImplementedException
        End Function

        Public Overridable Function DisableNextButton() As Boolean Implements IStepPanel.DisableNextButton
            Throw New NotImplementedException
        End Function

    End Class

End Module
