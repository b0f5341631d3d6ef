' Shows a version number in the about dialog's label, using the value SetData stored before the
' form loads.
Imports System.Windows.Forms

Friend Class AboutDlg

	Private m_version As Version

	Public Sub SetData( ByVal version As Version )
		m_version = version
	End Sub

	Private Sub AboutDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' SetData must run before Load; otherwise m_version is Nothing and ToString throws.
		versionLB.Text = "Version " + m_version.ToString()
	End Sub

End Class
