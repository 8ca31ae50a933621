Imports System.Windows.Forms

''' <summary>
''' The dialog that OSMMap.ShowInfo opens: what the map shows and where its data comes from.
''' </summary>
Public Class frmInfo
    Inherits Form

    Public Sub New()
        Me.Text = "About the map"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Drawing.Size(380, 150)
        Dim lblInfo As New Label With {.Dock = DockStyle.Fill, .Padding = New Padding(10),
            .Text = "The map shows OpenStreetMap data drawn with OpenLayers, with your layers and markers." & ControlChars.NewLine & ControlChars.NewLine &
                    "Map data and tiles: © OpenStreetMap contributors (www.openstreetmap.org), licensed under the Open Database License."}
        ' Setting DialogResult on the button makes a click close the dialog and return OK from
        ' ShowDialog, so the button needs no Click handler.
        Dim btnClose As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        ' The Fill label is added before the Bottom button because WinForms docks the later-added
        ' control first. The button takes its strip at the bottom and the label fills the rest; in
        ' the reverse order the label would cover the button.
        Me.Controls.Add(lblInfo)
        Me.Controls.Add(btnClose)
        ' Enter and Esc both press the close button.
        Me.AcceptButton = btnClose
        Me.CancelButton = btnClose
    End Sub

End Class
