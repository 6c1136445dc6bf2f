Public Class frmAddType
    ''' <summary>
    ''' The typed extensions, each as ".EXT": the dot that Path.GetExtension gives, and upper case as
    ''' frmFilter lists the saved ones, so SearchLV finds a type already in the list.
    ''' </summary>
    Public oColl As New Microsoft.VisualBasic.Collection

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        For Each sExt As String In txtExt.Text.Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            oColl.Add("." & sExt.TrimStart("."c).ToUpper)
        Next
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
