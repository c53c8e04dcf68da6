Partial Public Class TagBrowser
    Inherits MahApps.Metro.Controls.MetroWindow

    Friend WithEvents RowElements As System.Windows.Controls.RowDefinition
    Friend WithEvents RowDirectOPCPath As System.Windows.Controls.RowDefinition
    Friend WithEvents DirectOPCParams As System.Windows.Controls.RowDefinition
    Friend WithEvents TreeViewTags As System.Windows.Controls.TreeView
    Friend WithEvents ListViewVariables As System.Windows.Controls.ListView
    Friend WithEvents btnOK As System.Windows.Controls.Button
    Friend WithEvents btnAddMultiple As System.Windows.Controls.Button
    Friend WithEvents btnCancel As System.Windows.Controls.Button
    Friend WithEvents TextBoxAlias As System.Windows.Controls.TextBox
    Friend WithEvents lblLDC As System.Windows.Controls.Label
    Friend WithEvents ComboBoxNetworkNodes As System.Windows.Controls.ComboBox
    Friend WithEvents ComboBoxRemoteSCADANodes As System.Windows.Controls.ComboBox
    Friend WithEvents ButtonSelectNode As System.Windows.Controls.Button
    Friend WithEvents ButtonSelectRemoteSCADANode As System.Windows.Controls.Button
    Friend WithEvents CheckBoxUseBackup As System.Windows.Controls.Label
    Friend WithEvents TextBoxBackupPort As System.Windows.Controls.TextBox
    Friend WithEvents CheckBoxUseTCP As System.Windows.Controls.Label
    Friend WithEvents TextBoxTCPPort As System.Windows.Controls.TextBox
    Friend WithEvents LabelTag As System.Windows.Controls.Label
    Friend WithEvents TextBoxTag As System.Windows.Controls.TextBox
    Friend WithEvents TextBoxOPCItem As System.Windows.Controls.TextBox
    Friend WithEvents LabelDirectOPCAccessPath As System.Windows.Controls.Label
    Friend WithEvents TextBoxDirectOPCAccessPath As System.Windows.Controls.TextBox
    Friend WithEvents LabelDirectOPCUpdateRate As System.Windows.Controls.Label
    Friend WithEvents TextBoxDirectOPCUpdateRate As System.Windows.Controls.TextBox
    Friend WithEvents LabelDirectOPCDataType As System.Windows.Controls.Label
    Friend WithEvents ComboBoxDirectOPCDataType As System.Windows.Controls.ComboBox
    Friend WithEvents LabelDirectOPCUpdateRateSeconds As System.Windows.Controls.Label
    Friend WithEvents CheckBoxDirectOPC As System.Windows.Controls.CheckBox
    Friend WithEvents CheckBoxKeepOnScan As System.Windows.Controls.CheckBox
    Friend WithEvents LabelArrayMessage As System.Windows.Controls.Label
    Friend WithEvents LabelAlias As System.Windows.Controls.Label
    Friend WithEvents LabelNumberOfElements As System.Windows.Controls.Label
    Friend WithEvents TextBoxNumberOfElements As System.Windows.Controls.TextBox
    Friend WithEvents TextBoxGroup As System.Windows.Controls.TextBox

End Class
