' Startup window that runs the main work once: Load rejects a second instance, asks for
' confirmation and shows an embedded animation, and the first Activated event calls Main_Sub and
' ends the application. The firstSub flag stops the work from repeating on later activations.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class Frm01

#Region " メイン "

    Public Shared Sub Main()
        Application.Run(My.Forms.Frm01)
    End Sub

    Public Sub New()
        MyBase.New()

        'ユーザー コードはここからはじめます
        '
        Call InitializeComponent()
        '
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds the 0x200 class style bit to the window class used for this form.
            cp.ClassStyle = cp.ClassStyle Or &H200
            Return cp
        End Get
    End Property

    Private Sub Frm01_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The returned list includes this process, so an upper bound above zero means another copy
        ' is running and this one exits at once.
        If UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
            End
        End If

        If firstSub = True Then Exit Sub

        If MessageBox.Show("Masis Plus をアップグレードしますか？  ", "MasisExpImp", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.Cancel Then
            End
        End If

        Dim OrgAssemb As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim OrgStream As System.IO.Stream = OrgAssemb.GetManifestResourceStream("MasisExpImp.FileCopy.gif")
        With Me.PictureBox1
            .SizeMode = PictureBoxSizeMode.AutoSize
            .Image = New System.Drawing.Bitmap(OrgStream)
        End With

        Me.Lbl_Msg.Text = "準備処理を行っています..."
        Application.DoEvents()

    End Sub

    Private Sub Frm01_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If firstSub = True Then Exit Sub
        firstSub = True

        Application.DoEvents()
        Call Main_Sub(Me, Me.Lbl_Msg)
        End
    End Sub

#End Region
End Class
