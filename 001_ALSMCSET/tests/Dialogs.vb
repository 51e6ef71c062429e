''' <summary>
''' Answers the windows that open over frmSet as a user would: the file dialog gets strFileName and
''' Open, a message box is closed. The captions of the windows answered are kept in order.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Public ReadOnly Captions As New List(Of String)
    Private WithEvents tmrAnswer As New Timer With {.Interval = 50}
    Private ReadOnly strFileName As String
    Private uLastForm As Form

    Public Sub New(Optional ByVal strFileName As String = "")
        Me.strFileName = strFileName
        tmrAnswer.Start()
    End Sub

    Private Sub tmrAnswer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAnswer.Tick
        For Each uForm As Form In Application.OpenForms
            If TypeOf uForm Is frmSet OrElse uForm Is uLastForm OrElse Not uForm.Visible Then Continue For
            uLastForm = uForm
            Captions.Add(uForm.Text)
            Dim cboFileName As ComboBox = uForm.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If cboFileName Is Nothing Then
                uForm.Close()
            Else
                cboFileName.Text = strFileName
                uForm.Controls.OfType(Of Button).First(Function(c) c.Text = "Open").PerformClick()
            End If
            Exit For
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrAnswer.Dispose()
    End Sub

    ''' <summary>
    ''' A new empty folder for target files.
    ''' </summary>
    Public Shared Function strNewFolder() As String
        Dim strDir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(strDir)
        Return strDir
    End Function
End Class
