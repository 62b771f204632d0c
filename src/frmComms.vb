Imports System.Collections.Specialized

Public Class frmComms

    Private Sub frmComms_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtPorts.Lines = PmGlobals.Ports.Cast(Of String).ToArray
    End Sub

    ' An empty list is saved as it is: UpdatePorts turns it into "Auto".
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim List As New StringCollection
        For Each Port As String In txtPorts.Lines
            If Port.Trim <> "" Then
                List.Add(Port.Trim)
            End If
        Next
        My.Settings.Ports = List
        UpdatePorts()
    End Sub

End Class
