''' <summary>
''' Builds an About dialog from the calling assembly's product name, file version and company, plus
''' caller-supplied text, and optionally shows an editable license key. The key given to the
''' constructor fills the text box and DMLicenseKey; OK copies the box back before closing, so
''' callers read the property afterwards.
''' </summary>
Public Class CTAboutForm
    Private _dmLicenseKey As String

    ''' <summary>
    ''' Document Manager License Key
    ''' </summary>
    Public ReadOnly Property DMLicenseKey() As String
        Get
            Return _dmLicenseKey
        End Get
    End Property


    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New(ByVal aboutText As String, Optional ByVal docMgrLicenseKey As String = Nothing)
        Me.InitializeComponent()

        Me.Text = "About"
        Me.Icon = My.Resources.Resources.about
        ' GetCallingAssembly runs inside the constructor, so it reports the assembly whose code
        ' created this form.
        Me.lblAbout.Text = CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.ProductName, System.Reflection.Assembly.GetCallingAssembly()) & " v" & CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.FileVersion, System.Reflection.Assembly.GetCallingAssembly()) & Environment.NewLine & "Developed by " & CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.CompanyName, System.Reflection.Assembly.GetCallingAssembly())
        Me.rtb.Text = aboutText

        If Not (docMgrLicenseKey Is Nothing) Then
            Me.txtDocManApiKey.Text = docMgrLicenseKey
            _dmLicenseKey = docMgrLicenseKey
        Else
            Me.gbDocManKey.Visible = False
            ' With no key, the key group is hidden and the text area grows to 190 to use the
            ' space.
            Me.rtb.Height = 190
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Closing any other way leaves the constructor's value in DMLicenseKey.
        _dmLicenseKey = Me.txtDocManApiKey.Text

        Me.Close()
    End Sub

    Private Sub lblLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblLink.LinkClicked
        ' Opens a fixed web address with the system's default handler.
        System.Diagnostics.Process.Start("http://www.dranera.com")

    End Sub
End Class
