Public Class frmNotes
    Inherits Esri.Apf.Windows.BaseForm

    Private m_strNotes As String 'String that stores the notes
    Private m_bTextChanged As Boolean 'Boolean set to true if text has been changed

#Region "Public Properties"
    'Property to hold the value of the notes member string
    Public Property Notes() As String
        Get
            Return m_strNotes
        End Get
        Set(ByVal value As String)
            m_strNotes = value
            TextBox1.Text = m_strNotes
        End Set
    End Property

    'Read property to know if text has been changed
    Public ReadOnly Property TextEdited() As Boolean
        Get
            Return m_bTextChanged
        End Get
    End Property
#End Region

#Region "Private Form Routines"
    'Routine to copy the textbox to the notes
    Private Sub ChangeText()
        m_strNotes = TextBox1.Text
        ' Only the stored copy is cut to 1024 characters, so 1500 typed characters keep the first
        ' 1024 while the text box still shows all 1500.
        If Len(m_strNotes) > 1024 Then m_strNotes = m_strNotes.Substring(0, 1024)
        ' Set on every Apply or OK, even when the text is unchanged.
        m_bTextChanged = True
    End Sub
#End Region

#Region "Form Events"
    'Form load event
    Private Sub frmNotes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load runs at first show, so this clears any value set through Notes before then.
        m_strNotes = ""
        m_bTextChanged = False
        Me.Text = My.Resources.sEditNotes
    End Sub

    'Apply button clicked
    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        ChangeText()
    End Sub

    'Ok button clicked
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ChangeText()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    'Cancel button clicked
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' This also clears the flag after an earlier Apply, though the applied text stays in
        ' m_strNotes.
        m_bTextChanged = False
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
#End Region
End Class
