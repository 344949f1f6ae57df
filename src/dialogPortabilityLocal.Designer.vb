Partial Friend NotInheritable Class dialogPortabilityLocal : Inherits ThemedForm
	Private headerLabel As AldaRix.Controls.HeaderLabel
	Private actionsList As AldaRix.Controls.ActionsList
	Friend WithEvents CancelButton As System.Windows.Forms.Button
	Friend WithEvents CreateButton As System.Windows.Forms.Button
	Friend WithEvents DestinationBox As AldaRix.Controls.TextBoxes.PathBox
	Friend WithEvents BrowseButton As System.Windows.Forms.Button
	Private descriptionLabel As System.Windows.Forms.Label
	Private locationLabel As System.Windows.Forms.Label
	Private locationPanel As AldaRix.Controls.Panel
	Private progressPanel As AldaRix.Controls.Panel
	Private progressBar As System.Windows.Forms.ProgressBar
	Private resultLabel As System.Windows.Forms.Label
	Private resultPanel As AldaRix.Controls.Panel
End Class
