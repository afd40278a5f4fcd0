' Stands in for the host's library Mellaria.SAF.SAFCompNET: the host's message window and box styles.
' It holds its window rather than inheriting Form, so that importing its members brings no Control
' members (such as Right) into a plug-in's scope.
Imports System.Windows.Forms

Namespace Mellaria.SAF.SAFCompNET
    Public Class frmImpMessagesBase
        Implements IDisposable

        Public Enum MsgBoxSTYLE
            YesNo = 4
            Question = 32
            Exclamation = 48
            Information = 64
        End Enum

        Public Property Messages As String
        Private window As Form

        Public Sub ShowDialog()
            window = New Form With {.Text = "Messages", .Width = 600, .Height = 400}
            window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = Messages})
            window.ShowDialog()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If window IsNot Nothing Then window.Dispose()
        End Sub
    End Class
End Namespace
