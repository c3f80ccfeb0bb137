''' <summary>
''' Shows four printing flags from Settings as checkboxes when the screen loads, and on Close copies
''' them back, saves them and returns to the scan screen.
''' </summary>
Public Class ucOptions

    Inherits FormControlBase

    Dim rblProducts As RecordBindingList(Of DbProduct)

    Public Overrides Sub OnScreenLoad()

        'Load fields
        chkDisablePrintButton.Checked = Settings.PrintingDisablePrintButton
        chkPrintBarcode.Checked = Settings.PrintingPrintBarcode
        chkPrintDetails.Checked = Settings.PrintingPrintDetails
        chkPrintDate.Checked = Settings.PrintingPrintDate

    End Sub

    Private Sub butClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClose.Click

        'Save settings from fields
        Settings.PrintingDisablePrintButton = chkDisablePrintButton.Checked
        Settings.PrintingPrintBarcode = chkPrintBarcode.Checked
        Settings.PrintingPrintDetails = chkPrintDetails.Checked
        Settings.PrintingPrintDate = chkPrintDate.Checked
        ' Saves once, after all four flags are assigned, so the stored settings hold every change.
        Settings.SaveSettings()

        SwitchControls(New ucScan)

    End Sub

End Class
