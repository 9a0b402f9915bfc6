<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ExportForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.CurrentModelCheckBox = New System.Windows.Forms.CheckBox()
        Me.LinksCheckedListBox = New System.Windows.Forms.CheckedListBox()
        Me.ExportRVTCheckBox = New System.Windows.Forms.CheckBox()
        Me.RemoveCADLinksCheckBox = New System.Windows.Forms.CheckBox()
        Me.CreateLinksSubfolderCheckBox = New System.Windows.Forms.CheckBox()
        Me.LinkSubfolderTextBox = New System.Windows.Forms.TextBox()
        Me.ExportNWCCheckBox = New System.Windows.Forms.CheckBox()
        Me.CoordinatesGroupBox = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSharedCoordinates = New System.Windows.Forms.RadioButton()
        Me.RadioButtonInternalCoordinates = New System.Windows.Forms.RadioButton()
        Me.ScopeGroupBox = New System.Windows.Forms.GroupBox()
        Me.WholeProjectRadioButton = New System.Windows.Forms.RadioButton()
        Me.SelectedViewsRadioButton = New System.Windows.Forms.RadioButton()
        Me.AutoSplitLevelsCheckBox = New System.Windows.Forms.CheckBox()
        Me.ViewNamesCheckedListBox = New System.Windows.Forms.CheckedListBox()
        Me.IncludeNWCLinksCheckBox = New System.Windows.Forms.CheckBox()
        Me.SaveLocationComboBox = New System.Windows.Forms.ComboBox()
        Me.CoordinatesGroupBox.SuspendLayout()
        Me.ScopeGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'CurrentModelCheckBox
        '
        Me.CurrentModelCheckBox.Location = New System.Drawing.Point(12, 12)
        Me.CurrentModelCheckBox.Size = New System.Drawing.Size(200, 20)
        Me.CurrentModelCheckBox.Text = "Current model"
        Me.CurrentModelCheckBox.Checked = True
        '
        'LinksCheckedListBox
        '
        Me.LinksCheckedListBox.Location = New System.Drawing.Point(12, 38)
        Me.LinksCheckedListBox.Size = New System.Drawing.Size(200, 124)
        Me.LinksCheckedListBox.CheckOnClick = True
        '
        'ExportRVTCheckBox
        '
        Me.ExportRVTCheckBox.Location = New System.Drawing.Point(230, 12)
        Me.ExportRVTCheckBox.Size = New System.Drawing.Size(200, 20)
        Me.ExportRVTCheckBox.Text = "Export RVT"
        Me.ExportRVTCheckBox.Checked = True
        '
        'RemoveCADLinksCheckBox
        '
        Me.RemoveCADLinksCheckBox.Location = New System.Drawing.Point(230, 38)
        Me.RemoveCADLinksCheckBox.Size = New System.Drawing.Size(200, 20)
        Me.RemoveCADLinksCheckBox.Text = "Remove CAD links"
        '
        'CreateLinksSubfolderCheckBox
        '
        Me.CreateLinksSubfolderCheckBox.Location = New System.Drawing.Point(230, 64)
        Me.CreateLinksSubfolderCheckBox.Size = New System.Drawing.Size(200, 20)
        Me.CreateLinksSubfolderCheckBox.Text = "Links in a subfolder"
        '
        'LinkSubfolderTextBox
        '
        Me.LinkSubfolderTextBox.Location = New System.Drawing.Point(230, 90)
        Me.LinkSubfolderTextBox.Size = New System.Drawing.Size(200, 20)
        Me.LinkSubfolderTextBox.Text = "Links"
        '
        'ExportNWCCheckBox
        '
        Me.ExportNWCCheckBox.Location = New System.Drawing.Point(230, 116)
        Me.ExportNWCCheckBox.Size = New System.Drawing.Size(200, 20)
        Me.ExportNWCCheckBox.Text = "Export NWC"
        '
        'CoordinatesGroupBox
        '
        Me.CoordinatesGroupBox.Controls.Add(Me.RadioButtonSharedCoordinates)
        Me.CoordinatesGroupBox.Controls.Add(Me.RadioButtonInternalCoordinates)
        Me.CoordinatesGroupBox.Location = New System.Drawing.Point(230, 142)
        Me.CoordinatesGroupBox.Size = New System.Drawing.Size(200, 70)
        Me.CoordinatesGroupBox.Text = "Coordinates"
        Me.RadioButtonSharedCoordinates.Location = New System.Drawing.Point(10, 18)
        Me.RadioButtonSharedCoordinates.Size = New System.Drawing.Size(180, 20)
        Me.RadioButtonSharedCoordinates.Text = "Shared"
        Me.RadioButtonSharedCoordinates.Checked = True
        Me.RadioButtonInternalCoordinates.Location = New System.Drawing.Point(10, 42)
        Me.RadioButtonInternalCoordinates.Size = New System.Drawing.Size(180, 20)
        Me.RadioButtonInternalCoordinates.Text = "Internal"
        '
        'ScopeGroupBox
        '
        Me.ScopeGroupBox.Controls.Add(Me.WholeProjectRadioButton)
        Me.ScopeGroupBox.Controls.Add(Me.SelectedViewsRadioButton)
        Me.ScopeGroupBox.Location = New System.Drawing.Point(12, 168)
        Me.ScopeGroupBox.Size = New System.Drawing.Size(200, 70)
        Me.ScopeGroupBox.Text = "NWC scope"
        Me.WholeProjectRadioButton.Location = New System.Drawing.Point(10, 18)
        Me.WholeProjectRadioButton.Size = New System.Drawing.Size(180, 20)
        Me.WholeProjectRadioButton.Text = "Whole project"
        Me.WholeProjectRadioButton.Checked = True
        Me.SelectedViewsRadioButton.Location = New System.Drawing.Point(10, 42)
        Me.SelectedViewsRadioButton.Size = New System.Drawing.Size(180, 20)
        Me.SelectedViewsRadioButton.Text = "Selected views"
        '
        'AutoSplitLevelsCheckBox
        '
        Me.AutoSplitLevelsCheckBox.Location = New System.Drawing.Point(230, 218)
        Me.AutoSplitLevelsCheckBox.Size = New System.Drawing.Size(200, 20)
        Me.AutoSplitLevelsCheckBox.Text = "Divide into levels"
        '
        'ViewNamesCheckedListBox
        '
        Me.ViewNamesCheckedListBox.Location = New System.Drawing.Point(12, 244)
        Me.ViewNamesCheckedListBox.Size = New System.Drawing.Size(200, 94)
        Me.ViewNamesCheckedListBox.CheckOnClick = True
        '
        'IncludeNWCLinksCheckBox
        '
        Me.IncludeNWCLinksCheckBox.Location = New System.Drawing.Point(230, 244)
        Me.IncludeNWCLinksCheckBox.Size = New System.Drawing.Size(200, 20)
        Me.IncludeNWCLinksCheckBox.Text = "Include links in NWC"
        '
        'SaveLocationComboBox
        '
        Me.SaveLocationComboBox.Location = New System.Drawing.Point(12, 350)
        Me.SaveLocationComboBox.Size = New System.Drawing.Size(418, 21)
        '
        'ExportForm
        '
        Me.ClientSize = New System.Drawing.Size(444, 384)
        Me.Controls.Add(Me.CurrentModelCheckBox)
        Me.Controls.Add(Me.LinksCheckedListBox)
        Me.Controls.Add(Me.ExportRVTCheckBox)
        Me.Controls.Add(Me.RemoveCADLinksCheckBox)
        Me.Controls.Add(Me.CreateLinksSubfolderCheckBox)
        Me.Controls.Add(Me.LinkSubfolderTextBox)
        Me.Controls.Add(Me.ExportNWCCheckBox)
        Me.Controls.Add(Me.CoordinatesGroupBox)
        Me.Controls.Add(Me.ScopeGroupBox)
        Me.Controls.Add(Me.AutoSplitLevelsCheckBox)
        Me.Controls.Add(Me.ViewNamesCheckedListBox)
        Me.Controls.Add(Me.IncludeNWCLinksCheckBox)
        Me.Controls.Add(Me.SaveLocationComboBox)
        Me.Text = "RVT/NWC Export"
        Me.CoordinatesGroupBox.ResumeLayout(False)
        Me.ScopeGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents CurrentModelCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents LinksCheckedListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents ExportRVTCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents RemoveCADLinksCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CreateLinksSubfolderCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents LinkSubfolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ExportNWCCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CoordinatesGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSharedCoordinates As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonInternalCoordinates As System.Windows.Forms.RadioButton
    Friend WithEvents ScopeGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents WholeProjectRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents SelectedViewsRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents AutoSplitLevelsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ViewNamesCheckedListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents IncludeNWCLinksCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SaveLocationComboBox As System.Windows.Forms.ComboBox
End Class
