Public Class ucSearch
    Inherits FormControlBase

    Private rblProducts As RecordBindingList(Of DbProduct)

    Public Overrides Sub OnScreenLoad()
        ' Set the keyboard's focus to the search text box.
        kKeyboard.CurrentInput = ktSearch
        ' The keyboard is added last to Controls, putting it at the back; this lifts it above any
        ' control it overlaps.
        kKeyboard.BringToFront()
    End Sub

    Private Sub kKeyboard_Accept() Handles kKeyboard.Accept
        ' Get the search results.
        ProcessEntry(ktSearch.Text)
        ' Select all the text in the search box.
        ktSearch.SelectAll()
    End Sub

    Private Sub ProcessEntry(ByVal strValue As String)
        Dim rblResults As RecordBindingList(Of DbProduct)

        ' Results are capped at fifty products.
        rblResults = DbProduct.Search(strValue, 50)

        ' An empty result leaves nothing selectable, so Accept is switched off here rather than
        ' left enabled from an earlier search.
        If rblResults.Count = 0 Then
            ' No results; disable selection.
            butAccept.Enabled = False
        End If

        ' Set the search results as the datasource for the list box.
        lbProducts.DataSource = rblResults

    End Sub

    Private Sub lbProducts_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbProducts.SelectedIndexChanged
        ' If an item in the listbox is selected, enable
        ' the accept button.
        butAccept.Enabled = (lbProducts.SelectedIndex >= 0)
    End Sub

    Private Sub butAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAccept.Click
        ' If an item is selected, return it to the scanning form.
        If lbProducts.SelectedIndex >= 0 Then
            ' The selected item is the bound DbProduct, not just its code.
            SwitchControls(New ucScan() With {.Result = lbProducts.SelectedItem})
        End If
    End Sub

    ' Returns to the scanning form without retrieving or
    ' chaning anything.
    Private Sub butClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClose.Click
        SwitchControls(New ucScan())
    End Sub

End Class
