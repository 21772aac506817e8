Namespace MathExpressions
''' <summary>
''' A labelled path box with a browse button that opens a file-open, file-save or folder dialog.
''' The control raises Validated when the path is accepted, typed or browsed.
''' </summary>
Public Class BrowserControl
    Inherits UserControl

    Public Enum BrowserTypeEnum
        OpenFile
        SaveFile
        Folder
    End Enum

#Region " Fields "

    Private lAllowBlank As Boolean = True
    Private lBrowserTitle As String
    Private lBrowserType As BrowserTypeEnum
    Private lConfirmOverwrite As Boolean
    Private lFileFilter As String
    Private lFileFilterIndex As Integer
    Private lInitialDirectory As String
    Private WithEvents bBrowse As New MainClassLibrary.Button
    Private lbl As New Label
    Private tbPath As New TextBox

#End Region ' Fields

#Region " Properties "

    ''' <summary>
    ''' When False an empty path does not validate.
    ''' </summary>
    Public Property AllowBlank As Boolean
        Get
            Return lAllowBlank
        End Get
        Set(ByVal value As Boolean)
            lAllowBlank = value
        End Set
    End Property

    Public Property BrowserTitle As String
        Get
            Return lBrowserTitle
        End Get
        Set(ByVal value As String)
            lBrowserTitle = value
        End Set
    End Property

    Public Property BrowserType As BrowserTypeEnum
        Get
            Return lBrowserType
        End Get
        Set(ByVal value As BrowserTypeEnum)
            lBrowserType = value
        End Set
    End Property

    ''' <summary>
    ''' For SaveFile: ask before an existing file is chosen.
    ''' </summary>
    Public Property ConfirmOverwrite As Boolean
        Get
            Return lConfirmOverwrite
        End Get
        Set(ByVal value As Boolean)
            lConfirmOverwrite = value
        End Set
    End Property

    Public Property FileFilter As String
        Get
            Return lFileFilter
        End Get
        Set(ByVal value As String)
            lFileFilter = value
        End Set
    End Property

    Public Property FileFilterIndex As Integer
        Get
            Return lFileFilterIndex
        End Get
        Set(ByVal value As Integer)
            lFileFilterIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Where the dialog opens when the path box names no existing folder.
    ''' </summary>
    Public Property InitialDirectory As String
        Get
            Return lInitialDirectory
        End Get
        Set(ByVal value As String)
            lInitialDirectory = value
        End Set
    End Property

    Public Property LabelText As String
        Get
            Return lbl.Text
        End Get
        Set(ByVal value As String)
            lbl.Text = value
            LayoutControls()
        End Set
    End Property

    ''' <summary>
    ''' When True the path box is named, so the form's settings file keeps the path between
    ''' sessions; when False it is left out.
    ''' </summary>
    Public Property SaveSelectedPath As Boolean
        Get
            Return tbPath.Name <> ""
        End Get
        Set(ByVal value As Boolean)
            tbPath.Name = If(value, "SelectedPath", "")
        End Set
    End Property

    Public Property SelectedPath As String
        Get
            Return tbPath.Text
        End Get
        Set(ByVal value As String)
            tbPath.Text = value
        End Set
    End Property

#End Region ' Properties

#Region " Methods "

    Public Sub New()
        lbl.AutoSize = True
        bBrowse.Text = "..."
        bBrowse.Size = New Size(26, 22)
        Me.Controls.AddRange(New Control() {lbl, tbPath, bBrowse})
        Me.Size = New Size(300, 30)
        LayoutControls()
    End Sub

    Private Sub bBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bBrowse.Click
        Dim dir As String = lInitialDirectory
        If tbPath.Text <> "" Then
            Dim pathDir As String = If(lBrowserType = BrowserTypeEnum.Folder, tbPath.Text, IO.Path.GetDirectoryName(tbPath.Text))
            If IO.Directory.Exists(pathDir) Then dir = pathDir
        End If

        If lBrowserType = BrowserTypeEnum.Folder Then
            Using fbd As New FolderBrowserDialog
                fbd.Description = lBrowserTitle
                fbd.SelectedPath = dir
                If fbd.ShowDialog(Me) <> DialogResult.OK Then Return
                tbPath.Text = fbd.SelectedPath
            End Using
        Else
            Dim fd As FileDialog
            If lBrowserType = BrowserTypeEnum.OpenFile Then
                fd = New OpenFileDialog
            Else
                fd = New SaveFileDialog
                DirectCast(fd, SaveFileDialog).OverwritePrompt = lConfirmOverwrite
            End If
            Using fd
                fd.Title = lBrowserTitle
                fd.Filter = lFileFilter
                fd.FilterIndex = lFileFilterIndex
                fd.InitialDirectory = dir
                fd.FileName = IO.Path.GetFileName(tbPath.Text)
                If fd.ShowDialog(Me) <> DialogResult.OK Then Return
                tbPath.Text = fd.FileName
            End Using
        End If
        ' A browsed path is accepted at once.
        OnValidated(New EventArgs)
    End Sub

    ''' <summary>
    ''' Label on the left, browse button on the right, path box filling the space between.
    ''' </summary>
    Private Sub LayoutControls()
        lbl.Location = New Point(0, 6)
        bBrowse.Location = New Point(Me.ClientSize.Width - bBrowse.Width, 2)
        bBrowse.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        tbPath.Location = New Point(lbl.Right + 3, 3)
        tbPath.Width = Math.Max(bBrowse.Left - 3 - tbPath.Left, 20)
        tbPath.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If Not lAllowBlank AndAlso tbPath.Text.Trim() = "" Then e.Cancel = True
        MyBase.OnValidating(e)
    End Sub

#End Region ' Methods

End Class
End Namespace
