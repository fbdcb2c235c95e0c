Imports CensusDatabaseMgr

''' <summary>
''' The back end's main window. It opens the wizard's first step and, when the wizard ends, holds
''' the ids of the series picked in mSeriesIds.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' The window now shown, the owner of dialogs opened from code that has no form of its own.
    ''' </summary>
    Public Shared mainInstance As frmMain
    ''' <summary>
    ''' True only while the main window is shown.
    ''' </summary>
    Public Shared sbDisplayed As Boolean = False
    ''' <summary>
    ''' The wizard's forms, by Name.
    ''' </summary>
    Public frmDict As New Dictionary(Of String, Form)
    Public mSeriesIds As New List(Of String)
    Private mPrefs As CensusPrefs

    Public Sub New(ByRef rPrefs As CensusPrefs)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mPrefs = rPrefs
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mainInstance = Me
        sbDisplayed = True
    End Sub

    ''' <summary>
    ''' The wizard starts once the window's own modal loop runs, so that closing the window ends it.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        BeginInvoke(New MethodInvoker(AddressOf RunWizard))
    End Sub

    Private Sub RunWizard()
        Dim frmDataset As New frmPickDataset(Me, mPrefs)
        frmDict.Add(frmDataset.Name, frmDataset)
        frmDataset.ShowDialog(Me)
        ' Every step has closed: the series picked, if any, are in mSeriesIds. Under Mono a step that
        ' ends hidden leaves this window disabled, and a disabled window ignores Close.
        Me.Enabled = True
        Me.Close()
    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        sbDisplayed = False
        mainInstance = Nothing
    End Sub

End Class
