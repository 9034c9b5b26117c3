''' <summary>
''' The settings form that Switch.SetupDialog opens. It shows the driver's current settings; OK
''' puts the edited values back into Switch's shared fields, Cancel leaves them as they were.
''' </summary>
Public Class SetupDialogForm
    Inherits Form

    ''' <summary>
    ''' Field initializers run in declaration order, and AddField adds to this panel, so it must be
    ''' declared before the boxes. Their order is also the row order: a label cell, then its box, in
    ''' each row of two columns.
    ''' </summary>
    Private ReadOnly fields As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True}
    Private ReadOnly ApiKeyBox As TextBox = AddField("ApiKeyBox", "API key", Switch.ApiKey)
    Private ReadOnly AdrSolvBox As TextBox = AddField("AdrSolvBox", "Solver URL", Switch.AdrSolv)
    Private ReadOnly ImgFldBox As TextBox = AddField("ImgFldBox", "Image field", Switch.ImgFld)
    Private ReadOnly ErrPosBox As TextBox = AddField("ErrPosBox", "Position error", Switch.ErrPos)
    Private ReadOnly ArcsecperpxBox As TextBox = AddField("ArcsecperpxBox", "Arcsec per pixel", Switch.Arcsecperpx)
    Private ReadOnly TraceBox As New CheckBox With {.Name = "TraceBox", .Text = "Trace on", .Checked = Switch.traceState, .AutoSize = True}
    ''' <summary>
    ''' WithEvents is what lets OK_Button_Click handle the click. The DialogResult on each button
    ''' closes the shown dialog with that result, so neither button needs code to close it.
    ''' </summary>
    Private WithEvents OK_Button As New Button With {.Name = "OK_Button", .Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly Cancel_Button As New Button With {.Name = "Cancel_Button", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "AstrometryNet Setup"
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        FormBorderStyle = FormBorderStyle.FixedDialog
        ' This runs after all field initializers, so the trace box lands under the five text rows
        ' and spans both columns. OK and Cancel then share the last row.
        fields.Controls.Add(TraceBox)
        fields.SetColumnSpan(TraceBox, 2)
        fields.Controls.Add(OK_Button)
        fields.Controls.Add(Cancel_Button)
        Controls.Add(fields)
        AcceptButton = OK_Button
        CancelButton = Cancel_Button
    End Sub

    Private Function AddField(ByVal name As String, ByVal label As String, ByVal value As String) As TextBox
        Dim box As New TextBox With {.Name = name, .Text = value, .Width = 300}
        fields.Controls.Add(New Label With {.Text = label, .AutoSize = True, .Anchor = AnchorStyles.Left})
        fields.Controls.Add(box)
        Return box
    End Function

    ''' <summary>
    ''' Copies every box into Switch's Shared fields unchanged. Cancel has no handler, so closing
    ''' with it keeps the old values.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Switch.ApiKey = ApiKeyBox.Text
        Switch.AdrSolv = AdrSolvBox.Text
        Switch.ImgFld = ImgFldBox.Text
        Switch.ErrPos = ErrPosBox.Text
        Switch.Arcsecperpx = ArcsecperpxBox.Text
        Switch.traceState = TraceBox.Checked
    End Sub
End Class
