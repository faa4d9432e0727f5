Option Compare Text

Imports xCore
Imports xCore.Forms
Imports xCore.xGateway

Public Class DownloadSelectionPanel

#Region "Constants"
    Private Shared HeaderText As String = "Select the '{PROGRAM}' version to install"
#End Region

    Private Versions As New List(Of ProgramVersion)
    Private CurrentVersion As ProgramVersion

    ''' <summary>The version the next steps download (VersionNumber, OsVersion, DotNetVersion, ReleaseType).</summary>
    Public Property SelectedVersion As ProgramVersion

#Region "Constructors"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AllowSkip = False
        DisableNextReason = "Please select a version to install."

        LoadVersions()
        SelectedVersion = GetDefaultVersion()
        FillReleases()
    End Sub
#End Region

#Region "Functions"
    Public Overrides Function Setup() As Boolean
        HeaderLbl.Text = HeaderText.Replace("{PROGRAM}", Program.FriendlyName)
        If Versions.Count = 0 Then
            LoadVersions()
            SelectedVersion = GetDefaultVersion()
            FillReleases()
        End If
        Return True
    End Function

    Public Overrides Sub CleanUp()
        If CurrentVersion IsNot Nothing Then SelectedVersion = CurrentVersion
    End Sub

    Public Overrides Function DisableNextButton() As Boolean
        Return CurrentVersion Is Nothing
    End Function

    Public Overrides Function DisableBackButton() As Boolean
        Return False
    End Function
#End Region

#Region "Backwork"
    ''' <summary>
    ''' Reads the published versions of the program's files from the versions API ("version_os_dotnet[-release]", comma separated).
    ''' </summary>
    Private Sub LoadVersions()
        Try
            Logger.Log("Enter")
            Versions.Clear()
            Using WC As New xWeb.xWebClient(12000)
                For Each SV As String In WC.UploadString(Url(eHost.API, $"versions/{Program.InstallFileName}"), "POST", "").Split(","c)
                    If SV.Trim <> "" Then Versions.Add(New ProgramVersion(SV.Trim))
                Next
            End Using
            InfoLbl.Text = ""
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            InfoLbl.Text = "The available versions could not be loaded: " & ex.Message
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' The newest stable version for this computer (its bitness, else Any CPU, else 32-bit) and its newest .NET.
    ''' </summary>
    Private Function GetDefaultVersion() As ProgramVersion
        Dim DotNet As String = xIO_F.GetLatestDotNetVersion()
        Dim OsOrder As String() = {If(Environment.Is64BitOperatingSystem, "x64", "x86"), "anycpu", "x86"}
        Dim Candidates = Versions.Where(Function(V) V.ReleaseType = "" AndAlso V.DotNetVersion = DotNet AndAlso OsOrder.Contains(V.OsVersion.ToLower))
        Dim Best As ProgramVersion = Candidates.
            OrderByDescending(Function(V) V.VersionNumber, VersionComparer.Comparer).
            ThenBy(Function(V) Array.IndexOf(OsOrder, V.OsVersion.ToLower)).
            FirstOrDefault
        Return If(Best, New ProgramVersion($"{Program.ProgramVersion}_{OsOrder(0)}_{DotNet}"))
    End Function

    Private Function Matching() As IEnumerable(Of ProgramVersion)
        Return Versions.Where(Function(V) (ReleaseCmb.SelectedItem Is Nothing OrElse V.FriendlyReleaseType = ReleaseCmb.SelectedItem.ToString) AndAlso
                                          (VersionCmb.SelectedItem Is Nothing OrElse V.VersionNumber = VersionCmb.SelectedItem.ToString) AndAlso
                                          (OsCmb.SelectedItem Is Nothing OrElse V.FriendlyOsVersion = OsCmb.SelectedItem.ToString))
    End Function

    ''' <summary>Fills a drop-down and selects the entry of the selected version, else the first.</summary>
    Private Sub Fill(ByVal Cmb As ComboBox, ByVal Values As IEnumerable(Of String), ByVal Preferred As String)
        Cmb.Items.Clear()
        Cmb.Items.AddRange(Values.Distinct.ToArray)
        Cmb.SelectedIndex = If(Cmb.Items.Contains(Preferred), Cmb.Items.IndexOf(Preferred), If(Cmb.Items.Count > 0, 0, -1))
        If Cmb.Items.Count = 0 Then CurrentVersion = Nothing
    End Sub

    Private Sub FillReleases()
        ReleaseCmb.SelectedItem = Nothing
        VersionCmb.SelectedItem = Nothing
        OsCmb.SelectedItem = Nothing
        Fill(ReleaseCmb, Versions.OrderBy(Function(V) V.ReleaseType).Select(Function(V) V.FriendlyReleaseType), SelectedVersion.FriendlyReleaseType)
    End Sub

    Private Sub ReleaseCmb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ReleaseCmb.SelectedIndexChanged
        VersionCmb.SelectedItem = Nothing
        OsCmb.SelectedItem = Nothing
        Fill(VersionCmb, Matching().Select(Function(V) V.VersionNumber).OrderByDescending(Function(N) N, VersionComparer.Comparer), SelectedVersion.VersionNumber)
    End Sub

    Private Sub VersionCmb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles VersionCmb.SelectedIndexChanged
        OsCmb.SelectedItem = Nothing
        Fill(OsCmb, Matching().Select(Function(V) V.FriendlyOsVersion), SelectedVersion.FriendlyOsVersion)
    End Sub

    Private Sub OsCmb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OsCmb.SelectedIndexChanged
        Fill(DotNetCmb, Matching().Select(Function(V) V.FriendlyDotNetVersion), SelectedVersion.FriendlyDotNetVersion)
    End Sub

    Private Sub DotNetCmb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DotNetCmb.SelectedIndexChanged
        CurrentVersion = Matching().FirstOrDefault(Function(V) DotNetCmb.SelectedItem IsNot Nothing AndAlso V.FriendlyDotNetVersion = DotNetCmb.SelectedItem.ToString)
    End Sub
#End Region

End Class
